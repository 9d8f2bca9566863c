Imports System.ComponentModel
Imports System.IO
Imports System.Net

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The SMS is first recorded with the API, and EnvioSMS is called only when that reply's
    ''' Resultado is OK, so a refused or failed record means nothing is sent; any exception is
    ''' logged with the key masked.
    ''' </summary>
    Public Sub EnvioSmsReportePuntosMostrador(MensajeReportePuntos As String, TelefonoMovilReportePuntos As String)
        ' Symbols are stripped before the cut, so the 160-character limit applies to the cleaned
        ' text, and that same text is both recorded and sent.
        MensajeReportePuntos = Microsoft.VisualBasic.Left(QuitarSignos(MensajeReportePuntos), 160)
        Dim DominioWebApiResultado As String
        Dim FechaEnvio As String = FechaApiSql(Year(Now), Month(Now), Now.Day.ToString, Hour(Now), Minute(Now), Second(Now))
        DominioWebApiResultado = variables.WebApiZalrotor & "sms/GrabarEnvioSMS.asp?ApiKey=" & variables.ApiKey & ""
        Try
            Dim CadenaSeguridad As String
            DominioWebApiResultado = DominioWebApiResultado & "&IdFarmacia=" & variables.IdFarmacia & ""
            DominioWebApiResultado = DominioWebApiResultado & "&NombreEquipo=" & variables.NombreEquipo & ""
            DominioWebApiResultado = DominioWebApiResultado & "&IdEnvioSMS=0"
            DominioWebApiResultado = DominioWebApiResultado & "&IdUsuario=" & variables.IdUsuario
            DominioWebApiResultado = DominioWebApiResultado & "&FechaEnvio=" & FechaEnvio & ""
            DominioWebApiResultado = DominioWebApiResultado & "&TextoEnvio=" & MensajeReportePuntos & ""
            ' Price and total carry the same cost because the record is for one message; both use
            ' two decimals and no digit grouping, with the decimal mark of the current culture.
            DominioWebApiResultado = DominioWebApiResultado & "&PrecioSMS=" & FormatNumber(variables.CosteSmsReportePuntosMostrador, 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & ""
            DominioWebApiResultado = DominioWebApiResultado & "&NumeroMensajes=1"
            DominioWebApiResultado = DominioWebApiResultado & "&TotalEuros=" & FormatNumber(variables.CosteSmsReportePuntosMostrador, 2, TriState.UseDefault, TriState.UseDefault, TriState.False) & ""
            DominioWebApiResultado = DominioWebApiResultado & "&Facturado=0"
            DominioWebApiResultado = DominioWebApiResultado & "&Equipo=TARJETA FIDELIZACION - " & variables.NombreEquipo & ""
            ' The hash covers IdFarmacia, ApiKey and NombreEquipo in that order.
            CadenaSeguridad = getSHA1Hash(variables.IdFarmacia & variables.ApiKey & variables.NombreEquipo)
            DominioWebApiResultado = DominioWebApiResultado & "&CadenaSeguridad=" & CadenaSeguridad & ""

            Dim doc As New Xml.XmlDocument
            doc.XmlResolver = Nothing
            Dim NodeList As Xml.XmlNodeList
            doc.Load(DominioWebApiResultado)
            NodeList = doc.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' If the reply has no Resultado node, Item(0) is Nothing and the exception goes to the
            ' catch below.
            If NodeList.Item(0).InnerText = "OK" Then
                EnvioSMS(TelefonoMovilReportePuntos, "", "", "", MensajeReportePuntos)
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - ENVIANDO MENSAJE SMS REPORTE PUNTOS MOSTRADOR." & Replace(DominioWebApiResultado, variables.ApiKey, "***") & "." & ex.ToString, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the four numbers in order, two mobiles and then two landlines. It returns the first
    ''' one that has nine characters once spaces are removed and starts with 6 or 7, and an empty
    ''' string when none does. Only the length and the first character are checked: "612 345 678"
    ''' becomes "612345678" and is chosen, while the same number with a 34 prefix has eleven
    ''' characters and is skipped.
    ''' </summary>
    Public Function DarMovil(TelefonoMovil1 As String, TelefonoMovil2 As String, TelefonoFijo1 As String, TelefonoFijo2 As String) As String
        Dim TelefonoResultado As String = ""
        Try
            TelefonoMovil1 = Replace(QuitarEspacios(TelefonoMovil1), " ", "")
            TelefonoMovil2 = Replace(QuitarEspacios(TelefonoMovil2), " ", "")
            TelefonoFijo1 = Replace(QuitarEspacios(TelefonoFijo1), " ", "")
            TelefonoFijo2 = Replace(QuitarEspacios(TelefonoFijo2), " ", "")

            If Len(TelefonoMovil1) = 9 And (Microsoft.VisualBasic.Left(TelefonoMovil1, 1) = "6" Or Microsoft.VisualBasic.Left(TelefonoMovil1, 1) = "7") Then
                TelefonoResultado = TelefonoMovil1
            ElseIf Len(TelefonoMovil2) = 9 And (Microsoft.VisualBasic.Left(TelefonoMovil2, 1) = "6" Or Microsoft.VisualBasic.Left(TelefonoMovil2, 1) = "7") Then
                TelefonoResultado = TelefonoMovil2
            ElseIf Len(TelefonoFijo1) = 9 And (Microsoft.VisualBasic.Left(TelefonoFijo1, 1) = "6" Or Microsoft.VisualBasic.Left(TelefonoFijo1, 1) = "7") Then
                TelefonoResultado = TelefonoFijo1
            ElseIf Len(TelefonoFijo2) = 9 And (Microsoft.VisualBasic.Left(TelefonoFijo2, 1) = "6" Or Microsoft.VisualBasic.Left(TelefonoFijo2, 1) = "7") Then
                TelefonoResultado = TelefonoFijo2
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - DAR MOVIL." & ex.ToString, 0)
        End Try
        Return TelefonoResultado
    End Function

    ''' <summary>
    ''' An address is picked only if its @ is at position 3 or later, so at least two characters
    ''' come before it: "ab@x" qualifies and "a@x" does not. Email1 wins over Email2, and once an
    ''' address is chosen Email2 is not tried. A chosen address that then fails ValidateEmail, such
    ''' as "ab@", therefore gives an empty string.
    ''' </summary>
    Public Function DireccionEmail(Email1 As String, Email2 As String) As String
        Dim PosicionArroba1, PosicionArroba2 As Integer
        Dim EmailResultado As String = ""
        PosicionArroba1 = InStr(Email1, "@")
        PosicionArroba2 = InStr(Email2, "@")
        If PosicionArroba1 > 2 Then
            EmailResultado = Email1
        ElseIf PosicionArroba2 > 2 Then
            EmailResultado = Email2
        End If
        If ValidateEmail(EmailResultado) Then
            Return EmailResultado
        Else
            Return ""
        End If
    End Function

    Public Function ValidateEmail(email As String) As Boolean
        Dim EmailMatch As System.Text.RegularExpressions.Match
        ' The pattern only asks for one or more non-@ characters, an @, and at least one further
        ' character of any kind; "x@y" and "x@y@z" pass, while "@y" and "x@" fail.
        Dim EmailRegex As New System.Text.RegularExpressions.Regex("^(?<user>[^@]+)@(?<host>.+)$")
        EmailMatch = EmailRegex.Match(email)
        Return EmailMatch.Success
    End Function

    ''' <summary>
    ''' Registers the executable under the current user's Run key so it starts at logon, then sets
    ''' its browser emulation value; the Run path is the working directory plus the executable name.
    ''' </summary>
    Private Sub GrabarRegistroWindows()

        Try

            Dim Reg As Microsoft.Win32.RegistryKey
            Reg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            With Reg
                .OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                Dim Ruta As String = System.IO.Directory.GetCurrentDirectory() & "\TarjetaFidelizacion.exe"
                .SetValue(NombreAplicacionRegistro, Ruta)
            End With

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - GRABAR REGISTRO WINDOWS." & ex.ToString, 0)
        End Try
        'Navegador predeterminado para ser el Internet Explorer nativo
        '---http://msdn.microsoft.com/en-us/library/ee330730%28v=vs.85%29.aspx#browser_emulation
        Try

            ' This write has its own Try, so a failure of the Run entry above doesn't prevent it,
            ' and each failure logs its own message.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", "TarjetaFidelizacion.exe", "012001", Microsoft.Win32.RegistryValueKind.DWord)
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - GRABAR REGISTRO WINDOWS - ESTABLECER EDGE NAVEGADOR." & ex.ToString, 0)
        End Try

    End Sub

    ''' <summary>
    ''' InStr works on the date turned into text with the current culture. A space after position 6
    ''' marks a time part, and the text before that space is parsed back as a date at midnight. A
    ''' midnight value converts without a time, finds no space and is returned as it is.
    ''' </summary>
    Public Function FechaCorta(FechaComprobar As Date) As Date
        Dim PosicionEspacio As Integer = InStr(FechaComprobar, " ")

        If PosicionEspacio > 6 Then
            Return (CDate(Microsoft.VisualBasic.Left(FechaComprobar, PosicionEspacio - 1)))
        Else
            Return FechaComprobar
        End If


    End Function


    ''' <summary>
    ''' Sends SqlTexto as a UTF-8 JSON body with the given method and returns the reply text. When
    ''' the reply begins with "[", its first and last characters are cut off, so a one-element array
    ''' "[{...}]" comes back as "{...}". Errors from SendRequest are not caught here.
    ''' </summary>
    Public Function RequestApiZalrotorNet(SqlTexto As String, UrlApiRequest As String, MetodoRequest As String)

        Dim myUtf8JsonData As Byte() = System.Text.Encoding.UTF8.GetBytes(SqlTexto)
        Dim responseText As String

        responseText = SendRequest(New System.Uri(UrlApiRequest), myUtf8JsonData, "application/json", MetodoRequest)
        If Microsoft.VisualBasic.Left(responseText, 1) = "[" Then
            responseText = Microsoft.VisualBasic.Right(responseText, Len(responseText) - 1)
            responseText = Microsoft.VisualBasic.Left(responseText, Len(responseText) - 1)
        End If
        Return responseText

    End Function

    ''' <summary>
    ''' Sets ContentLength to the byte count before the body is written, and the body must be fully
    ''' written before GetResponse is called. A non-success HTTP status makes GetResponse throw, and
    ''' the exception reaches the caller.
    ''' </summary>
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim request As WebRequest = WebRequest.Create(uri)
        request.ContentLength = jsonDataBytes.Length
        request.ContentType = contentType
        request.Method = method

        Using requestStream = request.GetRequestStream()
            requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
            requestStream.Close()

            Using responseStream = request.GetResponse().GetResponseStream()
                Using reader As StreamReader = New StreamReader(responseStream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

    Private Sub Principal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        WindowState = FormWindowState.Maximized
        BackColor = Color.White

        Width = Inicio.Width
        Height = Inicio.Height

        'Panel Titulo Principal
        Inicio.LabelTituloAplicacion.Text = TextoFormulario

        'ComprobarVersion
        ButtonComprobarVersion.ForeColor = ColorTexto
        With ButtonComprobarVersion
            .ForeColor = ColorTextoButton
            .BackColor = ColorFondoButton
            .Font = TipoLetra14
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        ' The version check runs inside the load handler on the UI thread, so the form finishes
        ' loading only after the server replies or the request fails.
        ComprobarVersion()


        Dim ScreenResolucionGrafica As Screen = Screen.PrimaryScreen
        Inicio.Panel1.Width = ScreenResolucionGrafica.Bounds.Width


    End Sub

    ''' <summary>
    ''' Asks the server for the latest version of this application. On an OK reply it stores the
    ''' version and the download file name, resets WebApiZalrotor from ApiUrl and starts
    ''' TimerInicio. A reply other than OK shows the retry button, while an exception is only logged
    ''' and leaves the button hidden.
    ''' </summary>
    Public Sub ComprobarVersion()

        Dim DominioWebApiResultado As String = ""
        Dim ArchivoNuevaVersionResultado As String
        Dim ArchivoNuevaVersion86Resultado As String
        Dim VersionNuevaResultado As String

        Try
            VersionNuevaResultado = ""
            ArchivoNuevaVersionResultado = ""
            ArchivoNuevaVersion86Resultado = ""
            Dim Ahora As String = Replace(Now.ToString, " ", "")
            ' The security string hashes the current time text, with its spaces removed and sent
            ' as CadenaAhora, followed by day, month and year with no separators.
            Dim CadenaSeguridad As String = getSHA1Hash(Ahora & Now.Day.ToString & Month(Now) & Year(Now))


            DominioWebApiResultado = variables.DominioServidor & "/ComprobarVersion.asp?CadenaAhora=" & Ahora & "&CadenaSeguridad=" & CadenaSeguridad & ""
            DominioWebApiResultado = DominioWebApiResultado & "&Aplicacion=Tarjeta"

            Dim doc As New Xml.XmlDocument
            doc.XmlResolver = Nothing
            Dim NodeList As Xml.XmlNodeList
            doc.Load(DominioWebApiResultado)
            NodeList = doc.SelectNodes("/ApiZalrotor/datos/Resultado")
            If NodeList.Item(0).InnerText = "OK" Then

                NodeList = doc.SelectNodes("/ApiZalrotor/datos/VersionApi")
                VersionNuevaResultado = NodeList.Item(0).InnerText
                NodeList = doc.SelectNodes("/ApiZalrotor/datos/ArchivoNuevaVersionApi")
                ArchivoNuevaVersionResultado = NodeList.Item(0).InnerText
                NodeList = doc.SelectNodes("/ApiZalrotor/datos/ArchivoNuevaVersion86Api")
                ArchivoNuevaVersion86Resultado = NodeList.Item(0).InnerText
                NodeList = doc.SelectNodes("/ApiZalrotor/datos/ApiUrl")
                ' The links built in ConfiguracionInicialFarmacia, PuntosDisponibles,
                ' EnvioSmsReportePuntosMostrador and IraActualizar all start from this value, so
                ' they rely on this check having succeeded first.
                WebApiZalrotor = NodeList.Item(0).InnerText + "/"

                ArchivoNuevaVersion = ArchivoNuevaVersionResultado
                VersionNueva = VersionNuevaResultado

                ' TimerInicio is enabled only after a good reply, so the timed startup waits for
                ' this check; ChequearBBDD turns it off again once the routines are loaded.
                TimerInicio.Enabled = True


                ' Plataforma "86" swaps in the second file name; "00" and any other value keep the
                ' standard one set just above.
                If Plataforma = "86" Then
                    ArchivoNuevaVersion = ArchivoNuevaVersion86Resultado

                End If
                If Plataforma = "00" Then
                    ArchivoNuevaVersion = ArchivoNuevaVersionResultado

                End If
            Else
                ButtonComprobarVersion.Visible = True
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - RUTINA INICIAL- COMPROBAR VERSION. Enlace Api: " & DominioWebApiResultado & "" & ex.ToString, 0)
        End Try

    End Sub

    Private Sub _Downloader_FileDownloadComplete() Handles _Downloader.FileDownloadComplete
        '' Una vez descargado (por ejemplo) abrimos el archivo o hacemos lo que necesitemos.
        EmpezarActualizacion()
    End Sub

    Private Sub EmpezarActualizacion()
        ' Opens the file at CarpetaTemp(Carpeta) plus ArchivoNuevaVersion, the same path
        ' IraActualizar downloads to, so both must build it the same way.
        Shell("explorer.exe root = " & CarpetaTemp(Carpeta) & ArchivoNuevaVersion, AppWinStyle.NormalFocus)
        ' Both close flags are set before Inicio.Close(), as the tray-icon close handler does with
        ' ForzarCerradoAplicacion.
        CerrarAplicacion = 1
        Inicio.ForzarCerradoAplicacion = 1
        Inicio.Close()
    End Sub

    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles _Downloader.FileDownloadFailed
        MessageBox.Show("Ha ocurrido un error durante la descarga: " & ex.Message)
    End Sub

    Private Sub ButtonActualizar_Click(sender As System.Object, e As System.EventArgs)
        IraActualizar()
    End Sub

    Private Sub IraActualizar()
        ' A fresh downloader is created on each call; assigning it to the WithEvents field hooks
        ' the completion and failure handlers above to the new instance.
        _Downloader = New WebFileDownloader()
        ' The file name comes from ComprobarVersion, which must have run with an OK reply before
        ' an update starts.
        Dim UrlArchivoConRuta As String = WebApiZalrotor & "/version/" & ArchivoNuevaVersion

        _Downloader.DownloadFileWithProgress(UrlArchivoConRuta, CarpetaTemp(Carpeta) & ArchivoNuevaVersion)

    End Sub

    Private Sub ButtonComprobarVersion_Click(sender As System.Object, e As System.EventArgs) Handles ButtonComprobarVersion.Click
        ' With a 1 ms interval, the timer that a successful check enables fires at once instead of
        ' after its usual delay.
        TimerInicio.Interval = 1
        ButtonComprobarVersion.Visible = False
        ComprobarVersion()
    End Sub

    Private Sub ButtonActualizarManual_Click(sender As System.Object, e As System.EventArgs)
        IraActualizar()
    End Sub


    '-------------- DESDE API ----------------------------------------------------------

    Public Function PuntosDisponibles(NumeroTarjetaCliente)
        ' Stays 0 unless the reply is OK and holds a TotalPuntos value. Any failure therefore
        ' returns a formatted zero, which callers can't tell apart from an empty balance except
        ' through the log.
        Dim ResultadoPuntos As Decimal = 0
        Dim DominioWebApiResultado As String = ""
        Try

            Dim CadenaSeguridad As String
            Dim EnlaceApi As String
            EnlaceApi = variables.WebApiZalrotor & "PuntosDisponibles.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&DiasValidezPuntos=" & variables.DiasValidezPuntos & "&ApiKey=" & variables.ApiKey & ""
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            EnlaceApi = EnlaceApi & "&IdGrupo=" & variables.IdGrupo & ""
            EnlaceApi = EnlaceApi & "&NumeroTarjetaCliente=" & NumeroTarjetaCliente & ""
            EnlaceApi = EnlaceApi & "&HorarioFarmacia=" & variables.HorarioFarmacia & ""
            ' The hash covers server, catalogue, farmacia, super-group, key and card number in
            ' that order; DiasValidezPuntos, IdGrupo and HorarioFarmacia are sent but not hashed.
            CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey & NumeroTarjetaCliente)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

            DominioWebApiResultado = EnlaceApi

            Dim doc As New Xml.XmlDocument
            doc.XmlResolver = Nothing
            Dim NodeList As Xml.XmlNodeList
            doc.Load(EnlaceApi)
            NodeList = doc.SelectNodes("/ApiZalrotor/datos/Resultado")
            If NodeList.Item(0).InnerText <> "OK" Then

                ErrorGeneral("ERROR PRINCIPAL - PUNTOSDISPONIBLES. Enlace Api Error:" & Replace(DominioWebApiResultado, variables.ApiKey, "***") & ".", 1)
            Else
                NodeList = doc.SelectNodes("/ApiZalrotor/datos/TotalPuntos")
                ' The text is converted to Decimal using the current culture's decimal mark; a
                ' value that doesn't convert throws into the catch and leaves the result at 0.
                ResultadoPuntos = NodeList.Item(0).InnerText
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - PUNTOSDISPONIBLES. Enlace Api Error:" & Replace(DominioWebApiResultado, variables.ApiKey, "***") & "." & ex.ToString, 1)
        End Try

        ' The result always has two decimals: 12.5 becomes "12.50" or "12,50" depending on the
        ' culture.
        Return FormatNumber(ResultadoPuntos, 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

    End Function


    '-------------- FIN DESDE API ------------------------------------------------------


    '------------------ ACTUALIZACION PUNTOS SEGUNDO PLANO -----------------------------

    Public Sub ActualizarPuntosSubProceso()


        ' The timer is stopped while the worker is checked and restarted afterwards. The IsBusy
        ' test skips the start while a previous run is still going, since RunWorkerAsync throws on
        ' a busy worker.
        TimerActualizacion.Enabled = False
        If BW_Actualizacion.IsBusy <> True Then
            BW_Actualizacion.RunWorkerAsync()
        End If
        TimerActualizacion.Enabled = True

    End Sub

    ''' <summary>
    ''' The button and the update timer share this handler. Configuration is reloaded with TipoError
    ''' 0, which skips the registry writes, before the update is started.
    ''' </summary>
    Private Sub BotonActualizacion_Click(sender As System.Object, e As System.EventArgs) Handles BotonActualizacion.Click, TimerActualizacion.Tick
        ConfiguracionInicialFarmacia(0)
        ActualizarPuntosSubProceso()
    End Sub

    Private Sub BW_Actualizacion_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BW_Actualizacion.DoWork
        ' Runs on the worker thread, and only on a terminal with both TerminalUsoAutomatico and
        ' TerminalExportacion at 1. ProgramaGestion must match one of the branch names exactly,
        ' and each branch has its own Try so the log names the program whose update failed.
        If TerminalUsoAutomatico = 1 And TerminalExportacion = 1 Then
            If ProgramaGestion = "Farmatic" Then
                Try
                    ActualizarPuntosFarmatic()
                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE FARMATIC." & ex.ToString, 0)
                End Try
            End If
            If ProgramaGestion = "Next" Then
                Try
                    ActualizarPuntosNext()
                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE NEXT." & ex.ToString, 0)
                End Try
            End If


            If ProgramaGestion = "NixfarmaODBC" Then
                Try
                    ActualizarPuntosNixfarmaODBC()
                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE NIXFARMA ODBC." & ex.ToString, 0)
                End Try
            End If

            If ProgramaGestion = "Unycoop" Then
                Try

                    ' The flag is cleared before the date test, so the previous-period update is
                    ' tried at most once per setting of the flag, and only during the first
                    ' fourteen days of January.
                    If ActualizarPeriodoAnteriorUnicop = 1 Then
                        ActualizarPeriodoAnteriorUnicop = 0
                        If Month(Now) = 1 And Now.Day < 15 Then
                            ActualizarPuntosUnycoopPeriodoAnterior()
                        End If
                    End If

                    ActualizarPuntosUnycoop()

                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE UNYCOP." & ex.ToString, 0)
                End Try
            End If

            If ProgramaGestion = "UnycopODBC" Then
                Try
                    ActualizarPuntosUnycopODBC()

                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE UNYCOP ODBC." & ex.ToString, 0)
                End Try
            End If

            If ProgramaGestion = "Farmanager" Then
                Try
                    ActualizarPuntosFarmanager()

                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE FARMANAGER." & ex.ToString, 0)
                End Try
            End If

            If ProgramaGestion = "Novophar" Then
                Try
                    ActualizarPuntosNovophar()

                Catch ex As Exception
                    ErrorGeneral("FALLA LA EXPORTACION DESDE NOVOPHAR." & ex.ToString, 0)
                End Try
            End If


        End If


    End Sub

    '------------------ FIN ACTUALIZACION PUNTOS SEGUNDO PLANO -------------------------


End Class
