' Shared helpers: writing a message to fActivity and a log file, building a folder's backslash
' path, and aligning a timer to the next whole minute.
Imports Outlook = Microsoft.Office.Interop.Outlook

Module modFunctions

    Public Sub LogActivity(s As String)
        If fActivity IsNot Nothing Then
            fActivity.Add(s)
            PPLib.Logging.LogMessageToFile(s)
        End If
    End Sub

    Public Function FullFolderPath(Value As Outlook.MAPIFolder) As String
        FullFolderPath = Value.Name
        Dim ParentFolder As Outlook.MAPIFolder = Value.Parent
        Do While TypeOf ParentFolder Is Outlook.MAPIFolder
            FullFolderPath = ParentFolder.Name & "\" & FullFolderPath
            If TypeOf ParentFolder.Parent Is Outlook.MAPIFolder Then
                ParentFolder = ParentFolder.Parent
            Else
                ParentFolder = Nothing
            End If
        Loop
    End Function

    ''' <summary>
    ''' Sets the timer to fire at the start of the next minute. For example, at second 45, seconds
    ''' is 15 and Interval becomes 15000 ms. Any error is swallowed.
    ''' </summary>
    Public Sub ResetTimer(ByRef timer As System.Timers.Timer)
        On Error Resume Next
        Dim seconds As Double = 60 - DatePart(DateInterval.Second, Now)
        If seconds = 0 Then
            timer.Interval = 60000
        Else
            timer.Interval = (seconds * 1000)
        End If
        timer.Start()
    End Sub

End Module
