Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends the last sale line's id and time to GrabarMarcadorLineaVenta.asp. A FechaUltimaVenta
    ''' that IsDate rejects is sent as an empty parameter rather than raising an error.
    ''' </summary>
    Public Sub GrabarMarcadorLineaVenta(IdVenta, IdFarmacia, FechaUltimaVenta)
        Dim Enlace As String = ""
        Try
            Dim Cadena As String
            Dim FechaUltimaVentaString As String
            FechaUltimaVentaString = ""
            If IsDate(FechaUltimaVenta) = True Then
                ' The date is split into year, month, day, hour, minute and second, and
                ' FechaApiSql builds the text the API receives from those parts.
                FechaUltimaVentaString = FechaApiSql(Year(FechaUltimaVenta), Month(FechaUltimaVenta), FechaUltimaVenta.Day.ToString, Hour(FechaUltimaVenta), Minute(FechaUltimaVenta), Second(FechaUltimaVenta))
            End If
            Enlace = WebApiZalrotor & "GrabarMarcadorLineaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
            Enlace = Enlace & "&IdFarmacia=" & IdFarmacia & ""
            Enlace = Enlace & "&IdSuperGrupo=" & IdSuperGrupo & ""
            Enlace = Enlace & "&IdVenta=" & IdVenta & ""
            Enlace = Enlace & "&FechaUltimaVenta=" & FechaUltimaVentaString & ""
            Enlace = Enlace & "&HorarioFarmacia=" & HorarioFarmacia & ""
            ' The hash covers server, catalog, pharmacy, supergroup and key but not IdVenta or the
            ' date, so those two values do not change CadenaSeguridad.
            Cadena = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            Enlace = Enlace & "&CadenaSeguridad=" & Cadena & ""
            Dim oXML As New Xml.XmlDocument
            Dim Registros As Xml.XmlNodeList
            oXML.Load(Enlace)
            Registros = oXML.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' If the reply has no Resultado node, Item(0) returns Nothing and InnerText throws, so
            ' the Catch logs message (2) instead of (1).
            If Registros.Item(0).InnerText <> "OK" Then
                ' Replace masks only the exact text "&ApiKey=" followed by the key value; the rest
                ' of the link is logged unchanged.
                ErrorGeneral("FALLA EXPORTACIONES GRABAR MARCADOR LINEA VENTA(1). ENLACE API=" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "", 1)
            End If
        Catch ex As Exception
            ErrorGeneral("FALLA EXPORTACIONES GRABAR MARCADOR LINEA VENTA(2).  ENLACE API=" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "" & ex.ToString & ".", 1)
        End Try
    End Sub
    ''' <summary>
    ''' Records a point redemption for a card and sale through GrabarCanjeo.asp. Its hash is built
    ''' from pharmacy, supergroup, sale, card number, validity days and key, so the server can check
    ''' those fields.
    ''' </summary>
    Private Sub GrabarCanjeo(IdFarmacia, IdVenta, ImporteNeto, NumeroTarjeta, IdVendedorRedimir)
        Dim Enlace As String = ""
        Dim Cadena As String
        Try
            Enlace = WebApiZalrotor & "GrabarCanjeo.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
            Enlace = Enlace & "&IdFarmacia=" & IdFarmacia & ""
            Enlace = Enlace & "&IdSuperGrupo=" & IdSuperGrupo & ""
            Enlace = Enlace & "&IdVenta=" & IdVenta & ""
            Enlace = Enlace & "&IdVendedorRedimir=" & IdVendedorRedimir & ""
            Enlace = Enlace & "&ImporteNeto=" & ImporteNeto & ""
            Enlace = Enlace & "&NumeroTarjeta=" & NumeroTarjeta & ""
            Enlace = Enlace & "&RelacionPuntosEuros=" & RelacionPuntosEuros & ""
            Enlace = Enlace & "&DiasValidezPuntos=" & DiasValidezPuntos & ""
            Enlace = Enlace & "&CodigoCanjeoAutomatico=" & CodigoCanjeoAutomatico & ""
            Cadena = getSHA1Hash(IdFarmacia & IdSuperGrupo & IdVenta & NumeroTarjeta & DiasValidezPuntos & ApiKey)
            Enlace = Enlace & "&CadenaSeguridad=" & Cadena & ""
            Dim oXML As New Xml.XmlDocument
            Dim Registros As Xml.XmlNodeList
            Dim Resultado As String
            ' Preset to "KO" so that any value other than an explicit "OK" reply counts as a
            ' failure.
            Resultado = "KO"
            oXML.Load(Enlace)
            Registros = oXML.SelectNodes("/ApiZalrotor/datos/Resultado")
            Resultado = Registros.Item(0).InnerText
            If Resultado <> "OK" Then
                ErrorGeneral("FALLA EXPORTACIONES GRABAR CANJEO. ENLACE API=" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "", 1)
            End If
        Catch ex As Exception
            ErrorGeneral("FALLA EXPORTACIONES GRABAR CANJEO(2). ENLACE API=" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "." & ex.ToString, 1)
        End Try
    End Sub
    ''' <summary>
    ''' Start-up chain. It reads the identity file, checks it, loads the pharmacy configuration and
    ''' fetches the last codes, friend pharmacies and invalid codes. Finally it sets up the main
    ''' window. Any failure sets contadorerror to 1, and each later step is skipped.
    ''' </summary>
    Public Sub RutinaInicial()
        Dim contadorerror As Integer
        Dim ObjetoLectura
        Dim LecturaReal As Integer
        contadorerror = 1
        BasesChequeadas = 0
        Erroridentificacion = 1
        Dim HoraPrimeroSegundos As Date
        HoraPrimeroSegundos = Now
        Dim SerialDiscoDuro As String
        SerialDiscoDuro = ""
        Dim fso1
        ' Late-bound FileSystemObject; in the OpenTextFile call below, mode 1 opens the file for
        ' reading only.
        fso1 = CreateObject("Scripting.FileSystemObject")
        LecturaReal = 0
        ' When the file is missing, LecturaReal stays 0, so the form closes, MenuTarjeta is shown
        ' and no other step runs.
        If (fso1.FileExists(CarpetaTemp(Carpeta) & "IdFarmacia.txt")) Then
            ObjetoLectura = fso1.OpenTextFile(CarpetaTemp(Carpeta) & "IdFarmacia.txt", 1)
            LecturaReal = 1
        Else
            LecturaReal = 0
            Me.Close()
            MenuTarjeta.Show()
        End If
        If LecturaReal = 1 Then
            Try
                Dim IdentificacionTerminal As String
                ' Fixed layout read in order: 3 characters of terminal identification, a
                ' 6-character IdFarmacia, a 6-character check value, a 1-character export flag and
                ' a 1-character automatic-use flag.
                IdentificacionTerminal = ObjetoLectura.Read(3)
                IdFarmacia = ObjetoLectura.Read(6)
                Dim FarmaciaMontada As String
                FarmaciaMontada = ObjetoLectura.Read(6)
                Dim Termimal As String
                Termimal = ObjetoLectura.Read(1)
                If Termimal = "1" Then
                    TerminalExportacion = 1
                Else
                    TerminalExportacion = 0
                End If
                'esto que viene a continuación es para usar el "1" cuando una miniestación con override (sin alterado) va a exportar siempre y solo la miniestación atendida (PDALINK)
                'en el resto de miniestaciones se cogerá el 31/10 de más a mas para mirar si está exportando, es decir, funcionamiento normal anterior.
                Termimal = ObjetoLectura.Read(1)
                If Termimal = "1" Then
                    TerminalUsoAutomatico = 1
                Else
                    TerminalUsoAutomatico = 0
                End If
                ' Closed before validation so the branches below can overwrite the same file.
                ObjetoLectura.Close()
                Dim FarmaciaCalculada As String
                ' The check value is the last six digits of IdFarmacia times 1971. Example:
                ' IdFarmacia 000123 gives 123 × 1971 = 242433, which is already six characters
                ' long.
                FarmaciaCalculada = CStr(CLng(IdFarmacia) * 1971)
                FarmaciaCalculada = Strings.Right(FarmaciaCalculada, 6)
                ' Only 4- and 5-digit products are zero-padded. For example, IdFarmacia 5 gives
                ' 9855, which becomes "009855"; shorter products stay as they are.
                If Len(FarmaciaCalculada) = 4 Then
                    FarmaciaCalculada = "00" & FarmaciaCalculada
                End If
                If Len(FarmaciaCalculada) = 5 Then
                    FarmaciaCalculada = "0" & FarmaciaCalculada
                End If
                ' Both conditions must hold: the first three characters must read "VPN" and the
                ' stored check value must equal the computed one.
                If IdentificacionTerminal = "VPN" And FarmaciaMontada = FarmaciaCalculada Then
                    Erroridentificacion = 0
                    contadorerror = 0
                Else
                    Erroridentificacion = 1
                    contadorerror = 1
                    Dim VolverIntentar
                    VolverIntentar = CreateObject("Scripting.FileSystemObject")
                    Dim Destino
                    ' CreateTextFile with True replaces the existing file. On a later start the
                    ' first three characters read back are no longer "VPN", so that start is sent
                    ' to MenuTarjeta again.
                    Destino = VolverIntentar.CreateTextFile(CarpetaTemp(Carpeta) & "IdFarmacia.txt", True)
                    Destino.WriteLine("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                    Destino.Close()
                    ' Me.Close does not end this method. Setting contadorerror to 1 above is what
                    ' keeps the remaining steps from running.
                    Me.Close()
                    MenuTarjeta.Show()
                End If
            Catch ex As Exception
                ' Reached when reading or converting fails, for example when CLng cannot parse
                ' IdFarmacia; the file is reset just as in a failed check.
                contadorerror = 1
                Dim VolverIntentar
                VolverIntentar = CreateObject("Scripting.FileSystemObject")
                Dim Destino
                Destino = VolverIntentar.CreateTextFile(CarpetaTemp(Carpeta) & "IdFarmacia.txt", True)
                Destino.WriteLine("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                Destino.Close()
                Me.Close()
                Me.Visible = False
                MenuTarjeta.Show()
            End Try
            If contadorerror = 0 Then
                ' FarmaciaPar is only ever set to 1 here and is never cleared, so an odd
                ' IdFarmacia leaves its earlier value unchanged.
                If CLng(IdFarmacia) Mod 2 = 0 Then
                    FarmaciaPar = 1
                End If
                ' A six-character IdFarmacia is required before ConfiguracionInicialFarmacia runs;
                ' any other length stops the chain.
                If Len(IdFarmacia) = 6 Then
                    ConfiguracionInicialFarmacia(1)
                Else
                    contadorerror = 1
                End If
            End If
            If contadorerror = 0 Then
                Try
                    ' Defaults are set first, so they stay in place when the reply's Resultado is
                    ' not "OK".
                    UltimoCN = "000000"
                    UltimoCodigoLabor = "AAAAA"
                    UltimoCodigoEspepara = "000000"
                    UltimoCodigoActi = 0
                    UltimoCodigoGrupoHomogeneo = "A"
                    Dim Cadena As String
                    Cadena = getSHA1Hash(IdFarmacia)
                    Dim Enlace As String = ""
                    Enlace = WebApiZalrotor & "UltimoCN.asp?IdFarmacia=" & IdFarmacia & "&CadenaSeguridad=" & Cadena & ""
                    Enlace = Enlace & "&NombreEquipo=TARJETA FIDELIZACION - " & NombreEquipo & "&Version=" & Version
                    Enlace = Enlace & "&HorarioFarmacia=" & HorarioFarmacia
                    Dim oXML As New Xml.XmlDocument
                    Dim Registros As Xml.XmlNodeList
                    oXML.Load(Enlace)
                    Registros = oXML.SelectNodes("/ApiZalrotor/datos/Resultado")
                    If (Registros.Item(0).InnerText = "OK") Then
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/UltimoCN")
                        UltimoCN = (Registros.Item(0).InnerText)
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/UltimoCodigoLabor")
                        UltimoCodigoLabor = (Registros.Item(0).InnerText)
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/UltimoCodigoEspepara")
                        UltimoCodigoEspepara = (Registros.Item(0).InnerText)
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/UltimoCodigoActi")
                        ' The InnerText is converted implicitly; text that cannot be converted to
                        ' a number throws, and the Catch then stops the chain.
                        UltimoCodigoActi = (Registros.Item(0).InnerText)
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/UltimoCodigoGrupoHomogeneo")
                        UltimoCodigoGrupoHomogeneo = (Registros.Item(0).InnerText)
                    End If
                Catch ex As Exception
                    contadorerror = 1
                    ErrorGeneral("ERROR PRINCIPAL - RUTINA INICIAL- ERROR AL COMPROBAR ULTIMOCN." & ex.ToString, 1)
                End Try
            End If
            If contadorerror = 0 Then
                ' ProductosOtrasFarmacias catches its own errors and never changes contadorerror,
                ' so the invalid-codes step runs even if it fails.
                ProductosOtrasFarmacias()
            End If
            If contadorerror = 0 Then
                Try
                    CadenaCodigosNoValidos = ""
                    Dim Enlace As String = ""
                    Dim Cadena As String
                    CadenaCodigosNoValidos = ""
                    Cadena = getSHA1Hash(IdFarmacia)
                    Enlace = WebApiZalrotor & "CodigosNoValidos.asp?IdFarmacia=" & IdFarmacia & "&CadenaSeguridad=" & Cadena & ""
                    Enlace = Enlace & "&Servidor=" & ServidorTarjeta & "&CatalogoGestionPro=" & CatalogoGestionPro
                    Dim oXML As New Xml.XmlDocument
                    Dim Registros As Xml.XmlNodeList
                    oXML.Load(Enlace)
                    Registros = oXML.SelectNodes("/ApiZalrotor/datos/Resultado")
                    If (Registros.Item(0).InnerText = "OK") Then
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/CodigosNoValidosGenerales")
                        ' The general list and the pharmacy-specific list are joined directly,
                        ' with no separator added between them.
                        CadenaCodigosNoValidos = (Registros.Item(0).InnerText)
                        Registros = oXML.SelectNodes("/ApiZalrotor/datos/CodigosNoValidosFarmacia")
                        CadenaCodigosNoValidos = CadenaCodigosNoValidos & (Registros.Item(0).InnerText)
                    End If
                Catch ex As Exception
                    contadorerror = 1
                    ErrorGeneral("ERROR PRINCIPAL - RUTINA INICIAL- ERROR AL GENERAR CADENA CODIGOS NO VALIDOS." & ex.ToString, 1)
                End Try
            End If
            If contadorerror = 0 Then
                Try
                    ' Marks the routines as loaded before the window text is changed, even if the
                    ' steps that follow throw.
                    RutinasCargadas = 1
                    TextoFormulario = TextoFormulario & " " & NombreGrupo
                    Inicio.Text = TextoFormulario
                    Inicio.LabelTituloAplicacion.Text = TextoFormulario & " - Versión " & Version & " (" & Plataforma & ") - Punto de venta : " & NombreComercialLargo & "."
                    ' In web mode this form closes and Inicio becomes a fixed-size frame without
                    ' Panel1, hosting NavegadorTarjeta as an MDI child; otherwise no change is
                    ' made.
                    If UsoVersionWeb = 1 Then
                        Me.Close()
                        Inicio.FormBorderStyle = FormBorderStyle.FixedSingle
                        Inicio.Text = Inicio.LabelTituloAplicacion.Text
                        Inicio.Panel1.Visible = False
                        Inicio.Icon = My.Resources.imh2
                        NavegadorTarjeta.MdiParent = Inicio
                        NavegadorTarjeta.Show()
                    Else
                    End If
                Catch ex As Exception
                    contadorerror = 1
                    ErrorGeneral("ERROR PRINCIPAL - RUTINA INICIAL- ERROR EN PASO FINAL ABRIENDO PUNTO DE VENTA." & ex.ToString, 1)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both the button click and the start-up timer tick.
    ''' </summary>
    Private Sub ButtonRutinaInicial_Click(sender As Object, e As EventArgs) Handles ButtonRutinaInicial.Click, TimerInicio.Tick
        ' The timer is switched off first so that the tick triggers ChequearBBDD only once.
        TimerInicio.Enabled = False
        ChequearBBDD()
    End Sub
    ''' <summary>
    ''' Queries FarmaciasAmigas.asp with the pharmacy, supergroup, group and export values and reads
    ''' CantidadFarmaciasAmigas when the reply is "OK".
    ''' </summary>
    Private Sub ProductosOtrasFarmacias()
        Dim Enlace As String
        Enlace = WebApiZalrotor & "FarmaciasAmigas.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
        Try
            Dim Cadena As String
            Dim Segundos As Integer
            Enlace = Enlace & "&IdFarmacia=" & IdFarmacia & ""
            Enlace = Enlace & "&IdSuperGrupo=" & IdSuperGrupo & ""
            Enlace = Enlace & "&IdGrupo=" & IdGrupo & ""
            ' The current second times 71 gives a value from 0 to 4189; at second 10 it is 710.
            ' The value is both sent and hashed, so the server can recompute the hash.
            Segundos = Second(Now()) * 71
            Enlace = Enlace & "&SegundoAhora=" & Segundos & ""
            Enlace = Enlace & "&Exportacion=" & Exportacion & ""
            Cadena = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & ApiKey & IdSuperGrupo & Segundos & Exportacion)
            Enlace = Enlace & "&CadenaSeguridad=" & Cadena & ""
            Dim oXML As New Xml.XmlDocument
            Dim Registros As Xml.XmlNodeList
            Dim cuantos As Integer
            oXML.Load(Enlace)
            Registros = oXML.SelectNodes("/ApiZalrotor/datos/Resultado")
            If Registros.Item(0).InnerText = "OK" Then
                Registros = oXML.SelectNodes("/ApiZalrotor/datos/CantidadFarmaciasAmigas")
                cuantos = (Registros.Item(0).InnerText)
            End If
        Catch ex As Exception
            ' Logs with 0 as the second ErrorGeneral argument, where the other calls in this class
            ' pass 1, and does not stop RutinaInicial.
            ErrorGeneral("ERROR PRINCIPAL - PRODUCTOS OTRAS FARMACIAS. Enlace Api Error:" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "." & ex.ToString, 0)
        End Try
    End Sub

End Class
