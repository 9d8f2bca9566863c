Imports System.IO
Imports System.Net
Imports System.Threading
Imports ApiZalrotor

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: the program's forms live on one UI thread with a message loop (their
''' default instances belong to the thread that makes them), and a fresh API stand-in answers on
''' 127.0.0.1, with DominioServidor pointed at it.
''' </summary>
Public Class Entorno
    Implements IDisposable

    Private Shared Ancla As Control
    Private Shared ReadOnly ErroresUi As New List(Of Exception)
    Public ReadOnly Api As ServidorApi
    ''' <summary>The program's default form instances; they belong to the thread that asks, so use it inside EnUi.</summary>
    Friend Shared ReadOnly Property Forms As Global.TarjetaFidelizacion.My.MyProject.MyForms
        Get
            Return Global.TarjetaFidelizacion.My.MyProject.Forms
        End Get
    End Property

    Public Shared ReadOnly Property ArchivoIdentificacion As String
        Get
            Return EnUi(Function() Forms.principal.CarpetaTemp(variables.Carpeta) & "IdFarmacia.txt")
        End Get
    End Property

    Public Sub New()
        If Ancla Is Nothing Then
            Dim Listo As New ManualResetEvent(False)
            Dim Hilo As New Thread(Sub()
                                       ' In the program, Mono answers an exception on the UI thread with Application.Exit
                                       ' (Inicio's question); here it fails the test.
                                       Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
                                       AddHandler Application.ThreadException, Sub(o, a) ErroresUi.Add(a.Exception)
                                       Ancla = New Control()
                                       Ancla.CreateControl()
                                       Dim h = Ancla.Handle
                                       Listo.Set()
                                       Application.Run()
                                   End Sub) With {.IsBackground = True}
            Hilo.SetApartmentState(ApartmentState.STA)
            Hilo.Start()
            Listo.WaitOne()
        End If
        Limpiar()
        Api = New ServidorApi(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos.xml"), variables.PalabraSha)
        Api.Iniciar(PuertoLibre())
        variables.DominioServidor = Api.Base
        variables.WebApiZalrotor = Api.Base & "/api/"
        variables.WebApiZalrotorVentas = ""
    End Sub

    Public Shared Function PuertoLibre() As Integer
        Dim L As New Sockets.TcpListener(IPAddress.Loopback, 0)
        L.Start()
        PuertoLibre = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
    End Function

    Public Shared Function EnUi(Of T)(Funcion As Func(Of T)) As T
        Return CType(Ancla.Invoke(Funcion), T)
    End Function

    Public Shared Sub EnUi(Accion As Action)
        Ancla.Invoke(Accion)
    End Sub

    ''' <summary>Lets the UI thread run (timers, events) until the condition holds.</summary>
    Public Shared Function Esperar(Condicion As Func(Of Boolean), Optional Segundos As Integer = 20) As Boolean
        Dim Fin = Date.Now.AddSeconds(Segundos)
        Do Until EnUi(Condicion)
            If Date.Now > Fin Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Starts the program as My.Application does (Inicio) and waits until the start has settled:
    ''' behind the identification check, with no valid IdFarmacia.txt, MenuTarjeta shows.
    ''' </summary>
    Public Shared Sub Arrancar()
        EnUi(Sub() Forms.Inicio.Show())
        EsperarMenuTarjeta()
    End Sub

    ''' <summary>
    ''' principal.ErrorGeneral with Cerrar 1. Behind the identification check the started principal has closed
    ''' itself, so the call shows a new one; this waits until that one's start check has run and closed it too,
    ''' so that none of its timers runs later in the test.
    ''' </summary>
    Public Shared Sub ErrorGeneral(Texto As String)
        Dim Principal = EnUi(Function() Forms.principal)
        EnUi(Sub() Principal.ErrorGeneral(Texto, 1))
        Assert.True(Esperar(Function() Principal.IsDisposed))
    End Sub

    ''' <summary>Waits until MenuTarjeta shows, as it does once the identification check finds no valid file.</summary>
    Public Shared Sub EsperarMenuTarjeta()
        Assert.True(Esperar(Function() Application.OpenForms.OfType(Of MenuTarjeta)().Any(Function(m) m.Visible)))
    End Sub

    Public Shared Function Abiertos(Of T As Form)() As List(Of T)
        Return EnUi(Function() Application.OpenForms.OfType(Of T)().ToList())
    End Function

    ''' <summary>
    ''' Sets what IdFarmacia.txt would set (the licence check itself stays in force and is not passed)
    ''' and loads the pharmacy's configuration through the program's own routine.
    ''' </summary>
    Public Sub CargarFarmacia(IdFarmacia As String, Optional TipoError As Integer = 0)
        If Not Abiertos(Of Inicio)().Any() Then Arrancar()
        variables.IdFarmacia = IdFarmacia
        variables.TerminalExportacion = 1
        variables.TerminalUsoAutomatico = 1
        EnUi(Sub() Forms.principal.ConfiguracionInicialFarmacia(TipoError))
        ' RutinaInicial joins the API's general and pharmacy lists of codes that earn no points.
        variables.CadenaCodigosNoValidos = "999999;777777;" & "888888;"
    End Sub

    ''' <summary>
    ''' Loads the pharmacy, with the management programs' stand-ins running, and empties its tables
    ''' before the statements that seed them.
    ''' </summary>
    Public Sub Preparar(IdFarmacia As String, Cadena As String, Tablas As String(), ParamArray Sentencias As String())
        IniciarGestion()
        CargarFarmacia(IdFarmacia)
        Sql(Cadena, Tablas.Select(Function(t) "DELETE FROM " & t).Concat(Sentencias).ToArray())
    End Sub

    ''' <summary>The points update as TimerActualizacion runs it (ActualizarPuntosSubProceso), waiting for its worker.</summary>
    Public Shared Sub ActualizarPuntos()
        EnUi(Sub() Forms.principal.ActualizarPuntosSubProceso())
        Assert.True(Esperar(Function() Not Forms.principal.BW_Actualizacion.IsBusy, 60))
    End Sub

    ''' <summary>The export as TimerExportacion starts it (its worker BW_Exportacion), waiting for it.</summary>
    Public Shared Sub Exportar()
        EnUi(Sub() Forms.principal.BW_Exportacion.RunWorkerAsync())
        Assert.True(Esperar(Function() Not Forms.principal.BW_Exportacion.IsBusy, 60))
    End Sub

    Private Shared GestionIniciada As Boolean

    ''' <summary>
    ''' The stand-ins of the management programs' servers, on the addresses the API's pharmacies name:
    ''' SQL Server, the Unycop ODBC proxy and Novophar's ODBC web service.
    ''' </summary>
    Public Shared Sub IniciarGestion()
        If GestionIniciada Then Return
        Call New Gestion.ServidorTds("Server=127.0.0.1;Port=13306").Iniciar(14330)
        Call New Gestion.ProxyUnycop(13306, "unycop", "clave").Iniciar(13307)
        Call New Gestion.ServicioNovophar("Server=127.0.0.1;Port=13306;Database=novophar;Uid=novophar;Pwd=clave").Iniciar(18081)
        GestionIniciada = True
    End Sub

    ''' <summary>Runs statements on a database of the MariaDB server that the test command starts.</summary>
    Public Shared Sub Sql(Cadena As String, ParamArray Sentencias As String())
        Using Conexion As New MySql.Data.MySqlClient.MySqlConnection(Cadena)
            Conexion.Open()
            For Each Sentencia In Sentencias
                Using Comando As New MySql.Data.MySqlClient.MySqlCommand(Sentencia, Conexion)
                    Comando.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Private Shared Sub Limpiar()
        EnUi(Sub()
                 Forms.Inicio.ForzarCerradoAplicacion = 1
                 For Each F In Application.OpenForms.OfType(Of Form)().ToList()
                     Try
                         F.Close()
                     Catch ex As ObjectDisposedException
                     End Try
                 Next
                 ' Setting a default instance to Nothing disposes it; the next use makes a new one.
                 Forms.Inicio = Nothing
                 Forms.principal = Nothing
                 Forms.MenuTarjeta = Nothing
                 Forms.PantallaError = Nothing
                 Forms.NavegadorTarjeta = Nothing
             End Sub)
        variables.BasesChequeadas = 0
        variables.RutinasCargadas = 0
        variables.ErrorConexion = 0
        variables.UsoVersionWeb = 0
        variables.CerrarAplicacion = 0
        variables.IdFarmacia = ""
        variables.ApiKey = ""
        If File.Exists(ArchivoIdentificacion) Then File.Delete(ArchivoIdentificacion)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpiar()
        Api.Parar()
        Dim Errores = ErroresUi.ToList()
        ErroresUi.Clear()
        Assert.Empty(Errores)
    End Sub
End Class

''' <summary>Every test class starts from a fresh Entorno and leaves it clean.</summary>
Public MustInherit Class PruebaConEntorno
    Implements IDisposable
    Protected ReadOnly E As New Entorno()

    Public Sub Dispose() Implements IDisposable.Dispose
        E.Dispose()
    End Sub
End Class

Public Module Mensajes
    ''' <summary>
    ''' Runs Accion on the UI thread without waiting, waits for the message box it opens and answers it
    ''' by pressing its button (Mono's box names them "OK", "Cancel"...). Returns the message box's text.
    ''' </summary>
    Public Function ResponderMensaje(Accion As Action, Respuesta As DialogResult) As String
        Entorno.EnUi(Sub() Application.OpenForms.OfType(Of Form)().First().BeginInvoke(Accion))
        Dim Caja As Form = Nothing
        Entorno.Esperar(Function()
                            Caja = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                            Return Caja IsNot Nothing
                        End Function)
        Assert.NotNull(Caja)
        Return Entorno.EnUi(Function()
                                ' Mono's message box draws its text itself and keeps it in a field of its own.
                                Dim Texto = CStr(Caja.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Caja))
                                Caja.Controls.OfType(Of Button)().Single(Function(b) b.Text = Respuesta.ToString()).PerformClick()
                                Return Texto
                            End Function)
    End Function
End Module
