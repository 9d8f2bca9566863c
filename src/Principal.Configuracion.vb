Partial Public Class principal
    Inherits System.Windows.Forms.Form

    Public Sub ConfiguracionInicialFarmacia(TipoError As Integer)
        Dim Apicomparecolocal As String
        Dim Ws As System.Xml.XmlNodeList
        Dim nodos As Xml.XmlDocument
        Dim UltimoCaracter As String
        Dim InstrEstado As Integer
        Dim PuntosTarjeta As Decimal
        Apicomparecolocal = ""
        Try
            Dim CadenaSeguridadLocal = getSHA1Hash(variables.IdFarmacia)
            Apicomparecolocal = variables.WebApiZalrotor & "ConfiguracionInicialFarmacia.asp?" & "IdFarmacia=" & variables.IdFarmacia & "&CadenaSeguridad=" & CadenaSeguridadLocal & ""
            nodos = New Xml.XmlDocument
            nodos.Load(Apicomparecolocal)

            Ws = nodos.SelectNodes("/ApiZalrotor/datos/Resultado")
            If Ws.Item(0).InnerText = "OK" Then

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/NombreFarmacia")
                variables.NombreFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/NombreComercial")
                variables.NombreComercial = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/NombreComercialLargo")
                variables.NombreComercialLargo = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ProvinciaFarmacia")
                variables.ProvinciaFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/IdProvincia")
                variables.IdProvincia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/GpsYFarmacia")
                variables.GpsYFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/GpsXFarmacia")
                variables.GpsXFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/NombreCortoFarmacia")
                variables.NombreCortoFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/IdGrupo")
                variables.IdGrupo = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/IdSuperGrupo")
                variables.IdSuperGrupo = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ServidorApi")
                variables.ServidorApi = Ws.Item(0).InnerText

                UltimoCaracter = Strings.Right(variables.IdFarmacia, 1)
                InstrEstado = InStr(variables.WebApiZalrotor, "api" & UltimoCaracter, CompareMethod.Binary)
                If InstrEstado = 0 Then
                    variables.WebApiZalrotor = Replace(variables.WebApiZalrotor, "api", "api" & UltimoCaracter)
                    variables.WebApiZalrotorVentas = Replace(variables.WebApiZalrotor, "api" & UltimoCaracter, "api" & UltimoCaracter & "ventas")
                End If


                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ProgramaGestion")
                variables.ProgramaGestion = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ServidorLocal")
                variables.ServidorLocal = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/CatalogoLocal")
                variables.CatalogoLocal = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/WebServer")
                variables.WebServer = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/UsuarioLocal")
                variables.UsuarioLocal = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/PasswordLocal")
                variables.PasswordLocal = Ws.Item(0).InnerText

                Select Case variables.ProgramaGestion
                    Case "Farmatic"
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
                        variables.CadenaLocal = variables.ServidorLocal
                    Case "UnycopODBC"
                        variables.CadenaLocal = "Dsn=***NOMBREODBC***" & ";uid=" & ";pwd=" & variables.PasswordLocal & ";"
                    Case "Next"
                        variables.CadenaLocal = "Dsn=" & variables.ServidorLocal & ";uid=" & variables.UsuarioLocal & ";pwd=" & variables.PasswordLocal & ";"
                    Case "Farmanager"
                        variables.CadenaLocal = "Data Source = " & variables.ServidorLocal & "; initial catalog = " & variables.CatalogoLocal & "; User ID=" & variables.UsuarioLocal & "; Password=" & variables.PasswordLocal & ""
                End Select
                Ws = nodos.SelectNodes("/ApiZalrotor/datos/Exportacion")
                Exportacion = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/UsoApiWeb")
                variables.UsoTarjetaVirtual = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/UsoVersionWeb")
                variables.UsoVersionWeb = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/RegistrosExportacion")
                variables.RegistrosExportacion = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ExportacionConsejo")
                ExportacionConsejo = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/PeriodosExportacion")
                variables.PeriodosExportacion = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/HorarioFarmacia")
                variables.HorarioFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/AppClientes")
                variables.AppClientes = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/RelacionPuntosEurosFarmacia")
                variables.RelacionPuntosEuros = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/DiasSinEntregaContratoCliente")
                variables.DiasSinEntregaContratoCliente = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/MonoFarmacia")
                variables.MonoFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/EnvioMensajesAltaCliente")
                variables.EnvioMensajesAltaCliente = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/EnvioMensajesManual")
                variables.EnvioMensajesManual = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/MetrosAlcanceFarmacia")
                variables.MetrosAlcanceFarmacia = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/CompraClienteVIPtrimestre")
                variables.CompraClienteVIPtrimestre = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/EnvioMensajesReportePuntosMostrador")
                variables.EnvioMensajesReportePuntosMostrador = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/PuntosMinimosCanjeoMensajeMostrador")
                variables.PuntosMinimosCanjeoMensajeMostrador = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/NombreGrupo")
                variables.NombreGrupo = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ServidorTarjeta")
                variables.ServidorTarjeta = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ServidorWebLocal")
                variables.ServidorWebLocal = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ServidorGestion")
                variables.ServidorGestion = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/CatalogoGestionPro")
                variables.CatalogoGestionPro = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/PrecioSmsAlta")
                variables.CosteSms = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/PrecioSmsReport")
                variables.CosteSmsReportePuntosMostrador = Ws.Item(0).InnerText

                PuntosTarjeta = 0

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/RelacionPuntosEuros")
                PuntosTarjeta = Ws.Item(0).InnerText
                If PuntosTarjeta > variables.RelacionPuntosEuros Then
                    Ws = nodos.SelectNodes("/ApiZalrotor/datos/RelacionPuntosEuros")
                    variables.RelacionPuntosEuros = Ws.Item(0).InnerText
                End If

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/PuntosMinimosRedimir")
                variables.PuntosMinimosRedimir = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/DiasValidezPuntos")
                variables.DiasValidezPuntos = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/MostrarSaldoInicial")
                variables.MostrarSaldoInicial = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/LongitudTarjeta")
                variables.LongitudTarjeta = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/InicioTarjetas")
                variables.InicioTarjetas = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/GestionPersonal")
                variables.GestionPersonal = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/TarjetaFidelizacion")
                variables.TarjetaFidelizacion = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/MesesAtrasPersonal")
                variables.IntervaloExportacion = CInt(Ws.Item(0).InnerText) * 60 * 1000


                Ws = nodos.SelectNodes("/ApiZalrotor/datos/ApiKey")
                variables.ApiKey = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/CanjeoAutomatico")
                variables.CanjeoAutomatico = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/CodigoCanjeoAutomatico")
                variables.CodigoCanjeoAutomatico = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechas")
                variables.OfertaEntreFechas = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechasDesde")
                variables.OfertaEntreFechasDesde = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechasHasta")
                variables.OfertaEntreFechasHasta = Ws.Item(0).InnerText

                Ws = nodos.SelectNodes("/ApiZalrotor/datos/OfertaEntreFechasRelacionPuntosEuros")
                variables.OfertaEntreFechasRelacionPuntosEuros = Ws.Item(0).InnerText


            Else
                ErrorGeneral("ERROR PRINCIPAL - ERROR CONFIGURACION DE FARMACIA 1. Tipo Error:" & TipoError & " Enlace Api: " & Apicomparecolocal & ".", TipoError)
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - ERROR CONFIGURACION DE FARMACIA 2. Tipo Error:" & TipoError & ". Enlace Api: " & Apicomparecolocal & ". " & ex.ToString, TipoError)
        End Try
        If TipoError = 1 Then
            GrabarRegistroWindows()
        End If
    End Sub

    Public Sub ChequearBBDD()
        variables.ErrorConexion = 0
        If variables.BasesChequeadas = 0 Then
            If variables.ErrorConexion = 0 Then
                RutinaInicial()
            End If

            If variables.RutinasCargadas = 1 And variables.ErrorConexion = 0 Then
                variables.BasesChequeadas = 1
                TimerInicio.Enabled = False
                TimerExportacion.Enabled = True
                TimerActualizacion.Enabled = True
                ActualizarPuntosSubProceso()
            Else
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

    Private Sub ButtonExportacion_Click(sender As Object, e As EventArgs) Handles ButtonExportacion.Click, TimerExportacion.Tick
        Dim HoraServidor As Integer
        Dim MinutosServidor As Integer
        Dim TerminalLocal As Integer
        Dim ResultadoDivision As Integer
        TimerExportacion.Enabled = False
        TimerExportacion.Interval = variables.IntervaloExportacion
        HoraServidor = Hour(Now)
        MinutosServidor = Minute(Now)
        If HoraServidor <= 23 And HoraServidor >= 6 Then
            If CInt(Strings.Right(CStr(MinutosServidor), 1)) = CInt(Strings.Right(variables.IdFarmacia, 1)) Then ConfiguracionInicialFarmacia(0)
            Select Case MinutosServidor
                Case 1 To 2
                    If ExportacionConsejo = 1 And variables.ProgramaGestion = "Farmatic" Then
                        ExportarLabor(10)
                        ExportarEspepara(30)
                        ExportarActi(10)
                        ExportarGrupo(10)
                    End If
            End Select
            TerminalLocal = HoraServidor Mod 2
            If BW_Exportacion.IsBusy <> True Then
                BW_Exportacion.RunWorkerAsync()
            End If
        End If
        TimerExportacion.Enabled = True
    End Sub

    Private Sub BW_Exportacion_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BW_Exportacion.DoWork
        Try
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

    Public Sub Colocar()
        Me.ControlBox = False
        Me.WindowState = FormWindowState.Maximized
    End Sub

    Public Function CadenaUnycoop(Tabla As String)
        Dim CadenaUnycoopProvisional As String
        CadenaUnycoopProvisional = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & variables.CadenaLocal & Tabla & ".accdb;Jet OLEDB:Database Password=" & variables.PasswordLocal & ";Mode=Read;"
        Return CadenaUnycoopProvisional

    End Function

    Public Function CadenaUnycopODBC(Tabla As String)
        Dim CadenaUnycopODBCProvisional
        CadenaUnycopODBCProvisional = Replace(variables.CadenaLocal, "***NOMBREODBC***", Tabla)
        Return CadenaUnycopODBCProvisional

    End Function

    Public Function NombreTablaNixfarmaODBC(Tabla As String)
        Dim NombreTablaNixfarmaODBProvisional As String
        NombreTablaNixfarmaODBProvisional = Chr(34) & variables.PreNombreTablasNixfarmaODBC & Chr(34) & "." & Chr(34) & Tabla & Chr(34)
        Return NombreTablaNixfarmaODBProvisional
    End Function

    Public Function NombreCampoNixfarmaODBC(Tabla As String, Campo As String)
        Dim NombreCampoNixfarmaODBCProvisional As String
        NombreCampoNixfarmaODBCProvisional = Chr(34) & variables.PreNombreTablasNixfarmaODBC & Chr(34) & "." & Chr(34) & Tabla & Chr(34) & "." & Chr(34) & Campo & Chr(34)
        Return NombreCampoNixfarmaODBCProvisional

    End Function

    Public Function DecimalNixfarmaODBC(Dato As String)
        Dim DecimalNixfarmaODBCProv As String
        DecimalNixfarmaODBCProv = Replace(Dato, ".", ",")
        Return DecimalNixfarmaODBCProv
    End Function

End Class
