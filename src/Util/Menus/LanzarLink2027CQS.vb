Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls

Namespace Util.Menus
    ''' <summary>
    ''' Wraps one input string naming a web address or document and opens it with the program the
    ''' shell associates with it. CanExecute gates Execute on the input being non-blank, and Execute
    ''' records the outcome in ResultadoValidacion and ValorSalidaString. Instances come from
    ''' CreateNew, Create or the JSON constructor, and all of them run the protected parameterless
    ''' constructor first.
    ''' </summary>
    Public Class LanzarLink2027CQS
        Implements IDisposable

        ''' <summary>
        ''' Para poder poner comillas dobles en las cadenas que se pasan en los argumentos de la llamada a los ejecutables,
        ''' sin tener que crear una string con secuencias de escape (\)
        ''' </summary>
        ''' <returns>Devuelve el caracter de comillas dobles</returns>
        Public Shared Function COMILLAS_DOBLES() As Char
            'CHR(34) son las comillas dobles
            'CHRW(34) son las comillas dobles pero en UNICODE
            'CHAR.CONVERTFROMUTF32(34) son las comillas dobles pero en UNICODE
            Return Char.ConvertFromUtf32(34)
        End Function

#Region "CONSTRUCTOR"

#Region "CAMPOS PRIVADOS"
        ''' <summary>
        ''' Backing field shared by ValorEntradaString and URL; it is the only input that CanExecute
        ''' and Execute read.
        ''' </summary>
        Private campoValorEntradaString As String
        ''' <summary>
        ''' Empty until Execute runs; then it holds the launched input or an exception message.
        ''' </summary>
        Private campoValorSalidaString As String

#End Region

#Region "PROPIEDADES QUE DAN ACCESO A LOS CAMPOS"
        Public Property ValorEntradaString As String
            Get
                Return campoValorEntradaString
            End Get
            Private Set
                campoValorEntradaString = Value
            End Set
        End Property

        ''' <summary>
        ''' Second name for the same input: it reads and writes campoValorEntradaString, so a change
        ''' through either property shows in both.
        ''' </summary>
        Public Property URL As String
            Get
                Return campoValorEntradaString
            End Get
            Private Set
                campoValorEntradaString = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Has no setter; only Execute and Dispose change the value behind it.
        ''' </summary>
        Public ReadOnly Property ValorSalidaString As String
            Get
                Return campoValorSalidaString
            End Get
        End Property

        ''' <summary>
        ''' Puts every instance in a known starting state, with a not-yet-validated result and empty
        ''' strings, so the properties return String.Empty rather than Nothing before any input is
        ''' stored.
        ''' </summary>
        Protected Sub New()

            MyBase.New()

            Dim textoValidacion As String
            If Not (Reflection.MethodBase.GetCurrentMethod() Is Nothing) Then
                ' Adds the declaring type's name so the pending-validation text identifies this
                ' class when it is displayed.
                textoValidacion = $"Identificación [{Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name}]. Proceso [Validate] no ejecutado"
            Else
                textoValidacion = "Proceso [Validate] no ejecutado"
            End If
            ' ResultadoValidacion starts out invalid, which lets a caller tell an instance that
            ' never executed from one that did.
            SetResultadoValidacion = New ValidationResult(False, textoValidacion)

            campoValorEntradaString = String.Empty
            campoValorSalidaString = String.Empty

            Try
                'Activator.CreateInstance(TYPE) -> OBJECT
                Dim procesador = Activator.CreateInstance(Reflection.Assembly.LoadFrom("Wpf_Dll_Infraestructura2026.dll").GetType("MiLibreria.Utilidades.Procesador"))
            Catch ex As Exception

            End Try

        End Sub
        'FINAL CONSTRUCTOR SIN PARMETROS

        Public Shared Function CreateNew() As LanzarLink2027CQS
            ' Both input setters are private, so the input of this instance stays empty and its
            ' CanExecute returns False.
            Return New LanzarLink2027CQS
        End Function

        'FINAL CREACIÓN DE UN MODELO DE VISTA PASÁNDOLE LOS PARAMETROS
        Public Shared Function Create(paramValorEntrada As String) As LanzarLink2027CQS
            ' The object initializer runs after the constructor, so the given input replaces the
            ' String.Empty the constructor stored.
            Return New LanzarLink2027CQS With {
            .campoValorEntradaString = paramValorEntrada
        }
        End Function

        'CONSTRUCTOR PARAMETRIZADO PARA COMPATIBILIDAD CON JSON y  para futuras deserializaciones de mis Objetos DTO
        'Compruebo que la clase pueda deserializarse, que exista el constructor PARAMETRIZADO y que esté anotado como [JsonConstructorAttribute]
        <JsonConstructor>
        Public Sub New(ValorEntradaString As String)
            ' Runs the protected constructor first so the initial result and empty fields exist
            ' before the input is stored; in the other order the constructor would reset the input
            ' to String.Empty.
            MyClass.New
            Me.ValorEntradaString = ValorEntradaString
        End Sub
#End Region


#Region "PROPIEDADES PÚBLICAS DEL MODELO"
        ''' <summary>
        ''' Excluded from JSON serialization, like the write-only setter below.
        ''' </summary>
        <JsonIgnore>
        Public Property ResultadoValidacion() As ValidationResult

        <JsonIgnore>
        Public WriteOnly Property SetResultadoValidacion() As ValidationResult
            Set(ByVal value As ValidationResult)
                ' Copies IsValid and ErrorContent into a new instance instead of keeping the
                ' caller's object; passing Nothing throws NullReferenceException here.
                ResultadoValidacion = New ValidationResult(value.IsValid, value.ErrorContent)
            End Set
        End Property

#End Region


