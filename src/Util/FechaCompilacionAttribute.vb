Namespace Util
    ''' <summary>
    ''' Fecha y hora de compilación del ensamblado; el .vbproj la aplica al compilar.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class FechaCompilacionAttribute
        Inherits Attribute

        Public ReadOnly Property FechaDeCompilacion As Date

        Public Sub New(paramFechaDeCompilacion As String)
            _FechaDeCompilacion = Date.Parse(paramFechaDeCompilacion, Globalization.CultureInfo.InvariantCulture)
        End Sub
    End Class
End Namespace
