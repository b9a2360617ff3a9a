Imports System.Diagnostics
Imports H_DireccionIP.Util
Imports H_DireccionIP.Util.Menus

''' <summary>
''' Window code-behind: the command bindings declared in the XAML route each menu command to a
''' handler here, and the handlers pass work on to ControlPrincipal or open modal help windows.
''' </summary>
Class MainWindowMenusSimple

    ''' <summary> Inicializaciones compartidas en los diferentes
    ''' formularios </summary>
    Private Sub InicializacionCamposFormulario()

        ' Execute runs before GetTextoCopyright is read, and the Using block disposes the object
        ' as soon as the text has been copied into the status bar.
        Using textoCopyrightCQS As New StatusBarTextoCopyrightCQS()
            textoCopyrightCQS.Execute()
            Me.StatusBarItemCopyright.Text = textoCopyrightCQS.GetTextoCopyright
        End Using

    End Sub

    Private Sub MainWindow_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        InicializacionCamposFormulario()
    End Sub

    Private Sub MenuFicheroNewCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.AccionMenuFicheroNuevo()
    End Sub

    Private Sub MenuFicheroPrintCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.AccionMenuImprimir()
    End Sub

    ''' <summary>
    ''' The CanExecute of ApplicationCommands.Print: it decides whether Imprimir is enabled.
    ''' </summary>
    Private Sub MenuFicheroPrintCmd_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)

        ' No se puede Imprimir Documento si el
        ' texto de partida está vacio
        If String.IsNullOrWhiteSpace(Me.ControlPrincipal.InformeIpPublica) Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If

    End Sub

    Private Sub MenuFicheroClose_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.AccionCloseVentana()
    End Sub

    Private Sub MenuEdicionCutCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.ControlPrincipal.TextBoxDireccionIp.Cut()
        e.Handled = True
    End Sub

    Private Sub MenuEdicionCopyCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.ControlPrincipal.TextBoxDireccionIp.Copy()
        e.Handled = True
    End Sub

    Private Sub MenuEdicionCopyAllCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Clipboard.SetText(Me.ControlPrincipal.TextBoxDireccionIp.Text)
        e.Handled = True
    End Sub

    Private Sub MenuEdicionPasteCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.ControlPrincipal.TextBoxDireccionIp.Paste()
        e.Handled = True
    End Sub

    Private Sub MenuEdicionDeleteCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.ControlPrincipal.TextBoxDireccionIp.SelectedText = String.Empty
        e.Handled = True
    End Sub

    Private Sub MenuEdicionSelectAllCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Me.ControlPrincipal.TextBoxDireccionIp.SelectAll()
        e.Handled = True
    End Sub

    ''' <summary> Utilizado para Cortar el Menú Edición / Cortar,
    ''' y el Botón sólo si hay texto seleccionado en el
    ''' Textbox </summary>
    Private Sub OpcionMenuTieneQueHaberTextoSeleccionadoCmd_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.ControlPrincipal.TextBoxDireccionIp.SelectionLength > 0
        e.Handled = True
    End Sub

    ''' <summary> Utilizado para
    ''' Menú Edición / Copiar Todo,
    ''' Menú Edición / Seleccionar Todo,
    ''' y en los Botones cuando en el Textbox hay algún texto (ya que esto textbox se puede copiar completamente)
    ''' </summary>
    Private Sub OpcionMenuDebeHaberAlgunTextoEnElTextBox_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = Me.ControlPrincipal.TextBoxDireccionIp.Text.Length > 0
        e.Handled = True
    End Sub

    Private Sub OpcionMenuSiempreSeEjecutaCmd_CanExecute(sender As Object, e As Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
        e.Handled = True
    End Sub

    Private Sub MenuVentanaSiempreVisibleCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' Topmost follows the checkable menu item's IsChecked, so the window stays above other
        ' windows while the item is ticked.
        Me.Topmost = MenuVentanaSiempreVisible.IsChecked
        e.Handled = True
    End Sub

    Private Sub MenuItemAbrirUrl_Click(sender As Object, e As RoutedEventArgs)
        ' Abrir el navegador poniendo la url en el tag del menuitem sin pasarle argumentos

        ' https://docs.microsoft.com/es-es/dotnet/visual-basic/developing-apps/programming/computer-resources/how-to-open-a-website-that-is-related-to-an-application
        Dim selMenuItem As MenuItem = CType(sender, MenuItem)
        ' The target comes from the Tag set on the MenuItem in the XAML; a MenuItem without a Tag
        ' would make ToString throw here.
        Dim tagMenuItem As String = selMenuItem.Tag.ToString()

        ' With UseShellExecute the URL is handed to the shell, which opens it in the default
        ' browser instead of treating it as an executable path.
        Process.Start(New ProcessStartInfo() With {
            .FileName = tagMenuItem,
            .UseShellExecute = True
        })

        e.Handled = True
    End Sub

    Private Sub MenuAyudaContenidosCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        ' ShowDialog is modal, so the main window stays blocked until the help window is closed;
        ' the other Ayuda handlers behave the same way.
        Dim frmAyudaContenidos As New WindowAyudaContenidos2027()
        frmAyudaContenidos.ShowDialog()
    End Sub

    Private Sub MenuAyudaLicenciaCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim frmAyudaLicencia As New WindowAyudaLicencia2027()
        frmAyudaLicencia.ShowDialog()
    End Sub

    Private Sub MenuAyudaSoporteTecnicoCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim frmAyudaSoporte As New WindowAyudaSoporteTecnico2027()
        frmAyudaSoporte.ShowDialog()
    End Sub

    Private Sub MenuAyudaAcercaDeCmd_Executed(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim frmAyudaAcercaDe As New WindowAyudaAcercaDe()
        frmAyudaAcercaDe.ShowDialog()
    End Sub

    ''' <summary>
    ''' The user control's close button ends up on the same close path as Archivo / Salir.
    ''' </summary>
    Private Sub ControlPrincipal_ZBotonCerrarPulsado(sender As Object, e As RoutedEventArgs) Handles ControlPrincipal.ZBotonCerrarPulsado
        Me.AccionCloseVentana()
    End Sub
    
    Private Sub AccionCloseVentana()
        Me.Close()
    End Sub

    Private Sub AccionMenuFicheroNuevo()
        ' Archivo / Nuevo only asks the embedded control to reset its own state.
        Me.ControlPrincipal.Reset()
    End Sub

    Private Sub AccionMenuImprimir()
        ' Imprimir hands the report to the control, which builds the window that displays the
        ' text.
        Me.ControlPrincipal.GenerarVentanaMostrarTexto()
    End Sub
    
End Class
