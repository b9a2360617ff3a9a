Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input

''' <summary>
''' Shows the technical-support page in a frameless window that the user drags by pressing anywhere
''' and closes with the exit button's Close command or a right-click. On Initialized, only the
''' support label of the three stacked messages is left visible. The hyperlink's Click goes through
''' ExecuteHyperLink. It opens the link's NavigateUri with the shell, or the default vendor address
''' when none is set, and reports any failure in a message box.
''' </summary>
Public Class WindowAyudaSoporteTecnico2027

    Private Sub InicializacionCamposFormulario()

        ' Collapsed rather than Hidden, so the error and no-support labels take no space in the
        ' paragraph.
        MensajeDeError.Visibility = Visibility.Collapsed
        NoHaySoporteTecnico.Visibility = Visibility.Collapsed
        SiExisteSoporteTecnico.Visibility = Visibility.Visible

    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        InicializacionCamposFormulario()

    End Sub

    Private Sub CloseCommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        AccionCerrarVentana()

    End Sub

    Private Sub CloseCommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        e.CanExecute = True

    End Sub

    Private Sub AccionCerrarVentana()

        Me.Close()

    End Sub

    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' With WindowStyle None there is no title bar, so DragMove is what lets the user move the
        ' window. DragMove needs the left button down; the right button closes the window.
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    Private Sub Window_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Call AccionCerrarVentana()

    End Sub

    Private Sub HiperlinkVerLicencia_Click(sender As Object, e As RoutedEventArgs)

        Call ExecuteHyperLink(sender)

    End Sub
    Private Sub ExecuteHyperLink(sender As Object)

        Dim xUrl As String = "https://www.microsoft.com"

        Try

            Dim xHyperlink As Hyperlink = CType(sender, Hyperlink)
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
