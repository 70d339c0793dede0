''' <summary>
''' Holds three settings with plain get and set: a database path, a mail folder name and a day count
''' kept as a Double. None of the properties checks or changes the value it is given.
''' </summary>
Public Class clsSettings
    Private _Database As String
    Private _MailFolder As String
    Private _MailDaysBack As Double
    Public Property Database As String
        Get
            Return _Database
        End Get
        Set(ByVal value As String)
            _Database = value
        End Set
    End Property
    Public Property MailFolder As String
        Get
            Return _MailFolder
        End Get
        Set(ByVal value As String)
            _MailFolder = value
        End Set
    End Property
    Public Property MailDaysBack As Double
        Get
            Return _MailDaysBack
        End Get
        Set(ByVal value As Double)
            _MailDaysBack = value
        End Set
    End Property
End Class
