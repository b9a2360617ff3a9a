Option Strict On
Option Explicit On

Partial Public Class Application
    Inherits Global.System.Windows.Application

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent()
        If Not _contentLoaded Then
            _contentLoaded = true
            Me.StartupUri = New Global.System.Uri("MainWindowMenusSimple.xaml", Global.System.UriKind.Relative)
            
            'Import the resource file into the application's resources.
            Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/H_DireccionIP;component/application.xaml", Global.System.UriKind.Relative)
            
            #If DEBUG Then
                'Watch for XAML reload changes if this is a debug build.
                Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
                
            #Else
                System.Windows.Application.LoadComponent(Me, resourceLocater)
            #End If
        End If
    End Sub
    
    '''<summary>
    '''Application Entry Point.
    '''</summary>
    <Global.System.STAThreadAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Shared Sub Main()
        Dim splash as New System.Windows.SplashScreen("03_vistas_layer/03_50_icono_splashscreen/2018-01-01_010_pelterel.jpg")
        splash.Show(True)
        Dim app As Global.H_DireccionIP.Application = New Global.H_DireccionIP.Application()
        app.InitializeComponent()
        app.Run()
    End Sub
    Private _contentLoaded As Boolean
    
End Class
