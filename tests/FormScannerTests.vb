''' <summary>
''' Each job through FormScanner as the program joins it: the real container, StreamProvider and
''' Magick.NET, with the TWAIN stand-in on a feeder made here and the web service stand-in on localhost.
''' </summary>
Public Class FormScannerTests
    Private Shared ReadOnly Escaneos As String = IO.Path.Combine(IO.Path.GetTempPath(), "brinonex-escaneos")

    Shared Sub New()
        MagickNativo.Cargar()
    End Sub

    ''' <summary>
    ''' A TWAIN_SOURCES folder with the sources EscanerA, whose sheets are a square of each color
    ''' (White gives a blank sheet), and EscanerB.
    ''' </summary>
    Private Shared Function Fuentes(ParamArray colores As Color()) As String
        Dim carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "brinonex-" + Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(carpeta, "EscanerB"))
        IO.Directory.CreateDirectory(IO.Path.Combine(carpeta, "EscanerA"))
        For i As Integer = 0 To colores.Length - 1
            Using hoja As New Bitmap(40, 40), lienzo As Graphics = Graphics.FromImage(hoja), pincel As New SolidBrush(colores(i))
                lienzo.Clear(Color.White)
                lienzo.FillRectangle(pincel, 10, 10, 20, 20)
                hoja.Save(IO.Path.Combine(carpeta, "EscanerA", i.ToString() + ".png"))
            End Using
        Next
        Environment.SetEnvironmentVariable("TWAIN_SOURCES", carpeta)
        Return carpeta
    End Function

    ''' <summary>
    ''' Runs accion, closing each MsgBox it shows, and returns their texts.
    ''' </summary>
    Private Shared Function Mensajes(accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using temporizador As New Timer With {.Interval = 100}
            AddHandler temporizador.Tick,
                Sub()
                    For Each dialogo As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) TypeOf f IsNot FormScanner).ToList()
                        textos.Add(CStr(dialogo.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialogo)))
                        dialogo.Close()
                    Next
                End Sub
            temporizador.Start()
            accion()
        End Using
        Return textos
    End Function

    ''' <summary>
    ''' Opens the form as a browser's link would (Nothing: no link), returning the messages shown.
    ''' </summary>
    Private Shared Function Abrir(enlace As String, ByRef formulario As FormScanner) As List(Of String)
        Dim nuevo As New FormScanner
        GetType(FormScanner).GetField("_Url", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(nuevo, If(enlace Is Nothing, Nothing, New Uri(enlace)))
        formulario = nuevo
        Return Mensajes(AddressOf nuevo.Show)
    End Function

    Private Shared Function Pdf(formulario As FormScanner) As MagickImageCollection
        Return CType(GetType(FormScanner).GetField("_PDF", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(formulario), MagickImageCollection)
    End Function

    <Fact>
    Public Sub EnlaceEligeTokenYServicio()
        Fuentes()
        Dim formulario As FormScanner = Nothing

        Assert.Empty(Abrir("brinonex://Abc123?version=4&entorno=desarrollo", formulario))
        Assert.Equal("abc123", formulario.Token)
        Assert.True(formulario.EsDesarrollo)

        Abrir("brinonex://Abc123", formulario)
        Assert.Equal("abc123", formulario.Token)
        Assert.False(formulario.EsDesarrollo)
    End Sub

    <Fact>
    Public Sub EnlaceRechazadoDejaElTokenSinValor()
        Fuentes()
        Dim formulario As FormScanner = Nothing

        Assert.Contains("no esta actualizada", Abrir("brinonex://Abc123?version=5", formulario).Single())
        Assert.Null(formulario.Token)
        Assert.Equal({"Token con formato incorrecto ab-c"}, Abrir("brinonex://ab-c?version=4", formulario))
        Assert.Null(formulario.Token)
        ' With no link given, Url reads the test host's own first argument, which is no link.
        Assert.Equal({"El parametro no tiene el formato correcto"}, Abrir(Nothing, formulario))
        Assert.Null(formulario.Token)
        Assert.NotEmpty(formulario.CbOrigenes.Items)

        Assert.False(Text.RegularExpressions.Regex.IsMatch("brinonex://abc/ruta", Parametros.PatronUrl))
    End Sub

    <Fact>
    Public Sub ListaLosEscaneres()
        Fuentes()
        Dim formulario As FormScanner = Nothing

        Abrir("brinonex://abc", formulario)
        Assert.Equal({"EscanerA", "EscanerB"}, formulario.CbOrigenes.Items.Cast(Of String)())
        Assert.Equal(0, formulario.CbOrigenes.SelectedIndex)

        Environment.SetEnvironmentVariable("TWAIN_SOURCES", Nothing)
        Assert.Equal({"No existe ningún escaner configurado compatible TWAIN"}, Abrir("brinonex://abc", formulario))
        Assert.Empty(formulario.CbOrigenes.Items)
    End Sub

    <Fact>
    Public Sub EscaneaConLasOpcionesDelFormulario()
        Dim carpeta As String = Fuentes(Color.Black, Color.White, Color.Red)
        Dim formulario As FormScanner = Nothing
        Abrir(Nothing, formulario)

        Mensajes(AddressOf formulario.ButtonEscanear.PerformClick)
        Assert.Equal(2, Pdf(formulario).Count)
        Assert.True(Pdf(formulario)(1).GetPixels().GetPixel(20, 20).ToColor().R > 200)

        formulario.cbEliminarBlancas.Checked = False
        formulario.cbEscalaGrises.Checked = True
        Mensajes(AddressOf formulario.ButtonEscanear.PerformClick)
        Assert.Equal(3, Pdf(formulario).Count)
        Dim rojo As IMagickColor(Of Byte) = Pdf(formulario)(2).GetPixels().GetPixel(40, 40).ToColor()
        Assert.InRange(CInt(rojo.R) - rojo.G, -8, 8)

        IO.Directory.Delete(IO.Path.Combine(carpeta, "EscanerA"), True)
        Assert.Contains("no se encuentra conectado", Mensajes(AddressOf formulario.ButtonEscanear.PerformClick).Single())
    End Sub

    <Fact>
    Public Sub ConstruyeYMuestraElPdf()
        Dim carpeta As String = Fuentes(Color.Black, Color.Blue)
        Dim formulario As FormScanner = Nothing
        Abrir(Nothing, formulario)

        Mensajes(AddressOf formulario.ButtonEscanear.PerformClick)
        Assert.Equal("2", formulario.TextBoxNumPaginas.Text)
        Assert.Equal(2, formulario.PdfViewer.Document.PageCount)

        For Each hoja As String In IO.Directory.GetFiles(IO.Path.Combine(carpeta, "EscanerA"))
            IO.File.Delete(hoja)
        Next
        Assert.Contains("No se ha detectado ningún papel", Mensajes(AddressOf formulario.ButtonEscanear.PerformClick).Single())
        Assert.Null(Pdf(formulario))
    End Sub

    <Fact>
    Public Sub EnviaElPdfAlServicioElegido()
        ' Before the service starts, every try fails: the error is shown and the scan stays.
        Fuentes(Color.Black)
        Dim caido As FormScanner = Nothing
        Abrir("brinonex://caido", caido)
        Mensajes(AddressOf caido.ButtonEscanear.PerformClick)
        Assert.Contains("error en la comunicación con el servidor", Mensajes(AddressOf caido.ButtonEnviar.PerformClick).Single())
        Assert.False(caido.IsDisposed)
        Assert.NotNull(Pdf(caido))

        Dim oyente As New Threading.Thread(Sub() ServicioEscaner.Escuchar(Escaneos)) With {.IsBackground = True}
        oyente.Start()
        For Each servicio As String In {"desarrollo", "produccion"}
            Fuentes(Color.Black)
            Dim token As String = "t" + Guid.NewGuid().ToString("N")
            Dim formulario As FormScanner = Nothing
            Abrir("brinonex://" + token + "?entorno=" + servicio, formulario)
            Mensajes(AddressOf formulario.ButtonEscanear.PerformClick)

            Assert.Equal({"Enviado documento escaneado correctamente"}, Mensajes(AddressOf formulario.ButtonEnviar.PerformClick))
            Assert.True(formulario.IsDisposed)
            Assert.StartsWith("%PDF", IO.File.ReadAllText(IO.Path.Combine(Escaneos, servicio, token + ".pdf")))
        Next
    End Sub

    <Fact>
    Public Sub SinPdfOSinTokenNoEnvia()
        Fuentes(Color.Black)
        Dim formulario As FormScanner = Nothing

        Abrir("brinonex://sinpdf", formulario)
        Assert.Empty(Mensajes(AddressOf formulario.ButtonEnviar.PerformClick))
        Assert.False(formulario.IsDisposed)

        Abrir("brinonex://sintoken?version=5", formulario)
        Mensajes(AddressOf formulario.ButtonEscanear.PerformClick)
        Assert.Empty(Mensajes(AddressOf formulario.ButtonEnviar.PerformClick))
        Assert.False(formulario.IsDisposed)
    End Sub
End Class
