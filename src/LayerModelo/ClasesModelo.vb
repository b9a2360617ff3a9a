Imports System.IO
Imports System.Text.Json
Imports System.Net
Imports System.Text
Imports System.Net.Http
Imports System.Threading

Namespace LayerModelo

    ''' <summary>Clase que Conoce, Realiza y Responde una tarea.</summary>
    Public Class IpInformacionCQSCODIGOINICIAL
        Implements IDisposable

#Region "PROPIEDADES"

        ''' <summary>
        ''' Backing field read and written by both ValorEntradaString and DireccionIP, so the two
        ''' properties always hold the same value. CanExecute validates this field, and
        ''' HacerElTrabajo inserts it into the request path.
        ''' </summary>
        Private campoValorEntradaString As String  'DireccionIP
        ''' <summary>Comentario de propiedad pública</summary>
        Public Property ValorEntradaString() As String
            Get
                Return Me.campoValorEntradaString
            End Get
            Private Set(ByVal value As String)
                Me.campoValorEntradaString = value
            End Set
        End Property
        ''' <summary>Comentario de propiedad pública</summary>
        Public Property DireccionIP() As String
            Get
                ' Returns the same field as ValorEntradaString. Because the setter is private,
                ' only members of this class can assign the address, for example Create through
                ' its object initializer.
                Return Me.campoValorEntradaString
            End Get
            Private Set(ByVal value As String)
                Me.campoValorEntradaString = value
            End Set
        End Property

        Private _Hostname As String
        ''' <summary>
        ''' HacerElTrabajo fills this from the response's "hostname" field. The public setter lets
        ''' callers overwrite it, and ToInforme prints whatever it holds at the time.
        ''' </summary>
        Public Property Hostname() As String
            Get
                Return Me._Hostname
            End Get
            Set(ByVal value As String)
                Me._Hostname = value
            End Set
        End Property

        Private _Ciudad As String
        Public Property Ciudad() As String
            Get
                Return Me._Ciudad
            End Get
            Set(ByVal value As String)
                Me._Ciudad = value
            End Set
        End Property

        Private _Region As String
        Public Property Region() As String
            Get
                Return Me._Region
            End Get
            Set(ByVal value As String)
                Me._Region = value
            End Set
        End Property

        Private _Pais As String
        Public Property Pais() As String
            Get
                Return Me._Pais
            End Get
            Set(ByVal value As String)
                Me._Pais = value
            End Set
        End Property

        Private _Latitud_Longitud As String
        ''' <summary>
        ''' Holds the "loc" field exactly as the service returns it, as one text value; nothing here
        ''' splits it into separate numbers.
        ''' </summary>
        Public Property Latitud_Longitud() As String
            Get
                Return Me._Latitud_Longitud
            End Get
            Set(ByVal value As String)
                Me._Latitud_Longitud = value
            End Set
        End Property

        Private _Proveedor As String
        ''' <summary>
        ''' Filled from the response's "org" field, which the report shows under Proveedor.
        ''' </summary>
        Public Property Proveedor() As String
            Get
                Return Me._Proveedor
            End Get
            Set(ByVal value As String)
                Me._Proveedor = value
            End Set
        End Property

        Private _CodigoPostal As String
        Public Property CodigoPostal() As String
            Get
                Return Me._CodigoPostal
            End Get
            Set(ByVal value As String)
                Me._CodigoPostal = value
            End Set
        End Property

        Private _HusoHorario As String
        Public Property HusoHorario() As String
            Get
                Return Me._HusoHorario
            End Get
            Set(ByVal value As String)
                Me._HusoHorario = value
            End Set
        End Property

        Private _Readme As String
        ''' <summary>
        ''' Unlike the other result properties, the protected constructor gives this a fixed default
        ''' text instead of an empty string, so the report shows that value until a lookup replaces
        ''' it.
        ''' </summary>
        Public Property Readme() As String
            Get
                Return Me._Readme
            End Get
            Set(ByVal value As String)
                Me._Readme = value
            End Set
        End Property

        'Campo interno para el evento estándar CanExecuteChanged
        Private campoCanExecuteAnterior As Boolean = True

        ''' <summary>
        ''' Address of the IP information service, {0} being the address looked up. A setting, so
        ''' tests and runs can point it at another service.
        ''' </summary>
        Public Shared Property UrlServicioInformacionIP As String = "https://ipinfo.io/{0}/json"
