Imports System.ComponentModel
Imports System.IO
Imports System.IO.Packaging
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports Microsoft.Win32

''' <summary>
''' Wraps one input text and shows it in its own modal window as a FlowDocument, with menu and
''' key commands to save, preview, copy, close and show an about box. An instance is single-use:
''' Execute copies the input to ValorSalidaString, shows the window, then disposes the instance,
''' which clears the input. ShowDialog also drops the window reference once the window closes.
''' The document, viewer and window are private fields shared by every command handler, so all
''' commands act on the same document the user sees.
''' </summary>
<Serializable()> _
Friend Class VisorTextoFlowDocumentCQS2027
    Implements IDisposable

    ''##################################################
    ''## Inicio Prototipo: CQS (Command and Query Separation)
    ''##################################################

    'Nombreclase..: VisorTextoFlowDocument
    'Descripción..: El texto de entrada es obligatorio. No puede estar vacío.
    'RangoVálido..: No permitido string vacío.

    ''####<BLOQUE INICIO - CONJUNTO DE CAMPOS VALUEOBJECT>#########
    ''En principio el conjunto de campos sigue el modelo P.E.P.I, encapsulado.
    ''Para poder tener una correcta serealización json hay que utilizar Property
    ''y no encapsulado. Para mantener un código limpio las definiciones  y funciones
    ''de validación se han colocado entre los dos bloques <BLOQUE CONJUNTO DE CAMPOS...>

    Private _ResultadoValidacion As System.Windows.Controls.ValidationResult

    ''' <summary>
    ''' Holds the outcome of the last check. It starts invalid (set by the constructor), is set
    ''' valid by a passing CanExecute, and is set invalid with the full error text by
    ''' AuxGenerarMensajeDeError. Dispose sets it to Nothing.
    ''' </summary>
    <JsonIgnoreAttribute()> _
    Public ReadOnly Property ResultadoValidacion() As System.Windows.Controls.ValidationResult
        Get
            Return _ResultadoValidacion
        End Get
    End Property

    ''' <summary>
    ''' Stores a new ValidationResult built from the given one's IsValid and ErrorContent, so
    ''' the caller's instance is not kept. A Nothing value fails on the member access.
    ''' </summary>
    <JsonIgnoreAttribute()> _
    Public WriteOnly Property SetResultadoValidacion As System.Windows.Controls.ValidationResult
        Set(ByVal value As System.Windows.Controls.ValidationResult)
            _ResultadoValidacion = New System.Windows.Controls.ValidationResult(value.IsValid, value.ErrorContent)
        End Set
    End Property

    'Definición Función SetResultadoValidacionDos() setter del Fullerton
    Public Sub SetResultadoValidacionDos(ByVal paramIsValid As Boolean, ByVal paramErrorContent As String)
        ' Does the same as SetResultadoValidacion but takes the two parts directly, so callers
        ' need not build a ValidationResult first.
        _ResultadoValidacion = New System.Windows.Controls.ValidationResult(paramIsValid, paramErrorContent)
    End Sub

    '#####<BLOQUE INICIO CAMPO JSON VO 001 "TEXTO DE ENTRADA">##########
    <JsonIgnoreAttribute()> _
    Private campoValorEntradaString As String

    ''' <summary>
    ''' System.Text.Json writes this property, but it cannot set it through the private setter.
    ''' Deserialization goes through the JsonConstructor at the end of the class, whose
    ''' parameter has the same name.
    ''' </summary>
    Public Property ValorEntradaString As String
        Get
            Return campoValorEntradaString
        End Get
        Private Set(ByVal value As String)
            campoValorEntradaString = value
        End Set
    End Property
    '#####<BLOQUE FIN CAMPO JSON VO 001 "TEXTO DE ENTRADA">#############

    '#####<BLOQUE INICIO CAMPO JSON VO 002 "TEXTO DE SALIDA">##########
    <JsonIgnoreAttribute()> _
    Private campoValorSalidaString As String

    ''' <summary>
    ''' Stays empty until Execute copies the input here just before showing the window. It is
    ''' serialized, but the JsonConstructor has no parameter for it, so a deserialized instance
    ''' starts with an empty value.
    ''' </summary>
    Public ReadOnly Property ValorSalidaString As String
        Get
            Return campoValorSalidaString
        End Get
    End Property

    ''FUNCIÓN AUXILIAR MÉTODO "'COMILLAS DOBLES'"
    '#####<BLOQUE INICIO -'COMILLAS_DOBLES()'- FUNCIÓN AUXILIAR STATIC>#########
    Public Shared Function COMILLAS_DOBLES() As Char
        ' Shared, so it can be called without an instance. It builds the character from its
        ' code on each call.
        Return ChrW(34)
    End Function
    '#####<BLOQUE FIN -'COMILLAS_DOBLES()'- FUNCIÓN AUXILIAR STATIC> #########

    '#####<BLOQUE FIN CAMPO JSON VO 002 "TEXTO DE SALIDA">############

    '####<BLOQUE FIN - CONJUNTO DE CAMPOS VALUEOBJECT>#########

    Private localDocFD As FlowDocument
    ''' <summary>
    ''' These initializers run before the constructor body, which assigns fresh instances again.
    ''' GenerarCargarVentana later replaces the viewer once more with the one that holds
    ''' localDocFD.
    ''' </summary>
    Private localVisorFDSV As New FlowDocumentScrollViewer
    ''' <summary>
    ''' The main window. CrearComandos attaches every command and key binding to it, and
    ''' ShowDialog sets it to Nothing after it closes. That is why GenerarCargarVentana, and so
    ''' AuxCrearMenu, must run while this still refers to a live window.
    ''' </summary>
    Private localVentanaWin As New Window

    '##################################################
    '## Inicio Prototipo: ICommand
    ''##################################################

    '##################################################
    '## Tipo CQS Command: ICommand
    ''##################################################

    Public Event CanExecuteChanged As EventHandler
    ''' <summary>
    ''' Starts as True, so the first CanExecute that finds no text counts as a change and raises
    ''' CanExecuteChanged.
    ''' </summary>
    Private campoCanExecuteAnterior As Boolean = True
    ''' <summary>
    ''' Kept as a field so that VentanaVistaPreviaClose, a separate handler, can reach the
    ''' preview window and close it.
    ''' </summary>
    Private localVentanaVistaPrevia As Window = Nothing

    'Funcíón 'CanExecute()'
    Public Function CanExecute() As Boolean
        ' Assumes failure. Only a text with at least one non-whitespace character reaches the
        ' assignment of True.
        Dim estadoComandoOK As Boolean = False

        ' Nothing, "" and text made only of spaces or line breaks all fail here. The helper
        ' call is made for its side effect of setting ResultadoValidacion to invalid with the
        ' full error text. Its return value is dropped.
        If String.IsNullOrWhiteSpace(ValorEntradaString) Then
            estadoComandoOK = False
            AuxGenerarMensajeDeError()
            ' Jumps past the valid branch so that the invalid result set by the helper is not
            ' overwritten. The change check below still runs for the failing case.
            GoTo finCanExecute
        End If

        estadoComandoOK = True
        Me.SetResultadoValidacion = New System.Windows.Controls.ValidationResult(True, $"El valor de entrada OK")
finCanExecute:
        ' Object.Equals on the boxed Booleans compares values. Example: previous True, input
        ' "" gives False, so the event is raised and False is stored. A second call with ""
        ' gives False again, so nothing is raised. A later call with "abc" gives True, so the
        ' event is raised again.
        If Not Object.Equals(campoCanExecuteAnterior, estadoComandoOK) Then
            campoCanExecuteAnterior = estadoComandoOK
            RaiseEvent CanExecuteChanged(Me, New EventArgs)
        End If

        Return estadoComandoOK
    End Function


    'Funcíón 'execute()'
    Public Sub Execute()
        ' CanExecute runs here and again inside ShowDialog. Each passing run resets
        ' ResultadoValidacion to valid and may raise CanExecuteChanged.
        If Me.CanExecute Then
            ' Writes the field directly because ValorSalidaString has no setter. This is the
            ' only place the output is set.
            campoValorSalidaString = campoValorEntradaString
            Me.ShowDialog()
            ' ShowDialog blocks until the window closes. Disposal then clears both texts, so a
            ' second Execute on the same instance fails CanExecute and shows the error box
            ' instead.
            Me.Dispose()

        Else
            ' Calls the helper a second time, this time to get the message text. The call also
            ' leaves ResultadoValidacion invalid.
            MessageBox.Show(AuxGenerarMensajeDeError(), "PROBLEMA", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    'Función AuxiliarGeneraMensajeDeError()
    '#####<BLOQUE INICIO. AUXILIAR FUNCIÓN 'GenerarMensajeError()'>########
    Private Function AuxGenerarMensajeDeError() As String
        ' Builds the multi-line error text, stores it as the invalid result and returns it.
        ' Both CanExecute and Execute depend on that side effect.
        Dim texto As String

        Using objetoStrWr As New System.IO.StringWriter
            objetoStrWr.WriteLine("PROBLEMA")
            ' GetCurrentMethod here returns this helper itself. The function line therefore
            ' always names AuxGenerarMensajeDeError, not the method that failed.
            If MethodBase.GetCurrentMethod IsNot Nothing Then
                objetoStrWr.WriteLine("Nombre del ensamblado [{0}]", MethodBase.GetCurrentMethod.Module.Name)
                objetoStrWr.WriteLine("Nombre de la clase ...[{0}]", MethodBase.GetCurrentMethod.DeclaringType.Name)
                objetoStrWr.WriteLine("Nombre de la función .[{0}]", MethodBase.GetCurrentMethod.Name)
            End If
            objetoStrWr.WriteLine("Problema, Falta el texto del valor de entrada")
            objetoStrWr.WriteLine("El proceso no puede ejecutarse")
            objetoStrWr.Flush()
            texto = objetoStrWr.ToString
        End Using

        ' Leaves the instance marked invalid. A later passing CanExecute is the only thing
        ' that sets it valid again.
        Me.SetResultadoValidacion = New System.Windows.Controls.ValidationResult(False, texto)
        Return texto
    End Function
    '#####<BLOQUE FIN. AUXILIAR FUNCIÓN 'GenerarMensajeError()'>########

    '##################################################
    '## Fin Prototipo: ICommand
    ''##################################################

    Public Sub ShowDialog()
        ' Shows nothing unless the input passes. On success it builds the window contents and
        ' blocks in a modal loop until a Close command or the title bar closes the window.
        If Me.CanExecute Then
            Me.GenerarCargarVentana(Me.ValorEntradaString)
            ' Returns only after the window has closed. Menu commands, keys and the button all
            ' run inside this modal loop.
            localVentanaWin.ShowDialog()
            localVentanaWin.Close()
            ' Drops the window reference, so this instance cannot build or show a window
            ' again.
            Me.localVentanaWin = Nothing
        Else
            ' Reached when the input fails. CanExecute has already recorded the invalid
            ' result, and this branch only informs the user.
            Dim text As String

            Using sw As New System.IO.StringWriter
                sw.WriteLine("Visor de texto (formateado) generado por código")
                sw.WriteLine("Problema, Falta el texto que se quiere mostrar]")
                sw.WriteLine("La Ventana no se muestra")
                sw.Flush()
                text = sw.ToString
            End Using

            MessageBox.Show(text, "PROBLEMA", MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub

    ''' <summary>
    ''' Must run before the window is shown. It sets the size (800 by 600, centred, resizable
    ''' with a grip), builds the menu (which also attaches the command bindings to this window),
    ''' adds the icon resources, creates the viewer over localDocFD and places everything in a
    ''' three-row grid.
    ''' </summary>
    Private Sub GenerarCargarVentana(ByVal paramTextoFormateado As String)
        localVentanaWin.Title = "Visor de texto"
        localVentanaWin.Width = 800
        localVentanaWin.Height = 600
        localVentanaWin.WindowStartupLocation = WindowStartupLocation.CenterScreen

        'Nos permite redimensionar el borde y maximizar las Ventana
        localVentanaWin.ResizeMode = ResizeMode.CanResizeWithGrip

        '#####<BLOQUE INICIO CONTENIDO DE LA VENTANA USANDO GRID DE 3 Filas>##############
        Dim gridLocal = New Grid

        ' Row 0 (menu) and row 2 (button) take only the height of their content. Row 1
        ' (viewer) takes all the height that remains, so resizing the window only grows or
        ' shrinks the document area.
        Dim autoHeight As New RowDefinition With {.Height = GridLength.Auto}
        ''Fila 0 con espacio para el Component Menu o DockPanel GUI
        gridLocal.RowDefinitions.Add(autoHeight)
        ''Fila 1 con espacio para el Visor del documento
        gridLocal.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        ''Fila 2 donde colocamos los botones
        gridLocal.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        ''Creamos el Component Menu en un elemento DockPanel
        Dim dockPanel = New DockPanel
        ''---------------------------

        ''##############################################
        ''###  Inicio <COMPONENT MENU> #################
        Dim menu = AuxCrearMenu()
        ''Colocar el Menu en la parte superior.
        DockPanel.SetDock(menu, Dock.Top)
        ''--------------------------

        ''Añadimos el Menu al DockPanel
        dockPanel.Children.Add(menu)

        ''###  End <COMPONENT MENU>     #################
        ''#############################################


        ''Añadimos los recursos de nuestras Imágenes (VectorGrafic) para el <ComponentMenu>
        localVentanaWin.Resources.Add("IconoSave", CrearIconoSave)
        ' The icons are also stored in the window's resources under fixed keys. Each call
        ' builds a new frozen DrawingImage, separate from the ones the menu items create for
        ' themselves.
        localVentanaWin.Resources.Add("IconoPrint", CrearIconoPrint)
        localVentanaWin.Resources.Add("IconoExit", CrearIconoExit)
        localVentanaWin.Resources.Add("IconoCopy", CrearIconoCopy)
        localVentanaWin.Resources.Add("IconoAyuda", CrearIconoAyuda)

        ''#############################################
        ''Creo e Inicializo el objeto FlowDocument y FlowDocumentScrollViewer
        ''''##############################################
        '''Asignado el documento al FlowDocumentScrollViewer
        ''''##############################################
        localVisorFDSV = GenerarFlowDocument(paramTextoFormateado)
        ''#############################################

        '''##############################################
        '''### Creando los botones para la parte baja del Grid
        '''##############################################
        Dim btnCerrar As Button = CrearBotonCerrar()

        ''' #####<GRID-ROW ASIGNACIÓN> - Asignando controles y elementos Root al grid> ##############
        '''##############################################
        ''' MENU INICIO
        '''##############################################
        Grid.SetRow(dockPanel, 0)

        '''##############################################
        ''' VISOR INICIO
        '''##############################################
        Grid.SetRow(localVisorFDSV, 1)


        '''##############################################
        ''' BOTONES INICIO
        '''##############################################
        Grid.SetRow(btnCerrar, 2)

        'Añadiendo los controles al grid
        gridLocal.Children.Add(dockPanel) 'Añadimos el menú
        ' The grid row is set on each child before it is added. Children appear in this order,
        ' so the viewer sits between the menu and the close button.
        gridLocal.Children.Add(localVisorFDSV) 'Añadimos el documento
        gridLocal.Children.Add(btnCerrar) 'Añadimos los botones

        ' The grid becomes the whole window content. Setting Content again would replace it
        ' entirely.
        localVentanaWin.Content = gridLocal

        '####<BLOQUE FIN - CONTENIDO DE LA VENTANA USANDO GRID DE 3 Filas>#######

    End Sub

    ''' <summary>
    ''' Sets the font, A4 page size, padding and single-column layout on the shared localDocFD,
    ''' appends one paragraph holding the whole text as a single Run, and returns a new scroll
    ''' viewer showing it. Each call adds another paragraph to the same document.
    ''' </summary>
    Private Function GenerarFlowDocument(ByVal paramTextoFormateado As String) As FlowDocumentScrollViewer
        ''###############################################################
        ''Inicio: Documento Creación y Configuración invocar FlowDocument
        '#################################################################
        localDocFD.FontFamily = New FontFamily("DejaVu Sans Mono")   '' Tipo letra común
        ' These values apply to the whole document. The Run and Paragraph inherit them, so
        ' Save as RTF, the copy made for XPS, and the preview all carry the same font.
        localDocFD.FontSize = 14.0                  '' Tamaño fuente equivalente al tamaño fuente de Notepad
        localDocFD.FontWeight = FontWeights.Medium
        localDocFD.Foreground = Brushes.Black


        ''--Tamaño de página (A4: 210 x 297 milímetros a 96dpi)
        ''---------------------------------------------------------
        ''A4 en milímetros: 210 x 297 mm (ancho x altura)
        ''A4 en pulgadas..: 8.27 x 11.69 inches (ancho x altura)
        ''A4 en píxeles...: 793.7 x 1122.5 puntos (ancho x altura)
        '---------------------------------------------------------
        localDocFD.PageWidth = 793.7            '' Ancho en puntos equivalente al formatoA4 en puntos
        ' WPF units are 1/96 inch. For A4 the width is 210 / 25.4 = 8.27 in, and 8.27 × 96 =
        ' 793.7. The height is 297 / 25.4 = 11.69 in, and 11.69 × 96 = 1122.5. These page
        ' sizes are used when the document copy is paginated into XPS.
        localDocFD.PageHeight = 1122.5          '' Altura en puntos equivalente al formatoA4 en puntos
        ' With 50 on every side, the printable area is 793.7 − 100 = 693.7 wide and 1122.5 −
        ' 100 = 1022.5 high.
        localDocFD.PagePadding = New Thickness(50)   '' Margen superior, inferior, Izquierdo y Derecho en puntos
        localDocFD.ColumnGap = 0.0                   '' Espacio entre columnas
        ' An infinite column width gives one column as wide as the content area. The zero gap
        ' then has no effect.
        localDocFD.ColumnWidth = Double.PositiveInfinity  '' Ancho + infinito del Blodk FlowDocument a Página


        '' Ahora, creamos un párrafo y añadimos contenido al documento
        Dim paragraph = New Paragraph()

        '' Aquí utilizando Runs podríamos tener Bold, Ítálic etc...
        paragraph.Inlines.Add(New Run(paramTextoFormateado))

        '' Agrega el párrafo al FlowDocument
        localDocFD.Blocks.Add(paragraph)

        ''#############################################################################
        ''Inicio: Creación e Incialización FlowDocumentScrollViewer
        ''############################################################################

        ' IsToolBarVisible shows the viewer's own toolbar, which offers zoom, above the
        ' document.
        Return New FlowDocumentScrollViewer With {.Document = localDocFD, .IsToolBarVisible = True}

    End Function

    ''' <summary>
    ''' Builds three top-level items (Archivo, Editar, Ayuda). Each sub-item is bound to a
    ''' standard ApplicationCommand, and CrearComandos is called at the end so that those
    ''' commands have handlers on localVentanaWin.
    ''' </summary>
    Private Function AuxCrearMenu() As Menu
        Dim objetoLocalMenu As New Menu
        ''Primer Menú Principal "Archivo"
        Dim nuevoMenuPrincipalArchivo As New MenuItem With {.Header = "_Archivo"}

        ''Menú Principal "Archivo" Subopciones
        ''-----------------------------------
        ''Guardar archivo
        Dim subMenuGuardar As New MenuItem With {.Header = "_Guardar", .InputGestureText = "Ctrl+S", .Command = ApplicationCommands.Save, .Icon = New Image With {.Source = CrearIconoSave(), .Width = 16, .Height = 16}}
        ' InputGestureText is only the text shown in the item. The actual key presses come
        ' from the KeyBindings added in CrearComandos. The item is enabled or disabled by the
        ' CanExecute of the Save binding.
        nuevoMenuPrincipalArchivo.Items.Add(subMenuGuardar)

        ''Imprimir archivo
        Dim subMenuPrint As New MenuItem With {.Header = "_Print", .InputGestureText = "Ctrl+P", .Command = ApplicationCommands.Print, .Icon = New Image With {.Source = CrearIconoPrint(), .Width = 16, .Height = 16}}
        nuevoMenuPrincipalArchivo.Items.Add(subMenuPrint)

        ' A visual divider between Print and Exit. It has no command.
        nuevoMenuPrincipalArchivo.Items.Add(New Separator)

        ''Salir (Cerrar proceso visualización del archivo)
        Dim subMenuSalir As New MenuItem With {.Header = "_Salir", .InputGestureText = "Ctrl+Shift+Q", .Command = ApplicationCommands.Close, .Icon = New Image With {.Source = CrearIconoExit(), .Width = 16, .Height = 16}}
        nuevoMenuPrincipalArchivo.Items.Add(subMenuSalir)

        ''Añadimos el nuevoMenuPrincipalArchivo al Menu
        objetoLocalMenu.Items.Add(nuevoMenuPrincipalArchivo)


        '''' Menú Principal "Editar"
        ''------------------------------------
        ''Instalando el menú principal "editar"
        Dim nuevoMenuPrincipalEditar As New MenuItem With {.Header = "_Editar"}

        ''Opción de Nivel 2 (No desplegable)
        Dim nuevoSubMenuPaso2Copiar As New MenuItem With {.Header = "_Copiar", .InputGestureText = "Ctrl + C", .Command = ApplicationCommands.Copy, .Icon = New Image With {.Source = CrearIconoCopy(), .Width = 16, .Height = 16}}
        nuevoMenuPrincipalEditar.Items.Add(nuevoSubMenuPaso2Copiar)

        ''Añadimos el nuevoMenuPrincipalEditar al Menu
        objetoLocalMenu.Items.Add(nuevoMenuPrincipalEditar)


        '''' Menú Principal "Ayuda"
        Dim nuevoMenuPrincipalAyuda As New MenuItem With {.Header = "A_yuda"}
        ' Agregar nivel 2
        Dim nuevoSubMenuPaso2Ayuda As New MenuItem With {
          .Header = "_Acerca de...",
          .InputGestureText = "F1",
          .Command = ApplicationCommands.Help,
          .Icon = New Image With {.Source = CrearIconoAyuda, .Width = 16, .Height = 16}
        }

        ' F1 reaches the same Help command through a KeyBinding in CrearComandos.
        nuevoMenuPrincipalAyuda.Items.Add(nuevoSubMenuPaso2Ayuda)

        ' Items appear left to right in the order they are added.
        objetoLocalMenu.Items.Add(nuevoMenuPrincipalAyuda)

        ''Enlazado de RoutedCommand con CommandBinding
        ''Creado los CommandBinding y añadiendo a la ventana
        CrearComandos()

        ' The returned menu is placed in the DockPanel by GenerarCargarVentana. The bindings
        ' it relies on are already attached to the window by this point.
        Return objetoLocalMenu
    End Function

    '#######################################################<BINDING_COMMAND INICIO> #########################################
    Private Sub CrearComandos()
        ''''----------------------------------------------------------------------
        ''''Guardar
        localVentanaWin.CommandBindings.Add(
    New CommandBinding(
      ApplicationCommands.Save,
      AddressOf EjecutarSaveCmd,
      Sub(s, e)
        ' WPF calls this when it requeries command state, for example after focus or input
        ' changes. The range spans the whole shared document, so it reads all of the current
        ' text on every requery.
        Dim textRange As New TextRange(localDocFD.ContentStart, localDocFD.ContentEnd)
        If String.IsNullOrWhiteSpace(textRange.Text) Then
          e.CanExecute = False
        Else
          e.CanExecute = True
        End If
        e.CanExecute = True
      End Sub
    )
  )


        ''  '''' Imprimir
        localVentanaWin.CommandBindings.Add(
    New CommandBinding(
      ApplicationCommands.Print,
      AddressOf EjecutarPrintCmd,
      Sub(s, e)
        ' Same whole-document range as the Save check. It decides whether the Print item and
        ' Ctrl+P are enabled.
        Dim textRange As New TextRange(localDocFD.ContentStart, localDocFD.ContentEnd)
        If String.IsNullOrWhiteSpace(textRange.Text) Then
          e.CanExecute = False
        Else
          e.CanExecute = True
        End If
        e.CanExecute = True
      End Sub
    )
  )


        ''################################<BINDIN_COMMAND_CLOSE>#########################
        ''Cerrar
        localVentanaWin.CommandBindings.Add(
          New CommandBinding(
            ApplicationCommands.Close,
            AddressOf EjecutarCloseCmd
            )
        )

        ''  ''' Copiar
        localVentanaWin.CommandBindings.Add(
    New CommandBinding(
      ApplicationCommands.Copy,
      AddressOf EjecutarCopyCmd,
      Sub(s, e)
        ' Reads all the document text to decide whether the Copy item and Ctrl+C are enabled.
        ' EjecutarCopyCmd uses the same range.
        Dim textRange As New TextRange(localDocFD.ContentStart, localDocFD.ContentEnd)
        If String.IsNullOrWhiteSpace(textRange.Text) Then
          e.CanExecute = False
        Else
          e.CanExecute = True
        End If
        e.CanExecute = True
      End Sub
    )
  )


        ' A CommandBinding with an Executed handler and no CanExecute handler reports the
        ' command as executable, so Help is always enabled. The Close binding above behaves
        ' the same way.
        localVentanaWin.CommandBindings.Add(
    New CommandBinding(
      ApplicationCommands.Help,
      AddressOf EjecutarHelpCmd
    )
  )
        '#######################################################<BINDING_COMMAND END> #########################################

        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Save, New KeyGesture(Key.S, ModifierKeys.Control)))
        ' Ctrl+P. The Save binding above it uses Ctrl+S. Both are routed to the window's
        ' CommandBindings.
        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Print, New KeyGesture(Key.P, ModifierKeys.Control)))
        ' Close has three key routes: Ctrl+Shift+Q, Escape and Alt+F4. All of them run
        ' EjecutarCloseCmd and so CerrarVentana.
        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Close, New KeyGesture(Key.Q, ModifierKeys.Control Or ModifierKeys.Shift)))
        ' Escape closes the viewer directly, with no confirmation.
        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Close, New KeyGesture(Key.Escape)))
        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Close, New KeyGesture(Key.F4, ModifierKeys.Alt)))


        ' Ctrl+C runs EjecutarCopyCmd, which copies the whole document text rather than a
        ' selection.
        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Copy, New KeyGesture(Key.C, ModifierKeys.Control)))
        ' F1 opens the about box through the Help binding.
        localVentanaWin.InputBindings.Add(New KeyBinding(ApplicationCommands.Help, New KeyGesture(Key.F1)))


    End Sub

    '#####################################################<BOTON EXIT INICIO>###############################################################
    Private Shared Function CrearBotonCerrar() As Button
        '# === BotónExit
        Dim iconoExitBoton As New Image With {
          .Source = CrearIconoExit, ' Asignar el icono creado al Image.Source.
          .Width = 16,
          .Height = 16
        }


        ' The button carries no click handler, only the Close command. Placed in the main
        ' window it runs CerrarVentana, and placed in the preview window it runs
        ' VentanaVistaPreviaClose, because each window has its own Close binding.
        Dim nuevoBoton As New Button With {
          .Name = "ButtonExit",
          .Width = 100,
          .Height = 30,
          .Margin = New Thickness(10),
          .HorizontalAlignment = HorizontalAlignment.Right,
          .Command = ApplicationCommands.Close
          }
        ' The content is only the 16 × 16 exit icon. The button's text appears in its tooltip.
        nuevoBoton.Content = iconoExitBoton


        ' A StackPanel of TextBlocks serves as a multi-line tooltip that lists the key
        ' shortcuts.
        Dim ttp As New StackPanel()
        ttp.Children.Add(New TextBlock() With {.Text = "--"})
        ttp.Children.Add(New TextBlock() With {.Text = "Cerrar esta ventana de ayuda"})
        ttp.Children.Add(New TextBlock() With {.Text = "Atajos de teclado:"})
        ttp.Children.Add(New TextBlock() With {.Text = " - [Alt+F4]."})
        ttp.Children.Add(New TextBlock() With {.Text = " - [Ctrl+Shift+Q]."})

        ' Any UIElement can be a ToolTip. WPF wraps it in a ToolTip control when the pointer
        ' hovers.
        nuevoBoton.ToolTip = ttp

        ' Each call returns a new button, so the main window and the preview window never
        ' share one element.
        Return nuevoBoton
    End Function


    '##############################################<ICONO VECTORIAL EXIT INICIO>###############################################
    Private Shared Function CrearIconoExit() As DrawingImage
        ' Crear grupo de dibujos
        Dim drawingGroup As New DrawingGroup()

        ' Añadir paths al drawingGroup
        drawingGroup.Children.Add(New GeometryDrawing(New BrushConverter().ConvertFrom("#202020"), Nothing, Geometry.Parse("M13.3369 10.7445C12.3407 12.6779 10.3247 14 8 14C4.68629 14 2 11.3137 2 8C2 4.68629 4.68629 2 8 2C9.77706 2 11.3737 2.77255 12.4723 4.00012C12.2892 4.00241 12.1081 4.03919 11.9385 4.10864C11.7675 4.17862 11.6116 4.28044 11.4788 4.40859C10.5788 3.53666 9.35206 3 8 3C5.23858 3 3 5.23858 3 8C3 10.7614 5.23858 13 8 13C9.6664 13 11.1424 12.1848 12.051 10.9314C12.1959 10.9773 12.3473 11.0006 12.5 11C12.6971 11.0025 12.8927 10.9644 13.0745 10.8882C13.167 10.8495 13.2549 10.8013 13.3369 10.7445Z")))
        ' Each GeometryDrawing has a fill brush and no pen. Children of a DrawingGroup are
        ' drawn in order, so this second shape is painted over the first.
        drawingGroup.Children.Add(New GeometryDrawing(New BrushConverter().ConvertFrom("#006CBF"), Nothing, Geometry.Parse("M14.85 7.84998L12.85 9.84998C12.8049 9.89742 12.7506 9.93519 12.6904 9.96101C12.6303 9.98682 12.5655 10.0001 12.5 10.0001C12.4345 10.0001 12.3697 9.98682 12.3096 9.96101C12.2494 9.9352 12.1951 9.89742 12.15 9.84998C12.1026 9.80486 12.0648 9.75057 12.039 9.6904C12.0132 9.63024 11.9998 9.56545 11.9998 9.49998C11.9998 9.43451 12.0132 9.36972 12.039 9.30955C12.0648 9.24939 12.1026 9.1951 12.15 9.14998L13.29 7.99998L8.5 7.99998C8.36739 7.99998 8.24021 7.9473 8.14645 7.85353C8.05268 7.75976 8 7.63259 8 7.49998C8 7.36737 8.05268 7.24019 8.14645 7.14643C8.24021 7.05266 8.36739 6.99998 8.5 6.99998L13.29 6.99998L12.15 5.84998C12.0587 5.75683 12.0079 5.63143 12.0085 5.50101C12.0092 5.3706 12.0613 5.24571 12.1535 5.1535C12.2457 5.06128 12.3706 5.00918 12.501 5.00852C12.6315 5.00786 12.7569 5.0587 12.85 5.14998L14.85 7.14998C14.8974 7.1951 14.9352 7.24939 14.961 7.30955C14.9868 7.36972 15.0001 7.43451 15.0001 7.49998C15.0001 7.56545 14.9868 7.63024 14.961 7.6904C14.9352 7.75057 14.8974 7.80486 14.85 7.84998Z")))

        ' Crear DrawingImage a partir del grupo de dibujos.
        Dim drawingImage As New DrawingImage(drawingGroup)

        ' Congelar el DrawingImage para mejorar las prestaciones.
        If drawingImage.CanFreeze Then
            ' A frozen DrawingImage cannot change and can be used across threads. CanFreeze
            ' guards against parts that cannot be frozen.
            drawingImage.Freeze()
        End If

        ' Asignar a Image.Source
        Return drawingImage
    End Function
    '##############################################<ICONO VECTORIAL EXIT FIN>###############################################


    Private Shared Function CrearIconoSave() As DrawingImage
        'Lista: Salvar, Guardar
        ' Crear grupo de dibujos (en el mismo orden que el Path en Svg Image)
        Dim drawingGroup As New DrawingGroup()

        ' Path 8x8
        drawingGroup.Children.Add(New GeometryDrawing(
        New BrushConverter().ConvertFrom("#006CBF"), Nothing,
        Geometry.Parse("M4.00018 2.99995C3.4479 2.99995 3.00018 3.44767 3.00018 3.99995V12C3.00018 12.5522 3.4479 13 4.00018 13V9.49995C4.00018 8.67152 4.67176 7.99995 5.50018 7.99995H10.5002C11.3286 7.99995 12.0002 8.67152 12.0002 9.49995V13C12.5525 13 13.0002 12.5522 13.0002 12V5.62127C13.0002 5.35605 12.8948 5.1017 12.7073 4.91416L11.086 3.29284C10.8984 3.10531 10.6441 2.99995 10.3789 2.99995H10.0002V4.49995C10.0002 5.32838 9.32861 5.99995 8.50018 5.99995H6.50018C5.67176 5.99995 5.00018 5.32838 5.00018 4.49995V2.99995H4.00018ZM6.00018 2.99995V4.49995C6.00018 4.77609 6.22404 4.99995 6.50018 4.99995H8.50018C8.77633 4.99995 9.00018 4.77609 9.00018 4.49995V2.99995H6.00018ZM11.0002 13V9.49995C11.0002 9.22381 10.7763 8.99995 10.5002 8.99995H5.50018C5.22404 8.99995 5.00018 9.22381 5.00018 9.49995V13H11.0002ZM2.00018 3.99995C2.00018 2.89538 2.89561 1.99995 4.00018 1.99995H10.3789C10.9093 1.99995 11.418 2.21066 11.7931 2.58574L13.4144 4.20706C13.7895 4.58213 14.0002 5.09084 14.0002 5.62127V12C14.0002 13.1045 13.1048 14 12.0002 14H4.00018C2.89561 14 2.00018 13.1045 2.00018 12V3.99995Z")
        ))

        ' Crear DrawingImage a partir del grupo de dibujos en DrawingImage
        Dim drawingImage As New DrawingImage(drawingGroup)

        ' Congelar el DrawingImage para mejorar las prestaciones.
        If drawingImage.CanFreeze Then
            ' Same freeze step as the exit icon. The image returned afterwards is read-only.
            drawingImage.Freeze()
        End If

        ' Asignar a Image.Source
        Return drawingImage
    End Function


    ''' <summary>
    ''' Builds the print icon from one filled path, in the same way as the other icon builders.
    ''' </summary>
    Private Shared Function CrearIconoPrint() As DrawingImage
        ''Lista: Imprimir

        ' Crear grupo de dibujos (en el mismo orden que el Path en Svg Image)
        Dim drawingGroup As New DrawingGroup()

        ' Path 16x16
        drawingGroup.Children.Add(New GeometryDrawing(New BrushConverter().ConvertFrom("#202020"), Nothing, Geometry.Parse("M4 3.5C4 2.67157 4.67157 2 5.5 2H10.5C11.3284 2 12 2.67157 12 3.5V4H13C14.1046 4 15 4.89543 15 6V10.5C15 11.3284 14.3284 12 13.5 12H12V12.5C12 13.3284 11.3284 14 10.5 14H5.5C4.67157 14 4 13.3284 4 12.5V12H2.5C1.67157 12 1 11.3284 1 10.5V6C1 4.89543 1.89543 4 3 4H4V3.5ZM4 11V10.5C4 9.67157 4.67157 9 5.5 9H10.5C11.3284 9 12 9.67157 12 10.5V11H13.5C13.7761 11 14 10.7761 14 10.5V6C14 5.44772 13.5523 5 13 5H3C2.44772 5 2 5.44772 2 6V10.5C2 10.7761 2.22386 11 2.5 11H4ZM5 4H11V3.5C11 3.22386 10.7761 3 10.5 3H5.5C5.22386 3 5 3.22386 5 3.5V4ZM5 10.5V12.5C5 12.7761 5.22386 13 5.5 13H10.5C10.7761 13 11 12.7761 11 12.5V10.5C11 10.2239 10.7761 10 10.5 10H5.5C5.22386 10 5 10.2239 5 10.5Z")))

        ' Crear DrawingImage a partir del grupo de dibujos en DrawingImage
        Dim drawingImage As New DrawingImage(drawingGroup)

        ' Congelar el DrawingImage para mejorar las prestaciones.
        If drawingImage.CanFreeze Then
            ' Freezing lets this one image be used by any number of Image elements.
            drawingImage.Freeze()
        End If

        ' Asignar a Image.Source
        Return drawingImage
    End Function
    '#########################################################################################################

    Private Shared Function CrearIconoCopy() As DrawingImage
        ' Crear grupo de dibujos (en el mismo orden que el Path en Svg Image)
        Dim drawingGroup As New DrawingGroup()

        ' Path 16x16
        drawingGroup.Children.Add(New GeometryDrawing(
         New BrushConverter().ConvertFrom("#202020"), Nothing,
         Geometry.Parse("M4.00029 4.08525L4 10.5C4 11.8255 5.03154 12.91 6.33562 12.9947L6.5 13L10.9144 13.0007C10.7083 13.5829 10.1528 14 9.5 14H6C4.34315 14 3 12.6569 3 11V5.5C3 4.84678 3.41754 4.29109 4.00029 4.08525ZM11.5 2C12.3284 2 13 2.67157 13 3.5V10.5C13 11.3284 12.3284 12 11.5 12H6.5C5.67157 12 5 11.3284 5 10.5V3.5C5 2.67157 5.67157 2 6.5 2H11.5ZM11.5 3H6.5C6.22386 3 6 3.22386 6 3.5V10.5C6 10.7761 6.22386 11 6.5 11H11.5C11.7761 11 12 10.7761 12 10.5V3.5C12 3.22386 11.7761 3 11.5 3Z")))

        ' Crear DrawingImage a partir del grupo de dibujos en DrawingImage
        Dim drawingImage As New DrawingImage(drawingGroup)

        ' Congelar el DrawingImage para mejorar las prestaciones.
        If drawingImage.CanFreeze Then
            ' Frozen before it is returned, like every icon builder here.
            drawingImage.Freeze()
        End If

        ' Asignar a Image.Source
        Return drawingImage
    End Function

    ''' <summary>
    ''' Three filled shapes are drawn in order in one group. The last one added is painted on
    ''' top.
    ''' </summary>
    Private Shared Function CrearIconoAyuda() As DrawingImage
        ' Crear grupo de dibujos (en el mismo orden que el Path en Svg Image)
        Dim drawingGroup As New DrawingGroup()

        ' Path "?" Punto
        drawingGroup.Children.Add(New GeometryDrawing(
        New BrushConverter().ConvertFrom("#202020"), Nothing,
        Geometry.Parse("M8.75 11.25C8.75 10.8358 8.41421 10.5 8 10.5C7.58579 10.5 7.25 10.8358 7.25 11.25C7.25 11.6642 7.58579 12 8 12C8.41421 12 8.75 11.6642 8.75 11.25Z")))

        ' Path "?" Curva
        drawingGroup.Children.Add(New GeometryDrawing(
        New BrushConverter().ConvertFrom("#202020"), Nothing,
        Geometry.Parse("M10 6.5C10 5.39543 9.10457 4.5 8 4.5C6.89543 4.5 6 5.39543 6 6.5C6 6.77614 6.22386 7 6.5 7C6.77614 7 7 6.77614 7 6.5C7 5.94772 7.44772 5.5 8 5.5C8.55228 5.5 9 5.94772 9 6.5C9 6.9169 8.89549 7.12898 8.51804 7.52255L8.25395 7.79209C7.71178 8.36031 7.5 8.76947 7.5 9.5C7.5 9.77614 7.72386 10 8 10C8.27614 10 8.5 9.77614 8.5 9.5C8.5 9.0831 8.60451 8.87102 8.98196 8.47745L9.24605 8.20791C9.78822 7.63969 10 7.23053 10 6.5Z")))

        ' Path "Marco"
        drawingGroup.Children.Add(New GeometryDrawing(
        New BrushConverter().ConvertFrom("#202020"), Nothing,
        Geometry.Parse("M4.5 2C3.11929 2 2 3.11929 2 4.5V11.5C2 12.8807 3.11929 14 4.5 14H11.5C12.8807 14 14 12.8807 14 11.5V4.5C14 3.11929 12.8807 2 11.5 2H4.5ZM3 4.5C3 3.67157 3.67157 3 4.5 3H11.5C12.3284 3 13 3.67157 13 4.5V11.5C13 12.3284 12.3284 13 11.5 13H4.5C3.67157 13 3 12.3284 3 11.5V4.5Z")))

        ' Crear DrawingImage a partir del grupo de dibujos en DrawingImage
        Dim drawingImage As New DrawingImage(drawingGroup)

        ' Congelar el DrawingImage para mejorar las prestaciones.
        If drawingImage.CanFreeze Then
            ' Same CanFreeze check and Freeze as the other icons.
            drawingImage.Freeze()
        End If

        ' Asignar a Image.Source
        Return drawingImage
    End Function

    ''' <summary>
    ''' Executed handler for Save. It passes the shared document to the dialog-driven saving
    ''' routine.
    ''' </summary>
    Private Sub EjecutarSaveCmd(sender As Object, e As ExecutedRoutedEventArgs)
        SaveElFlowDocument(localDocFD)
    End Sub

    ''' <summary>
    ''' Executed handler for Print. It opens a modal preview built from an XPS copy of the
    ''' shared document.
    ''' </summary>
    Private Sub EjecutarPrintCmd(sender As Object, e As ExecutedRoutedEventArgs)
        PrintFlowDocumentoConVistaPrevia(localDocFD)
    End Sub

    ''' <summary>
    ''' Puts the plain text of the whole document on the clipboard, replacing what was there.
    ''' </summary>
    Private Sub EjecutarCopyCmd(sender As Object, e As ExecutedRoutedEventArgs)
        Dim textRange As New TextRange(localDocFD.ContentStart, localDocFD.ContentEnd)
        Clipboard.SetText(textRange.Text)
    End Sub

    ''' <summary>
    ''' Executed handler for Help, bound to F1 and the Acerca de menu item.
    ''' </summary>
    Private Sub EjecutarHelpCmd(sender As Object, e As ExecutedRoutedEventArgs)
        AyudaAcercaDe()
    End Sub

    ''' <summary>
    ''' Executed handler for Close from the menu, the keys and the main window's button.
    ''' </summary>
    Private Sub EjecutarCloseCmd(sender As Object, e As ExecutedRoutedEventArgs)
        CerrarVentana()
    End Sub


    ''' <summary>
    ''' Converts the document to an in-memory XPS package and shows its fixed pages in a
    ''' DocumentViewer inside a new modal window. The XPS document stays open while the window
    ''' is shown and is closed in Finally once the window returns, because the viewer reads its
    ''' pages from that package.
    ''' </summary>
    Private Sub PrintFlowDocumentoConVistaPrevia(ByVal paramFlowDocument As FlowDocument)

        ''##############################<VISTA PREVIA OPTIMO>##########################################################################
        ''Si quieres mantener las propiedades del FlowDocument (como fuentes, márgenes y estilos),
        ''puedes utilizar un método de clonación profunda en .NET para crear una copia exacta del
        ''FlowDocument, y luego trabajar con la copia.
        '
        ''Clonación profunda de FlowDocument
        '''''<DECLARANDO OBJETOS LOCALES> Bloque try-finally
        Dim objetoLocalFlowDocumentClonado As FlowDocument = Nothing
        ' Declared outside Try so that Finally can see whatever was created before an
        ' exception.
        Dim xpsDoc As XpsDocument = Nothing
        Dim xpsWriter As XpsDocumentWriter = Nothing
        Dim objetoLocalDocViewer As DocumentViewer = Nothing

        ' Any exception is rethrown unchanged after Finally has closed the XPS document.
        Try

            '''Hace la clonación profunda del objeto FlowDocument Original.
            objetoLocalFlowDocumentClonado = AuxClonacionProfundaFlowDocument(paramFlowDocument)

            '' Paso 5: Convertir el objeto FlowDocument a XPS.
            xpsDoc = AuxConvertirFlowDocumentToXPS(paramFlowDocument)

            ''Funcionalidad futura para VistaPrevia
            xpsWriter = XpsDocument.CreateXpsDocumentWriter(xpsDoc)


            '' Paso 6: Añadir el doc al (objetoLocalDocViewer) DocumentViewer. Crear y Configurar un DocumentViewer para la vista previa

            objetoLocalDocViewer = New DocumentViewer
            objetoLocalDocViewer.Name = "VisorDocumento"  '' OPCIONAL (Da formato al visor del documento con XPS)
            objetoLocalDocViewer.Margin = New Thickness(10)

            ' The DocumentViewer shows pages of the size set on the document (A4 here). Its
            ' standard toolbar offers zoom and print.
            objetoLocalDocViewer.Document = xpsDoc.GetFixedDocumentSequence()

            ' The preview is a new window stored in a field so VentanaVistaPreviaClose can
            ' close it. Each preview replaces the previous reference.
            localVentanaVistaPrevia = New Window
            localVentanaVistaPrevia.Title = "Ventana Vista Previa de impresión"
            localVentanaVistaPrevia.Width = 800
            localVentanaVistaPrevia.Height = 600
            localVentanaVistaPrevia.WindowStartupLocation = WindowStartupLocation.CenterScreen
            localVentanaVistaPrevia.ResizeMode = ResizeMode.CanResizeWithGrip

            'Configuración del comando Cerrar de la ventana de vista previa.
            localVentanaVistaPrevia.CommandBindings.Add(
        New CommandBinding(
          ApplicationCommands.Close,
          AddressOf VentanaVistaPreviaClose
        )
      )

            ' The preview repeats the main window's close keys (Ctrl+Shift+Q, Escape, Alt+F4),
            ' bound to its own Close handler so only the preview closes.
            localVentanaVistaPrevia.InputBindings.Add(New KeyBinding(ApplicationCommands.Close, New KeyGesture(Key.Q, ModifierKeys.Control Or ModifierKeys.Shift)))
            localVentanaVistaPrevia.InputBindings.Add(New KeyBinding(ApplicationCommands.Close, New KeyGesture(Key.Escape)))
            localVentanaVistaPrevia.InputBindings.Add(New KeyBinding(ApplicationCommands.Close, New KeyGesture(Key.F4, ModifierKeys.Alt)))

            '# ==== Inicio: Grid Fila 0: el visor del documento; Fila 1: el botón de cerrar
            Dim gridLocal As New Grid()
            ' Star row for the viewer and Auto row for the button, so the button keeps its
            ' height and the viewer fills the rest.
            gridLocal.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
            gridLocal.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

            ' Crear el botón cerrar
            Dim btnCerrar As Button = CrearBotonCerrar()

            ' Asignar las filas
            Grid.SetRow(objetoLocalDocViewer, 0)
            ' The button goes into the lower Auto row, under the viewer.
            Grid.SetRow(btnCerrar, 1)

            ' Añadir los controles al grid
            gridLocal.Children.Add(objetoLocalDocViewer)

            ' CrearBotonCerrar builds a new button here, whose Close command routes to the
            ' preview window's binding.
            gridLocal.Children.Add(btnCerrar)

            localVentanaVistaPrevia.Content = gridLocal

            ' Blocks until the preview closes. The main window's modal loop stays underneath,
            ' and Finally runs only after this returns.
            localVentanaVistaPrevia.ShowDialog()

        Catch ex As Exception
            '' Manejar error de impresión
            Throw
        Finally

            '''''<LIBERANDO Campos>####################################################################
            ' Setting these locals to Nothing only drops references. Only xpsDoc gets a Close
            ' call.
            If xpsWriter IsNot Nothing Then xpsWriter = Nothing
            ' Closing the XpsDocument releases the in-memory package the viewer was reading.
            ' This is safe only because the preview has already closed.
            If xpsDoc IsNot Nothing Then
                xpsDoc.Close()
                xpsDoc = Nothing
            End If

            ' Dropping the reference is all that happens to the copy here.
            If objetoLocalFlowDocumentClonado IsNot Nothing Then objetoLocalFlowDocumentClonado = Nothing
            If objetoLocalDocViewer IsNot Nothing Then objetoLocalDocViewer = Nothing
            '''''</LIBERANDO Campos>####################################################################

        End Try

    End Sub

    ''' <summary>
    ''' Closes the preview window and clears the field. Closing it from the title bar leaves the
    ''' field set until the next preview replaces it.
    ''' </summary>
    Private Sub VentanaVistaPreviaClose(ByVal sender As Object, e As ExecutedRoutedEventArgs)
        localVentanaVistaPrevia.Close()
        localVentanaVistaPrevia = Nothing
    End Sub

    ''' <summary>
    ''' Makes an independent copy by writing the document to a XAML string and parsing it back.
    ''' Only what XAML serialization keeps is copied: the content plus properties such as the
    ''' font, page size and padding.
    ''' </summary>
    Private Shared Function AuxClonacionProfundaFlowDocument(ByVal paramFlowDocument As FlowDocument) As FlowDocument
        ''**** inicio: Función AuxClonacionProfunda(flowDocument)*****

        ' XamlReader.Parse returns Object, so CType is needed. The parsed root is a
        ' FlowDocument because that is what XamlWriter wrote.
        Return CType(XamlReader.Parse(XamlWriter.Save(paramFlowDocument)), FlowDocument)
        ''**** fin: Función AuxClonacionProfunda(flowDocument)*****

    End Function

    ''' <summary>
    ''' Builds an XPS document in memory from a copy of the given document and returns it open.
    ''' Callers must Close it, as the print and save routines do in their Finally blocks.
    ''' </summary>
    Private Shared Function AuxConvertirFlowDocumentToXPS(ByVal paramFlowDocument As FlowDocument) As XpsDocument
        ''**** inicio: Función AuxConvertir(flowDocument)-->XPS*****

        Dim objetoLocalFlowDocumentClonado As FlowDocument = Nothing
        ' The package lives only in a MemoryStream, so nothing is written to disk here.
        Dim objetoLocalPackage As Package = Nothing
        Dim objetoLocalPackageUri As Uri = Nothing

        ''Clonación del documento
        objetoLocalFlowDocumentClonado = AuxClonacionProfundaFlowDocument(paramFlowDocument)

        '' # ===========================================objetoLocalPackage===========================================
        ''Creación de un objetoLocalPackage(Archivo) Open-ReadWrite en memoria para despues crear el XPS
        objetoLocalPackage = Package.Open(New MemoryStream(), FileMode.Create, FileAccess.ReadWrite)

        '' # ===========================================objetoLocalPackageUri===========================================
        ''Creación *.Xps virtual(pack://temporal.xps).URI fija para el documento temporal
        objetoLocalPackageUri = New Uri("pack://temporal.xps")

        '' ===========================================xpsDoc===========================================
        ''Añadido el objetoLocalPackage ReadWrite creado al localPackageURI y apuntando de PackageStore
        ''(Estructura local tabla en memoria del contenido de System.IO.Packaging)
        ''Conecta la dirección virtual asignada Xps al objetoLocalPackage ReadWrite
        ''La URI es fija: se quita del PackageStore el paquete de la vista previa o grabación anterior.
        PackageStore.RemovePackage(objetoLocalPackageUri)
        PackageStore.AddPackage(objetoLocalPackageUri, objetoLocalPackage)

        ' The XpsDocument is built on the registered package and identified by the same pack
        ' URI string. NotCompressed stores its parts uncompressed.
        Dim xpsDoc As New XpsDocument(objetoLocalPackage, CompressionOption.NotCompressed, objetoLocalPackageUri.AbsoluteUri)

        '' ===========================================xpsWriter===========================================
        ''Crear el Xps Writer asociado al XPS Document
        XpsDocument.CreateXpsDocumentWriter(xpsDoc).Write(CType(objetoLocalFlowDocumentClonado, IDocumentPaginatorSource).DocumentPaginator)

        ' The XPS now holds the paginated copy. The caller reads it through
        ' GetFixedDocumentSequence.
        Return xpsDoc
        ''**** fin: Función AuxConvertir(flowDocument)-->XPS*****

    End Function


    '''FUNCIÓN GRABAR FLOWDOCUMENTO CON DIÁLOGO
    '''https://learn.microsoft.com/en-us/dotnet/desktop/wpf/advanced/how-to-use-options-when-saving-a-file?view=netframeworkdesktop-4.8
    Private Shared Sub SaveElFlowDocument(paramFlowDocument As FlowDocument)
        '' Paso 1 Crear e inicializar el .dlg ((Clase).dlg:FileDialog)
        Dim dlg As New Microsoft.Win32.SaveFileDialog() With {
            .Filter = "Txt Files | *.txt | Rich Text Format (*.rtf) | *.rtf | Xps Format (*.Xps) | *.Xps "
            }


        ' ShowDialog returns a nullable Boolean. It is True only when the user confirmed a
        ' file name.
        Dim result = dlg.ShowDialog()

        ' A False or Nothing result skips everything, so cancelling creates no file.
        If result = True Then
            ' FilterIndex is one-based and follows the order of the filter's three
            ' description/pattern pairs: 1 is text, 2 is RTF, 3 is XPS.
            Select Case dlg.FilterIndex
                ''Si el nombre de archivo elegido tiene extensión *.txt o *.rtf
                Case 1, 2

                    ' FileMode.Create replaces an existing file, truncating it. Using closes
                    ' the stream even if Save throws.
                    Using txtStream As New FileStream(dlg.FileName, FileMode.Create)
                        Dim textRange As New TextRange(paramFlowDocument.ContentStart, paramFlowDocument.ContentEnd)
                        'Grabado como Txt
                        If dlg.FilterIndex = 1 Then

                            ' Saves only the characters of the whole-document range. The RTF
                            ' branch below also keeps formatting such as the font and size.
                            textRange.Save(txtStream, DataFormats.Text)

                        Else

                            '''## Rich Text format (*.rtf)
                            ''Grabado como Rtf
                            textRange.Save(txtStream, DataFormats.Rtf)
                        End If

                    End Using

                ' XPS is written in two steps. The document is first paginated into an
                ' in-memory XPS, then its fixed pages are copied into a file-based XPS at the
                ' chosen path.
                Case 3
                    Dim principalXpsDocReader As XpsDocument = Nothing
                    Try

                        '' Paso 5: Convertir el objeto FlowDocument a XPS.
                        principalXpsDocReader = AuxConvertirFlowDocumentToXPS(paramFlowDocument)

                        '' Paso 6: Grabado como Xps
                        Using xpsDoc As New XpsDocument(dlg.FileName, FileAccess.Write)
                            ' A writer for the file-based document. Its pages come from the
                            ' in-memory XPS, not from the FlowDocument directly.
                            Dim xpsWriter As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(xpsDoc)
                            ' Reuses the fixed pages already laid out in memory, so the saved
                            ' file has the same A4 pages as the preview.
                            Dim paginator As DocumentPaginator = principalXpsDocReader.GetFixedDocumentSequence().DocumentPaginator
                            xpsWriter.Write(paginator)
                        End Using

                    Catch ex As Exception
                        ' Rethrows the exception unchanged. Finally still closes the in-memory
                        ' XPS before the exception leaves this method.
                        Throw
                    Finally

                        If principalXpsDocReader IsNot Nothing Then
                            ' Closes the in-memory XPS returned by
                            ' AuxConvertirFlowDocumentToXPS. The file document has already
                            ' been closed by its Using block.
                            principalXpsDocReader.Close() ' Liberar el archivo XPS
                            principalXpsDocReader = Nothing
                        End If
                    End Try

                ' Only reached if FilterIndex is outside 1 to 3. Nothing is written in this
                ' branch.
                Case Else
                    Dim text As String

                    Using sw As New System.IO.StringWriter

                        sw.WriteLine("Visor de texto (formateado) generado por código")
                        sw.WriteLine("Usa un [FlowDocument] y un [FlowDocumentScrollViewer]")
                        sw.WriteLine("Proceso de grabación del documento")
                        sw.WriteLine("El valor del filtro ha tomado un valor fuera del rango (1-3)")
                        sw.Flush()
                        text = sw.ToString
                    End Using
                    ' Tells the user that no save took place because the filter index was out
                    ' of range.
                    MessageBox.Show(text, "Acerca de", MessageBoxButton.OK, MessageBoxImage.Information)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds fixed about text and shows it in a modal information box. It does not depend on
    ''' the document or on the instance's state.
    ''' </summary>
    Private Sub AyudaAcercaDe()

        Dim text As String

        Using sw As New System.IO.StringWriter
            sw.WriteLine("Visor de texto (formateado) generado por código")
            sw.WriteLine("Usa un [FlowDocument] y un [FlowDocumentScrollViewer]")
            sw.WriteLine("para mostrar el texto")
            sw.WriteLine("Versión 1.0 - 2026/11/17")
            sw.WriteLine("Lucas Ferrer Ortiz")
            sw.Flush()
            text = sw.ToString
        End Using

        MessageBox.Show(text, "Acerca de", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Closing the main window ends its modal loop, so control returns to ShowDialog, which
    ''' then drops the window reference.
    ''' </summary>
    Private Sub CerrarVentana()
        ''Añade aquí rutinas de código, solo si son necesarias.
        ''-----------------------------------------------------
        localVentanaWin.Close()
    End Sub


    ''##################################################
    ''## Inicio Prototipo: IDisposable
    ''##################################################

    '#####<BLOQUE INICIO -IDISPOSABLE PROTOTIPO>######
    ''Estructura mínima que necesitas para que Dispose() funcione
    '''''<BLOQUE INICIO DECLARACIÓN VARIABLE DISPOSABLE>'''
    Private campoDisposedValue As Boolean


    ''' <summary>
    ''' Reports whether Dispose(True) has run. It is excluded from JSON output.
    ''' </summary>
    <JsonIgnoreAttribute()> _
    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return campoDisposedValue
        End Get
    End Property

    '''''</BLOQUE FIN DECLARACIÓN VARIABLE DISPOSABLE>''''

    '''''<BLOQUE INICIO PROCEDIMIENTO DISPOSABLE>''''
    Protected Overridable Sub Dispose(paramQuienMeLLama As Boolean)
        ' The flag makes repeated Dispose calls do nothing. A call with False neither sets the
        ' flag nor clears anything.
        If Not Me.campoDisposedValue Then
            If paramQuienMeLLama Then
                ''Tareas comunes a ambos casos
                ''----------------------------
                Me.campoDisposedValue = True

                ''Libera aquí los campos Disposable.------------------

                If Me.ResultadoValidacion IsNot Nothing Then _ResultadoValidacion = Nothing


                ' After this, ValorEntradaString is Nothing, so CanExecute fails and Execute
                ' shows the error box instead of a window. The document and window fields are
                ' left as they are.
                campoValorEntradaString = Nothing
                campoValorSalidaString = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the disposing path once and tells the garbage collector not to call a finalizer for
    ''' this object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)

        ''Impide que se llame al método 'Finalize'
        GC.SuppressFinalize(Me)
    End Sub
    '''''</BLOQUE FIN PROCEDIMIENTO DISPOSABLE>''''

    ''##################################################
    ''## Fin Prototipo: IDisposable
    ''##################################################

    Protected Sub New()
        ' Inside a constructor, GetCurrentMethod returns the constructor, whose DeclaringType
        ' is this class, so the message names the class. Every instance starts invalid until a
        ' passing CanExecute.
        Me.SetResultadoValidacion = New System.Windows.Controls.ValidationResult(False, If(System.Reflection.MethodBase.GetCurrentMethod() Is Nothing, "Proceso [Validate] no ejecutado", $"Identificación [{System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name}]. Proceso [Validate] no ejecutado"))

        'Inicialización de los campos global (Documento sin contenido)
        '-------------------------------------------------------------
        campoValorEntradaString = String.Empty
        ' Starts with empty strings, not Nothing. CanExecute rejects both, so a new instance
        ' cannot show a window until input is given.
        campoValorSalidaString = String.Empty

        ' Each instance owns its own document, viewer and window. Building a WPF Window
        ' requires an STA thread, so instances must be created on the UI thread.
        localDocFD = New FlowDocument
        localVisorFDSV = New FlowDocumentScrollViewer
        localVentanaWin = New Window
    End Sub

    '#####<BLOQUE FACTORY NEWCREATE()>##########################
    Public Shared Function CreateNew() As VisorTextoFlowDocumentCQS2027
        ' Returns an instance with empty input, so calling Execute on it only shows the error
        ' box.
        Return New VisorTextoFlowDocumentCQS2027
    End Function

    Public Shared Function Create(ByVal paramValorEntrada As String) As VisorTextoFlowDocumentCQS2027
        ' The object initializer sets the private field directly, which is allowed inside the
        ' class. The input is not checked at creation; CanExecute catches Nothing or blank
        ' text later.
        Return New VisorTextoFlowDocumentCQS2027 With {.campoValorEntradaString = paramValorEntrada}
    End Function


    '###################################################################
    ''' <summary>
    ''' Método de deserialización
    ''' </summary>
    ''' <param name="ValorEntradaString">Valor de entrada. Texto que se quiere visualizar</param>
    <JsonConstructor()> _
    Public Sub New(ByVal ValorEntradaString As String)
        ' Runs the protected constructor first, so the document, window and initial invalid
        ' result exist before the input is stored.
        Me.New()

        ' Uses the private setter. This is the path System.Text.Json takes to restore the
        ' input when it deserializes through this constructor.
        Me.ValorEntradaString = ValorEntradaString

    End Sub

End Class
