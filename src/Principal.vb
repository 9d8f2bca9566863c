' This partial form is a borderless window with no control box, holding only hidden buttons,
' timers, two background workers and a tray icon whose context menu has one close item. Its
' hand-written members switch a menu item on the Inicio form on or off and derive a "Tarjeta\"
' folder next to a given path. They also send an SMS by building a web API query string, loading
' the reply as XML and checking its result node. Every SMS failure is passed to ErrorGeneral with
' 0 instead of being raised to the caller.
Imports System.ComponentModel
Imports WebFileDownload
Imports System.Xml


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class principal
    Inherits System.Windows.Forms.Form

    Private Erroridentificacion As Integer = 1

    Public GpsYCliente As String
    Public GpsXCliente As String

    'Declaro las constantes para la actualizacion del soporte
    Private TextoOrigenBarraEstado As String = ""
    Private VolverOrigenBarraEstado As Boolean = False


    ''' <summary>
    ''' WithEvents lets handler methods attach to the downloader's events through Handles clauses.
    ''' </summary>
    Private WithEvents _Downloader As WebFileDownloader
    Private ArchivoNuevaVersion As String = ""
    Private FarmaciaPar As Integer = 0 '  Comprobamos si la farmacia que viene para actualizar es Par (cafarma=2). Si es par la hemos dejado actualizar manualmente. Si es IMPAR (cafarma=3) hay que dejar que se actualicen automaticamente.
    Private VersionNueva As String = ""

    Public Exportacion As Integer
    Private ExportacionConsejo As Integer = 0
    Private RellenandoFormulario As Integer = 0
    Private EnviarErrores As Integer = 1

    Private DiasAtrasExportacionLineasVenta As Integer = 731

    Private NumeroTarjetaVirtualNueva As String

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(principal))
        Me.ButtonRutinaInicial = New System.Windows.Forms.Button()
        Me.BotonActualizacion = New System.Windows.Forms.Button()
        Me.ButtonEnvioErrores = New System.Windows.Forms.Button()
        Me.ButtonErrorBusqueda = New System.Windows.Forms.Button()
        Me.ButtonComprobarVersion = New System.Windows.Forms.Button()
        Me.ButtonExportacion = New System.Windows.Forms.Button()
        Me.BW_Exportacion = New System.ComponentModel.BackgroundWorker()
        Me.TimerInicio = New System.Windows.Forms.Timer(Me.components)
        Me.TimerPanelErrorBusqueda = New System.Windows.Forms.Timer(Me.components)
        Me.TimerExportacion = New System.Windows.Forms.Timer(Me.components)
        Me.TimerEnviarErrores = New System.Windows.Forms.Timer(Me.components)
        Me.TimerActualizacion = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuNotify = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CerrarAplicacionNotifyIcon = New System.Windows.Forms.ToolStripMenuItem()
        Me.BW_Actualizacion = New System.ComponentModel.BackgroundWorker()
        Me.TimerCerrarConsultaRapida = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIconTarjeta = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuNotify.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonRutinaInicial
        '
        Me.ButtonRutinaInicial.Location = New System.Drawing.Point(22, 12)
        Me.ButtonRutinaInicial.Name = "ButtonRutinaInicial"
        Me.ButtonRutinaInicial.Size = New System.Drawing.Size(175, 25)
        Me.ButtonRutinaInicial.TabIndex = 14
        Me.ButtonRutinaInicial.Text = "boton de rutina"
        Me.ButtonRutinaInicial.UseVisualStyleBackColor = True
        Me.ButtonRutinaInicial.Visible = False
        '
        'BotonActualizacion
        '
        Me.BotonActualizacion.Location = New System.Drawing.Point(795, 12)
        Me.BotonActualizacion.Name = "BotonActualizacion"
        Me.BotonActualizacion.Size = New System.Drawing.Size(175, 27)
        Me.BotonActualizacion.TabIndex = 200
        Me.BotonActualizacion.Text = "boton de Actualizacion"
        Me.BotonActualizacion.UseVisualStyleBackColor = True
        Me.BotonActualizacion.Visible = False
        '
        'ButtonEnvioErrores
        '
        Me.ButtonEnvioErrores.Location = New System.Drawing.Point(595, 10)
        Me.ButtonEnvioErrores.Name = "ButtonEnvioErrores"
        Me.ButtonEnvioErrores.Size = New System.Drawing.Size(175, 27)
        Me.ButtonEnvioErrores.TabIndex = 199
        Me.ButtonEnvioErrores.Text = "boton Envio Errores"
        Me.ButtonEnvioErrores.UseVisualStyleBackColor = True
        Me.ButtonEnvioErrores.Visible = False
        '
        'ButtonErrorBusqueda
        '
        Me.ButtonErrorBusqueda.Location = New System.Drawing.Point(400, 14)
        Me.ButtonErrorBusqueda.Name = "ButtonErrorBusqueda"
        Me.ButtonErrorBusqueda.Size = New System.Drawing.Size(175, 23)
        Me.ButtonErrorBusqueda.TabIndex = 198
        Me.ButtonErrorBusqueda.Text = "ButtonErrorBusqueda"
        Me.ButtonErrorBusqueda.UseVisualStyleBackColor = True
        Me.ButtonErrorBusqueda.Visible = False
        '
        'ButtonComprobarVersion
        '
        Me.ButtonComprobarVersion.BackColor = System.Drawing.Color.LightGray
        Me.ButtonComprobarVersion.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonComprobarVersion.Location = New System.Drawing.Point(32, 52)
        Me.ButtonComprobarVersion.Name = "ButtonComprobarVersion"
        Me.ButtonComprobarVersion.Size = New System.Drawing.Size(357, 30)
        Me.ButtonComprobarVersion.TabIndex = 118
        Me.ButtonComprobarVersion.TabStop = False
        Me.ButtonComprobarVersion.Text = "boton comprobar versión"
        Me.ButtonComprobarVersion.UseVisualStyleBackColor = False
        Me.ButtonComprobarVersion.Visible = False
        '
        'ButtonExportacion
        '
        Me.ButtonExportacion.Location = New System.Drawing.Point(214, 12)
        Me.ButtonExportacion.Name = "ButtonExportacion"
        Me.ButtonExportacion.Size = New System.Drawing.Size(175, 27)
        Me.ButtonExportacion.TabIndex = 23
        Me.ButtonExportacion.Text = "boton de &exportacion"
        Me.ButtonExportacion.UseVisualStyleBackColor = True
        Me.ButtonExportacion.Visible = False
        '
        'BW_Exportacion
        '
        '
        'TimerInicio
        '
        Me.TimerInicio.Interval = 10
        '
        'TimerPanelErrorBusqueda
        '
        Me.TimerPanelErrorBusqueda.Interval = 1500
        '
        'TimerExportacion
        '
        Me.TimerExportacion.Interval = 40000
        '
        'TimerEnviarErrores
        '
        Me.TimerEnviarErrores.Interval = 60000
        '
        'TimerActualizacion
        '
        Me.TimerActualizacion.Interval = 300000
        '
        'ContextMenuNotify
        '
        Me.ContextMenuNotify.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CerrarAplicacionNotifyIcon})
        Me.ContextMenuNotify.Name = "ContextMenuNotify"
        Me.ContextMenuNotify.Size = New System.Drawing.Size(232, 26)
        '
        'CerrarAplicacionNotifyIcon
        '
        Me.CerrarAplicacionNotifyIcon.Name = "CerrarAplicacionNotifyIcon"
        Me.CerrarAplicacionNotifyIcon.Size = New System.Drawing.Size(231, 22)
        Me.CerrarAplicacionNotifyIcon.Text = "Cerrar Sistema de Fidelización"
        '
        'BW_Actualizacion
        '
        '
        'TimerCerrarConsultaRapida
        '
        Me.TimerCerrarConsultaRapida.Interval = 30000
        '
        'NotifyIconTarjeta
        '
        Me.NotifyIconTarjeta.ContextMenuStrip = Me.ContextMenuNotify
        Me.NotifyIconTarjeta.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.NotifyIconTarjeta.Text = "Sistema de Fidelización"
        Me.NotifyIconTarjeta.Visible = True
        '
        'principal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.LightGray
        Me.ClientSize = New System.Drawing.Size(994, 110)
        Me.ControlBox = False
        Me.Controls.Add(Me.ButtonComprobarVersion)
        Me.Controls.Add(Me.BotonActualizacion)
        Me.Controls.Add(Me.ButtonExportacion)
        Me.Controls.Add(Me.ButtonEnvioErrores)
        Me.Controls.Add(Me.ButtonErrorBusqueda)
        Me.Controls.Add(Me.ButtonRutinaInicial)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "principal"
        Me.Text = "principal"
        Me.ContextMenuNotify.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonRutinaInicial As System.Windows.Forms.Button
    Friend WithEvents BW_Exportacion As System.ComponentModel.BackgroundWorker
    Friend WithEvents TimerInicio As System.Windows.Forms.Timer
    Friend WithEvents ButtonErrorBusqueda As System.Windows.Forms.Button
    Friend WithEvents TimerPanelErrorBusqueda As System.Windows.Forms.Timer
    Friend WithEvents TimerExportacion As System.Windows.Forms.Timer
    Friend WithEvents ButtonEnvioErrores As System.Windows.Forms.Button
    Friend WithEvents TimerEnviarErrores As System.Windows.Forms.Timer
    Friend WithEvents BotonActualizacion As System.Windows.Forms.Button
    Friend WithEvents TimerActualizacion As System.Windows.Forms.Timer
    Friend WithEvents ButtonComprobarVersion As System.Windows.Forms.Button
    Friend WithEvents ButtonExportacion As System.Windows.Forms.Button
    Friend WithEvents ContextMenuNotify As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CerrarAplicacionNotifyIcon As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BW_Actualizacion As System.ComponentModel.BackgroundWorker
    Friend WithEvents TimerCerrarConsultaRapida As System.Windows.Forms.Timer
    Friend WithEvents NotifyIconTarjeta As System.Windows.Forms.NotifyIcon

    ''' <summary>
    ''' Enables the Herramientas menu item on Inicio; LoginDespues below disables it again.
    ''' </summary>
    Public Sub LoginAntes()
        Inicio.HerramientasToolStripMenuItem.Enabled = True
    End Sub

    Public Sub LoginDespues()
        Inicio.HerramientasToolStripMenuItem.Enabled = False
    End Sub

    ''' <summary>
    ''' Returns the sibling folder "Tarjeta\" of the last path segment. For example, "C:\App\Bin\"
    ''' loses its final character to give "C:\App\Bin", is trimmed back to "C:\App\" and becomes
    ''' "C:\App\Tarjeta\". The input needs a backslash before its final character; otherwise Left is
    ''' eventually called with a negative length and throws.
    ''' </summary>
    Public Function CarpetaTemp(ByVal CarpetaT)
        Dim x As Short
        Dim Carpeta As String

        Carpeta = CStr(CarpetaT)
        Carpeta = Microsoft.VisualBasic.Left(Carpeta, Len(Carpeta) - 1) 'quito la última barra que tiene
        x = 0

        ' Removes one character per pass until the text ends in a backslash, which leaves the
        ' parent folder with its trailing separator.
        Do While x = 0
            If Microsoft.VisualBasic.Right(Carpeta, 1) <> "\" Then
                Carpeta = Microsoft.VisualBasic.Left(Carpeta, Len(Carpeta) - 1)
            Else
                x = 1
            End If
        Loop 'compruebo el salto 
        Carpeta = Carpeta + "Tarjeta\"
        CarpetaTemp = Carpeta

    End Function

    '  Envio SMS. Coge los teléfonos correctos y envia el SMS.
    Public Sub EnvioSMS(ByVal TelefonoMovil1 As String, ByVal TelefonoMovil2 As String, ByVal TelefonoFijo1 As String, ByVal TelefonoFijo2 As String, ByVal MensajeSMS As String)

        Try

            Dim Telefono As String
            ' DarMovil chooses one number from the four candidates. Sending only goes ahead when
            ' the result has exactly 9 characters; any other length does nothing and logs nothing.
            Telefono = DarMovil(TelefonoMovil1, TelefonoMovil2, TelefonoFijo1, TelefonoFijo2)

            If Len(Telefono) = 9 Then

                Try

                    Dim Enlace As String = ""

                    ' The SHA1 input is the server, catalog, pharmacy, supergroup, API key and
                    ' card length concatenated with the phone, in this order. Changing any field
                    ' or the order changes the CadenaSeguridad value sent.
                    Dim CadenaSeguridad As String = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey & variables.LongitudTarjeta & Telefono)

                    Enlace = variables.WebApiZalrotor & "sms/EnvioSMS.asp?IdFarmacia=" & variables.IdFarmacia & "&CadenaSeguridad=" & CadenaSeguridad & ""
                    Enlace = Enlace & "&Servidor=" & variables.ServidorTarjeta
                    Enlace = Enlace & "&Catalogo=" & variables.CatalogoGestionPro
                    Enlace = Enlace & "&IdSuperGrupo=" & variables.IdSuperGrupo
                    Enlace = Enlace & "&ApiKey=" & variables.ApiKey
                    Enlace = Enlace & "&LongitudTarjeta=" & variables.LongitudTarjeta
                    Enlace = Enlace & "&NombreFarmacia=" & variables.NombreCortoFarmacia
                    Enlace = Enlace & "&Telefono=" & Telefono

                    ' The message goes through QuitarSignos and is appended last. No value in the
                    ' query string is URL-encoded.
                    MensajeSMS = QuitarSignos(MensajeSMS)

                    Enlace = Enlace & "&MensajeSMS=" & MensajeSMS

                    Dim documento As New XmlDocument
                    ' Loading from a URL makes XmlDocument fetch the response over HTTP and parse
                    ' it as XML.
                    documento.Load(Enlace)
                    Dim listado As XmlNodeList = documento.SelectNodes("/ApiZalrotor/datos/Resultado")

                    ' Only the first Resultado node is checked. If no such node exists, Item(0) is
                    ' Nothing and the resulting exception is caught below.
                    If listado.Item(0).InnerText <> "OK" Then

                        ' The API key is replaced with "***" in the logged link.
                        ErrorGeneral("ERROR PRINCIPAL - ENVIO SMS. ENLACE API:" & Replace(Enlace, variables.ApiKey, "***"), 0)

                        Exit Sub
                    End If

                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - ENVIO SMS." & ex.ToString, 0)
                End Try

            End If

        Catch ex As Exception
            ' The outer handler catches exceptions from DarMovil, which runs outside the inner
            ' Try.
            ErrorGeneral("ERROR PRINCIPAL - ENVIO SMS." & ex.ToString, 0)
        End Try

    End Sub

End Class