#End Region

#Region "CONSTRUCTORES"
        '*** Patrón Factory *****************************************************
        Protected Sub New() 'Prohibir el uso del constructor público.
            ' Every result starts as an empty string, so ToInforme prints empty brackets before
            ' any lookup, and CanExecute returns False until an address is set.
            Me.campoValorEntradaString = String.Empty
            Me.DireccionIP = String.Empty
            Me.Hostname = String.Empty
            Me.Ciudad = String.Empty
            Me.Region = String.Empty
            Me.Pais = String.Empty
            Me.Latitud_Longitud = String.Empty
            Me.Proveedor = String.Empty
            Me.CodigoPostal = String.Empty
            Me.HusoHorario = String.Empty
            Me.Readme = "https://ipinfo.io/missingauth"
        End Sub
        ''' <summary>Constructor estático</summary>
        Public Shared Function CreateNew() As IpInformacionCQSCODIGOINICIAL
            ' Returns an instance whose address stays empty. The address setters are private, so
            ' such an instance cannot be given an address from outside, and Execute on it throws.
            Return New IpInformacionCQSCODIGOINICIAL()
        End Function
        ''' <summary>Constructor estático</summary>
        Public Shared Function Create(ByVal paramIpPublica As String) As IpInformacionCQSCODIGOINICIAL
            ' Runs the protected constructor first, so all defaults are in place, then assigns the
            ' address. The object initializer may use the private setter because this code is
            ' inside the class.
            Return New IpInformacionCQSCODIGOINICIAL() With {.DireccionIP = paramIpPublica}
        End Function

        ''' <summary>Constructor de Objeto</summary>
        Public Sub New(ByVal paramIpPublica As String)
            ' Does not chain to the protected constructor, so every result property starts as
            ' Nothing rather than empty text, and Readme gets no default. String.Format renders
            ' Nothing as empty, so the report still shows empty brackets.
            DireccionIP = paramIpPublica
        End Sub

#End Region

#Region "METODOS PARA HACER EL TRABAJO"

        ''' <summary>Evento disparado si ha cambiado el resultado de CanExecute</summary>
        Public Event CanExecuteChanged As EventHandler
        ''' <summary>Indica que los parámetros son válidos y la tarea puede procesarse de manera fiable</summary>
        Public Function CanExecute() As Boolean
            ' Starts from True, and the only rule checked is that the address is not Nothing,
            ' empty or whitespace. For example, "   " gives False, while any other text gives
            ' True, even text that is not an address.
            Dim parSePuedeEjecutar As Boolean = True

            If String.IsNullOrWhiteSpace(Me.campoValorEntradaString) Then
                parSePuedeEjecutar = False
            End If


            'Si el resultado de esta validación ha cambiado con respecto a la última vez, despachar el evento CanExecuteChanged
            If (Not Object.Equals(Me.campoCanExecuteAnterior, parSePuedeEjecutar)) Then
                ' Remembers the last result so the event fires only when the outcome flips. The
                ' field starts at True, so a first call with a valid address raises nothing, while
                ' a first call with a blank address raises the event.
                Me.campoCanExecuteAnterior = parSePuedeEjecutar
                ' Handlers run synchronously on the calling thread before CanExecute returns its
                ' value.
                RaiseEvent CanExecuteChanged(Me, New EventArgs())
            End If

            Return parSePuedeEjecutar
        End Function

        '------------------------------------------------------------------------
        ''' <summary>Ejecuta la tarea si los parámetros son válidos</summary>
        Public Sub Execute()
            'Si se puede ejecutar la tarea
            If CanExecute() Then
                'La tarea ya está construida, asi que solo llamamos a la implementación.
                HacerElTrabajo()
            Else 'Si no se puede ejecutar la tarea, informar de ello.
                ' Thrown whenever CanExecute is False, which includes after Dispose, because
                ' Dispose clears the address.
                Throw New Exception("No se puede ejecutar la tarea porque no se ha pasado un valor de entrada válido")
            End If
        End Sub

        ''' <summary>Tarea a realizar</summary>
        Private Sub HacerElTrabajo()
            ' Any failure in the request, the read or the parsing is caught below and rethrown as
            ' a new exception.
            Try
                Dim request As HttpWebRequest = HttpWebRequest.Create(String.Format(UrlServicioInformacionIP, Me.DireccionIP))
                request.Method = "GET"

                ' GetResponse blocks the calling thread until the reply arrives. A non-success
                ' status makes it throw a WebException, which reaches the catch block below.
                Using response As HttpWebResponse = request.GetResponse()
                    Using reader As StreamReader = New StreamReader(response.GetResponseStream())
                        ' The whole body is read into one string before parsing starts.
                        Dim json As String = reader.ReadToEnd()

                        ' The parsed document owns the memory behind RootElement, so every value
                        ' is copied into a property before the Using block disposes the document.
                        Using info = JsonDocument.Parse(json)
                            Dim root = info.RootElement
                            '{
                            '"ip": "203.0.113.10",
                            '"hostname": "...",
                            '"city": "...",
                            '"region": "...",
                            '"country": "...",
                            '"loc": "...",
                            '"org": "...",
                            '"postal": "...",
                            '"timezone": "...",
                            '"readme": "https://ipinfo.io/missingauth"
                            '}
                            '    request: detalles de la petición llamando al servicio REST web
                            '    ip: dirección IP
                            '    city: Ciudad
                            '    region: región
                            '    country: país
                            '    loc: latitud y longitud
                            '    org: organización (el ISP, Internet Service Provider)
                            '    postal: código postal
                            '    timezone: huso horario
                            '    readme: Otra información relevante

                            ' A field missing from the response reads as Nothing, like a JSON
                            ' null, and is replaced by "No encontrado". A non-string value makes
                            ' GetString throw, which ends the lookup through the catch block;
                            ' properties assigned before that point keep their new values and the
                            ' rest stay unchanged.
                            Dim campo As JsonElement
                            Me.Hostname = If(root.TryGetProperty("hostname", campo), campo.GetString, Nothing)
                            If Me.Hostname Is Nothing Then Me.Hostname = "No encontrado"

                            Me.Ciudad = If(root.TryGetProperty("city", campo), campo.GetString, Nothing)
                            If Me.Ciudad Is Nothing Then Me.Ciudad = "No encontrado"

                            Me.Region = If(root.TryGetProperty("region", campo), campo.GetString, Nothing)
                            If Me.Region Is Nothing Then Me.Region = "No encontrado"

                            Me.Pais = If(root.TryGetProperty("country", campo), campo.GetString, Nothing)
                            If Me.Pais Is Nothing Then Me.Pais = "No encontrado"

                            Me.Latitud_Longitud = If(root.TryGetProperty("loc", campo), campo.GetString, Nothing)
                            If Me.Latitud_Longitud Is Nothing Then Me.Latitud_Longitud = "No encontrado"

                            Me.Proveedor = If(root.TryGetProperty("org", campo), campo.GetString, Nothing)
                            If Me.Proveedor Is Nothing Then Me.Proveedor = "No encontrado"

                            Me.CodigoPostal = If(root.TryGetProperty("postal", campo), campo.GetString, Nothing)
                            If Me.CodigoPostal Is Nothing Then Me.CodigoPostal = "No encontrado"

                            Me.HusoHorario = If(root.TryGetProperty("timezone", campo), campo.GetString, Nothing)
                            If Me.HusoHorario Is Nothing Then Me.HusoHorario = "No encontrado"

                            Me.Readme = If(root.TryGetProperty("readme", campo), campo.GetString, Nothing)
                            If Me.Readme Is Nothing Then Me.Readme = "No encontrado"
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Only the original message is carried over, prefixed with "Error: ", and no inner
                ' exception is attached. Callers therefore see a plain Exception whatever the
                ' original type was, for example WebException or InvalidOperationException.
                Throw New Exception("Error: " & ex.Message)
            End Try
        End Sub

        '------------------------------------------------------------------------
        Friend Function [ToInforme]() As String 'Patrón Template-Method

            Using parSW As New StringWriter(System.Globalization.CultureInfo.CurrentCulture)
                parSW.WriteLine("----")
                ' The format item {0,-22} left-aligns each label in 22 characters. The labels are
                ' 21 characters long, so one space follows each before the colon, as in " -
                ' Ciudad............ : [value]". Values that are Nothing print as "[]".
                parSW.WriteLine("{0,-22}: [{1}]", " - DireccionIP.......", Me.DireccionIP)
                parSW.WriteLine("{0,-22}: [{1}]", " - Host Name.........", Me.Hostname)
                parSW.WriteLine("{0,-22}: [{1}]", " - Ciudad............", Me.Ciudad)
                parSW.WriteLine("{0,-22}: [{1}]", " - Region............", Me.Region)
                parSW.WriteLine("{0,-22}: [{1}]", " - Pais..............", Me.Pais)
                parSW.WriteLine("{0,-22}: [{1}]", " - Latitud / Longitud", Me.Latitud_Longitud)
                parSW.WriteLine("{0,-22}: [{1}]", " - Proveedor ........", Me.Proveedor)
                parSW.WriteLine("{0,-22}: [{1}]", " - Código Postal.....", Me.CodigoPostal)
                parSW.WriteLine("{0,-22}: [{1}]", " - Huso Horario......", Me.HusoHorario)
                parSW.WriteLine("{0,-22}: [{1}]", " - Readme............", Me.Readme)
                parSW.Flush()
                ' The text is taken inside the Using block, before the writer is disposed.
                Return parSW.ToString()
            End Using
        End Function

#End Region

#Region "IDISPOSABLE"
        ''' <summary>
        ''' Only Dispose(True) sets this, so IsDisposed becomes True only after an explicit Dispose
        ''' call.
        ''' </summary>
        Private campoDisposedValue As Boolean ' Para detectar llamadas redundantes

        ''' <summary>Determina si el objeto ha sido liberado mediante Dispose</summary>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Me.campoDisposedValue
            End Get
        End Property

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal paramQuienMeLLama As Boolean)
            ' A second call finds the flag already set and does nothing.
            If Not Me.campoDisposedValue Then
                If paramQuienMeLLama Then
                    'El código de usuario libera los recursos gestionados
                    Me.campoDisposedValue = True
                    '* Anular aquí los objetos gestionados (referencias a otros objetos)
                    '*** Hacerlo normalmente al revés que la creación
                    Me.campoValorEntradaString = Nothing
                    ' Clears the same field as the line above. Afterwards CanExecute returns False
                    ' and Execute throws, while ToInforme prints empty brackets.
                    Me.DireccionIP = Nothing
                    Me.Hostname = Nothing
                    Me.Ciudad = Nothing
                    Me.Region = Nothing
                    Me.Pais = Nothing
                    Me.Latitud_Longitud = Nothing
                    Me.Proveedor = Nothing
                    Me.CodigoPostal = Nothing
                    Me.HusoHorario = Nothing
                    Me.Readme = Nothing
                End If
                'Código para liberar recursos no gestionados
                '* Ojo, debe ser MUY seguro y estable (y verificado).
            End If
        End Sub
        'Implementación estándar VB para IDisposable
        ''' <summary>Se usa para liberar recursos del objeto. No usar si se ha sobreescrito Finalize.</summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            Dispose(True)
            ' Tells the runtime not to run a finalizer for this object, because Dispose has
            ' already run.
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    ''' <summary>Clase que Conoce, Realiza y Responde una tarea.</summary>
    Public Class ObtenerIPDesdeServicioAsyncTask
        Implements IDisposable

