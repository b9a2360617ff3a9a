' Stand-in (stub) for the internet IP services that H_DireccionIP calls, which can't be reached here:
' - the public IP services: GET / answers, as plain text, the caller's address as this server sees it;
' - the IP information service: GET /{ip}/json answers what direcciones.json knows of the address.
' An HttpListener on 127.0.0.1. The tests start it in-process; alone it runs with
' "dotnet run --project stubs/IpServiciosStub -- PORT".
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes

Public Class ServidorIpStub
    Implements IDisposable

    Private ReadOnly oyente As New HttpListener()
    Private ReadOnly direcciones As JsonObject =
        JsonNode.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "direcciones.json"))).AsObject()

    ''' <summary>Base address, such as http://127.0.0.1:5080/</summary>
    Public ReadOnly Property Direccion As String

    Public Sub New(puerto As Integer)
        Direccion = $"http://127.0.0.1:{puerto}/"
        oyente.Prefixes.Add(Direccion)
        oyente.Start()
        Task.Run(AddressOf Atender)
    End Sub

    Private Async Function Atender() As Task
        While oyente.IsListening
            Dim contexto As HttpListenerContext
            Try
                contexto = Await oyente.GetContextAsync()
            Catch When Not oyente.IsListening
                Return
            End Try
            Responder(contexto)
        End While
    End Function

    Private Sub Responder(contexto As HttpListenerContext)
        Dim partes As String() = contexto.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim estado As Integer = 200
        Dim cuerpo As String
        contexto.Response.ContentType = "application/json; charset=utf-8"
        If partes.Length = 1 AndAlso partes(0) = "" Then
            contexto.Response.ContentType = "text/plain; charset=utf-8"
            cuerpo = contexto.Request.RemoteEndPoint.Address.ToString() & vbLf
        ElseIf partes.Length = 2 AndAlso partes(1) = "json" Then
            cuerpo = Informacion(Uri.UnescapeDataString(partes(0)), estado)
        Else
            estado = 404
            cuerpo = "{""status"": 404, ""error"": ""Ruta desconocida""}"
        End If
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(cuerpo)
        contexto.Response.StatusCode = estado
        contexto.Response.ContentLength64 = bytes.Length
        contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
        contexto.Response.Close()
    End Sub

    ''' <summary>
    ''' 404 for text that is not an address; the listed fields and readme for an address in
    ''' direcciones.json; bogon for any other address.
    ''' </summary>
    Private Function Informacion(ip As String, ByRef estado As Integer) As String
        Dim direccionIp As IPAddress = Nothing
        If Not IPAddress.TryParse(ip, direccionIp) Then
            estado = 404
            Return New JsonObject From {{"status", 404}, {"error", $"'{ip}' no es una dirección IP"}}.ToJsonString()
        End If
        Dim respuesta As New JsonObject From {{"ip", ip}}
        Dim datos As JsonNode = Nothing
        If direcciones.TryGetPropertyValue(ip, datos) Then
            For Each campo In datos.AsObject()
                respuesta.Add(campo.Key, campo.Value?.DeepClone())
            Next
            respuesta.Add("readme", "https://ipinfo.io/missingauth")
        Else
            respuesta.Add("bogon", True)
        End If
        Return respuesta.ToJsonString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oyente.Close()
    End Sub

End Class

Public Module Programa
    Public Sub Main(args As String())
        Using servidor As New ServidorIpStub(Integer.Parse(args(0)))
            Console.WriteLine(servidor.Direccion)
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module
