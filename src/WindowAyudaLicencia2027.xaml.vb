Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input

''' <summary>
''' Shows the license and terms text in a borderless, fixed-size reader window that closes through
''' the Close command and opens a web page from its hyperlinks. On Initialized, the reader switches
''' to continuous scroll through ZViewingMode, and both properties pass straight through to the
''' named FlowDocumentReader. Both hyperlinks share one Click handler, which hands the clicked
''' element to ExecuteHyperLink to start the default shell handler. Any failure there ends in a
''' message box rather than an exception.
''' </summary>
Public Class WindowAyudaLicencia2027

    Private Sub InicializacionCamposFormulario()

        Me.ZViewingMode = FlowDocumentReaderViewingMode.Scroll

    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        InicializacionCamposFormulario()

    End Sub
    Public Property ZViewingMode As FlowDocumentReaderViewingMode
        Get
            Return ControlVisorTexto.ViewingMode
        End Get
        Set(value As FlowDocumentReaderViewingMode)
            ControlVisorTexto.ViewingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Both directions round to a whole percent with MidpointRounding.AwayFromZero, so setting
    ''' 100.5 stores 101 where banker's rounding would give 100, and a reader zoom of 99.4 reads
    ''' back as 99.
    ''' </summary>
    Public Property Zzoom As Double
        Get
            Return Math.Round(ControlVisorTexto.Zoom, 0, MidpointRounding.AwayFromZero)
        End Get
        Set(value As Double)
            ControlVisorTexto.Zoom = Math.Round(value, 0, MidpointRounding.AwayFromZero)
        End Set
    End Property

    Private Sub CloseCommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        AccionCerrarVentana()

    End Sub

    Private Sub CloseCommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' Always true, so the exit button bound to ApplicationCommands.Close stays enabled.
        e.CanExecute = True

    End Sub

    Private Sub AccionCerrarVentana()

        Me.Close()

    End Sub

    Private Sub HiperlinkVerLicencia_Click(sender As Object, e As RoutedEventArgs)

        Call ExecuteHyperLink(sender)

    End Sub

    Private Sub ExecuteHyperLink(sender As Object)

        Dim xUrl As String = "http://www.autor-programa.example"

        Try

            Dim xHyperlink As Hyperlink = CType(sender, Hyperlink)
            ' Neither hyperlink in this window's markup sets NavigateUri, so the default address
            ' above is what opens; a sender that is not a Hyperlink fails the cast and lands in
            ' the Catch.
            If xHyperlink IsNot Nothing AndAlso xHyperlink.NavigateUri IsNot Nothing Then

                xUrl = New Uri(xHyperlink.NavigateUri.AbsoluteUri).AbsoluteUri
            End If

            Dim xProcessStart As New ProcessStartInfo(xUrl) With {
                    .UseShellExecute = True
                }
            Process.Start(xProcessStart)

        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la página web." & Environment.NewLine & ex.Message)
        End Try
    End Sub

End Class
