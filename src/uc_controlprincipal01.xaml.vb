Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports H_DireccionIP.LayerModelo

Public Class Uc_ControlPrincipal01

    ''' <summary>
    ''' The event bubbles, so a containing window can handle ZBotonCerrarPulsado without a direct
    ''' reference to this control.
    ''' </summary>
    Public Shared ReadOnly BotonCerrarPulsadoEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ZBotonCerrarPulsado", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(Uc_ControlPrincipal01))
    Public Custom Event ZBotonCerrarPulsado As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(BotonCerrarPulsadoEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(BotonCerrarPulsadoEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    Protected Sub OnBotonCerrarPulsado()
        RaiseEvent ZBotonCerrarPulsado(Me, New RoutedEventArgs(BotonCerrarPulsadoEvent))
    End Sub
    Protected Sub OnBotonCerrarPulsado(sender As Object, ByVal e As RoutedEventArgs)
        RaiseEvent ZBotonCerrarPulsado(sender, e)
    End Sub

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    ''' <summary>
    ''' A one-shot timer drives the automatic lookup. Loaded sets its interval and starts it, and
    ''' the Tick handler stops it before searching.
    ''' </summary>
    Private WithEvents Temporizador As New DispatcherTimer

    ''' <summary>
    ''' IpPublica and InformeIpPublica are set only by AccionBuscar_Ip and cleared by Reset.
    ''' InformeIpPublica is the text shown by GenerarVentanaMostrarTexto.
    ''' </summary>
    Public ReadOnly Property IpPublica As String

    Public ReadOnly Property InformeIpPublica As String

    Private Sub temporizador_Tick(sender As Object, e As EventArgs) Handles Temporizador.Tick
        Temporizador.Stop()
        AccionBuscar_Ip()
    End Sub


    Private Sub Uc_ControlPrincipal01_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The flag stops the text cleared here from being treated as user typing. Once the flag is
        ' False, any edit stops the timer, which cancels the automatic lookup in favour of a typed
        ' address.
        semaforoDesactivarTextChanged = True
        Me.Reset()
        Me.TextBoxDireccionIp.Text = String.Empty
        Temporizador.Interval = TimeSpan.FromSeconds(10)
        Temporizador.Start()
        semaforoDesactivarTextChanged = False

    End Sub

    Private semaforoDesactivarTextChanged As Boolean = False
    Private Sub TextBoxDireccionIp_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxDireccionIp.TextChanged
        If semaforoDesactivarTextChanged = False Then
            Temporizador.Stop()
        End If
    End Sub

    Private Sub Buscar_Ip_Click(sender As Object, e As RoutedEventArgs)
        AccionBuscar_Ip()
    End Sub

    ''' <summary>
    ''' An empty or whitespace text box makes ObtenerIpPublica fetch the public address; otherwise
    ''' the typed text is used. The address is then resolved by IpInformacionCQSCODIGOINICIAL and
    ''' its fields are copied to the labels.
    ''' </summary>
    Private Async Sub AccionBuscar_Ip()


        Try

            ' Stopping the timer here means a manual search cancels any pending automatic one.
            Temporizador.Stop()
            Me.Reset()

            ' Both buttons stay disabled while the lookup runs and are re-enabled in Finally, even
            ' when it fails.
            Me.Button_Borrar_Ip.IsEnabled = False
            Me.Button_Buscar_Ip.IsEnabled = False

            Dim direccionIp As String

            If String.IsNullOrWhiteSpace(Me.TextBoxDireccionIp.Text) = True Then
                Dim buscadorIpPublica As New ObtenerIpPublica
                Await buscadorIpPublica.AccionButtonEjecutar()
                direccionIp = buscadorIpPublica.IpPublica
            Else
                direccionIp = TextBoxDireccionIp.Text
            End If

            ' The address is stored before the lookup, so it stays set if Execute throws, while
            ' InformeIpPublica stays empty.
            _IpPublica = direccionIp

            Using laIp As IpInformacionCQSCODIGOINICIAL = IpInformacionCQSCODIGOINICIAL.Create(direccionIp)


                laIp.Execute()

                _InformeIpPublica = laIp.ToInforme

                ' Writes the resolved address back to the text box. This raises TextChanged, which
                ' only stops the timer that is already stopped.
                TextBoxDireccionIp.Text = laIp.DireccionIP

                'Poner los valores de los objetos
                Label_DireccionIP.Content = laIp.DireccionIP
                Label_Hostname.Content = laIp.Hostname
                Label_Region.Content = laIp.Region
                Label_Ciudad.Content = laIp.Ciudad
                Label_Pais.Content = laIp.Pais
                Label_LatitudLongitud.Content = laIp.Latitud_Longitud
                Label_Proveedor.Content = laIp.Proveedor
                Label_CodigoPostal.Content = laIp.CodigoPostal
                Label_HusoHorario.Content = laIp.HusoHorario
                Label_Readme.Content = laIp.Readme

            End Using
        Catch ex As Exception
            ' Label_Error shares grid row 2 with GridInformacionIp, so the grid is hidden to let
            ' the message take its place; Reset reverses both.
            GridInformacionIp.Visibility = Visibility.Collapsed
            Label_Error.Visibility = Visibility.Visible
            Label_Error.Content = ex.Message

        Finally
            Me.Button_Borrar_Ip.IsEnabled = True
            Me.Button_Buscar_Ip.IsEnabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Clears the stored address, the report and every result label, and restores the result grid
    ''' with the error label hidden.
    ''' </summary>
    Public Sub Reset()
        _IpPublica = String.Empty
        _InformeIpPublica = String.Empty

        Label_Error.Visibility = Visibility.Collapsed
        GridInformacionIp.Visibility = Visibility.Visible

        Label_DireccionIP.Content = ""
        Label_Hostname.Content = ""
        Label_Region.Content = ""
        Label_Ciudad.Content = ""
        Label_Pais.Content = ""
        Label_LatitudLongitud.Content = ""
        Label_Proveedor.Content = ""
        Label_CodigoPostal.Content = ""
        Label_HusoHorario.Content = ""
        Label_Readme.Content = ""
    End Sub

    Private Sub DeleteCommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Me.Reset()
        Me.TextBoxDireccionIp.Text = String.Empty
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Borrar is enabled only while the text box holds non-whitespace text.
    ''' </summary>
    Private Sub DeleteCommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If String.IsNullOrWhiteSpace(Me.TextBoxDireccionIp.Text) Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If
        e.Handled = True
    End Sub

    Private Sub CloseCommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Only raises the bubbling ZBotonCerrarPulsado event; closing is left to whichever element
        ' handles it.
        Me.OnBotonCerrarPulsado()
        e.Handled = True
    End Sub

    Private Sub CloseCommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Before any successful search, InformeIpPublica is an empty string, so the viewer receives
    ''' empty text.
    ''' </summary>
    Public Sub GenerarVentanaMostrarTexto()
        Using elObjeto As New VisorTextoFlowDocumentCQS2027(InformeIpPublica)
            elObjeto.Execute()
        End Using
    End Sub

End Class
