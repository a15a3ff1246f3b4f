Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            log4net.Config.XmlConfigurator.Configure()
            MagickNativo.Cargar()
        End Sub
    End Class
End Namespace