#Region "TIPOS"
        ''' <summary>Representa el estado de la tarea</summary>
        Public Enum ResultadoTask
            ''' <summary>La tarea está en espera de ser procesada, por lo tanto sin comenzar.</summary>
            EnEspera
            ''' <summary>La tarea ya está en proceso pero no ha finalizado.</summary>
            ProcesoIniciado
            ''' <summary>La tarea ha sido cancelada antes de terminarla.</summary>
            Cancelado
            ''' <summary>La tarea ha terminado correctamente su ejecución.</summary>
            FinCorrecto
            ''' <summary>La tarea ha terminado con error al intentar obtener una dirección IP Válida, porque la dirección no es correcta</summary>
            FinIpPublicaErronea
            ''' <summary>La tarea ha terminado, pero al finalizar su trabajo, se ha producido alguna excepción.</summary>
            FinError
        End Enum
#End Region

#Region "PROPIEDADES"
        ''' <summary>Token de fuente de cancelación para poder cancelar la tarea.</summary>
        Private SourceCancellationToken As New CancellationTokenSource()
        ''' <summary>Token entregado al hilo del Task para detectar si ha sido cancelado</summary>
        Private TokenCancellation As CancellationToken = SourceCancellationToken.Token


        Private _EstadoHilo As ResultadoTask
        ''' <summary>
        ''' Tracks how the run ended: EnEspera from the constructors, ProcesoIniciado once
        ''' ObtenerIPDesdeServicio starts, then Cancelado, FinCorrecto, FinIpPublicaErronea or
        ''' FinError. A cancellation check point that finds the token cancelled ends in Cancelado.
        ''' The public setter also lets callers change it.
        ''' </summary>
        Public Property EstadoHilo() As ResultadoTask
            Get
                Return Me._EstadoHilo
            End Get
            Set(ByVal value As ResultadoTask)
                Me._EstadoHilo = value
            End Set
        End Property

        '' Propiedades de entrada

        Private _IpPublica As String
        Public Property IpPublica() As String
            Get
                Return Me._IpPublica
            End Get
            Set(ByVal value As String)
                Me._IpPublica = value
            End Set
        End Property

        Private _ServicioWebInterrogado As String
        ''' <summary>
        ''' In this class only the constructor and Dispose write it; the work method does not record
        ''' here the service it queried.
        ''' </summary>
        Public Property ServicioWebInterrogado() As String
            Get
                Return Me._ServicioWebInterrogado
            End Get
            Set(ByVal value As String)
                Me._ServicioWebInterrogado = value
            End Set
        End Property

        ' PARAMETROS ENTRADA
        Private _ClienteHttp As HttpClient
        ''' <summary> ClienteWeb Parámetro de entreda</summary>
        Public ReadOnly Property ClienteHttp As HttpClient
            Get
                ' The client given to the constructor or to the last ObtenerIPDesdeServicio call.
                ' Dispose disposes it, so this object takes ownership of a client it did not
                ' create.
                Return _ClienteHttp
            End Get
        End Property
        Private _ServicioWeb As String
        ''' <summary> Servicio Web a utilizar para obtebner la dirección IP Pública Parámetro de entreda</summary>
        Public ReadOnly Property ServicioWeb As String
            Get
                Return _ServicioWeb
            End Get
        End Property
        Private _Progress As IProgress(Of String)
        ''' <summary> Campo Que "Escribe" en la GUI ProgressReport IProgress(Of String),"Parámetro de entreda"</summary>
        Public ReadOnly Property Progress As IProgress(Of String)
            Get
                Return _Progress
            End Get
        End Property
        ''' <summary>
        ''' Like the other parameter fields, every call to ObtenerIPDesdeServicio replaces this with
        ''' the token passed to that call.
        ''' </summary>
        Private _TokenCancelacion As CancellationToken
        ''' <summary> Token Cancelación de la tarea CancellationToken "Parámetro de entreda" </summary>
        Public ReadOnly Property TokenCancelacion As CancellationToken
            Get
                Return _TokenCancelacion
            End Get
        End Property

#End Region

#Region "CONSTRUCTORES"
        ''' <summary>
        ''' Sets the waiting state and fallback values. The parameter fields stay empty, so a run
        ''' needs the parameter constructor or the overload that takes parameters.
        ''' </summary>
        Public Sub New()
            'inicializar contadores, estados, etc
            Me.EstadoHilo = ResultadoTask.EnEspera
            Me.IpPublica = "0.0.0.0"
            Me.ServicioWebInterrogado = String.Empty
            Me.TokenCancellation = Me.SourceCancellationToken.Token

            Me._ClienteHttp = Nothing
            Me._ServicioWeb = Nothing
            Me._Progress = Nothing
            ' A new CancellationToken equals the default token. In the work method's checks the
            ' default token compares equal to Nothing, so those checks are skipped for it, and it
            ' can never be cancelled.
            Me._TokenCancelacion = New CancellationToken
        End Sub

        ''' <summary>Constructor de Objeto con parámetros</summary>
        Public Sub New(ByVal paramCliente As HttpClient, ByVal paramServicioWeb As String, ByVal paramProgress As IProgress(Of String), ByVal paramTokenCancelacion As CancellationToken)
            ' Calls the parameterless constructor first, so all defaults exist before the
            ' parameters overwrite them.
            Me.New()

            'Asignar los parametros de entrada
            Me._ClienteHttp = paramCliente
            Me._ServicioWeb = paramServicioWeb
            Me._Progress = paramProgress
            Me._TokenCancelacion = paramTokenCancelacion


            'inicializar contadores, estados, etc
            Me.EstadoHilo = ResultadoTask.EnEspera

        End Sub

        ''' <summary>Constructor estático</summary>
        Public Shared Function CreateNew() As ObtenerIPDesdeServicioAsyncTask
            ' The instance has no client and no service. ExecuteTask on it ends in FinError,
            ' because GetAsync is called on Nothing and the resulting exception is caught.
            Return New ObtenerIPDesdeServicioAsyncTask()
        End Function

#End Region

#Region "METODOS PARA HACER EL TRABAJO"
        ''' <summary>Tarea a realizar</summary>
        Public Sub ExecuteTask()

            ' The returned task is not awaited, so this returns as soon as the run reaches its
            ' first unfinished await, and the IP string it produces is discarded. Callers learn
            ' the outcome later from EstadoHilo and IpPublica. Everything up to that await runs on
            ' the calling thread, including the first progress report.
            ObtenerIPDesdeServicio(Me.ClienteHttp, Me.ServicioWeb, Me.Progress, Me.TokenCancelacion)
        End Sub

        Public Async Function ObtenerIPDesdeServicio() As Task
            ' Passes the stored parameters back in, so the call stores them again unchanged. The
            ' returned string is dropped, and the task completes when the run does.
            Await ObtenerIPDesdeServicio(Me.ClienteHttp, Me.ServicioWeb, Me.Progress, Me.TokenCancelacion)
        End Function

        ''' <summary>
        ''' Stores the arguments as the current parameters, so a later ExecuteTask or parameterless
        ''' call reuses them. Exceptions raised inside the Try block become an end state in
        ''' EstadoHilo instead of reaching the caller.
        ''' </summary>
        Public Async Function ObtenerIPDesdeServicio(ByVal paramCliente As HttpClient, ByVal paramServicioWeb As String, ByVal paramProgress As IProgress(Of String), ByVal paramTokenCancelacion As CancellationToken) As Task(Of String)
            'Asignar proporciadades
            Me._ClienteHttp = paramCliente
            Me._ServicioWeb = paramServicioWeb
            Me._Progress = paramProgress
            Me._TokenCancelacion = paramTokenCancelacion

            ' Set before any network work, so a caller polling EstadoHilo sees the run as started
            ' right away.
            Me.EstadoHilo = ResultadoTask.ProcesoIniciado

            'Inicializar la dirección de salida.
            Dim parDireccionIPSalida As String = "0.0.0.0"

            ' At each check point a cancelled token throws OperationCanceledException, which the
            ' catch below records as Cancelado. The default token is never cancelled.
            Try

                'Hacer una petición de consulta al servicio web para averiguar la IP Pública
                If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[ProcesoIniciado....] Interrogando al servicio web {0} - ", paramServicioWeb))

                ' *** PUNTO 1 DE CONTROL DE CANCELACIÓN ******************
                ' - Inmediatamente antes de hacer la llamada al servicio WEB
                paramTokenCancelacion.ThrowIfCancellationRequested()
                ' GetAsync receives the token, so cancelling during the request raises
                ' OperationCanceledException, which the catch below records as Cancelado. An
                ' HttpClient timeout surfaces as TaskCanceledException, which derives from it, so
                ' a timeout is also recorded as Cancelado. A relative address on a client without
                ' BaseAddress ends in FinError.
                Using parHttpResponse = Await paramCliente.GetAsync(paramServicioWeb, paramTokenCancelacion)

                    ' Reports the same message as before the request, now once a response has
                    ' arrived. After the next check, EnsureSuccessStatusCode turns any non-success
                    ' status into an HttpRequestException, which leads to FinError.
                    If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[ProcesoIniciado....] Interrogando al servicio web {0} - ", paramServicioWeb))

                    ' *** PUNTO 2 DE CONTROL DE CANCELACIÓN ******************
                    ' - Si se ha solicitado la cancelación, se lanza la excepción de Cancelación
                    paramTokenCancelacion.ThrowIfCancellationRequested()

                    'Si el mensaje HTTP obtuvo cualquier código que indique éxito en la respuesta, se procede a analizar cuerpo del mensaje, en caso contrario se produce una excepción
                    parHttpResponse.EnsureSuccessStatusCode()

                    'Obtener el cuerpo del mensaje del servicio web
                    Dim cuerpoMensajeRespuesta = Await parHttpResponse.Content.ReadAsStringAsync()

                    'Limpiar y Normalizar el valor recibido el el cuerpo del mensaje
                    parDireccionIPSalida = cuerpoMensajeRespuesta
                    parDireccionIPSalida = parDireccionIPSalida.Trim()
                    If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[Ip Recibida.........] Interrogando al servicio web {0} - IpPublica: {1}", paramServicioWeb, parDireccionIPSalida))

                    ' *** PUNTO 4 DE CONTROL DE CANCELACIÓN ******************
                    paramTokenCancelacion.ThrowIfCancellationRequested()

                    ' *** A PARTIR DE AQUI EL CÓDIGO QUE SUBSISTE AHORA PUEDE SER SILENCIOSO CUANDO HAY CANCELACIÓN, SE PUEDEN LANZAR EXCEPCIONES SIN SER RECOGIDAS.

                    'Verificar que la dirección IP Pública recogida contiene un valor con sentido, es decir, la dirección IP obtenida es correcta y completa.
                    Dim parIpPublica As Net.IPAddress = Nothing
                    ' TryParse accepts IPv4 and IPv6 text and also short numeric forms, so a body
                    ' such as "12" passes. A body that is not an address at all takes the Else
                    ' branch.
                    If Net.IPAddress.TryParse(parDireccionIPSalida, parIpPublica) Then
                        If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[FinCorrecto........] Interrogando al servicio web {0} - IpPublica: {1}", paramServicioWeb, parDireccionIPSalida))
                        ' *** PUNTO 5 DE CONTROL DE CANCELACIÓN ******************
                        paramTokenCancelacion.ThrowIfCancellationRequested()

                        ' Stores the trimmed text, not the parsed address, so the value keeps
                        ' whatever form the service sent.
                        Me.IpPublica = parDireccionIPSalida
                        Me.EstadoHilo = ResultadoTask.FinCorrecto
                    Else
                        ' This message is reported before the state is set, and the same message
                        ' is reported again after it, so listeners see it twice unless a
                        ' cancellation comes in between.
                        If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[FinIpPublicaErronea] Interrogando al servicio web {0} - ", paramServicioWeb))
                        ' *** PUNTO 6 DE CONTROL DE CANCELACIÓN ******************
                        paramTokenCancelacion.ThrowIfCancellationRequested()

                        Me.EstadoHilo = ResultadoTask.FinIpPublicaErronea

                        If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[FinIpPublicaErronea] Interrogando al servicio web {0} - ", paramServicioWeb))

                    End If

                End Using

            Catch ex As OperationCanceledException
                ' *** PUNTO DE RECOGIDA DEL FINAL DE CANCELACIÓN ******************
                Me.EstadoHilo = ResultadoTask.Cancelado
                ' Reached both for cancellation through the token and for HttpClient timeouts.
                If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[Cancelado..........] Interrogando al servicio web {0} - ", paramServicioWeb))
            Catch ex As FormatException
                ' Gives any FormatException raised in the steps above the same end state as an
                ' unparsable address.
                Me.EstadoHilo = ResultadoTask.FinIpPublicaErronea
                If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[FinIpPublicaErronea] Interrogando al servicio web {0} - ", paramServicioWeb))
            Catch ex As Exception
                ' Catches everything else, including a missing client, a bad service address and a
                ' non-success HTTP status. Only the fixed tag is reported, not the exception
                ' message.
                Me.EstadoHilo = ResultadoTask.FinError
                If paramProgress IsNot Nothing Then paramProgress.Report(String.Format("[FinError...........] Interrogando al servicio web {0} - ", paramServicioWeb))
            End Try

            Return parDireccionIPSalida
        End Function

#End Region

#Region "IDISPOSABLE"
        Private campoDisposedValue As Boolean ' Para detectar llamadas redundantes

        ''' <summary>Determina si el objeto ha sido liberado mediante Dispose</summary>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Me.campoDisposedValue
            End Get
        End Property

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal paramQuienMeLLama As Boolean)
            If Not Me.campoDisposedValue Then
                If paramQuienMeLLama Then
                    'El código de usuario libera los recursos gestionados
                    Me.campoDisposedValue = True

                    '* Anular aquí los objetos gestionados (referencias a otros objetos)
                    '*** Hacerlo normalmente al revés que la creación
                    If Me.SourceCancellationToken IsNot Nothing Then Me.SourceCancellationToken = Nothing
                    ' Disposes the client the caller handed in, so a client shared with other code
                    ' can no longer be used after this.
                    If Me.ClienteHttp IsNot Nothing Then Me.ClienteHttp.Dispose()

                    If Me.ServicioWeb IsNot Nothing Then Me._ServicioWeb = Nothing
                    If Me.Progress IsNot Nothing Then Me._Progress = Nothing
                    ' Resets the state to EnEspera, so the outcome of the last run can no longer
                    ' be read after Dispose.
                    Me.EstadoHilo = ResultadoTask.EnEspera
                    Me.IpPublica = Nothing
                    Me.ServicioWebInterrogado = Nothing

                    Me.TokenCancellation = Nothing
                End If
                'Código para liberar recursos no gestionados
                '* Ojo, debe ser MUY seguro y estable (y verificado).
            End If
        End Sub
        'Implementación estándar VB para IDisposable
        ''' <summary>Se usa para liberar recursos del objeto. No usar si se ha sobreescrito Finalize.</summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
