Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports H_DireccionIP.LayerModelo
Imports IpServiciosStub
Imports Xunit

''' <summary>Starts the stand-in in stubs/ and points the IP information setting at it.</summary>
Public Class ServicioIpFixture
    Implements IDisposable

    Public ReadOnly Property Servidor As New ServidorIpStub(PuertoLibre())

    Public Sub New()
        ' The template's {0} takes the address, and ServidorIpStub answers GET /{ip}/json.
        ' Servidor is already built here because property initializers run before the constructor
        ' body. The setting is Shared, so every test in PruebasIp queries the local server.
        IpInformacionCQSCODIGOINICIAL.UrlServicioInformacionIP = Servidor.Direccion & "{0}/json"
    End Sub

    ''' <summary>A local port nobody listens on once this returns.</summary>
    Public Shared Function PuertoLibre() As Integer
        ' Binding to port 0 lets the operating system pick a free loopback port. The port is read
        ' from LocalEndpoint, and the listener is stopped so the caller can bind that port.
        Dim oyente As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oyente.Start()
        PuertoLibre = CType(oyente.LocalEndpoint, IPEndPoint).Port
        oyente.Stop()
    End Function

    ''' <summary>
    ''' Closes the HttpListener, which ends the server's accept loop through its Catch When Not
    ''' IsListening branch.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Servidor.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one ServicioIpFixture for the whole class and disposes it after the last test, so
''' all facts share one server and one port.
''' </summary>
Public Class PruebasIp
    Implements IClassFixture(Of ServicioIpFixture)

    Private ReadOnly servidor As ServidorIpStub

    Public Sub New(fixture As ServicioIpFixture)
        servidor = fixture.Servidor
    End Sub

    <Fact>
    Public Sub InformacionDeUnaDireccion()
        ' The expected values below must match this address's entry in direcciones.json; the
        ' server adds the readme field itself for any listed address.
        Using laIp = IpInformacionCQSCODIGOINICIAL.Create("203.0.113.10")
            laIp.Execute()
            Assert.Equal("host-203-0-113-10.example.net", laIp.Hostname)
            Assert.Equal("Valencia", laIp.Ciudad)
            Assert.Equal("Comunidad Valenciana", laIp.Region)
            Assert.Equal("ES", laIp.Pais)
            Assert.Equal("39.4699,-0.3763", laIp.Latitud_Longitud)
            Assert.Equal("AS64500 Ejemplo Telecom", laIp.Proveedor)
            Assert.Equal("46001", laIp.CodigoPostal)
            Assert.Equal("Europe/Madrid", laIp.HusoHorario)
            Assert.Equal("https://ipinfo.io/missingauth", laIp.Readme)
            Dim informe As String = laIp.ToInforme()
            For Each linea In {" - DireccionIP....... : [203.0.113.10]", " - Host Name......... : [host-203-0-113-10.example.net]",
                               " - Ciudad............ : [Valencia]", " - Region............ : [Comunidad Valenciana]",
                               " - Pais.............. : [ES]", " - Latitud / Longitud : [39.4699,-0.3763]",
                               " - Proveedor ........ : [AS64500 Ejemplo Telecom]", " - Código Postal..... : [46001]",
                               " - Huso Horario...... : [Europe/Madrid]", " - Readme............ : [https://ipinfo.io/missingauth]"}
                ' Each label must be followed by Environment.NewLine, but the lines may appear in
                ' any order in the report.
                Assert.Contains(linea & Environment.NewLine, informe)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ReglasDeLaBusqueda()
        ' This address's entry lacks hostname, org and postal. The test expects each missing field
        ' to read "No encontrado" while the fields after it are still filled.
        Using laIp = IpInformacionCQSCODIGOINICIAL.Create("198.51.100.7")
            laIp.Execute()
            Assert.Equal("No encontrado", laIp.Hostname)
            Assert.Equal("No encontrado", laIp.Proveedor)
            Assert.Equal("Sevilla", laIp.Ciudad)
            ' The response has no "postal" field: it reads as not found, and the fields after it are filled.
            Assert.Equal("No encontrado", laIp.CodigoPostal)
            Assert.Equal("Europe/Madrid", laIp.HusoHorario)
        End Using
        ' Assert.Throws(Of Exception) matches only the exact Exception type, not a derived one.
        ' Text that is not an address gets a 404 JSON error from the server.
        Dim errorDeBusqueda = Assert.Throws(Of Exception)(Sub() IpInformacionCQSCODIGOINICIAL.Create("no-es-una-ip").Execute())
        Assert.StartsWith("Error: ", errorDeBusqueda.Message)
        ' A blank address must fail before any request is made, with a different message.
        Dim errorSinDireccion = Assert.Throws(Of Exception)(Sub() IpInformacionCQSCODIGOINICIAL.Create("  ").Execute())
        Assert.StartsWith("No se puede ejecutar la tarea", errorSinDireccion.Message)
    End Sub

    <Fact>
    Public Async Function IpPublicaDelServicioQueResponde() As Task
        ' The working service comes first: every task must run its own service, not the last one.
        Dim servicioCerrado As String = $"http://127.0.0.1:{ServicioIpFixture.PuertoLibre()}/"
        ObtenerIpPublica.ServiciosProveedoresIP = {servidor.Direccion, servicioCerrado}
        Dim buscador As New ObtenerIpPublica()
        Await buscador.AccionButtonEjecutar()
        ' The server answers with the caller's RemoteEndPoint, which over loopback is 127.0.0.1.
        Assert.Equal("127.0.0.1", buscador.IpPublica)

        ObtenerIpPublica.ServiciosProveedoresIP = {servicioCerrado}
        buscador = New ObtenerIpPublica()
        Await buscador.AccionButtonEjecutar()
        Assert.Equal("00.00.00.00", buscador.IpPublica)

        ' A service that never answers: while it waits, the search must not spin (the window would
        ' freeze), which shows as memory allocated over and over.
        Dim servicioMudo As New Sockets.TcpListener(IPAddress.Loopback, 0)
        ' The listener accepts the TCP connection but never reads or replies, so the HTTP request
        ' hangs.
        servicioMudo.Start()
        ObtenerIpPublica.ServiciosProveedoresIP = {$"http://127.0.0.1:{CType(servicioMudo.LocalEndpoint, IPEndPoint).Port}/"}
        buscador = New ObtenerIpPublica()
        Dim busqueda As Task = buscador.AccionButtonEjecutar()
        Dim memoriaAntes As Long = GC.GetTotalAllocatedBytes()
        Await Task.Delay(500)
        ' Allocating more than ten million bytes during the half-second wait would mean the search
        ' polls in a loop instead of awaiting.
        Assert.InRange(GC.GetTotalAllocatedBytes() - memoriaAntes, 0, 10000000)
        servicioMudo.Stop()
        Await busqueda
        Assert.Equal("00.00.00.00", buscador.IpPublica)
    End Function

    <Fact>
    Public Async Function EstadosFinalesDelBuscador() As Task
        Using cliente As New HttpClient()
            Dim buscador As New ObtenerIPDesdeServicioAsyncTask()
            ' This URL returns JSON instead of a bare address, so the expected end state is
            ' FinIpPublicaErronea.
            Await buscador.ObtenerIPDesdeServicio(cliente, servidor.Direccion & "203.0.113.10/json", Nothing, CancellationToken.None)
            Assert.Equal(ObtenerIPDesdeServicioAsyncTask.ResultadoTask.FinIpPublicaErronea, buscador.EstadoHilo)
            Await buscador.ObtenerIPDesdeServicio(cliente, servidor.Direccion & "no-es-una-ip/json", Nothing, CancellationToken.None)
            Assert.Equal(ObtenerIPDesdeServicioAsyncTask.ResultadoTask.FinError, buscador.EstadoHilo)
            ' An already-cancelled token must end in Cancelado whatever the URL.
            Await buscador.ObtenerIPDesdeServicio(cliente, servidor.Direccion, Nothing, New CancellationToken(True))
            Assert.Equal(ObtenerIPDesdeServicioAsyncTask.ResultadoTask.Cancelado, buscador.EstadoHilo)
        End Using
    End Function

End Class
