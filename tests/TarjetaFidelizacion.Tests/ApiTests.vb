Imports Microsoft.Win32

Public Class ApiTests
    Inherits PruebaConEntorno

    <Fact>
    Public Sub ComprobarVersionTomaLaDireccionDeLaApiYSigueConLaIdentificacion()
        ' Cleared so that the assertion passes only if the start's version check writes the API
        ' address itself.
        variables.WebApiZalrotor = ""
        Entorno.Arrancar()
        Assert.Equal(E.Api.Base & "/api/", variables.WebApiZalrotor)
    End Sub

    <Fact>
    Public Sub ComprobarVersionRechazadaMuestraElBotonQueVuelveAComprobar()
        variables.DominioServidor = E.Api.Base & "/desconocido"
        variables.WebApiZalrotor = ""
        Entorno.EnUi(Sub() Entorno.Forms.Inicio.Show())
        Assert.True(Entorno.EnUi(Function() Entorno.Forms.principal.ButtonComprobarVersion.Visible))
        Assert.False(Entorno.EnUi(Function() Entorno.Forms.principal.TimerInicio.Enabled))
        ' The API answers again: the button checks the version again and the start goes on.
        variables.DominioServidor = E.Api.Base
        Entorno.EnUi(Sub() Entorno.Forms.principal.ButtonComprobarVersion.PerformClick())
        Assert.Equal(E.Api.Base & "/api/", variables.WebApiZalrotor)
        Entorno.EsperarMenuTarjeta()
    End Sub

    <Fact>
    Public Sub ConfiguracionInicialFarmaciaCargaLaFarmaciaYSusCadenas()
        E.CargarFarmacia("100001", 1)
        Assert.Equal("Farmacia Farmatic", variables.NombreFarmacia)
        Assert.Equal("Farmatic", variables.ProgramaGestion)
        Assert.Equal("CLAVE100001", variables.ApiKey)
        Assert.Equal("2700", variables.InicioTarjetas)
        Assert.Equal(13, variables.LongitudTarjeta)
        Assert.Equal(#12/31/2026#, variables.OfertaEntreFechasHasta)
        Assert.Equal("http://127.0.0.1:8090/mostrador/", variables.WebServer)
        Assert.Equal(60000, variables.IntervaloExportacion)
        Assert.Equal(E.Api.Base & "/api1/", variables.WebApiZalrotor)
        Assert.Equal(E.Api.Base & "/api1ventas/", variables.WebApiZalrotorVentas)
        Assert.Equal("Data Source = 127.0.0.1,14330; initial catalog = Farmatic; User ID=sa; Password=clave", variables.CadenaLocal)
        Assert.Equal("Data Source = 127.0.0.1,14330; initial catalog = Consejo; User ID=sa; Password=clave", variables.CadenaDatosConsejo)
        ' Loading also registers the program to start with the session and sets its
        ' browser-emulation entry, both under the current user's hive.
        Assert.EndsWith("TarjetaFidelizacion.exe", Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run").GetValue(variables.NombreAplicacionRegistro))
        Assert.NotNull(Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", "TarjetaFidelizacion.exe", Nothing))
        ' A second load keeps the rewritten addresses as they are.
        E.CargarFarmacia("100001")
        Assert.Equal(E.Api.Base & "/api1/", variables.WebApiZalrotor)
    End Sub

    ''' <summary>
    ''' Each row pairs a pharmacy id with the exact connection string the program must build for
    ''' that pharmacy's management program.
    ''' </summary>
    <Theory>
    <InlineData("100004", "Dsn=Nixfarma;uid=nixfarma;pwd=clave;")>
    <InlineData("100006", "Dsn=***NOMBREODBC***;uid=;pwd=clave;")>
    <InlineData("100007", "Data Source = 127.0.0.1; Port=13306; initial catalog = farmanager; User ID=farmanager; Password=clave")>
    Public Sub ConfiguracionInicialFarmaciaArmaLaCadenaDeCadaPrograma(IdFarmacia As String, Cadena As String)
        E.CargarFarmacia(IdFarmacia)
        Assert.Equal(Cadena, variables.CadenaLocal)
    End Sub

    <Fact>
    Public Sub UnaFarmaciaDesconocidaTerminaEnErrorGeneral()
        ' An id the API does not have ends on the error screen, whose text carries the error type
        ' passed, here 1.
        E.CargarFarmacia("100999", 1)
        Assert.Contains("ERROR CONFIGURACION DE FARMACIA 1", Entorno.EnUi(Function() Entorno.Forms.PantallaError.TextBoxTextoError.Text))
    End Sub

    <Fact>
    Public Sub ErrorGeneralGuardaElInformeYMuestraLaPantallaDeErrorDentroDeInicio()
        Entorno.Arrancar()
        E.CargarFarmacia("100001")
        Entorno.ErrorGeneral("FALLO DE PRUEBA, con acentos: canción")
        ' Exactly one report must reach the API. Its text loses the comma that the screen keeps,
        ' while the accents survive in both.
        Dim Informe = Assert.Single(E.Api.Errores)
        Assert.Equal("FALLO DE PRUEBA con acentos: canción", Informe("TextoError"))
        Entorno.EnUi(Sub()
                         Dim Pantalla = Entorno.Forms.PantallaError
                         Assert.True(Pantalla.Visible)
                         Assert.Same(Entorno.Forms.Inicio, Pantalla.MdiParent)
                         Assert.Equal("FALLO DE PRUEBA, con acentos: canción", Pantalla.TextBoxTextoError.Text)
                     End Sub)
        Entorno.EnUi(Sub() Entorno.Forms.PantallaError.ButtonCerrar.PerformClick())
        ' With Cerrar 1, the close button ends the whole application, so no Inicio stays open.
        Assert.Empty(Entorno.Abiertos(Of Inicio)())
        Assert.Equal(1, variables.CerrarAplicacion)
    End Sub

    <Fact>
    Public Sub LaPantallaDeErrorVuelveAComprobarAlCumplirSuTiempo()
        Entorno.Arrancar()
        Entorno.ErrorGeneral("SIN CONEXION")
        Entorno.EnUi(Sub()
                         ' The file and the timer change are made in one UI call, so the timer
                         ' cannot tick before the invalid file exists.
                         IO.File.WriteAllText(Entorno.ArchivoIdentificacion, "VPN100001123456" & "11")
                         ' A short interval makes the recheck happen well within Esperar's 20
                         ' seconds.
                         Entorno.Forms.PantallaError.TimerVolverComprobar.Interval = 200
                     End Sub)
        Assert.True(Entorno.Esperar(Function() Not Application.OpenForms.OfType(Of PantallaError)().Any()))
        ' principal's start check runs again: it rewrites the invalid file. Closing alone, the screen
        ' leaves no paint to a disposed form on the UI thread (Entorno fails the test on one).
        Assert.True(Entorno.Esperar(Function() IO.File.ReadAllText(Entorno.ArchivoIdentificacion).StartsWith("xxxxxxxxxx")))
    End Sub

    <Fact>
    Public Sub EnLaVersionWebErrorGeneralSoloMuestraUnMensaje()
        E.CargarFarmacia("100001")
        variables.UsoVersionWeb = 1
        Entorno.EnUi(Sub() Entorno.Forms.Inicio.Show())
        ' In the web version ErrorGeneral blocks on a message box, so it is answered with OK to
        ' let the call return.
        Dim Texto = Mensajes.ResponderMensaje(Sub() Entorno.Forms.principal.ErrorGeneral("FALLO WEB", 1), DialogResult.OK)
        Assert.Contains("FALLO WEB", Texto)
        Assert.Empty(E.Api.Errores)
        Assert.Empty(Entorno.Abiertos(Of PantallaError)())
    End Sub

    <Fact>
    Public Sub EnvioSMSEnviaAlPrimerMovil()
        E.CargarFarmacia("100001")
        Entorno.EnUi(Sub()
                         ' In the first call the SMS goes to 612 345 678, not the 912 number, with
                         ' its spaces stripped. The second call has no mobile and sends nothing,
                         ' so exactly one SMS is recorded.
                         Entorno.Forms.principal.EnvioSMS("912 345 678", "612 345 678", "712345678", "", "Tiene 10 puntos")
                         Entorno.Forms.principal.EnvioSMS("912345678", "", "", "", "Sin movil")
                     End Sub)
        Dim Sms = Assert.Single(E.Api.SmsEnviados)
        Assert.Equal("612345678", Sms("Telefono"))
        Assert.Equal("Tiene 10 puntos", Sms("MensajeSMS"))
    End Sub

    <Fact>
    Public Sub EnvioSmsReportePuntosMostradorGrabaYEnvia()
        E.CargarFarmacia("100001")
        Entorno.EnUi(Sub() Entorno.Forms.principal.EnvioSmsReportePuntosMostrador("Sus puntos: 25", "654321987"))
        Assert.Equal("Sus puntos: 25", Assert.Single(E.Api.SmsGrabados)("TextoEnvio"))
        Assert.Equal("654321987", Assert.Single(E.Api.SmsEnviados)("Telefono"))
    End Sub

    <Fact>
    Public Sub PuntosDisponiblesDaElSaldoDeLoRegistrado()
        E.CargarFarmacia("100001")
        Entorno.EnUi(Sub()
                         Dim P = Entorno.Forms.principal
                         ' For card …017, the 10.00 and 2.50 lines add up to the expected 12,50.
                         ' This shows the line dated 400 days back is left out, and the 4.00 on
                         ' card …024 is not counted.
                         P.GrabarLineaVenta(1, "", 10, 0, Now, "100001", "2700000000017", 1, "123456", "Crema", 1, "10.00", "10,00", "0,00", "10,00", "10,00", "10,0000", 1)
                         P.GrabarLineaVenta(1, "", 11, 0, Now, "100001", "2700000000017", 1, "123457", "Jarabe", 1, "2.50", "2,50", "0,00", "2,50", "2,50", "2,5000", 1)
                         P.GrabarLineaVenta(1, "", 12, 0, Now, "100001", "2700000000024", 1, "123458", "Gasas", 1, "4.00", "4,00", "0,00", "4,00", "4,00", "4,0000", 1)
                         P.GrabarLineaVenta(1, "", 9, 0, Now.AddDays(-400), "100001", "2700000000017", 1, "123459", "Antigua", 1, "8.00", "8,00", "0,00", "8,00", "8,00", "8,0000", 1)
                     End Sub)
        Assert.Equal("12,50", Entorno.EnUi(Function() Entorno.Forms.principal.PuntosDisponibles("2700000000017")))
    End Sub

    <Fact>
    Public Sub GrabarTablaExportacionesGuardaUltimoCN()
        E.CargarFarmacia("100001")
        variables.UltimoCN = "654321"
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarTablaExportaciones())
        Assert.Equal("654321", E.Api.Exportaciones("100001")("UltimoCN"))
        Assert.Equal("654321", variables.UltimoCN)
    End Sub

    <Fact>
    Public Sub InicioPreguntaAntesDeCerrarYCancelarLoMantieneAbierto()
        Entorno.EnUi(Sub()
                         Entorno.Forms.Inicio.Show()
                         ' With 0, closing Inicio asks first. Entorno's cleanup sets it to 1 so
                         ' that forms close without asking.
                         Entorno.Forms.Inicio.ForzarCerradoAplicacion = 0
                     End Sub)
        Dim Texto = Mensajes.ResponderMensaje(Sub() Entorno.Forms.Inicio.Close(), DialogResult.Cancel)
        Assert.Contains("¿Desea cerrar", Texto)
        Assert.Single(Entorno.Abiertos(Of Inicio)())
        Assert.Equal(0, variables.CerrarAplicacion)
    End Sub

    <Fact>
    Public Sub ElMenuDeLaBandejaCierraSinPreguntar()
        Entorno.EnUi(Sub()
                         Entorno.Forms.Inicio.Show()
                         Entorno.Forms.Inicio.ForzarCerradoAplicacion = 0
                         Dim P = Entorno.Forms.principal
                         Assert.Same(P.ContextMenuNotify, P.NotifyIconTarjeta.ContextMenuStrip)
                         Assert.True(P.NotifyIconTarjeta.Visible)
                         ' The tray item closes the application without any message box, even with
                         ' ForzarCerradoAplicacion at 0, since the test answers none.
                         P.CerrarAplicacionNotifyIcon.PerformClick()
                     End Sub)
        Assert.Empty(Entorno.Abiertos(Of Inicio)())
    End Sub
End Class
