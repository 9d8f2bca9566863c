''' <summary>
''' Holds application-wide state in a standard module: identifiers, client and offer data, export
''' counters, server and catalog names, and fixed fonts and colors. Members are reachable without
''' qualification, as ErrorGeneral uses both IdFarmacia and variables.IdFarmacia, so every form
''' reads and writes the same single copy. Field initializers run in declaration order when any
''' member is first used, which lets later colors copy earlier ones. Fields without an initializer
''' start at their type's default (Nothing, 0 or False) until other code assigns them.
''' </summary>
Module variables
    Public InicioTarjetas As String
    Public CosteSms As Decimal
    Public CosteSmsReportePuntosMostrador As Decimal
    Public z As Integer
    Public CadenaDatosConsejo As String
    Public CadenaLocal As String
    Public UnidadesDesde As Integer
    Public UnidadesHasta As Integer
    Public AplicarRestoLineas As Integer
    Public DiasSemana As String
    Public HorasDia As String
    ''' <summary>
    ''' ErrorGeneral copies RegistrosExportacionLineaVenta here on every call, including in web
    ''' mode.
    ''' </summary>
    Public RegistrosExportados As Integer
    Public RutinasCargadas As Integer
    ''' <summary>
    ''' ErrorGeneral with Cerrar = 1 resets BasesChequeadas to 0 and sets ErrorConexion to 1.
    ''' </summary>
    Public BasesChequeadas As Integer
    Public ErrorConexion As Integer
    Public VecesConexion As Integer
    Public CNValido As Boolean
    Public IdImprimir As Decimal
    Public IdUsuario As String
    ''' <summary>
    ''' IdFarmacia and ApiKey go both into the error report's query string and into its
    ''' CadenaSeguridad hash.
    ''' </summary>
    Public IdFarmacia As String
    Public ApiKey As String
    ''' <summary>
    ''' Sent as a number in the HorarioFarmacia parameter of error reports.
    ''' </summary>
    Public HorarioFarmacia As Integer

    Public PeriodosExportacion As Integer
    Public UsoTarjetaVirtual As Integer
    ''' <summary>
    ''' 1 is the web version: RutinaInicial opens NavegadorTarjeta and ErrorGeneral only shows a message.
    ''' </summary>
    Public UsoVersionWeb As Integer

    Public IdGrupo As String
    Public IdSuperGrupo As String
    Public MetrosAlcanceFarmacia As Integer
    Public GestionPersonal As Integer
    Public TarjetaFidelizacion As Integer
    Public AppClientes As Integer
    Public ClienteAppClientes As Integer
    Public IntervaloExportacion As Integer
    Public CompraClienteVIPtrimestre As Decimal
    Public EnvioMensajesReportePuntosMostrador As Integer
    Public PuntosMinimosCanjeoMensajeMostrador As Integer
    Public MensajeReportePuntosMostrador As String
    Public TelefonoMovilReportePuntosMostrador As String
    Public IdTipoCliente As Decimal
    Public TipoClienteTexto As String
    Public FichaCargada As Integer
    Public TieneTiposClientes As Integer

    'FARMACIAS
    Public NombreFarmacia As String
    Public NombreCortoFarmacia As String
    Public NombreComercial As String
    Public NombreComercialLargo As String
    Public IdProvincia As String
    Public ProvinciaFarmacia As String
    ''' <summary>
    ''' Coordinates are held as strings, the form DistanciaGps takes; that function itself turns
    ''' dots into commas before converting.
    ''' </summary>
    Public GpsXFarmacia As String
    Public GpsYFarmacia As String

    Public IraContrato As Integer
    Public NombreGrupo As String
    Public RegistrosExportacion As Integer
    Public UltimoCN As String
    Public UltimoIdFamilia As Decimal
    Public UltimoIdEfp As Integer
    Public UltimoCodigoLabor As String
    Public UltimoCodigoEspepara As String
    Public UltimoCodigoActi As Integer
    Public UltimoCodigoGrupoHomogeneo As String
    Public IdUltimaVenta As Integer
    Public SqlArticulosMenosActualizados As String
    Public TerminalExportacion As Integer
    Public TerminalUsoAutomatico As Integer
    Public TipoImprimir As Integer

    'SERVIDOR DE LA TARJETA LOCAL
    Public ProgramaGestion As String
    Public ServidorWebLocal As String
    Public ServidorLocal As String
    Public CatalogoLocal As String
    Public WebServer As String
    Public UsuarioLocal As String
    Public PasswordLocal As String
    Public ServidorTarjeta As String
    Public ServidorGestion As String
    Public CatalogoGestionPro As String
    Public ServidorApi As String
    Public NombreUsuario As String
    Public CargoUsuario As String

    Public PreNombreTablasNixfarmaODBC As String
    Public EnvioMensajesAltaCliente As Integer
    Public EnvioMensajesManual As Integer

    Public ModificacionFichaCliente As Integer
    Public RelacionPuntosEuros As Decimal
    Public MostrarSaldoInicial As Integer
    Public DiasSinEntregaContratoCliente As Integer
    Public PuntosMinimosRedimir As Long
    Public DiasValidezPuntos As Integer
    Public MonoFarmacia As Integer

    Public LongitudTarjeta As Integer
    Public ExisteEnLocal As Integer
    Public TotalImportePuntos As Decimal
    Public TotalPuntosPuntos As Decimal
    Public ClienteActivo As Integer
    Public CadenaCodigosNoValidos As String
    Public CanjeoAutomatico As Integer
    Public CodigoCanjeoAutomatico As String
    Public OfertaEntreFechas As Integer
    ''' <summary>
    ''' Date fields without an initializer hold Date.MinValue until assigned.
    ''' </summary>
    Public OfertaEntreFechasHasta As Date
    Public OfertaEntreFechasDesde As Date
    Public OfertaEntreFechasRelacionPuntosEuros As Decimal
    Public SaldoExtraOfertas As Decimal

    Public HayMensajeMostrador As Integer
    Public IdConsultaMensajeMostrador As Decimal
    Public TextoMensajeMostrador As String
    Public NumeroTarjetaMensajeMostrador As String
    Public NombreClienteMensajeMostrador As String
    ''' <summary>
    ''' ErrorGeneral with Cerrar = 1 empties NombreCliente and ApellidosCliente.
    ''' </summary>
    Public NombreCliente As String
    Public ApellidosCliente As String
    Public ObservacionesCliente As String
    Public NombreObservacionesCliente As String
    Public NumeroTarjetaObservacionesCliente As String
    Public OrigenObservacionesCliente As String

    Public Plataforma As String = "00"
    ''' <summary>
    ''' Sent unchanged as the Version parameter of every error report.
    ''' </summary>
    Public Version As String = "2-01-2010"
    Public NombreAplicacionRegistro As String = "Tarjeta de Fidelización"
    ''' <summary>
    ''' CancelarBusquedaTarjeta writes this text back into the title label of Inicio.
    ''' </summary>
    Public TextoFormulario As String = "Sistema de Fidelización Zalrotor"
    Public NombreEmpresa As String = "ZalroTor"
    ''' <summary>
    ''' Appended by getSHA1Hash and getSHA256Hash to every input before hashing, so changing it
    ''' changes every digest, including CadenaSeguridad.
    ''' </summary>
    Public PalabraSha As String = "<PALABRA_SHA_SECRETA>"
    Public TextoFormularioMenuTarjeta As String = " Menu Tarjeta"

    ''' <summary>
    ''' Read from My.Settings once, when the module initializes; later changes to the setting are
    ''' not seen through this field.
    ''' </summary>
    Public DominioServidor As String = My.Settings.DominioServidor
    ''' <summary>
    ''' ErrorGeneral appends "ErrorGeneral.asp?..." straight onto this value, so it has to end with
    ''' a path separator.
    ''' </summary>
    Public WebApiZalrotor As String = ""
    Public WebApiZalrotorVentas As String = ""
    Public UrlProquality As String = "https://www.fidelizacion.example/proquality"
    ''' <summary>
    ''' GetTempPath returns the path with a trailing separator, so file names can be appended
    ''' directly.
    ''' </summary>
    Public Carpeta As String = System.IO.Path.GetTempPath
    ''' <summary>
    ''' Taken once at initialization; ErrorGeneral sends it as NombreEquipo and includes it in the
    ''' hash.
    ''' </summary>
    Public NombreEquipo As String = SystemInformation.ComputerName
    Public CerrarAplicacion As Integer = 0
    Public CampoTarjetaUnycoop As String = "Clave"
    Public CampoTarjetaUnycoop2 As String = "Profesion"
    Public CampoTarjetaUnycoop3 As String = "Correo"
    Public CampoTarjetaUnycoop4 As String = "Seg_Social"
    Public CampoTarjetaFarmanager As String = "cnumafili"

    ''' <summary>
    ''' Names run one point below the real size up to TipoLetra13 and two below from TipoLetra14 on:
    ''' TipoLetra6 is 7 points and TipoLetra36 is 38. Each is a single shared bold Arial instance
    ''' created at initialization.
    ''' </summary>
    Public TipoLetra6 As New Font("Arial", 7, FontStyle.Bold)
    Public TipoLetra7 As New Font("Arial", 8, FontStyle.Bold)
    Public TipoLetra8 As New Font("Arial", 9, FontStyle.Bold)
    Public TipoLetra9 As New Font("Arial", 10, FontStyle.Bold)
    Public TipoLetra10 As New Font("Arial", 11, FontStyle.Bold)
    Public TipoLetra11 As New Font("Arial", 12, FontStyle.Bold)
    Public TipoLetra12 As New Font("Arial", 13, FontStyle.Bold)
    Public TipoLetra13 As New Font("Arial", 14, FontStyle.Bold)
    Public TipoLetra14 As New Font("Arial", 16, FontStyle.Bold)
    Public TipoLetra16 As New Font("Arial", 18, FontStyle.Bold)
    Public TipoLetra18 As New Font("Arial", 20, FontStyle.Bold)
    Public TipoLetra20 As New Font("Arial", 22, FontStyle.Bold)
    Public TipoLetra22 As New Font("Arial", 24, FontStyle.Bold)
    Public TipoLetra24 As New Font("Arial", 26, FontStyle.Bold)
    Public TipoLetra26 As New Font("Arial", 28, FontStyle.Bold)
    Public TipoLetra36 As New Font("Arial", 38, FontStyle.Bold)

    Public ColorFondo As Color = Color.FromArgb(255, 255, 245)
    Public ColorFondoPaneles As Color = Color.FromArgb(241, 220, 240)
    Public ColorTexto As Color = Color.FromArgb(41, 24, 56)
    Public ColorFondoTextBox As Color = Color.FromArgb(243, 237, 248)
    ''' <summary>
    ''' Color is a structure, so this copies the value of ColorTexto at initialization; later
    ''' changes to ColorTexto do not carry over. The same holds for every color set from another
    ''' color below.
    ''' </summary>
    Public ColorTextoTextBox As Color = ColorTexto
    Public ColorTextoError As Color = Color.Red
    Public ColorTextoButton As Color = Color.FromArgb(255, 255, 255)
    Public ColorFondoButton As Color = Color.FromArgb(122, 67, 142)
    Public ColorFondoButtonRaton As Color = Color.FromArgb(41, 24, 56)
    Public ColorFondoButtonSalir As Color = Color.FromArgb(255, 0, 0)
    Public ColorBordeButtonRaton As Color = Color.FromArgb(41, 24, 56)
    ''' <summary>
    ''' Declared without As, so the field is an Object holding a boxed Color.
    ''' </summary>
    Public ColorFondoCamposResaltadosAviso = Color.MistyRose
    Public ColorFondoTituloDataGrid As Color = ColorFondo
    Public ColorTextoTituloDataGrid As Color = ColorTexto
    ''' <summary>
    ''' Same components as ColorFondoPaneles, but a separate field that can be changed on its own.
    ''' </summary>
    Public ColorFondoNormalDataGrid As Color = Color.FromArgb(241, 220, 240)
    Public ColorTextoNormalDataGrid As Color = ColorTexto
    Public ColorFondoAlternativoDataGrid As Color = Color.FromArgb(255, 255, 255)
    Public ColorTextoAlternativoDataGrid As Color = ColorTexto
    ''' <summary>
    ''' The Regalo grid colors start equal to the normal grid colors and are independent copies
    ''' after that.
    ''' </summary>
    Public ColorFondoTituloDataGridRegalo As Color = ColorFondo
    Public ColorTextoTituloDataGridRegalo As Color = ColorTexto
    Public ColorFondoNormalDataGridRegalo As Color = ColorFondoNormalDataGrid
    Public ColorTextoNormalDataGridRegalo As Color = ColorTextoNormalDataGrid
    Public ColorFondoAlternativoDataGridRegalo As Color = ColorFondoAlternativoDataGrid
    Public ColorTextoAlternativoDataGridRegalo As Color = ColorTextoAlternativoDataGrid

    Public VecesConsultaRapidaAbierta As Decimal = 0
    Public TieneHoraBuena As Integer = 0
    Public ExportamosArticulosMenosActualizados As Integer = 1
    Public LongitudMinimaEan As Integer = 8
    Public ActualizarPeriodoAnteriorUnicop As Integer = 1
End Module
