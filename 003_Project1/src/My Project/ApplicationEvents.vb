Namespace My

    Partial Friend Class MyApplication

        ' The command line (NORMAL starts in normal mode) is handed to the form before it loads.
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            Form1.SetCmdArgs(String.Join(" ", e.CommandLine))
        End Sub

    End Class

End Namespace
