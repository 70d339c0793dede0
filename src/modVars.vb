' Module-wide state shared by every file: item types, default database, fActivity, a timer
' constant and PPLib.
Option Explicit On

Imports Outlook = Microsoft.Office.Interop.Outlook

Module modVars
    Public Enum ItemTypes
        Mail
        Calendar
        Contacts
        Tasks
        Notes
    End Enum
    Public DefaultDatabase As String
    Public fActivity As New frmActivity
    Public Const ccTimerSyncBackground As Double = 1440
    Public PPLib As PresentationPoint.Library.Application
End Module
