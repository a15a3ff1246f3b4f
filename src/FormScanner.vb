' A Windows Forms window that reads a token from a URL given as the first command-line argument,
' scans pages from a TWAIN source through Saraff.Twain, builds them into a multi-page PDF with
' ImageMagick, previews it and uploads it to one of two SOAP services. Load reads the parameters
' and lists the sources. The scan button configures the chosen source and starts Acquire.
' AcquireCompleted rebuilds _PDF and previews it. The send button uploads the PDF bytes with the
' token, retrying on socket failures. _PDF and the lazily created clients are shared state,
' released by Close when the window closes, and EsDesarrollo picks which client receives the
' upload.
Imports ImageMagick
Imports log4net
Imports Saraff.IoC

Public Class FormScanner

    Private Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Total number of upload attempts in AlmacenarEscaneo, counting the first one, so 5 allows at
    ''' most four retries.
    ''' </summary>
    Const _NumReintentos As Integer = 5

    Private WithEvents _Scanner As Saraff.Twain.Twain32
    ''' <summary>
    ''' Holds the pages of the latest acquisition, and stays Nothing until a scan yields at least
    ''' one page, which is what blocks sending.
    ''' </summary>
    Private _PDF As MagickImageCollection = Nothing

    Private _WSEscanerProduccion As WSClienteEscaner.WSClienteEscanerSoapClient
    ''' <summary>
    ''' Built on first read, and AlmacenarEscaneo sets the field back to Nothing after a socket
    ''' error so that the next read builds a new client.
    ''' </summary>
    Public ReadOnly Property WSEscanerProduccion As WSClienteEscaner.WSClienteEscanerSoapClient
        Get
            If _WSEscanerProduccion Is Nothing Then
                _WSEscanerProduccion = New WSClienteEscaner.WSClienteEscanerSoapClient()
            End If

            Return _WSEscanerProduccion
        End Get
    End Property

    Private _WSEscanerDesarrollo As WSClienteEscanerPruebas.WSClienteEscanerSoapClient
    ''' <summary>
    ''' Same lazy creation and reset rule as the production client, used only when EsDesarrollo is
    ''' True.
    ''' </summary>
    Public ReadOnly Property WSEscanerDesarrollo As WSClienteEscanerPruebas.WSClienteEscanerSoapClient
        Get
            If _WSEscanerDesarrollo Is Nothing Then
                _WSEscanerDesarrollo = New WSClienteEscanerPruebas.WSClienteEscanerSoapClient()
            End If

            Return _WSEscanerDesarrollo
        End Get
    End Property

    Private _token As String = Nothing
    ''' <summary>
    ''' Set only by ObtenerParametros once the host passes the format and version checks, and the
    ''' send button reads _token directly, refusing Nothing or empty.
    ''' </summary>
    Public Property Token As String
        Get
            Return _token
        End Get
        Set(value As String)
            _token = value
        End Set
    End Property

    Private _EsDesarrollo As Boolean = False
    ''' <summary>
    ''' Defaults to False, so the production client is used unless the URL query sets entorno to
    ''' desarrollo.
    ''' </summary>
    Public Property EsDesarrollo As Boolean
        Get
            Return _EsDesarrollo
        End Get
        Set(value As Boolean)
            _EsDesarrollo = value
        End Set
    End Property

    ''' <summary>
    ''' Supplies the Twain32 instance with StreamProvider bound as its IStreamProvider, and is
    ''' disposed in Close.
    ''' </summary>
    Private serviceContainer As New ServiceContainer

    Private _Url As Uri
    ''' <summary>
    ''' Parsed once from args(1). With no argument or a failed pattern check, _Url stays Nothing, so
    ''' every later read runs the check again and can show the error box again.
    ''' </summary>
    Public ReadOnly Property Url As Uri
        Get
            If _Url Is Nothing Then
                Dim args() As String = System.Environment.GetCommandLineArgs()
                If (args.Length > 1) Then
                    Dim cadena As String = args(1)
                    If URLFormatoCorrecta(cadena) Then
                        _Url = New Uri(cadena)
                    Else
                        MsgBox("El parametro no tiene el formato correcto", MsgBoxStyle.Critical, "Error")
                    End If
                End If
            End If

            Return _Url
        End Get
    End Property

    ''' <summary>
    ''' The binding is registered before the scanner is created from the container, and the
    ''' parameters are read before any TWAIN work.
    ''' </summary>
    Private Sub FormScanner_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ObtenerParametros()

        serviceContainer.Bind(Of Saraff.Twain.IStreamProvider, StreamProvider)()
        _Scanner = serviceContainer.CreateInstance(Of Saraff.Twain.Twain32)()

        _Scanner.Country = Saraff.Twain.TwCountry.Spain
        _Scanner.Language = Saraff.Twain.TwLanguage.Spanish

        Try
            _Scanner.OpenDSM()

            For i As Integer = 0 To _Scanner.SourcesCount - 1
                CbOrigenes.Items.Add(_Scanner.GetSourceProductName(i))
            Next
            ' Preselects the combo entry that matches the source the manager reports as current.
            CbOrigenes.SelectedIndex = _Scanner.SourceIndex

        Catch ex As Saraff.Twain.TwainException
            MsgBox("No existe ningún escaner configurado compatible TWAIN")
        End Try
    End Sub

    ''' <summary>
    ''' The URL host is the token and the query may carry version and entorno. Without version the
    ''' token is accepted. With Parametros.Version at 4, version 3 is accepted, while 5 or a
    ''' non-numeric value leaves Token Nothing after a message.
    ''' </summary>
    Private Sub ObtenerParametros()
        Dim versionStr As String = Nothing
        Dim entornoStr As String = Nothing

        If Url Is Nothing Then Return

        If Not String.IsNullOrEmpty(Url.Query) Then    'Leemos lo que hay despues de la ? de la URL
            Dim variablesUrl As Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Url.Query)    'Paso lo que hay detrás de la ? de la URL
            versionStr = variablesUrl.Get("version")
            entornoStr = variablesUrl.Get("entorno")
            variablesUrl.Remove("version")
        End If

        If entornoStr IsNot Nothing Then
            ' The comparison ignores case, so Desarrollo also selects development, and any other
            ' value sets EsDesarrollo to False.
            EsDesarrollo = (entornoStr.Equals("desarrollo", StringComparison.CurrentCultureIgnoreCase))
        End If

        ' A host with anything other than ASCII letters or digits leaves Token Nothing, which
        ' blocks sending.
        If Not EsCorrectoFormatoToken(Url.Host) Then
            MsgBox("Token con formato incorrecto " + Url.Host)
            Return
        End If

        If versionStr Is Nothing Then
            Token = Url.Host
        Else
            ' IsNumeric guards CInt, and CInt rounds fractions, so 3.6 compares as 4.
            If versionStr IsNot Nothing AndAlso IsNumeric(versionStr) AndAlso CInt(versionStr) <= Parametros.Version Then
                Token = Url.Host
            Else
                MsgBox("La versión del BrinoNex no esta actualizada. Actualicela", MsgBoxStyle.Critical)
            End If
        End If
    End Sub

    Private Sub ButtonEscanear_Click(sender As Object, e As EventArgs) Handles ButtonEscanear.Click
        IniciarEscaneo()
    End Sub

    Private Sub ButtonEnviar_Click(sender As Object, e As EventArgs) Handles ButtonEnviar.Click
        ' Sending needs both a built PDF and a non-empty token. Only IOException is reported here,
        ' and the form then stays open with the scan, so it can be sent again.
        If Not _PDF Is Nothing AndAlso _token IsNot Nothing AndAlso _token <> "" Then
            Try
                Dim buffer As Byte() = _PDF.ToByteArray()
                If buffer.Length > 0 Then
                    AlmacenarEscaneo(_token, buffer)
                End If

                MsgBox("Enviado documento escaneado correctamente", MsgBoxStyle.Information)
            Catch ex As IO.IOException
                MsgBox("Se ha producido un error en la comunicación con el servidor: " + _token + " " + ex.ToString, MsgBoxStyle.Critical)
                Return
            End Try

            ' Me.Close here resolves to the private Close below, which releases the clients, the
            ' PDF and the scanner, and Dispose then tears down the form.
            Me.Close()
            Me.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Tries at most _NumReintentos times. Only a socket error is retried, also when the client wraps
    ''' it, and each one drops the cached client so the property builds a fresh one. When the last
    ''' try fails too, an IOException reaches the caller. Any other exception leaves the loop at
    ''' once and reaches the caller.
    ''' </summary>
    Private Sub AlmacenarEscaneo(tokenEscaneo As String, buffer As Byte())
        Dim numReintentos As Integer = FormScanner._NumReintentos
        If EsDesarrollo Then
            While numReintentos > 0
                Try
                    WSEscanerDesarrollo.AlmacenarEscaneo(tokenEscaneo, buffer)
                    ' Setting the counter to zero is how a successful call leaves the loop.
                    numReintentos = 0
                Catch ex As Exception When TypeOf ex.GetBaseException() Is Net.Sockets.SocketException
                    numReintentos = numReintentos - 1
                    _WSEscanerDesarrollo = Nothing
                    If numReintentos = 0 Then Throw New IO.IOException(ex.Message, ex)
                End Try
            End While
        Else
            While numReintentos > 0
                Try
                    WSEscanerProduccion.AlmacenarEscaneo(tokenEscaneo, buffer)
                    numReintentos = 0
                Catch ex As Exception When TypeOf ex.GetBaseException() Is Net.Sockets.SocketException
                    numReintentos = numReintentos - 1
                    _WSEscanerProduccion = Nothing
                    If numReintentos = 0 Then Throw New IO.IOException(ex.Message, ex)
                End Try
            End While
        End If
    End Sub

    ''' <summary>
    ''' Previews by writing _PDF out as PDF bytes and loading them into PdfiumViewer. When _PDF is
    ''' Nothing or empty, the viewer and page count keep the previous scan.
    ''' </summary>
    Private Sub CargarPDF()
        Dim stream As IO.MemoryStream = Nothing

        If Not _PDF Is Nothing AndAlso _PDF.Count > 0 Then
            TextBoxNumPaginas.Text = String.Format("{0}", _PDF.Count)

            Try
                stream = New IO.MemoryStream(_PDF.ToByteArray())
                PdfViewer.Document = PdfiumViewer.PdfDocument.Load(stream)
                ' The loaded document keeps reading from the stream, so the reference is cleared
                ' and Finally disposes the stream only when Load throws.
                stream = Nothing
            Finally
                If stream IsNot Nothing Then
                    stream.Dispose()
                End If
            End Try
        End If
    End Sub

    Private Sub AcquireCompleted(sender As Object, e As EventArgs) Handles _Scanner.AcquireCompleted
        ' Every acquisition releases the previous collection and starts a new one. With no pages,
        ' _PDF is left Nothing, so sending stays blocked.
        _PDF?.Dispose()
        _PDF = New MagickImageCollection

        log.Info(String.Format("Número de páginas: {0}", _Scanner.ImageCount))
        For i As Integer = 0 To _Scanner.ImageCount - 1
            AñadirPagina(_PDF, i)
        Next

        If _PDF.Count = 0 Then
            _PDF = Nothing

            MsgBox("No se ha detectado ningún papel para escanear. Compruebe que el mismo esta bien colocado", MsgBoxStyle.Critical)
        End If

        CargarPDF()
    End Sub

    ''' <summary>
    ''' Each page is encoded as JPEG in memory, read back by ImageMagick and marked as PDF with JPEG
    ''' compression, so the collection's ToByteArray yields one multi-page PDF. The collection owns
    ''' the added image and disposes it with itself.
    ''' </summary>
    Private Sub AñadirPagina(pdf As MagickImageCollection, numPagina As Int32)
        Dim img As Image = _Scanner.GetImage(numPagina)
        Dim _mg As MagickImage
        Using stream As New IO.MemoryStream
            log.Info("")
            img.Save(stream, Imaging.ImageFormat.Jpeg)
            stream.Position = 0

            _mg = New MagickImage(stream)
            _mg.Format = MagickFormat.Pdf
            _mg.Settings.Compression = CompressionMethod.JPEG

            pdf.Add(_mg)
        End Using
    End Sub

    ''' <summary>
    ''' Each release sits in its own Try so that a failure is logged without stopping the rest. The
    ''' data source is closed before the source manager, as TWAIN requires a source to be closed
    ''' before its manager.
    ''' </summary>
    Private Sub Close()
        Try
            _WSEscanerDesarrollo?.Close()
        Catch ex As Exception
            log.Error(ex)
        End Try

        Try
            _WSEscanerProduccion?.Close()
        Catch ex As Exception
            log.Error(ex)
        End Try

        Try
            _PDF?.Dispose()
        Catch ex As Exception
            log.Error(ex)
        End Try

        Try
            serviceContainer?.Dispose()
        Catch ex As Exception
            log.Error(ex)
        End Try

        Try
            _Scanner?.CloseDataSource()
        Catch ex As Exception
            log.Error(ex)
        End Try

        Try
            _Scanner?.CloseDSM()
        Catch ex As Exception
            log.Error(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the cleanup whenever the window closes, including after a successful send.
    ''' </summary>
    Private Sub FormScanner_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Close()
    End Sub

    ''' <summary>
    ''' Switches the source when the combo differs, then closes and reopens it so that capabilities
    ''' are negotiated on a freshly opened source before Acquire. Only TwainException is caught
    ''' here, and the helper methods each swallow their own TwainException.
    ''' </summary>
    Private Sub IniciarEscaneo()
        Try
            If _Scanner.SourceIndex <> CbOrigenes.SelectedIndex Then
                _Scanner.CloseDataSource()

                _Scanner.SourceIndex = CbOrigenes.SelectedIndex
            End If

            _Scanner.CloseDataSource()
            _Scanner.OpenDataSource()

            log.Info(String.Format("{0}", _Scanner.Capabilities.XferMech.GetCurrent.ToString))
            ' With native transfer, pages are read one by one with GetImage in AcquireCompleted.
            _Scanner.Capabilities.XferMech.Set(Saraff.Twain.TwSX.Native) 'Utiliza el método nativo

            If cbEliminarBlancas.Checked Then BorrarPaginasEnBlanco()

            SeleccionarResolucion()

            SeleccionarDuplex()

            EscalaGrises()

            _Scanner.Acquire()

        Catch ex As Saraff.Twain.TwainException
            log.Error(ex.Message)
            MsgBox("El escaner indicado no se encuentra conectado. Pruebe si esta encendido y correctamente conectado", MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applied only when the source reports the capability as settable, so a scanner without
    ''' blank-page detection keeps every page.
    ''' </summary>
    Private Sub BorrarPaginasEnBlanco()
        Try
            log.Info("")
            If _Scanner.Capabilities.AutoDiscardBlankPages.IsSupported(Saraff.Twain.TwQC.Set) Then
                _Scanner.Capabilities.AutoDiscardBlankPages.Set(Saraff.Twain.TwBP.Auto)
            End If
        Catch ex As Saraff.Twain.TwainException
            log.Error(ex.Message)
        End Try
    End Sub

    Private Sub SeleccionarResolucion()
        Try
            log.Info(String.Format("{0}", _Scanner.Capabilities.XResolution.GetCurrent))
            If (_Scanner.Capabilities.XResolution.IsSupported(Saraff.Twain.TwQC.Set)) Then
                ' 200 dpi on each axis, and each axis is skipped on its own when it is not
                ' settable.
                _Scanner.Capabilities.XResolution.Set(200)
            End If

            log.Info(String.Format("{0}", _Scanner.Capabilities.YResolution.GetCurrent))
            If (_Scanner.Capabilities.YResolution.IsSupported(Saraff.Twain.TwQC.Set)) Then
                _Scanner.Capabilities.YResolution.Set(200)
            End If
        Catch ex As Saraff.Twain.TwainException
            log.Error(ex.Message)
        End Try
    End Sub

    Private Sub SeleccionarDuplex()
        Try
            log.Info("")
            If _Scanner.Capabilities.Duplex.IsSupported(Saraff.Twain.TwQC.Set) Then
                _Scanner.Capabilities.Duplex.Set(CType(65535, Saraff.Twain.TwDX))
            End If
        Catch ex As Saraff.Twain.TwainException
            log.Error(ex.Message)
        End Try
    End Sub

    Private Sub EscalaGrises()
        Try
            log.Info(String.Format("{0}", _Scanner.Capabilities.PixelType.GetCurrent))
            ' And evaluates both sides. Unchecked with a settable source gives RGB, and checked
            ' gives Gray. Unchecked with a non-settable source still tries Gray, and a rejection
            ' is only logged.
            If Not cbEscalaGrises.Checked And _Scanner.Capabilities.PixelType.IsSupported(Saraff.Twain.TwQC.Set) Then
                _Scanner.Capabilities.PixelType.Set(Saraff.Twain.TwPixelType.RGB)
            Else
                _Scanner.Capabilities.PixelType.Set(Saraff.Twain.TwPixelType.Gray)
            End If
        Catch ex As Saraff.Twain.TwainException
            log.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Plain regex match against Parametros.PatronUrl, so whether the whole string must match
    ''' depends on that pattern's anchors.
    ''' </summary>
    Private Shared Function URLFormatoCorrecta(cadenaUrl As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(cadenaUrl, Parametros.PatronUrl)
    End Function

    ''' <summary>
    ''' Requires one or more ASCII letters or digits, so an empty host fails.
    ''' </summary>
    Private Shared Function EsCorrectoFormatoToken(valor As String) As Boolean
        Dim caracteresToken As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^[A-Za-z0-9]+$")

        Return caracteresToken.IsMatch(valor)
    End Function
End Class
