''' <summary>
''' Magick.NET's native part carries its own GLib, which clashes with the one libgdiplus (Windows
''' Forms) loads under Mono. Loading it once with RTLD_LAZY or RTLD_DEEPBIND, before the first Magick
''' call, keeps the two apart. On Windows there is nothing to do.
''' </summary>
Public Module MagickNativo
    Private Declare Function dlopen Lib "libdl.so.2" (archivo As String, modo As Integer) As IntPtr

    Public Sub Cargar()
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return

        For Each archivo As String In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "libMagick.Native-*.so")
            dlopen(archivo, 1 + 8)
        Next
    End Sub
End Module
