Imports System.IO
Imports System.Reflection
Namespace Util.Menus
''' <summary>
''' Get Version de la Applicacion 
''' </summary>
<Serializable()>
Public Class GetVersionInfo2027
    Implements IDisposable

    Public ReadOnly Property TituloVentana As String
    Public ReadOnly Property NombreEnsamblado As String
    Public ReadOnly Property VersionDosCifras As String
    Public ReadOnly Property VersionCuatroCifras As String
    Public ReadOnly Property FechaCompilacion As String

    ''' <summary>
    ''' Runs CalculosNew with an empty title, so the window title falls back to the entry assembly's
    ''' file name; CreateNew uses this path.
    ''' </summary>
    Protected Sub New()
        _FechaCompilacion = String.Empty
        _NombreEnsamblado = String.Empty
        _TituloVentana = String.Empty
        _VersionDosCifras = String.Empty
        _VersionCuatroCifras = String.Empty
        CalculosNew(String.Empty)
    End Sub

    Public Shared Function CreateNew() As GetVersionInfo2027
        Return New GetVersionInfo2027()
    End Function
    Public Shared Function Create(paramTituloVentana As String) As GetVersionInfo2027
        Return New GetVersionInfo2027(paramTituloVentana)
    End Function
    ''' <summary>
    ''' Chains to the protected constructor, which already computes every value with an empty title,
    ''' and then runs CalculosNew again; only the title differs between the two passes.
    ''' </summary>
    Public Sub New(paramTituloVentana As String)
        MyClass.New()
        CalculosNew(paramTituloVentana)
    End Sub

    Private Sub CalculosNew(tituloVentana As String)

        ' The name and file location come from the entry assembly, but the version on the next
        ' line comes from the assembly that contains this class; the two match only when this
        ' class is compiled into the executable.
        Dim ensamblado As Assembly = Assembly.GetEntryAssembly()
        Dim infoFichero As New FileInfo(ensamblado.Location)
        _NombreEnsamblado = Path.GetFileNameWithoutExtension(infoFichero.Name)
        Dim miVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
        If String.IsNullOrWhiteSpace(tituloVentana) Then
            _TituloVentana = NombreEnsamblado
        Else
            _TituloVentana = tituloVentana
        End If

        ' Falls back to the current local time when the executable file is not found; otherwise it
        ' uses the file's UTC creation time. Either value is formatted as "Instalada: yyyy/MM/dd T
        ' HH:mm " with a trailing space.
        Dim _fechaCompilacionRef As DateTime = DateTime.Now
        If File.Exists(infoFichero.FullName) Then
            _fechaCompilacionRef = File.GetCreationTimeUtc(infoFichero.FullName)
        End If
        _FechaCompilacion = $"Instalada: {_fechaCompilacionRef.Year:0000}/{_fechaCompilacionRef.Month:00}/{_fechaCompilacionRef.Day:00} T {_fechaCompilacionRef.Hour:00}:{_fechaCompilacionRef.Minute:00} "

        ' A FechaCompilacionAttribute on the entry assembly overrides the file time and switches
        ' the prefix to "Compilada:". `And` evaluates both tests, which is harmless because TypeOf
        ' on Nothing yields False.
        If Attribute.IsDefined(ensamblado, GetType(FechaCompilacionAttribute)) Then
            Dim myAttribute As Attribute = Attribute.GetCustomAttribute(ensamblado, GetType(FechaCompilacionAttribute))
            If myAttribute IsNot Nothing And TypeOf myAttribute Is FechaCompilacionAttribute Then
                _fechaCompilacionRef = CType(myAttribute, FechaCompilacionAttribute).FechaDeCompilacion
                _FechaCompilacion = $"Compilada: {_fechaCompilacionRef.Year:0000}/{_fechaCompilacionRef.Month:00}/{_fechaCompilacionRef.Day:00} T {_fechaCompilacionRef.Hour:00}:{_fechaCompilacionRef.Minute:00} "
            End If
        End If
        _VersionDosCifras = $"Versión: {miVersion.Major}.{miVersion.Minor}"
        _VersionCuatroCifras = $"Versión: {miVersion.Major}.{miVersion.Minor}.{miVersion.Build}.{miVersion.MinorRevision}"

    End Sub

    ''' <summary>
    ''' Joins the title, the two-part version and the date text, for example "Title - Versión: 1.2 -
    ''' Compilada: ... ".
    ''' </summary>
    Public ReadOnly Property GetNombreVersionFechaCompilacion As String
        Get
            Return $"{TituloVentana} - {VersionDosCifras} - {FechaCompilacion}"
        End Get
    End Property

    Public ReadOnly Property GetVersionFechaCompilacion As String
        Get
            Return $"{VersionDosCifras} - {FechaCompilacion}"
        End Get
    End Property

#Region "IDisposable Support"
    Private _disposedValue As Boolean ' To detect redundant calls
    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposedValue
        End Get
    End Property


    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes a second Dispose a no-op and backs IsDisposed. The only cleanup is
        ' clearing the strings, so the disposing argument is not consulted.
        If Not _disposedValue Then
            _disposedValue = True
            ' OJOOO NO NECESARIO
            _FechaCompilacion = Nothing
            _NombreEnsamblado = Nothing
            _TituloVentana = Nothing
            _VersionDosCifras = Nothing
            _VersionCuatroCifras = Nothing

        End If
    End Sub

    ' NO MODIFICAR ESTE CODIGO. PONGA EL CODIGO DE LIMPIEZA EN DISPOSE(disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
