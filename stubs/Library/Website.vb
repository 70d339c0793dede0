' A stand-in for the website part of the add-in maker's own library. Addresses are built under
' the base address in the environment variable WEBSITE_BASE_URL (http://localhost/ when unset).
Namespace PresentationPoint.Library
    ''' <summary>
    ''' Each member logs the address it built and hands it to the system's URL opener: xdg-open
    ''' found on PATH, or the shell on Windows. None of them throws.
    ''' </summary>
    Public Class Website
        Private ReadOnly _App As Application

        Friend Sub New(app As Application)
            _App = app
        End Sub

        Public Sub CheckForUpdatesURL(ByVal ProductCode As String, ByVal Language As String, ByVal Version As String)
            OpenURL("update", "product=" & Encode(ProductCode) & "&language=" & Encode(Language) & "&version=" & Encode(Version))
        End Sub

        Public Sub OpenSupportPage(ByVal ProductCode As String, ByVal Language As String, ByVal Version As String)
            OpenURL("support", "product=" & Encode(ProductCode) & "&language=" & Encode(Language) & "&version=" & Encode(Version))
        End Sub

        Public Sub OpenCompanyWebsite(ByVal Page As String)
            OpenURL("", "page=" & Encode(Page))
        End Sub

        Private Shared Function Encode(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return Uri.EscapeDataString(value)
        End Function

        Private Sub OpenURL(ByVal page As String, ByVal query As String)
            Try
                Dim baseUrl As String = Environment.GetEnvironmentVariable("WEBSITE_BASE_URL")
                If String.IsNullOrEmpty(baseUrl) Then baseUrl = "http://localhost/"
                If Not baseUrl.EndsWith("/") Then baseUrl &= "/"
                Dim url As String = baseUrl & page & "?" & query
                _App.Logging.LogMessageToFile("Open URL " & url)

                If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True}).Dispose()
                    Return
                End If
                Dim opener As String = FindOnPath("xdg-open")
                If opener Is Nothing Then
                    _App.Logging.LogMessageToFile("No URL opener (xdg-open) on PATH; not opened: " & url)
                    Return
                End If
                Using p As Process = Process.Start(New ProcessStartInfo(opener, """" & url.Replace("""", "%22") & """") With {.UseShellExecute = False})
                End Using
            Catch ex As Exception
                _App.Logging.LogMessageToFile("Open URL failed: " & ex.Message)
            End Try
        End Sub

        Private Shared Function FindOnPath(ByVal name As String) As String
            Dim pathVar As String = Environment.GetEnvironmentVariable("PATH")
            If String.IsNullOrEmpty(pathVar) Then Return Nothing
            For Each dir As String In pathVar.Split(Path.PathSeparator)
                If dir = "" Then Continue For
                Dim candidate As String = Path.Combine(dir, name)
                If File.Exists(candidate) Then Return candidate
            Next
            Return Nothing
        End Function
    End Class
End Namespace