#Region "PROCEDIMIENTOS"
        Public Event CanExecuteChanged As EventHandler

        ''' <summary>
        ''' Holds the last answer CanExecute gave and starts as True. A first call with blank input
        ''' therefore flips it to False and raises CanExecuteChanged, while a first call with text
        ''' raises nothing.
        ''' </summary>
        Private campoCanExecuteAnterior As Boolean = True
        Public Function CanExecute() As Boolean

            Dim auxResultado As Boolean = False
            ' Nothing, "" and "   " all count as no input.
            If Not String.IsNullOrWhiteSpace(campoValorEntradaString) Then
                auxResultado = True
            End If

            ' The event fires only when the answer changes, so repeated calls that give the same
            ' answer stay silent.
            If Not Object.Equals(campoCanExecuteAnterior, auxResultado) Then
                campoCanExecuteAnterior = auxResultado

                RaiseEvent CanExecuteChanged(Me, New EventArgs())
            End If

            Return auxResultado
        End Function

        Public Sub Execute()
            ' With blank input nothing happens: the result and the output keep their previous
            ' values.
            If CanExecute() Then

                Try
                    HacerTrabajoLanzarUrl(campoValorEntradaString)
                    ' On success the launched input becomes both the ErrorContent of a valid
                    ' result and the output string.
                    SetResultadoValidacion = New ValidationResult(True, campoValorEntradaString)
                    campoValorSalidaString = campoValorEntradaString

                Catch ex As Exception
                    ' An exception that reaches here is stored as an invalid result, and its
                    ' message becomes the output.
                    SetResultadoValidacion = New ValidationResult(False, ex.Message)
                    campoValorSalidaString = ex.Message
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Starts a process for paramUrl. On any failure, including blank input, it shows the
        ''' details in a modal error box and then rethrows the exception.
        ''' </summary>
        Private Shared Sub HacerTrabajoLanzarUrl(paramUrl As String)
            Try

                If String.IsNullOrWhiteSpace(paramUrl) Then
                    ' Thrown only to be caught below, where the blank test runs again to choose
                    ' the matching error line.
                    Throw New ArgumentNullException(NameOf(paramUrl), "El valor de la URL que se quiere mostrar tiene un valor NULL, Empty o WhiteSpace")
                End If

                ' UseShellExecute True hands the string to the Windows shell, which picks the
                ' registered program: the default browser for a web address, or the associated
                ' viewer for a document path.
                Dim infoProceso As New ProcessStartInfo(paramUrl) With {
                    .UseShellExecute = True}

                Using proceso = System.Diagnostics.Process.Start(infoProceso)
                End Using

            Catch ex As Exception
                Dim mensajeFinal As String = String.Empty
                ' Builds the multi-line message in memory, formatted with the current culture,
                ' before it is shown.
                Using writer As New System.IO.StringWriter(System.Globalization.CultureInfo.CurrentCulture)

                    Dim miIdAssembly As String = "No disponible"
                    Dim miIdClass As String = "No disponible"

                    ' Keeps "No disponible" when reflection can't report the current method.
                    If Not (System.Reflection.MethodBase.GetCurrentMethod() Is Nothing) Then
                        miIdAssembly = System.Reflection.MethodBase.GetCurrentMethod().Module.Name
                        miIdClass = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name
                    End If

                    writer.WriteLine("ERROR, ERROR")
                    writer.WriteLine("Ensamblado [{0}]", miIdAssembly)
                    writer.WriteLine("Clase..... [{0}]", miIdClass)
                    writer.WriteLine("Proceso que muestra una URL con el programa adecuado ")
                    writer.WriteLine("Ejemplo, un PDF con el localVisorFDSV de PDF ")
                    writer.WriteLine("Ejemplo, una pagina Web con el navegador por defecto")
                    ' Repeats the test from the top of the Try, so blank input gets its own
                    ' wording while other failures name the address.
                    If String.IsNullOrWhiteSpace(paramUrl) Then
                        writer.WriteLine("Error..... El valor de la URL es NULL, Empty o WhiteSpace")
                    Else
                        writer.WriteLine("Error..... [No se pudo abrir la página web] [{0}]", paramUrl)
                    End If
                    writer.WriteLine(ex.Message)

                    writer.Flush()

                    mensajeFinal = writer.ToString()
                End Using

                ' Blocks the calling thread until the user dismisses the box.
                MessageBox.Show(mensajeFinal, "ERROR", MessageBoxButton.OK, MessageBoxImage.[Error])
                ' Rethrown after the box, so Execute records the failure.
                Throw
            End Try

        End Sub

#Region "HERENCIA DE LA INTERFAZ IDISPOSABLE"
        ' To detect redundant calls
        Private campoDisposedValue As Boolean

        ''' <summary>
        ''' Becomes True once Dispose has run; excluded from JSON.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return campoDisposedValue
            End Get
        End Property

        ' This code added to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(paramQuienMeLLama As Boolean)

            ' The flag is set before cleanup, so a second call to Dispose skips everything.
            If Not Me.campoDisposedValue Then
                If paramQuienMeLLama Then

                    'Al poner a true esta condición no entra si llamo mas de una vez al método Dispose
                    campoDisposedValue = True

                    'Si es distito de NULL
                    If Not Me.ResultadoValidacion Is Nothing Then
                        Me.ResultadoValidacion = Nothing
                    End If

                    ' After disposal the input is Nothing, so CanExecute returns False and Execute
                    ' does nothing; URL and ValorSalidaString then return Nothing.
                    Me.campoValorEntradaString = Nothing
                    Me.campoValorSalidaString = Nothing
                End If
            End If
        End Sub

        ' Visual Basic code added to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#End Region

    End Class

End Namespace
