' Ribbon tab whose buttons each forward their click, without arguments, to the matching Click
' method on the OutlookPoint in EventHandler.
Imports Microsoft.Office.Tools.Ribbon

Public Class Tab2

    ''' <summary>
    ''' The add-in whose Click handlers the buttons call; set by CustomizeRibbon and ClickSettings.
    ''' </summary>
    Public Property EventHandler As OutlookPoint

    Private Sub ButtonSettings_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonSettings.Click
        ' EventHandler must be assigned before any button is pressed; while it is Nothing, this
        ' and each handler below throw a NullReferenceException.
        EventHandler.ClickSettings()
    End Sub

    Private Sub ButtonActivity_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonActivity.Click
        EventHandler.ClickViewActivity()
    End Sub

    Private Sub ButtonWebsite_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonWebsite.Click
        EventHandler.ClickOpenWebsite()
    End Sub

    Private Sub ButtonHelp_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonHelp.Click
        EventHandler.ClickHelp()
    End Sub

    Private Sub ButtonUpdates_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonUpdates.Click
        EventHandler.ClickCheckForUpdates()
    End Sub

    Private Sub ButtonAbout_Click(sender As Object, e As RibbonControlEventArgs) Handles ButtonAbout.Click
        ' Sender and event arguments are dropped, so the add-in cannot tell which ribbon control
        ' raised the call.
        EventHandler.ClickAbout()
    End Sub
End Class
