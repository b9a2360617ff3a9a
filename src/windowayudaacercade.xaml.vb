Imports System.Windows.Documents
Imports System.Windows.Input

Public Class WindowAyudaAcercaDe


    Private Sub InicializacionCamposFormulario()

        ' Takes the module's file name and drops its extension, so a module named Programa.exe is
        ' shown as Programa.
        textBoxName.Text = IO.Path.GetFileNameWithoutExtension(System.Reflection.MethodBase.GetCurrentMethod().Module.Name)
        ' The Using block disposes the version reader as soon as its text has been read.
        Using versionInfoApp As New Util.Menus.GetVersionInfo2027(System.Reflection.MethodBase.GetCurrentMethod().Module.FullyQualifiedName)
            textBoxVersion.Text = versionInfoApp.GetVersionFechaCompilacion
        End Using

        Dim textoCopyright As String = String.Empty
        Using textoCopyrightCQS As New Util.Menus.StatusBarTextoCopyrightCQS()
            ' Execute is called before GetTextoCopyright is read. The text is kept in a local so
            ' the reader can be disposed before the text box is filled.
            textoCopyrightCQS.Execute()
            textoCopyright = textoCopyrightCQS.GetTextoCopyright
        End Using
        textBoxCopyRight.Text = textoCopyright

        ' GetCustomAttribute returns Nothing when the executing assembly has no description
        ' attribute, and the Else branch covers that case.
        Dim assemblyDescripcion As System.Reflection.AssemblyDescriptionAttribute = DirectCast(Attribute.GetCustomAttribute(Reflection.Assembly.GetExecutingAssembly(), GetType(System.Reflection.AssemblyDescriptionAttribute)), System.Reflection.AssemblyDescriptionAttribute)
        If assemblyDescripcion IsNot Nothing Then
            textBoxDescripcion.Text = assemblyDescripcion.Description
        Else
            textBoxDescripcion.Text = "No disponible en [AssemblyInfo]"

        End If
        Using textoCopyrightCQS As New Util.Menus.StatusBarTextoCopyrightCQS()
            textoCopyrightCQS.Execute()
            StatusBarItemCopyright.Text = textoCopyrightCQS.GetTextoCopyright
        End Using
        ' This runs last, so all text fields are already filled even if the image load fails and
        ' is reported.
        AccionCargaImagen()

    End Sub


    ''' <summary>
    ''' Initialized fires once the XAML controls exist and before the window is first shown, so the
    ''' fields are already filled when it appears.
    ''' </summary>
    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        InicializacionCamposFormulario()
    End Sub
    Private Sub CloseCommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        AccionCerrarVentana()
    End Sub
    Private Sub CloseCommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Always true, so the Close command bound in the XAML is never disabled.
        e.CanExecute = True
    End Sub
    Private Sub AccionCerrarVentana()
        Me.Close()
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' The window uses WindowStyle None and has no title bar, so pressing the mouse on its
        ' surface is how it is moved. DragMove needs the left button down.
        If e.ChangedButton = MouseButton.Left Then Me.DragMove()
    End Sub

    ''' <summary>
    ''' A right-click anywhere on the window closes it.
    ''' </summary>
    Private Sub Window_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        AccionCerrarVentana()
    End Sub

    Private Sub AccionCargaImagen()
        Try
            Dim bi As New System.Windows.Media.Imaging.BitmapImage()
            ' BitmapImage.UriSource must be in a BeginInit/EndInit block.
            bi.BeginInit()
            ' The pack URI points to an image compiled into the application's resources, and it
            ' replaces the Source set in the XAML.
            bi.UriSource = New Uri("pack://application:,,,/05_Recursos/2021-07-20_02-reducida.jpg")
            'https://www.c-sharpcorner.com/UploadFile/ff3e2a/displaying-images-in-wpf-using-C-Sharp/
            bi.EndInit()
            ImageYoElProgramadorCarnet.Source = bi

        Catch ex As Exception
            ' Any load failure is shown in a message box instead of stopping the window from
            ' opening.
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub HiperlinkDescripcionAmpliada_Click(sender As Object, e As RoutedEventArgs)

        Dim frmAyudaContenidos As WindowAyudaContenidos2027 = New WindowAyudaContenidos2027
        ' Setting Owner to this window is what CenterOwner centres against. ShowDialog blocks
        ' until the help window closes.
        frmAyudaContenidos.Owner = Me
        frmAyudaContenidos.WindowStartupLocation = WindowStartupLocation.CenterOwner
        frmAyudaContenidos.ShowDialog()
        frmAyudaContenidos.Close()

    End Sub

    ''' <summary>
    ''' Both the suggestion link and the bug-report link in the XAML name this handler.
    ''' </summary>
    Private Sub HiperlinkHacerSugerencia_Click(sender As Object, e As RoutedEventArgs)
        Dim programa As String = (New Util.Menus.LeerAssemblyInfo2027).AssemblyTitle

        Dim versionActual As String = Util.Menus.GetVersionInfo2027.CreateNew.GetVersionFechaCompilacion
        Dim Direccion As String = "mailto:sugerencias@correo.example"
        ' EscapeDataString percent-encodes the subject and body so that spaces, brackets and line
        ' breaks survive inside the mailto query. For example, a space becomes %20 and a CR LF
        ' line break becomes %0D%0A.
        Dim Asunto As String = System.Uri.EscapeDataString($"[BUG/Mejora] - {programa}  {versionActual}")
        Dim Cuerpo As String = System.Uri.EscapeDataString("Escribe aquí cual es el problema o la sugerencia" & Environment.NewLine & Environment.NewLine)
        Dim linkCompletoSugerencia As String = $"{Direccion}?subject={Asunto}&body={Cuerpo}"

        Dim lanzadorLinks As New Util.Menus.LanzarLink2027CQS(linkCompletoSugerencia)
        lanzadorLinks.Execute()

    End Sub

    Private Sub ButtonImagenAutor_Click(sender As Object, e As RoutedEventArgs)
        ' Clicking the author photo opens a separate modal window centred on this one.
        Dim frmFotoAutor As WindowMuestraFotoJalvavel2027 = New WindowMuestraFotoJalvavel2027()
        frmFotoAutor.Owner = Me
        frmFotoAutor.WindowStartupLocation = WindowStartupLocation.CenterOwner
        frmFotoAutor.ShowDialog()
        frmFotoAutor.Close()

    End Sub

    Private Sub HiperlinkLicencia_Click(sender As Object, e As RoutedEventArgs)
        ' The licence and support windows open the same way: owned by this window, centred on it,
        ' and modal until they are closed.
        Dim frmAyudaLicencia As WindowAyudaLicencia2027 = New WindowAyudaLicencia2027()


        frmAyudaLicencia.Owner = Me
        frmAyudaLicencia.WindowStartupLocation = WindowStartupLocation.CenterOwner
        frmAyudaLicencia.ShowDialog()
        frmAyudaLicencia.Close()


    End Sub

    Private Sub HiperlinkSoporteTecnico_Click(sender As Object, e As RoutedEventArgs)
        Dim frmAyudaSoporte As WindowAyudaSoporteTecnico2027 = New WindowAyudaSoporteTecnico2027()

        frmAyudaSoporte.Owner = Me
        frmAyudaSoporte.WindowStartupLocation = WindowStartupLocation.CenterOwner
        frmAyudaSoporte.ShowDialog()
        frmAyudaSoporte.Close()

    End Sub
End Class
