Namespace Util.Menus
    Public Class StatusBarTextoCopyrightCQS
        Implements IDisposable
        ''' <summary>
        ''' The year after which the line shows a range instead of the current year alone.
        ''' </summary>
        Private Const AÑO_INICIO As Integer = 2026

        Public ReadOnly Property GetTextoCopyright As String

        Public Sub New()

            MyBase.New()
            _GetTextoCopyright = String.Empty
        End Sub

        Public Shared Function CreateNew() As StatusBarTextoCopyrightCQS
            Return New StatusBarTextoCopyrightCQS
        End Function

        Private Function GenerarTextoCopyright() As String
            Dim auxTextoCopyright As String = String.Empty

            ' Before and during the start year, the first two branches produce identical text that
            ' ends with the current year alone.
            If Date.Now.Year < AÑO_INICIO Then
                auxTextoCopyright = $" Copyright © Desde [1997] - Tomas ('tov58') Ortega Vidal - {Date.Now.Year:0000}"
            End If
            If Date.Now.Year = AÑO_INICIO Then
                auxTextoCopyright = $" Copyright © Desde [1997] - Tomas ('tov58') Ortega Vidal - {Date.Now.Year:0000}"
            End If
            ' Only later years print a range: the start constant, a dash, then the current year.
            If Date.Now.Year > AÑO_INICIO Then
                auxTextoCopyright = $" Copyright © Desde [1997] - Tomas ('tov58') Ortega Vidal - {AÑO_INICIO:0000} - {Date.Now.Year:0000}"
            End If

            ' Stores the text as well as returning it; Execute ignores the return value, so
            ' callers read GetTextoCopyright.
            _GetTextoCopyright = auxTextoCopyright

            Return auxTextoCopyright
        End Function

        Public Event CanExecuteChanged As EventHandler
        ''' <summary>
        ''' Always returns True and never raises CanExecuteChanged, so Execute can run at any time.
        ''' </summary>
        Public Function CanExecute() As Boolean

            Return True
        End Function

        Public Sub Execute()
            GenerarTextoCopyright()
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return campoDisposedValue
            End Get
        End Property
        Private campoDisposedValue As Boolean

        ' This code added to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(paramQuienMeLLama As Boolean)

            If Not Me.campoDisposedValue Then
                If paramQuienMeLLama Then
                    'Al poner a true esta condición no entra si llamo mas de un vez al método Dispose
                    campoDisposedValue = True

                    ' Clears the text; IsDisposed then reports True.
                    Me._GetTextoCopyright = Nothing
                End If
            End If
        End Sub

        ' Visual Basic code added to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
