' Stand-in for the scan web service behind WSClienteEscaner and WSClienteEscanerPruebas, which is
' not to be had here. It answers SOAP 1.1 AlmacenarEscaneo requests on localhost, at the addresses
' that src/App.config gives both endpoints, and stores each document as
' <carpeta>/<produccion|desarrollo>/<token>.pdf, the sub-folder being the first part of the path called.
' Start: ServicioEscaner.exe <carpeta>
Public Module ServicioEscaner
    Public Const Prefijo As String = "http://localhost:8733/"

    Sub Main(args As String())
        Escuchar(args(0))
    End Sub

    Public Sub Escuchar(carpeta As String)
        Dim tempuri As XNamespace = "http://tempuri.org/"
        Dim oyente As New Net.HttpListener
        oyente.Prefixes.Add(Prefijo)
        oyente.Start()
        Console.WriteLine("Escuchando en " + Prefijo)

        Do
            Dim contexto As Net.HttpListenerContext = oyente.GetContext()
            Dim peticion As XDocument = XDocument.Load(contexto.Request.InputStream)
            Dim destino As String = IO.Path.Combine(carpeta, contexto.Request.Url.Segments(1).TrimEnd("/"c))
            Dim archivo As String = IO.Path.Combine(destino, peticion.Descendants(tempuri + "token").Single().Value + ".pdf")

            IO.Directory.CreateDirectory(destino)
            IO.File.WriteAllBytes(archivo, Convert.FromBase64String(peticion.Descendants(tempuri + "buffer").Single().Value))
            Console.WriteLine("Guardado " + archivo)

            Dim respuesta As Byte() = Text.Encoding.UTF8.GetBytes("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body>" +
                "<AlmacenarEscaneoResponse xmlns=""http://tempuri.org/""/></s:Body></s:Envelope>")
            contexto.Response.ContentType = "text/xml; charset=utf-8"
            contexto.Response.OutputStream.Write(respuesta, 0, respuesta.Length)
            contexto.Response.Close()
        Loop
    End Sub
End Module
