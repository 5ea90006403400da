Class Application

    ' The VB part has no start window: it opens its three demo windows at once.
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        Call New IRMBRTUDemoVBWin0().Show()
        Call New IRMTCPDemoVBWin0().Show()
        Call New IRMUDPDemoVBWin0().Show()
    End Sub

End Class

''' <summary>
''' The parameterless callback that the RTU and UDP windows hand to Dispatcher.BeginInvoke.
''' </summary>
Public Delegate Sub Callback()
