Public Class NavegadorTarjeta

    ''' <summary>
    ''' Dirección base de las páginas del mostrador, acabada en "/": la WebServer de la farmacia.
    ''' </summary>
    Public ReadOnly Property UrlBaseMostrador As String
        Get
            Return variables.WebServer
        End Get
    End Property

    Private Sub NavegadorTarjeta_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        WebBrowserNavegador.Navigate(UrlBaseMostrador)
    End Sub

End Class
