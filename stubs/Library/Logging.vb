' A stand-in for the logging part of the add-in maker's own library. It writes to plain files,
' since there is no event log here.
Namespace PresentationPoint.Library
    ''' <summary>
    ''' Writes one file per day, named ProgramName_yyyy-MM-dd.log, in
    ''' ApplicationData\Company\ProgramName. Each line is "yyyy-MM-dd HH:mm:ss.fff", a tab, and the
    ''' message. No member throws into the caller; a line that cannot be written is lost.
    ''' </summary>
    Public Class Logging
        ' Shared, so two Application objects writing the same file still take turns.
        Private Shared ReadOnly _Lock As New Object
        Private ReadOnly _App As Application
        Private _LastCleanup As String

        Friend Sub New(app As Application)
            _App = app
        End Sub

        ''' <summary>
        ''' Age in days past which older log files of this program are removed. 0 removes none.
        ''' Checked on the first write of each day.
        ''' </summary>
        Public Property LogDeleteThreshold As Integer

        Public Sub LogMessageToFile(ByVal Message As String)
            WriteLine(Message)
        End Sub

        ''' <summary>
        ''' Writes the entry with its source, type and log name to the same file as LogMessageToFile.
        ''' </summary>
        Public Sub WriteToEventLog(ByVal Entry As String, ByVal AppName As String, ByVal EventType As EventLogEntryType, ByVal LogName As String)
            WriteLine("EventLog " & LogName & " " & EventType.ToString & " [" & AppName & "] " & Entry)
        End Sub

        Private Sub WriteLine(ByVal Message As String)
            Try
                Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), _App.Company, _App.ProgramName)
                Dim stamp As DateTime = DateTime.Now
                Dim day As String = stamp.ToString("yyyy-MM-dd")
                SyncLock _Lock
                    Directory.CreateDirectory(folder)
                    File.AppendAllText(Path.Combine(folder, _App.ProgramName & "_" & day & ".log"), stamp.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & Message & Environment.NewLine)
                    If _LastCleanup <> day Then
                        _LastCleanup = day
                        DeleteOldFiles(folder, stamp)
                    End If
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        Private Sub DeleteOldFiles(ByVal folder As String, ByVal stamp As DateTime)
            If LogDeleteThreshold <= 0 Then Return
            For Each f As String In Directory.GetFiles(folder, _App.ProgramName & "_*.log")
                Try
                    If (stamp - File.GetLastWriteTime(f)).TotalDays > LogDeleteThreshold Then File.Delete(f)
                Catch ex As Exception
                End Try
            Next
        End Sub
    End Class
End Namespace
