Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fetches the pharmacy's settings from the API, signed with a hash of IdFarmacia, and copies
    ''' each node of an OK reply into the shared variables that the export, update and points code
    ''' reads. TipoError is passed to ErrorGeneral on failure. A value of 1 also writes the Windows
    ''' registry entries at the end, whether or not the load worked.
    ''' </summary>
    Public Sub ConfiguracionInicialFarmacia(TipoError As Integer)
        Dim EnlaceApi As String
        Dim NodeList As System.Xml.XmlNodeList
        Dim DocXml As Xml.XmlDocument
        Dim UltimoCaracter As String
        Dim InstrEstado As Integer
        Dim PuntosTarjeta As Decimal
        EnlaceApi = ""
        Try
            ' Only IdFarmacia is hashed here; the ApiKey that the other calls hash is itself one
            ' of the values this reply delivers.
            Dim CadenaSeguridadLocal = getSHA1Hash(variables.IdFarmacia)
            EnlaceApi = variables.WebApiZalrotor & "ConfiguracionInicialFarmacia.asp?" & "IdFarmacia=" & variables.IdFarmacia & "&CadenaSeguridad=" & CadenaSeguridadLocal & ""
            DocXml = New Xml.XmlDocument
            DocXml.Load(EnlaceApi)

            NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' Fields are read one by one with Item(0). A missing node throws into the catch, which
            ' leaves the fields read before it updated and the rest at their earlier values.
            If NodeList.Item(0).InnerText = "OK" Then

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/NombreFarmacia")
                variables.NombreFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/NombreComercial")
                variables.NombreComercial = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/NombreComercialLargo")
                variables.NombreComercialLargo = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ProvinciaFarmacia")
                variables.ProvinciaFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/IdProvincia")
                variables.IdProvincia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/GpsYFarmacia")
                variables.GpsYFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/GpsXFarmacia")
                variables.GpsXFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/NombreCortoFarmacia")
                variables.NombreCortoFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/IdGrupo")
                variables.IdGrupo = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/IdSuperGrupo")
                variables.IdSuperGrupo = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ServidorApi")
                variables.ServidorApi = NodeList.Item(0).InnerText

                UltimoCaracter = Strings.Right(variables.IdFarmacia, 1)
                ' The last character of IdFarmacia picks a numbered API host. With last character
                ' 7, every "api" in WebApiZalrotor becomes "api7", and WebApiZalrotorVentas gets
                ' the same link with "api7ventas". The InStr test stops a second rewrite on later
                ' reloads, but ComprobarVersion resets WebApiZalrotor from ApiUrl, after which the
                ' next reload rewrites it again.
                InstrEstado = InStr(variables.WebApiZalrotor, "api" & UltimoCaracter, CompareMethod.Binary)
                If InstrEstado = 0 Then
                    variables.WebApiZalrotor = Replace(variables.WebApiZalrotor, "api", "api" & UltimoCaracter)
                    variables.WebApiZalrotorVentas = Replace(variables.WebApiZalrotor, "api" & UltimoCaracter, "api" & UltimoCaracter & "ventas")
                End If


                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ProgramaGestion")
                variables.ProgramaGestion = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ServidorLocal")
                variables.ServidorLocal = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/CatalogoLocal")
                variables.CatalogoLocal = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/WebServer")
                variables.WebServer = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/UsuarioLocal")
                variables.UsuarioLocal = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/PasswordLocal")
                variables.PasswordLocal = NodeList.Item(0).InnerText

                ' CadenaLocal is built according to ProgramaGestion, and a program name with no
                ' matching Case keeps the previous CadenaLocal. The branches that store
                ' CatalogoLocal in PreNombreTablasNixfarmaODBC make it the quoted schema prefix
                ' used by NombreTablaNixfarmaODBC.
                Select Case variables.ProgramaGestion
                    Case "Farmatic"
                        ' This branch also builds CadenaDatosConsejo, which uses the same server
                        ' and login pointed at the Consejo catalogue.
                        variables.CadenaLocal = "Data Source = " & variables.ServidorLocal & "; initial catalog = " & variables.CatalogoLocal & "; User ID=" & variables.UsuarioLocal & "; Password=" & variables.PasswordLocal & ""
                        variables.CadenaDatosConsejo = "Data Source = " & variables.ServidorLocal & "; initial catalog = Consejo" & "; User ID=" & variables.UsuarioLocal & "; Password=" & variables.PasswordLocal & ""
                    Case "Next"
                        variables.CadenaLocal = "Data Source = " & variables.ServidorLocal & "; initial catalog = " & variables.CatalogoLocal & "; User ID=" & variables.UsuarioLocal & "; Password=" & variables.PasswordLocal & ""
                    Case "Nixfarma"
                        variables.CadenaLocal = "Data Source=" & variables.ServidorLocal & ";User Id=" & variables.UsuarioLocal & ";Password=" & variables.PasswordLocal & ";"
                        variables.PreNombreTablasNixfarmaODBC = variables.CatalogoLocal
                    Case "NixfarmaODBC"
                        variables.CadenaLocal = "Dsn=" & variables.ServidorLocal & ";uid=" & variables.UsuarioLocal & ";pwd=" & variables.PasswordLocal & ";"
                        variables.PreNombreTablasNixfarmaODBC = variables.CatalogoLocal
                    Case "Unycoop"
                        ' Here ServidorLocal is kept as a path prefix; CadenaUnycoop appends a
                        ' table name and .accdb to it.
                        variables.CadenaLocal = variables.ServidorLocal
                    Case "UnycopODBC"
                        ' The DSN is a placeholder that CadenaUnycopODBC replaces with a table
                        ' name, and the user id is left empty.
                        variables.CadenaLocal = "Dsn=***NOMBREODBC***" & ";uid=" & ";pwd=" & variables.PasswordLocal & ";"
                    Case "Next"
                        variables.CadenaLocal = "Dsn=" & variables.ServidorLocal & ";uid=" & variables.UsuarioLocal & ";pwd=" & variables.PasswordLocal & ";"
                    Case "Farmanager"
                        variables.CadenaLocal = "Data Source = " & variables.ServidorLocal & "; initial catalog = " & variables.CatalogoLocal & "; User ID=" & variables.UsuarioLocal & "; Password=" & variables.PasswordLocal & ""
                End Select
                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/Exportacion")
                Exportacion = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/UsoApiWeb")
                variables.UsoTarjetaVirtual = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/UsoVersionWeb")
                variables.UsoVersionWeb = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/RegistrosExportacion")
                variables.RegistrosExportacion = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ExportacionConsejo")
                ExportacionConsejo = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/PeriodosExportacion")
                variables.PeriodosExportacion = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/HorarioFarmacia")
                variables.HorarioFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/AppClientes")
                variables.AppClientes = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/RelacionPuntosEurosFarmacia")
                variables.RelacionPuntosEuros = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/DiasSinEntregaContratoCliente")
                variables.DiasSinEntregaContratoCliente = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/MonoFarmacia")
                variables.MonoFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/EnvioMensajesAltaCliente")
                variables.EnvioMensajesAltaCliente = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/EnvioMensajesManual")
                variables.EnvioMensajesManual = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/MetrosAlcanceFarmacia")
                variables.MetrosAlcanceFarmacia = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/CompraClienteVIPtrimestre")
                variables.CompraClienteVIPtrimestre = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/EnvioMensajesReportePuntosMostrador")
                variables.EnvioMensajesReportePuntosMostrador = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/PuntosMinimosCanjeoMensajeMostrador")
                variables.PuntosMinimosCanjeoMensajeMostrador = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/NombreGrupo")
                variables.NombreGrupo = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ServidorTarjeta")
                variables.ServidorTarjeta = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ServidorWebLocal")
                variables.ServidorWebLocal = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ServidorGestion")
                variables.ServidorGestion = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/CatalogoGestionPro")
                variables.CatalogoGestionPro = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/PrecioSmsAlta")
                variables.CosteSms = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/PrecioSmsReport")
                variables.CosteSmsReportePuntosMostrador = NodeList.Item(0).InnerText

                PuntosTarjeta = 0

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/RelacionPuntosEuros")
                PuntosTarjeta = NodeList.Item(0).InnerText
                ' RelacionPuntosEuros ends as the larger of the pharmacy rate read earlier and
                ' this general rate: pharmacy 1 with general 2 gives 2, and pharmacy 3 with
                ' general 2 keeps 3. PuntosXEuros divides the offer rate by it.
                If PuntosTarjeta > variables.RelacionPuntosEuros Then
                    variables.RelacionPuntosEuros = NodeList.Item(0).InnerText
                End If

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/PuntosMinimosRedimir")
                variables.PuntosMinimosRedimir = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/DiasValidezPuntos")
                variables.DiasValidezPuntos = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/MostrarSaldoInicial")
                variables.MostrarSaldoInicial = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/LongitudTarjeta")
                variables.LongitudTarjeta = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/InicioTarjetas")
                variables.InicioTarjetas = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/GestionPersonal")
                variables.GestionPersonal = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/TarjetaFidelizacion")
                variables.TarjetaFidelizacion = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/MesesAtrasPersonal")
                ' The value is taken as minutes and turned into milliseconds for the export timer,
                ' so 5 gives 300000. A non-numeric value makes CInt throw into the catch.
                variables.IntervaloExportacion = CInt(NodeList.Item(0).InnerText) * 60 * 1000


                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/ApiKey")
                ' The ApiKey read here is sent and hashed by PuntosDisponibles,
                ' GrabarAplicarRestoLineas and the SMS record call.
                variables.ApiKey = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/CanjeoAutomatico")
                variables.CanjeoAutomatico = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/CodigoCanjeoAutomatico")
                variables.CodigoCanjeoAutomatico = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechas")
                ' The offer fields below feed PuntosXEuros, and the two bounds are converted from
                ' text using the current culture's date format.
                variables.OfertaEntreFechas = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechasDesde")
                variables.OfertaEntreFechasDesde = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechasHasta")
                variables.OfertaEntreFechasHasta = NodeList.Item(0).InnerText

                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechasRelacionPuntosEuros")
                variables.OfertaEntreFechasRelacionPuntosEuros = NodeList.Item(0).InnerText


            Else
                ErrorGeneral("ERROR PRINCIPAL - ERROR CONFIGURACION DE FARMACIA 1. Tipo Error:" & TipoError & " Enlace Api: " & EnlaceApi & ".", TipoError)
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - ERROR CONFIGURACION DE FARMACIA 2. Tipo Error:" & TipoError & ". Enlace Api: " & EnlaceApi & ". " & ex.ToString, TipoError)
        End Try
        ' Runs after the Try, so with TipoError 1 the registry entries are written even when the
        ' configuration load failed.
        If TipoError = 1 Then
            GrabarRegistroWindows()
        End If
    End Sub

    Public Sub ChequearBBDD()
        ' ErrorConexion is cleared first, so RutinaInicial always runs while BasesChequeadas is 0.
        ' The next test reads the RutinasCargadas and ErrorConexion values left once it returns.
        variables.ErrorConexion = 0
        If variables.BasesChequeadas = 0 Then
            If variables.ErrorConexion = 0 Then
                RutinaInicial()
            End If

            If variables.RutinasCargadas = 1 And variables.ErrorConexion = 0 Then
                ' Setting BasesChequeadas makes later calls skip the startup block. The export and
                ' update timers take over from TimerInicio, and the first update starts straight
                ' away.
                variables.BasesChequeadas = 1
                TimerInicio.Enabled = False
                TimerExportacion.Enabled = True
                TimerActualizacion.Enabled = True
                ActualizarPuntosSubProceso()
            Else
                ' On failure with Erroridentificacion at 0, the form is re-enabled, MenuTarjeta is
                ' closed and RutinasCargadas is reset. Turning TimerInicio off and on again
                ' restarts its countdown for another try.
                If Erroridentificacion = 0 Then
                    Me.Enabled = True
                    MenuTarjeta.Close()
                    variables.RutinasCargadas = 0
                    TimerInicio.Enabled = False
                    TimerInicio.Enabled = True
                    variables.ErrorConexion = 0
                End If
            End If
        End If

        ' Inicio is hidden only when TarjetaFidelizacion is 0 and the routines are loaded; in
        ' every other case it is shown.
        If variables.TarjetaFidelizacion = 0 And variables.RutinasCargadas = 1 Then
            ConsultaRapida.Close()
            Inicio.Visible = False
        Else
            Inicio.Visible = True
        End If

    End Sub

    Private Sub CerrarAplicacionNotifyIcon_Click(sender As Object, e As EventArgs) Handles CerrarAplicacionNotifyIcon.Click
        Inicio.ForzarCerradoAplicacion = 1
        Inicio.Close()
    End Sub

    ''' <summary>
    ''' Shared by the button and the export timer. The timer is stopped during the work and its
    ''' interval refreshed from IntervaloExportacion, which must be at least 1 because a Timer
    ''' interval below 1 throws.
    ''' </summary>
    Private Sub ButtonExportacion_Click(sender As Object, e As EventArgs) Handles ButtonExportacion.Click, TimerExportacion.Tick
        Dim HoraServidor As Integer
        Dim MinutosServidor As Integer
        TimerExportacion.Enabled = False
        TimerExportacion.Interval = variables.IntervaloExportacion
        HoraServidor = Hour(Now)
        MinutosServidor = Minute(Now)
        ' Work happens only from 6:00 to the end of the day; during hours 0 to 5 the timer is just
        ' restarted.
        If HoraServidor <= 23 And HoraServidor >= 6 Then
            ' The configuration is reloaded when the minute's last digit equals the last character
            ' of IdFarmacia: for an id ending in 3 that means minutes 3, 13, 23, 33, 43 and 53. A
            ' last character that isn't a digit makes CInt throw.
            If CInt(Strings.Right(CStr(MinutosServidor), 1)) = CInt(Strings.Right(variables.IdFarmacia, 1)) Then ConfiguracionInicialFarmacia(0)
            Select Case MinutosServidor
                ' In minutes 1 and 2, the four Consejo exports also run when ExportacionConsejo is
                ' 1 and ProgramaGestion matches. They run on the UI thread, before the background
                ' export starts.
                Case 1 To 2
                    If ExportacionConsejo = 1 And variables.ProgramaGestion = "Farmatic" Then
                        ExportarLabor(10)
                        ExportarEspepara(30)
                        ExportarActi(10)
                        ExportarGrupo(10)
                    End If
            End Select
            ' The IsBusy test skips a start while a previous export is still running.
            If BW_Exportacion.IsBusy <> True Then
                BW_Exportacion.RunWorkerAsync()
            End If
        End If
        TimerExportacion.Enabled = True
    End Sub

    Private Sub BW_Exportacion_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BW_Exportacion.DoWork
        Try
            ' Runs on the worker thread and needs both TerminalExportacion and Exportacion at 1. A
            ' single Try covers every branch, so a failure in any of them logs the same generic
            ' export message.
            If variables.TerminalExportacion = 1 And Exportacion = 1 Then
                If variables.ProgramaGestion = "Farmatic" Then ExportarFarmatic()
                If variables.ProgramaGestion = "Next" Then ExportarNext()
                If variables.ProgramaGestion = "NixfarmaODBC" Then ExportarNixfarmaODBC()
                If variables.ProgramaGestion = "Unycoop" Then ExportarUnycoop()
                If variables.ProgramaGestion = "UnycopODBC" Then ExportarUnycopODBC()
                If variables.ProgramaGestion = "Farmanager" Then ExportarFarmanager()
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - EXPORTACION DOWORK." & ex.ToString & ".", 0)
        End Try
    End Sub

    Private Sub Principal_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        Colocar()
    End Sub

    ''' <summary>
    ''' Any size change forces the form back to maximized without a control box, so it can't be
    ''' restored or resized; when it is already maximized, setting WindowState changes nothing.
    ''' </summary>
    Public Sub Colocar()
        Me.ControlBox = False
        Me.WindowState = FormWindowState.Maximized
    End Sub

    Public Function CadenaUnycoop(Tabla As String)
        ' Opens the .accdb file read-only through the ACE OLE DB provider. The table name is
        ' appended straight to CadenaLocal, so the folder must end with a separator: folder D\ and
        ' table T give D\T.accdb.
        Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & variables.CadenaLocal & Tabla & ".accdb;Jet OLEDB:Database Password=" & variables.PasswordLocal & ";Mode=Read;"

    End Function

    Public Function CadenaUnycopODBC(Tabla As String)
        ' The table name replaces the placeholder DSN that ConfiguracionInicialFarmacia put in
        ' CadenaLocal.
        Return Replace(variables.CadenaLocal, "***NOMBREODBC***", Tabla)

    End Function

    Public Function NombreTablaNixfarmaODBC(Tabla As String)
        ' Chr(34) is a double quote, so prefix P and table T give "P"."T".
        Return Chr(34) & variables.PreNombreTablasNixfarmaODBC & Chr(34) & "." & Chr(34) & Tabla & Chr(34)
    End Function

    Public Function NombreCampoNixfarmaODBC(Tabla As String, Campo As String)
        ' Adds the column as a third quoted part: P, T and C give "P"."T"."C".
        Return Chr(34) & variables.PreNombreTablasNixfarmaODBC & Chr(34) & "." & Chr(34) & Tabla & Chr(34) & "." & Chr(34) & Campo & Chr(34)

    End Function

    Public Function DecimalNixfarmaODBC(Dato As String)
        ' Swaps every dot for a comma, so "12.50" becomes "12,50".
        Return Replace(Dato, ".", ",")
    End Function

End Class
