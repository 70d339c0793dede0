Namespace My.Resources

    ''' <summary>
    ''' The ribbon's images, from Resources.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZENLATO.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property settings2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("settings2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property viewactivity2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("viewactivity2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property website2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("website2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property help2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property checkforupdate2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("checkforupdate2"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
