Imports System.Threading.Tasks
Imports System.Net.Http

Public Class IpHelper
    ''' <summary>
    ''' Each service must reply with a bare address as plain text, because the whole trimmed body is
    ''' parsed.
    ''' </summary>
    Private Shared ReadOnly Servicios As String() =
        {
            "https://api.ipify.org",
            "https://checkip.amazonaws.com",
            "https://ipv4.icanhazip.com"
        }

    ''' <summary>
    ''' Returns the first reply to arrive that parses as an address, not the first in list order,
    ''' and throws only when every service fails.
    ''' </summary>
    Public Shared Async Function ObtenerIPPublicaAsync() As Task(Of String)
        Using cliente = New HttpClient()
            ' This limit applies to every request on the shared client, so a slow service counts
            ' as a failure.
            cliente.Timeout = TimeSpan.FromSeconds(5)

            ' Lanzar todas las llamadas y devolver la primera respuesta válida
            Dim tareas As List(Of Task(Of String)) =
                Servicios.Select(Function(url) ObtenerIPDesdeServicioAsync(cliente, url)).ToList()

            While tareas.Count > 0
                Dim tareaFinalizada = Await Task.WhenAny(tareas)
                ' Removing the finished task stops WhenAny from returning it again and ends the
                ' loop after all three.
                tareas.Remove(tareaFinalizada)
                Dim ip = Await tareaFinalizada
                If Not String.IsNullOrWhiteSpace(ip) Then
                    Return ip
                End If
            End While
        End Using

        Throw New Exception("No fue posible obtener la IP pública desde ninguno de los servicios.")
    End Function

    Private Shared Async Function ObtenerIPDesdeServicioAsync(cliente As HttpClient, url As String) As Task(Of String)
        Try
            Dim respuesta = Await cliente.GetStringAsync(url)
            ' Trimming removes whitespace such as a trailing newline, which TryParse would reject.
            respuesta = respuesta.Trim()
            Dim ipVerificada As Net.IPAddress = Nothing
            If Net.IPAddress.TryParse(respuesta, ipVerificada) Then
                Return respuesta
            End If
        Catch
            ' Ignoramos errores y probamos con el siguiente servicio
        End Try

        ' Nothing tells the caller's loop to wait for the next service.
        Return Nothing
    End Function
End Class
