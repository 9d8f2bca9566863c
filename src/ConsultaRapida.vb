''' <summary>
''' Hosts an embedded browser in a small window near the top-right of the primary screen for a quick
''' customer lookup. The first load, when the web version is off, calls a parameter URL carrying a
''' computed code, terminal and version; its fragment makes the Navigated handler load
''' ConsultaClienteRapida.asp. Later loads go straight to that page. Fragments in navigated URLs
''' switch between two window heights or refresh points through principal.
''' </summary>
Public Class ConsultaRapida
    Private AlturaAbiertaConsulta As Integer = 200
    Private AlturaCerradaConsulta As Integer = 115

    Private Sub ConsultaRapida_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RutinaInicial()
    End Sub

    Private Sub RutinaInicial()
        Me.BackColor = ColorFondoPaneles
        Me.Text = "Consulta Rápida de Clientes "

        ' The parameter URL is used only while the counter is zero, so later opens skip it.
        If VecesConsultaRapidaAbierta = 0 And UsoVersionWeb = 0 Then

            System.Diagnostics.Process.Start("rundll32.exe", "InetCpl.cpl,ClearMyTracksByProcess 8")

            ' Built from the uppercased first 20 hash characters of IdFarmacia plus the day
            ' number, then IdFarmacia*2+8512 (IdFarmacia 5 gives 8522), then 20 characters hashed
            ' from IdFarmacia plus the month.
            Dim PasswordCalculado As String = UCase(Strings.Left(principal.getSHA1Hash(IdFarmacia & Now.Day.ToString()), 20) & (IdFarmacia * 2 + 8512) & Strings.Left(principal.getSHA1Hash(IdFarmacia & Month(Now())), 20))
            Dim ConsultaRapidaPasoParametros As String = NavegadorTarjeta.UrlBaseMostrador & "?CadenaSha=" & PasswordCalculado & "&TerminalUsoAutomatico=" & TerminalUsoAutomatico & "&Version=" & Version & "#empezarconsultarapida"
            WebBrowserNavegadorConsulta.Navigate(ConsultaRapidaPasoParametros)
            VecesConsultaRapidaAbierta += 1
        Else
            Dim ConsultaRapidaExecute As String = NavegadorTarjeta.UrlBaseMostrador & "ConsultaClienteRapida.asp"
            WebBrowserNavegadorConsulta.Navigate(ConsultaRapidaExecute)
        End If


    End Sub

    Private Sub ConsultaRapida_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        Dim x As Integer = SystemInformation.PrimaryMonitorSize.Width
        ' On a 1920-pixel screen with a 300-pixel form, the window lands at (1600, 20).
        Me.Location = New Point(x - Me.Width - 20, 20)
        Me.Height = AlturaCerradaConsulta
    End Sub


    Private Sub WebBrowserNavegadorConsulta_Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles WebBrowserNavegadorConsulta.Navigated
        Dim UrlString As String = WebBrowserNavegadorConsulta.Url.ToString()
        Dim Ejecucion As String

        ' Each InStr check is separate, so one URL can fire several actions.
        If InStr(UrlString, "#actualizarpuntos") > 0 Then
            principal.ActualizarPuntosSubProceso()
        End If

        If InStr(UrlString, "#abrirventaconsultarapida") > 0 Then
            Me.Height = AlturaAbiertaConsulta
        End If

        If InStr(UrlString, "#cerrarventaconsultarapida") > 0 Then
            Me.Height = AlturaCerradaConsulta
        End If

        ' This fragment comes from the URL built on first load and chains on to the lookup page.
        If InStr(UrlString, "#empezarconsultarapida") > 0 Then
            Ejecucion = NavegadorTarjeta.UrlBaseMostrador & "ConsultaClienteRapida.asp"
            WebBrowserNavegadorConsulta.Navigate(Ejecucion)
        End If

    End Sub
End Class
