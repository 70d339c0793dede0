' A stand-in for the add-in maker's own library, which is not available here. It holds only
' the members the add-in uses.
Namespace PresentationPoint.Library
    ''' <summary>
    ''' The entry object. Logging, Licensing and Website are made with it and read this object's
    ''' Company and ProgramName when they run, so those can be set after construction.
    ''' </summary>
    Public Class Application
        Private _OEMProductName As String
        Private _OEMProductLongName As String
        Private ReadOnly _Logging As Logging
        Private ReadOnly _Licensing As Licensing
        Private ReadOnly _Website As Website

        Public Sub New()
            _Logging = New Logging(Me)
            _Licensing = New Licensing(Me)
            _Website = New Website(Me)
        End Sub

        Public Property Company As String = ""
        Public Property ProgramName As String = ""
        Public Property Version As String = ""
        Public Property OEMAboutImage As Image
        Public Property OEMAboutDisableOrderButton As Boolean
        Public Property OEMAboutDisableActivateButton As Boolean
        Public Property OEMAboutDisableUnlockButton As Boolean

        ''' <summary>
        ''' Falls back to Licensing.ProductName while unset or empty.
        ''' </summary>
        Public Property OEMProductName As String
            Get
                If String.IsNullOrEmpty(_OEMProductName) Then Return _Licensing.ProductName
                Return _OEMProductName
            End Get
            Set(ByVal value As String)
                _OEMProductName = value
            End Set
        End Property
        ''' <summary>
        ''' Falls back to Licensing.ProductName while unset or empty.
        ''' </summary>
        Public Property OEMProductLongName As String
            Get
                If String.IsNullOrEmpty(_OEMProductLongName) Then Return _Licensing.ProductName
                Return _OEMProductLongName
            End Get
            Set(ByVal value As String)
                _OEMProductLongName = value
            End Set
        End Property

        Public ReadOnly Property Logging As Logging
            Get
                Return _Logging
            End Get
        End Property
        Public ReadOnly Property Licensing As Licensing
            Get
                Return _Licensing
            End Get
        End Property
        Public ReadOnly Property Website As Website
            Get
                Return _Website
            End Get
        End Property
    End Class
End Namespace
