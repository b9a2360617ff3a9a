Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input


''' <summary>
''' Shows a photo in a transparent, frameless window sized to the image, and opens a fixed web
''' address in the default shell handler on double-click. Pressing anywhere drags the window, and a
''' right-click or the exit button's Close command closes it. Each of these handlers marks its
''' routed event handled. LanzarUrl validates the address and starts it with UseShellExecute. It
''' turns any failure, including its own blank-address check, into a multi-line error message box
''' instead of letting the exception escape.
''' </summary>
Public Class WindowMuestraFotoJalvavel2027

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        InicializacionCamposFormulario()

    End Sub

    Private Sub InicializacionCamposFormulario()

        Call AccionCargaImagen()

    End Sub
    Private Sub AccionCargaImagen()

    End Sub

    Private Sub AccionCerrarVentana()

        Me.Close()

    End Sub

    Private Sub CloseCommandBinding_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Call AccionCerrarVentana()

        ' Handled stops the Close routed command from bubbling further once the window is closing.
        e.Handled = True

    End Sub

    Private Sub Window_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)

        Call AccionCerrarVentana()

        e.Handled = True

    End Sub

    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs)

        If e.ChangedButton = MouseButton.Left Then DragMove()

        e.Handled = True

    End Sub

    Private Sub Window_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        Call LanzarUrl("http://www.autor-programa.example")

    End Sub

    Private Sub LanzarUrl(ByVal paramUrl As String)

        Try
            If String.IsNullOrWhiteSpace(paramUrl) Then
                ' Thrown only to reach the Catch below, which builds the message and shows it;
                ' nothing leaves this method.
                Throw New ArgumentNullException("paramUrl", "El valor de la URL que se quiere mostrar tiene un valor NULL, Empty o WhiteSpace")
            End If

            Dim xProcessStart As New ProcessStartInfo(paramUrl) With {
                    .UseShellExecute = True
        }
            Process.Start(xProcessStart)

        Catch ex As Exception

            Dim xMsg As String = String.Empty
            Using xWriter As New System.IO.StringWriter(Globalization.CultureInfo.CurrentCulture)

                Dim xNombreEnsamblado As String = "No disponible"
                Dim xNombreClase As String = "No disponible"
                ' Inside the Catch, GetCurrentMethod returns LanzarUrl itself, so the lines report
                ' this module's file name and WindowMuestraFotoJalvavel2027.
                If MethodBase.GetCurrentMethod() IsNot Nothing Then
                    xNombreEnsamblado = MethodBase.GetCurrentMethod().Module.Name
                    xNombreClase = MethodBase.GetCurrentMethod().DeclaringType.Name
                End If

                xWriter.WriteLine("ERROR, ERROR")
                xWriter.WriteLine("Ensamblado [{0}]", xNombreEnsamblado)
                xWriter.WriteLine("Clase..... [{0}]", xNombreClase)
                xWriter.WriteLine("Proceso que muestra una URL con el programa adecuado ")
                xWriter.WriteLine("Ejemplo, un PDF con el localVisorFDSV de PDF ")
                xWriter.WriteLine("Ejemplo, una pagina Web con el navegador por defecto")

                ' Checked again because the same Catch handles both the blank-address case and a
                ' failed Process.Start, for example an address no handler accepts.
                If String.IsNullOrWhiteSpace(paramUrl) Then
                    xWriter.WriteLine("Error..... El valor de la URL es NULL, Empty o WhiteSpace")
                Else
                    xWriter.WriteLine("Error..... [No se pudo abrir la página web] [{0}]", paramUrl)
                End If

                xWriter.WriteLine(ex.Message)

                xWriter.Flush()
                xMsg = xWriter.ToString()

            End Using
            MessageBox.Show(xMsg, "ERROR", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
    End Sub

End Class
