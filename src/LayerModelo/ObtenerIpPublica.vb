Imports System
Imports System.Xml.Serialization
Imports System.Text.Json
Imports System.Windows
Imports System.Threading.Tasks
Imports System.Threading
Imports System.Net.Http

Namespace LayerModelo
''' <summary>
''' Holds the last public address found. AccionButtonEjecutar starts one lookup per service, takes
''' the first that reports FinCorrecto and cancels the rest through the current token source.
''' </summary>
Public Class ObtenerIpPublica

    Private CampoIpPublica As String
    ''' <summary>
    ''' Progress messages from the searchers arrive here and are dropped, since the handler body is
    ''' empty.
    ''' </summary>
    Private ReadOnly progress As New Progress(Of String)(Sub(message)

                                                         End Sub)



    ''' <summary>
    ''' Replaced on every run of AccionButtonEjecutar. AccionButtonCancelar and the success path
    ''' cancel whichever source is current, which reaches every searcher that was given its token.
    ''' </summary>
    Private sourceCancellationToken As New CancellationTokenSource()
    Private tokenCancellation As CancellationToken = sourceCancellationToken.Token

    ''' <summary>
    ''' Each entry becomes one concurrent lookup, so by default every call starts eight tasks. A setting, so
    ''' tests and runs can point it at other services.
    ''' </summary>
    Public Shared Property ServiciosProveedoresIP As String() =
    {
        "https://api.ipify.org",
        "https://ipify.org",
        "https://ifconfig.co",
        "https://ifconfig.me",
        "https://checkip.amazonaws.com",
        "https://ipv4.icanhazip.com",
        "https://icanhazip.com",
        "https://ident.me"
    }
    ''' <summary>
    ''' One client is shared by every lookup of every instance.
    ''' </summary>
    Private Shared ReadOnly Cliente As HttpClient = New HttpClient()


    ' Propiedades
    Public Property IpPublica() As String
        Get
            Return CampoIpPublica
        End Get
        Set(ByVal value As String)
            CampoIpPublica = value
        End Set
    End Property

    Private WithEvents ObjClaseBuscadorIpEnServidor As ObtenerIPDesdeServicioAsyncTask

    Private Sub AccionButtonCancelar()
        sourceCancellationToken.Cancel()
    End Sub

    Private Sub AccionButtonTerminar()

    End Sub

    ''' <summary>
    ''' Returns a Task that callers await; IpPublica is final once it has completed.
    ''' </summary>
    Public Async Function AccionButtonEjecutar() As Task
        ' The old source is disposed and a fresh one is made, so a token cancelled by an earlier
        ' run cannot stop the new lookups at once.
        sourceCancellationToken.Dispose()
        sourceCancellationToken = New CancellationTokenSource()
        tokenCancellation = sourceCancellationToken.Token

        Dim listTareas As New List(Of Task(Of ObtenerIPDesdeServicioAsyncTask))()

        For Each Servicio In ServiciosProveedoresIP
            ObjClaseBuscadorIpEnServidor = New ObtenerIPDesdeServicioAsyncTask(Cliente, Servicio, progress, tokenCancellation)
            ' Each task runs the searcher of its own iteration, not the field the loop reassigns.
            Dim buscador As ObtenerIPDesdeServicioAsyncTask = ObjClaseBuscadorIpEnServidor
            ' Tasks are created cold and started together below. Each waits for its lookup to end
            ' and returns its searcher so the loop can read EstadoHilo and IpPublica.
            Dim nuevatask As New Task(Of ObtenerIPDesdeServicioAsyncTask)(Function()
                                                                              buscador.ObtenerIPDesdeServicio().Wait()
                                                                              Return buscador
                                                                          End Function)
            listTareas.Add(nuevatask)
        Next

        For Each itemTasks In listTareas
            itemTasks.Start()
        Next

        Dim DatoRecibido As Boolean = False

        While listTareas.Count > 0
            ' WhenAny yields the first finished task. Failed, cancelled or unknown states remove
            ' it from the list, so the next pass waits only on the rest.
            Dim primerTaskTerminado = Await Task.WhenAny(listTareas)
            Dim resulTask = primerTaskTerminado.Result
            'Si no es nothing 
            If resulTask IsNot Nothing Then

                Select Case resulTask.EstadoHilo
                    Case ObtenerIPDesdeServicioAsyncTask.ResultadoTask.EnEspera
                        Continue While
                    Case ObtenerIPDesdeServicioAsyncTask.ResultadoTask.ProcesoIniciado
                        Continue While
                    ' The first success wins. The address is copied and the token is cancelled so
                    ' the other services stop.
                    Case ObtenerIPDesdeServicioAsyncTask.ResultadoTask.FinCorrecto
                        DatoRecibido = True
                        IpPublica = resulTask.IpPublica
                        sourceCancellationToken.Cancel()
                        Exit While
                    Case ObtenerIPDesdeServicioAsyncTask.ResultadoTask.Cancelado
                        listTareas.Remove(primerTaskTerminado)
                        Continue While
                    Case ObtenerIPDesdeServicioAsyncTask.ResultadoTask.FinError
                        listTareas.Remove(primerTaskTerminado)
                        Continue While
                    Case ObtenerIPDesdeServicioAsyncTask.ResultadoTask.FinIpPublicaErronea
                        listTareas.Remove(primerTaskTerminado)
                        Continue While
                    Case Else
                        listTareas.Remove(primerTaskTerminado)
                        Continue While
                End Select

            End If
        End While

        ' Cancelling here covers the case where every task was removed. A second Cancel after
        ' success has no further effect.
        sourceCancellationToken.Cancel()

        Try
            ' Awaiting what remains lets the cancelled lookups complete before they are disposed.
            ' Cancellation and aggregate errors are swallowed.
            Await Task.WhenAll(listTareas)

        Catch ex As OperationCanceledException
        Catch ex As AggregateException
        End Try

        For Each itemTasks In listTareas
            itemTasks.Dispose()
        Next

        ' When no service succeeded, IpPublica gets the placeholder instead of keeping a value
        ' from an earlier run.
        If Not DatoRecibido Then
            IpPublica = "00.00.00.00"
        End If


    End Function

End Class


End Namespace
