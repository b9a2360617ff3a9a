Imports System.Net
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Console sample that asks an online IP service for the organisation that owns an address and
''' prints it.
''' </summary>
Public Class CodigoBasicoPytonTraducidoINFORMATIVO
    Sub Main()
        'Pruebo con una IP publica
        Dim ipTest = "8.8.8.8"

        Dim resultadoInformacionIP = Me.ObtenerInformacionSobreIP(ipTest)
        Console.WriteLine("Proveedor: " & resultadoInformacionIP)

        ' Waits for Enter so the console output stays visible.
        Console.ReadLine()

    End Sub

    'Devolver Información pública de la IP consultando en https://ipinfo.io/8.8.8.8/json
    ' devuelve sólo un dato String de el proveedor (org)

    Function ObtenerInformacionSobreIP(ip As String) As String
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create($"https://ipinfo.io/{ip}/json"), HttpWebRequest)
            request.Method = "GET"

            Dim resultadoTestString As String = Nothing

            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

                Using reader As New StreamReader(response.GetResponseStream())
                    Dim jsonResponse = reader.ReadToEnd()
                    Using jsonData As JsonDocument = JsonDocument.Parse(jsonResponse)

                        ' An absent "org" reads as Nothing and gives "No encontrado" below.
                        Dim campoOrg As JsonElement
                        resultadoTestString = If(jsonData.RootElement.TryGetProperty("org", campoOrg), campoOrg.GetString(), Nothing)

                        'Devolver si llega vacío "No encontrado"
                        If String.IsNullOrWhiteSpace(resultadoTestString) Then
                            resultadoTestString = "No encontrado"
                        End If

                    End Using
                End Using
            End Using

            Return resultadoTestString

        Catch ex As Exception
            ' Network, HTTP and parsing failures all come back as text, so callers receive a
            ' string and never an exception.
            Return "Error: " & ex.Message
        End Try

    End Function
End Class
