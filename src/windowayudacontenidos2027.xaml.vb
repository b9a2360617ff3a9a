''' <summary>
''' Shows fixed help text in a FlowDocumentReader and exposes the reader's viewing mode and zoom as
''' properties. On Initialized the viewing mode is set to scroll, and the Close command binding
''' closes the window.
''' </summary>
Public Class WindowAyudaContenidos2027

    Private Sub InicializacionCamposFormulario()
        ' Sets scroll mode through the property, matching the ViewingMode already given in the
        ' XAML.
        Me.ZViewingMode = FlowDocumentReaderViewingMode.Scroll

    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        InicializacionCamposFormulario()
    End Sub
    Public Property ZViewingMode() As FlowDocumentReaderViewingMode
        Get
            Return ControlVisorTexto.ViewingMode
        End Get
        Set(value As FlowDocumentReaderViewingMode)
            ControlVisorTexto.ViewingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Zoom is rounded to a whole number on both read and write, with halves rounded away from
    ''' zero, so 112.5 becomes 113 and 112.4 becomes 112.
    ''' </summary>
    Public Property Zzoom() As Double
        Get
            Return Math.Round(ControlVisorTexto.Zoom, 0, MidpointRounding.AwayFromZero)
        End Get
        Set(value As Double)
            ControlVisorTexto.Zoom = Math.Round(value, 0, MidpointRounding.AwayFromZero)
        End Set
    End Property

    Private Sub CloseCommandBinding_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        AccionCerrarVentana()
    End Sub

    Private Sub CloseCommandBinding_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        ' Always true, so the Close command is never disabled.
        e.CanExecute = True
    End Sub

    Private Sub AccionCerrarVentana()
        Me.Close()
    End Sub

End Class
