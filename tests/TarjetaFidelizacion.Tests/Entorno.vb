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

    Public Shared Function Abiertos(Of T As Form)() As List(Of T)
        Return EnUi(Function() Application.OpenForms.OfType(Of T)().ToList())
    End Function

    ''' <summary>
    ''' Sets what IdFarmacia.txt would set (the licence check itself stays in force and is not passed)
    ''' and loads the pharmacy's configuration through the program's own routine.
    ''' </summary>
    Public Sub CargarFarmacia(IdFarmacia As String, Optional TipoError As Integer = 0)
        variables.IdFarmacia = IdFarmacia
        variables.TerminalExportacion = 1
        variables.TerminalUsoAutomatico = 1
        EnUi(Sub() Forms.principal.ConfiguracionInicialFarmacia(TipoError))
    End Sub

    Private Shared Sub Limpiar()
        EnUi(Sub()
                 Forms.Inicio.ForzarCerradoAplicacion = 1
                 For Each F In Application.OpenForms.OfType(Of Form)().ToList()
                     F.Close()
                 Next
                 For Each F In {Forms.Inicio, Forms.principal, Forms.MenuTarjeta, Forms.PantallaError, Forms.NavegadorTarjeta}
                     F.Dispose()
                 Next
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
    End Sub
End Class
