Namespace WSClienteEscaner

    <ServiceModel.ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="WSClienteEscaner.WSClienteEscanerSoap")>
    Public Interface WSClienteEscanerSoap
        <ServiceModel.OperationContract(Action:="http://tempuri.org/AlmacenarEscaneo", ReplyAction:="*")>
        Sub AlmacenarEscaneo(token As String, buffer As Byte())
    End Interface

    ''' <summary>
    ''' Client of the production scan service; its endpoint is read from App.config by name.
    ''' </summary>
    Public Class WSClienteEscanerSoapClient
        Inherits ServiceModel.ClientBase(Of WSClienteEscanerSoap)
        Implements WSClienteEscanerSoap

        Public Sub New()
            MyBase.New("WSClienteEscanerSoap")
        End Sub

        Protected Sub New(nombreEndpoint As String)
            MyBase.New(nombreEndpoint)
        End Sub

        Public Sub AlmacenarEscaneo(token As String, buffer As Byte()) Implements WSClienteEscanerSoap.AlmacenarEscaneo
            Channel.AlmacenarEscaneo(token, buffer)
        End Sub
    End Class
End Namespace

Namespace WSClienteEscanerPruebas

    ''' <summary>
    ''' Client of the test scan service: the same contract at the address of its own App.config endpoint.
    ''' </summary>
    Public Class WSClienteEscanerSoapClient
        Inherits WSClienteEscaner.WSClienteEscanerSoapClient

        Public Sub New()
            MyBase.New("WSClienteEscanerPruebasSoap")
        End Sub
    End Class
End Namespace
