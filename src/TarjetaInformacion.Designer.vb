<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TarjetaInformacion
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TarjetaInformacion))
        Me.PanelInformacion = New System.Windows.Forms.Panel()
        Me.ButtonBorrarCliente = New System.Windows.Forms.Button()
        Me.PictureBoxNoNotificacion = New System.Windows.Forms.PictureBox()
        Me.PictureBoxSiNotificacion = New System.Windows.Forms.PictureBox()
        Me.PictureBoxEventos = New System.Windows.Forms.PictureBox()
        Me.ButtonEnviarSaldoSms = New System.Windows.Forms.Button()
        Me.LabelSalir = New System.Windows.Forms.Label()
        Me.ButtonCanje = New System.Windows.Forms.Button()
        Me.ButtonSalir = New System.Windows.Forms.Button()
        Me.LabelCanje = New System.Windows.Forms.Label()
        Me.ButtonListadoCanjes = New System.Windows.Forms.Button()
        Me.PictureBoxNoEmail = New System.Windows.Forms.PictureBox()
        Me.PictureBoxSiEmail = New System.Windows.Forms.PictureBox()
        Me.LabelCanjes = New System.Windows.Forms.Label()
        Me.DataGridVentas = New System.Windows.Forms.DataGridView()
        Me.PictureBoxNoTelefono = New System.Windows.Forms.PictureBox()
        Me.PictureBoxSiTelefono = New System.Windows.Forms.PictureBox()
        Me.LabelObservaciones = New System.Windows.Forms.Label()
        Me.ButtonDuplicadoTarjeta = New System.Windows.Forms.Button()
        Me.LabelDuplicado = New System.Windows.Forms.Label()
        Me.ButtonListadoCompras = New System.Windows.Forms.Button()
        Me.LabelVentas = New System.Windows.Forms.Label()
        Me.LabelVenta = New System.Windows.Forms.Label()
        Me.ButtonCompraManual = New System.Windows.Forms.Button()
        Me.LabelFicha = New System.Windows.Forms.Label()
        Me.ButtonFicha = New System.Windows.Forms.Button()
        Me.ButtonObservacionesCliente = New System.Windows.Forms.Button()
        Me.DataGridTipos = New System.Windows.Forms.DataGridView()
        Me.Panel = New System.Windows.Forms.Panel()
        Me.LabelProximaCaducidad = New System.Windows.Forms.Label()
        Me.PictureBoxAndando = New System.Windows.Forms.PictureBox()
        Me.LabelVieneDesde = New System.Windows.Forms.Label()
        Me.LabelTicketMedio = New System.Windows.Forms.Label()
        Me.LabelMediaArticulos = New System.Windows.Forms.Label()
        Me.LabelUltimaVisita = New System.Windows.Forms.Label()
        Me.LabelVisitasUltimoAño = New System.Windows.Forms.Label()
        Me.PanelNombreCliente = New System.Windows.Forms.Panel()
        Me.TextBoxNombreCliente = New System.Windows.Forms.TextBox()
        Me.ToolTipBotonesMenu = New System.Windows.Forms.ToolTip(Me.components)
        Me.PanelBorrarCliente = New System.Windows.Forms.Panel()
        Me.LabelEnviar = New System.Windows.Forms.Label()
        Me.ButtonEnviarBaja = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RadioButtonMotivoBaja3 = New System.Windows.Forms.RadioButton()
        Me.RadioButtonMotivoBaja2 = New System.Windows.Forms.RadioButton()
        Me.RadioButtonMotivoBaja1 = New System.Windows.Forms.RadioButton()
        Me.TextBoxNombreClienteBorrar = New System.Windows.Forms.TextBox()
        Me.LabelSalirBorrarCliente = New System.Windows.Forms.Label()
        Me.ButtonVolverCerrarCliente = New System.Windows.Forms.Button()
        Me.PanelInformacion.SuspendLayout()
        CType(Me.PictureBoxNoNotificacion, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxSiNotificacion, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxEventos, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxNoEmail, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxSiEmail, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridVentas, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxNoTelefono, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxSiTelefono, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridTipos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel.SuspendLayout()
        CType(Me.PictureBoxAndando, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelNombreCliente.SuspendLayout()
        Me.PanelBorrarCliente.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelInformacion
        '
        Me.PanelInformacion.BackColor = System.Drawing.Color.Transparent
        Me.PanelInformacion.Controls.Add(Me.ButtonBorrarCliente)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxNoNotificacion)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxSiNotificacion)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxEventos)
        Me.PanelInformacion.Controls.Add(Me.ButtonEnviarSaldoSms)
        Me.PanelInformacion.Controls.Add(Me.LabelSalir)
        Me.PanelInformacion.Controls.Add(Me.ButtonCanje)
        Me.PanelInformacion.Controls.Add(Me.ButtonSalir)
        Me.PanelInformacion.Controls.Add(Me.LabelCanje)
        Me.PanelInformacion.Controls.Add(Me.ButtonListadoCanjes)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxNoEmail)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxSiEmail)
        Me.PanelInformacion.Controls.Add(Me.LabelCanjes)
        Me.PanelInformacion.Controls.Add(Me.DataGridVentas)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxNoTelefono)
        Me.PanelInformacion.Controls.Add(Me.PictureBoxSiTelefono)
        Me.PanelInformacion.Controls.Add(Me.LabelObservaciones)
        Me.PanelInformacion.Controls.Add(Me.ButtonDuplicadoTarjeta)
        Me.PanelInformacion.Controls.Add(Me.LabelDuplicado)
        Me.PanelInformacion.Controls.Add(Me.ButtonListadoCompras)
        Me.PanelInformacion.Controls.Add(Me.LabelVentas)
        Me.PanelInformacion.Controls.Add(Me.LabelVenta)
        Me.PanelInformacion.Controls.Add(Me.ButtonCompraManual)
        Me.PanelInformacion.Controls.Add(Me.LabelFicha)
        Me.PanelInformacion.Controls.Add(Me.ButtonFicha)
        Me.PanelInformacion.Controls.Add(Me.ButtonObservacionesCliente)
        Me.PanelInformacion.Controls.Add(Me.DataGridTipos)
        Me.PanelInformacion.Controls.Add(Me.Panel)
        Me.PanelInformacion.Controls.Add(Me.PanelNombreCliente)
        Me.PanelInformacion.Location = New System.Drawing.Point(300, 12)
        Me.PanelInformacion.Name = "PanelInformacion"
        Me.PanelInformacion.Size = New System.Drawing.Size(799, 514)
        Me.PanelInformacion.TabIndex = 1
        '
        'ButtonBorrarCliente
        '
        Me.ButtonBorrarCliente.BackColor = System.Drawing.Color.Brown
        Me.ButtonBorrarCliente.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButtonBorrarCliente.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonBorrarCliente.ForeColor = System.Drawing.Color.White
        Me.ButtonBorrarCliente.Location = New System.Drawing.Point(487, 470)
        Me.ButtonBorrarCliente.Name = "ButtonBorrarCliente"
        Me.ButtonBorrarCliente.Size = New System.Drawing.Size(138, 29)
        Me.ButtonBorrarCliente.TabIndex = 199
        Me.ButtonBorrarCliente.Text = "Borrar cliente"
        Me.ButtonBorrarCliente.UseVisualStyleBackColor = False
        '
        'PictureBoxNoNotificacion
        '
        Me.PictureBoxNoNotificacion.BackColor = System.Drawing.Color.Transparent
        Me.PictureBoxNoNotificacion.Image = CType(resources.GetObject("PictureBoxNoNotificacion.Image"), System.Drawing.Image)
        Me.PictureBoxNoNotificacion.Location = New System.Drawing.Point(714, 228)
        Me.PictureBoxNoNotificacion.Name = "PictureBoxNoNotificacion"
        Me.PictureBoxNoNotificacion.Size = New System.Drawing.Size(56, 59)
        Me.PictureBoxNoNotificacion.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxNoNotificacion.TabIndex = 197
        Me.PictureBoxNoNotificacion.TabStop = False
        Me.PictureBoxNoNotificacion.Visible = False
        '
        'PictureBoxSiNotificacion
        '
        Me.PictureBoxSiNotificacion.BackColor = System.Drawing.Color.Transparent
        Me.PictureBoxSiNotificacion.Image = CType(resources.GetObject("PictureBoxSiNotificacion.Image"), System.Drawing.Image)
        Me.PictureBoxSiNotificacion.Location = New System.Drawing.Point(714, 228)
        Me.PictureBoxSiNotificacion.Name = "PictureBoxSiNotificacion"
        Me.PictureBoxSiNotificacion.Size = New System.Drawing.Size(56, 59)
        Me.PictureBoxSiNotificacion.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxSiNotificacion.TabIndex = 198
        Me.PictureBoxSiNotificacion.TabStop = False
        Me.PictureBoxSiNotificacion.Visible = False
        '
        'PictureBoxEventos
        '
        Me.PictureBoxEventos.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBoxEventos.Image = CType(resources.GetObject("PictureBoxEventos.Image"), System.Drawing.Image)
        Me.PictureBoxEventos.Location = New System.Drawing.Point(370, 417)
        Me.PictureBoxEventos.Name = "PictureBoxEventos"
        Me.PictureBoxEventos.Size = New System.Drawing.Size(94, 94)
        Me.PictureBoxEventos.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxEventos.TabIndex = 196
        Me.PictureBoxEventos.TabStop = False
        '
        'ButtonEnviarSaldoSms
        '
        Me.ButtonEnviarSaldoSms.Font = New System.Drawing.Font("Verdana", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonEnviarSaldoSms.Location = New System.Drawing.Point(487, 417)
        Me.ButtonEnviarSaldoSms.Name = "ButtonEnviarSaldoSms"
        Me.ButtonEnviarSaldoSms.Size = New System.Drawing.Size(210, 40)
        Me.ButtonEnviarSaldoSms.TabIndex = 195
        Me.ButtonEnviarSaldoSms.Text = "Enviar Saldo por SMS"
        Me.ButtonEnviarSaldoSms.UseVisualStyleBackColor = True
        '
        'LabelSalir
        '
        Me.LabelSalir.AutoSize = True
        Me.LabelSalir.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSalir.Location = New System.Drawing.Point(661, 478)
        Me.LabelSalir.Name = "LabelSalir"
        Me.LabelSalir.Size = New System.Drawing.Size(48, 19)
        Me.LabelSalir.TabIndex = 194
        Me.LabelSalir.Text = "(Esc)"
        '
        'ButtonCanje
        '
        Me.ButtonCanje.Image = CType(resources.GetObject("ButtonCanje.Image"), System.Drawing.Image)
        Me.ButtonCanje.Location = New System.Drawing.Point(409, 75)
        Me.ButtonCanje.Name = "ButtonCanje"
        Me.ButtonCanje.Size = New System.Drawing.Size(110, 110)
        Me.ButtonCanje.TabIndex = 178
        Me.ButtonCanje.UseVisualStyleBackColor = True
        '
        'ButtonSalir
        '
        Me.ButtonSalir.Image = CType(resources.GetObject("ButtonSalir.Image"), System.Drawing.Image)
        Me.ButtonSalir.Location = New System.Drawing.Point(711, 439)
        Me.ButtonSalir.Name = "ButtonSalir"
        Me.ButtonSalir.Size = New System.Drawing.Size(60, 60)
        Me.ButtonSalir.TabIndex = 190
        Me.ButtonSalir.UseVisualStyleBackColor = True
        '
        'LabelCanje
        '
        Me.LabelCanje.AutoSize = True
        Me.LabelCanje.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelCanje.Location = New System.Drawing.Point(426, 187)
        Me.LabelCanje.Name = "LabelCanje"
        Me.LabelCanje.Size = New System.Drawing.Size(79, 19)
        Me.LabelCanje.TabIndex = 179
        Me.LabelCanje.Text = "(C) Canje"
        '
        'ButtonListadoCanjes
        '
        Me.ButtonListadoCanjes.Image = CType(resources.GetObject("ButtonListadoCanjes.Image"), System.Drawing.Image)
        Me.ButtonListadoCanjes.Location = New System.Drawing.Point(534, 75)
        Me.ButtonListadoCanjes.Name = "ButtonListadoCanjes"
        Me.ButtonListadoCanjes.Size = New System.Drawing.Size(110, 110)
        Me.ButtonListadoCanjes.TabIndex = 182
        Me.ButtonListadoCanjes.UseVisualStyleBackColor = True
        '
        'PictureBoxNoEmail
        '
        Me.PictureBoxNoEmail.BackColor = System.Drawing.Color.Transparent
        Me.PictureBoxNoEmail.Image = CType(resources.GetObject("PictureBoxNoEmail.Image"), System.Drawing.Image)
        Me.PictureBoxNoEmail.Location = New System.Drawing.Point(709, 373)
        Me.PictureBoxNoEmail.Name = "PictureBoxNoEmail"
        Me.PictureBoxNoEmail.Size = New System.Drawing.Size(64, 60)
        Me.PictureBoxNoEmail.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxNoEmail.TabIndex = 192
        Me.PictureBoxNoEmail.TabStop = False
        Me.PictureBoxNoEmail.Visible = False
        '
        'PictureBoxSiEmail
        '
        Me.PictureBoxSiEmail.Image = CType(resources.GetObject("PictureBoxSiEmail.Image"), System.Drawing.Image)
        Me.PictureBoxSiEmail.Location = New System.Drawing.Point(709, 372)
        Me.PictureBoxSiEmail.Name = "PictureBoxSiEmail"
        Me.PictureBoxSiEmail.Size = New System.Drawing.Size(65, 61)
        Me.PictureBoxSiEmail.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxSiEmail.TabIndex = 191
        Me.PictureBoxSiEmail.TabStop = False
        '
        'LabelCanjes
        '
        Me.LabelCanjes.AutoSize = True
        Me.LabelCanjes.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelCanjes.Location = New System.Drawing.Point(549, 187)
        Me.LabelCanjes.Name = "LabelCanjes"
        Me.LabelCanjes.Size = New System.Drawing.Size(85, 19)
        Me.LabelCanjes.TabIndex = 183
        Me.LabelCanjes.Text = "(J) Canjes"
        '
        'DataGridVentas
        '
        Me.DataGridVentas.BackgroundColor = System.Drawing.SystemColors.ActiveBorder
        Me.DataGridVentas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridVentas.Location = New System.Drawing.Point(370, 219)
        Me.DataGridVentas.Name = "DataGridVentas"
        Me.DataGridVentas.Size = New System.Drawing.Size(327, 192)
        Me.DataGridVentas.TabIndex = 170
        Me.DataGridVentas.TabStop = False
        '
        'PictureBoxNoTelefono
        '
        Me.PictureBoxNoTelefono.BackColor = System.Drawing.Color.Transparent
        Me.PictureBoxNoTelefono.Image = CType(resources.GetObject("PictureBoxNoTelefono.Image"), System.Drawing.Image)
        Me.PictureBoxNoTelefono.Location = New System.Drawing.Point(714, 293)
        Me.PictureBoxNoTelefono.Name = "PictureBoxNoTelefono"
        Me.PictureBoxNoTelefono.Size = New System.Drawing.Size(56, 77)
        Me.PictureBoxNoTelefono.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxNoTelefono.TabIndex = 188
        Me.PictureBoxNoTelefono.TabStop = False
        Me.PictureBoxNoTelefono.Visible = False
        '
        'PictureBoxSiTelefono
        '
        Me.PictureBoxSiTelefono.Image = CType(resources.GetObject("PictureBoxSiTelefono.Image"), System.Drawing.Image)
        Me.PictureBoxSiTelefono.Location = New System.Drawing.Point(714, 293)
        Me.PictureBoxSiTelefono.Name = "PictureBoxSiTelefono"
        Me.PictureBoxSiTelefono.Size = New System.Drawing.Size(56, 77)
        Me.PictureBoxSiTelefono.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxSiTelefono.TabIndex = 186
        Me.PictureBoxSiTelefono.TabStop = False
        '
        'LabelObservaciones
        '
        Me.LabelObservaciones.AutoSize = True
        Me.LabelObservaciones.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelObservaciones.Location = New System.Drawing.Point(262, 468)
        Me.LabelObservaciones.Name = "LabelObservaciones"
        Me.LabelObservaciones.Size = New System.Drawing.Size(89, 19)
        Me.LabelObservaciones.TabIndex = 193
        Me.LabelObservaciones.Text = "(O)Observ."
        '
        'ButtonDuplicadoTarjeta
        '
        Me.ButtonDuplicadoTarjeta.Image = CType(resources.GetObject("ButtonDuplicadoTarjeta.Image"), System.Drawing.Image)
        Me.ButtonDuplicadoTarjeta.Location = New System.Drawing.Point(663, 75)
        Me.ButtonDuplicadoTarjeta.Name = "ButtonDuplicadoTarjeta"
        Me.ButtonDuplicadoTarjeta.Size = New System.Drawing.Size(110, 110)
        Me.ButtonDuplicadoTarjeta.TabIndex = 184
        Me.ButtonDuplicadoTarjeta.UseVisualStyleBackColor = True
        '
        'LabelDuplicado
        '
        Me.LabelDuplicado.AutoSize = True
        Me.LabelDuplicado.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelDuplicado.Location = New System.Drawing.Point(664, 187)
        Me.LabelDuplicado.Name = "LabelDuplicado"
        Me.LabelDuplicado.Size = New System.Drawing.Size(113, 19)
        Me.LabelDuplicado.TabIndex = 185
        Me.LabelDuplicado.Text = "(D) Duplicado"
        '
        'ButtonListadoCompras
        '
        Me.ButtonListadoCompras.Image = CType(resources.GetObject("ButtonListadoCompras.Image"), System.Drawing.Image)
        Me.ButtonListadoCompras.Location = New System.Drawing.Point(283, 74)
        Me.ButtonListadoCompras.Name = "ButtonListadoCompras"
        Me.ButtonListadoCompras.Size = New System.Drawing.Size(110, 110)
        Me.ButtonListadoCompras.TabIndex = 180
        Me.ButtonListadoCompras.UseVisualStyleBackColor = True
        '
        'LabelVentas
        '
        Me.LabelVentas.AutoSize = True
        Me.LabelVentas.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVentas.Location = New System.Drawing.Point(286, 186)
        Me.LabelVentas.Name = "LabelVentas"
        Me.LabelVentas.Size = New System.Drawing.Size(104, 19)
        Me.LabelVentas.TabIndex = 181
        Me.LabelVentas.Text = "(S) Compras"
        '
        'LabelVenta
        '
        Me.LabelVenta.AutoSize = True
        Me.LabelVenta.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVenta.Location = New System.Drawing.Point(138, 186)
        Me.LabelVenta.Name = "LabelVenta"
        Me.LabelVenta.Size = New System.Drawing.Size(136, 19)
        Me.LabelVenta.TabIndex = 177
        Me.LabelVenta.Text = "(V) Venta Manual"
        '
        'ButtonCompraManual
        '
        Me.ButtonCompraManual.Image = CType(resources.GetObject("ButtonCompraManual.Image"), System.Drawing.Image)
        Me.ButtonCompraManual.Location = New System.Drawing.Point(151, 74)
        Me.ButtonCompraManual.Name = "ButtonCompraManual"
        Me.ButtonCompraManual.Size = New System.Drawing.Size(110, 110)
        Me.ButtonCompraManual.TabIndex = 176
        Me.ButtonCompraManual.UseVisualStyleBackColor = True
        '
        'LabelFicha
        '
        Me.LabelFicha.AutoSize = True
        Me.LabelFicha.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelFicha.Location = New System.Drawing.Point(40, 187)
        Me.LabelFicha.Name = "LabelFicha"
        Me.LabelFicha.Size = New System.Drawing.Size(75, 19)
        Me.LabelFicha.TabIndex = 175
        Me.LabelFicha.Text = "(F) Ficha"
        '
        'ButtonFicha
        '
        Me.ButtonFicha.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonFicha.ForeColor = System.Drawing.Color.Transparent
        Me.ButtonFicha.Image = CType(resources.GetObject("ButtonFicha.Image"), System.Drawing.Image)
        Me.ButtonFicha.Location = New System.Drawing.Point(24, 75)
        Me.ButtonFicha.Name = "ButtonFicha"
        Me.ButtonFicha.Size = New System.Drawing.Size(110, 110)
        Me.ButtonFicha.TabIndex = 174
        Me.ButtonFicha.UseVisualStyleBackColor = True
        '
        'ButtonObservacionesCliente
        '
        Me.ButtonObservacionesCliente.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonObservacionesCliente.Image = CType(resources.GetObject("ButtonObservacionesCliente.Image"), System.Drawing.Image)
        Me.ButtonObservacionesCliente.Location = New System.Drawing.Point(266, 385)
        Me.ButtonObservacionesCliente.Name = "ButtonObservacionesCliente"
        Me.ButtonObservacionesCliente.Size = New System.Drawing.Size(85, 80)
        Me.ButtonObservacionesCliente.TabIndex = 173
        Me.ButtonObservacionesCliente.UseVisualStyleBackColor = True
        '
        'DataGridTipos
        '
        Me.DataGridTipos.BackgroundColor = System.Drawing.SystemColors.ActiveBorder
        Me.DataGridTipos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridTipos.Location = New System.Drawing.Point(24, 385)
        Me.DataGridTipos.Name = "DataGridTipos"
        Me.DataGridTipos.Size = New System.Drawing.Size(237, 102)
        Me.DataGridTipos.TabIndex = 172
        Me.DataGridTipos.TabStop = False
        '
        'Panel
        '
        Me.Panel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel.Controls.Add(Me.LabelProximaCaducidad)
        Me.Panel.Controls.Add(Me.PictureBoxAndando)
        Me.Panel.Controls.Add(Me.LabelVieneDesde)
        Me.Panel.Controls.Add(Me.LabelTicketMedio)
        Me.Panel.Controls.Add(Me.LabelMediaArticulos)
        Me.Panel.Controls.Add(Me.LabelUltimaVisita)
        Me.Panel.Controls.Add(Me.LabelVisitasUltimoAño)
        Me.Panel.Location = New System.Drawing.Point(25, 219)
        Me.Panel.Name = "Panel"
        Me.Panel.Size = New System.Drawing.Size(327, 146)
        Me.Panel.TabIndex = 171
        '
        'LabelProximaCaducidad
        '
        Me.LabelProximaCaducidad.AutoSize = True
        Me.LabelProximaCaducidad.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelProximaCaducidad.Location = New System.Drawing.Point(4, 119)
        Me.LabelProximaCaducidad.Name = "LabelProximaCaducidad"
        Me.LabelProximaCaducidad.Size = New System.Drawing.Size(249, 19)
        Me.LabelProximaCaducidad.TabIndex = 117
        Me.LabelProximaCaducidad.Text = "Próxima Caducidad: 01/01/2001"
        '
        'PictureBoxAndando
        '
        Me.PictureBoxAndando.Image = CType(resources.GetObject("PictureBoxAndando.Image"), System.Drawing.Image)
        Me.PictureBoxAndando.Location = New System.Drawing.Point(257, 10)
        Me.PictureBoxAndando.Name = "PictureBoxAndando"
        Me.PictureBoxAndando.Size = New System.Drawing.Size(59, 61)
        Me.PictureBoxAndando.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxAndando.TabIndex = 116
        Me.PictureBoxAndando.TabStop = False
        Me.PictureBoxAndando.Visible = False
        '
        'LabelVieneDesde
        '
        Me.LabelVieneDesde.AutoSize = True
        Me.LabelVieneDesde.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVieneDesde.Location = New System.Drawing.Point(4, 96)
        Me.LabelVieneDesde.Name = "LabelVieneDesde"
        Me.LabelVieneDesde.Size = New System.Drawing.Size(179, 19)
        Me.LabelVieneDesde.TabIndex = 4
        Me.LabelVieneDesde.Text = "Viene desde 1524 mts."
        '
        'LabelTicketMedio
        '
        Me.LabelTicketMedio.AutoSize = True
        Me.LabelTicketMedio.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTicketMedio.Location = New System.Drawing.Point(4, 74)
        Me.LabelTicketMedio.Name = "LabelTicketMedio"
        Me.LabelTicketMedio.Size = New System.Drawing.Size(164, 19)
        Me.LabelTicketMedio.TabIndex = 3
        Me.LabelTicketMedio.Text = "Ticket Medio: 15,25€"
        '
        'LabelMediaArticulos
        '
        Me.LabelMediaArticulos.AutoSize = True
        Me.LabelMediaArticulos.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMediaArticulos.Location = New System.Drawing.Point(4, 52)
        Me.LabelMediaArticulos.Name = "LabelMediaArticulos"
        Me.LabelMediaArticulos.Size = New System.Drawing.Size(189, 19)
        Me.LabelMediaArticulos.TabIndex = 2
        Me.LabelMediaArticulos.Text = "Nº Artículos (Media): 2,4"
        '
        'LabelUltimaVisita
        '
        Me.LabelUltimaVisita.AutoSize = True
        Me.LabelUltimaVisita.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelUltimaVisita.Location = New System.Drawing.Point(4, 30)
        Me.LabelUltimaVisita.Name = "LabelUltimaVisita"
        Me.LabelUltimaVisita.Size = New System.Drawing.Size(204, 19)
        Me.LabelUltimaVisita.TabIndex = 1
        Me.LabelUltimaVisita.Text = "Ultima Visita Hace 24 días"
        '
        'LabelVisitasUltimoAño
        '
        Me.LabelVisitasUltimoAño.AutoSize = True
        Me.LabelVisitasUltimoAño.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVisitasUltimoAño.Location = New System.Drawing.Point(4, 8)
        Me.LabelVisitasUltimoAño.Name = "LabelVisitasUltimoAño"
        Me.LabelVisitasUltimoAño.Size = New System.Drawing.Size(166, 19)
        Me.LabelVisitasUltimoAño.TabIndex = 0
        Me.LabelVisitasUltimoAño.Text = "Visitas Ultimo Año: 5"
        '
        'PanelNombreCliente
        '
        Me.PanelNombreCliente.BackColor = System.Drawing.Color.LightGray
        Me.PanelNombreCliente.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelNombreCliente.Controls.Add(Me.TextBoxNombreCliente)
        Me.PanelNombreCliente.Location = New System.Drawing.Point(25, 12)
        Me.PanelNombreCliente.Name = "PanelNombreCliente"
        Me.PanelNombreCliente.Size = New System.Drawing.Size(749, 56)
        Me.PanelNombreCliente.TabIndex = 168
        '
        'TextBoxNombreCliente
        '
        Me.TextBoxNombreCliente.BackColor = System.Drawing.Color.Gainsboro
        Me.TextBoxNombreCliente.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxNombreCliente.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxNombreCliente.Location = New System.Drawing.Point(3, 18)
        Me.TextBoxNombreCliente.Name = "TextBoxNombreCliente"
        Me.TextBoxNombreCliente.Size = New System.Drawing.Size(738, 22)
        Me.TextBoxNombreCliente.TabIndex = 166
        Me.TextBoxNombreCliente.Text = " "
        Me.TextBoxNombreCliente.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'PanelBorrarCliente
        '
        Me.PanelBorrarCliente.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelBorrarCliente.Controls.Add(Me.LabelEnviar)
        Me.PanelBorrarCliente.Controls.Add(Me.ButtonEnviarBaja)
        Me.PanelBorrarCliente.Controls.Add(Me.Label1)
        Me.PanelBorrarCliente.Controls.Add(Me.RadioButtonMotivoBaja3)
        Me.PanelBorrarCliente.Controls.Add(Me.RadioButtonMotivoBaja2)
        Me.PanelBorrarCliente.Controls.Add(Me.RadioButtonMotivoBaja1)
        Me.PanelBorrarCliente.Controls.Add(Me.TextBoxNombreClienteBorrar)
        Me.PanelBorrarCliente.Controls.Add(Me.LabelSalirBorrarCliente)
        Me.PanelBorrarCliente.Controls.Add(Me.ButtonVolverCerrarCliente)
        Me.PanelBorrarCliente.Location = New System.Drawing.Point(248, 53)
        Me.PanelBorrarCliente.Name = "PanelBorrarCliente"
        Me.PanelBorrarCliente.Size = New System.Drawing.Size(571, 358)
        Me.PanelBorrarCliente.TabIndex = 2
        Me.PanelBorrarCliente.Visible = False
        '
        'LabelEnviar
        '
        Me.LabelEnviar.AutoSize = True
        Me.LabelEnviar.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelEnviar.Location = New System.Drawing.Point(246, 313)
        Me.LabelEnviar.Name = "LabelEnviar"
        Me.LabelEnviar.Size = New System.Drawing.Size(94, 19)
        Me.LabelEnviar.TabIndex = 203
        Me.LabelEnviar.Text = "Enviar baja"
        '
        'ButtonEnviarBaja
        '
        Me.ButtonEnviarBaja.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonEnviarBaja.ForeColor = System.Drawing.Color.Transparent
        Me.ButtonEnviarBaja.Image = CType(resources.GetObject("ButtonEnviarBaja.Image"), System.Drawing.Image)
        Me.ButtonEnviarBaja.Location = New System.Drawing.Point(265, 243)
        Me.ButtonEnviarBaja.Name = "ButtonEnviarBaja"
        Me.ButtonEnviarBaja.Size = New System.Drawing.Size(60, 60)
        Me.ButtonEnviarBaja.TabIndex = 202
        Me.ButtonEnviarBaja.TabStop = False
        Me.ButtonEnviarBaja.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 67)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(427, 19)
        Me.Label1.TabIndex = 201
        Me.Label1.Text = "Indique alguno de las siguientes opciones para la baja:"
        '
        'RadioButtonMotivoBaja3
        '
        Me.RadioButtonMotivoBaja3.AutoSize = True
        Me.RadioButtonMotivoBaja3.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonMotivoBaja3.Location = New System.Drawing.Point(17, 182)
        Me.RadioButtonMotivoBaja3.Name = "RadioButtonMotivoBaja3"
        Me.RadioButtonMotivoBaja3.Size = New System.Drawing.Size(243, 26)
        Me.RadioButtonMotivoBaja3.TabIndex = 200
        Me.RadioButtonMotivoBaja3.TabStop = True
        Me.RadioButtonMotivoBaja3.Text = "Decisión de la farmacia"
        Me.RadioButtonMotivoBaja3.UseVisualStyleBackColor = True
        '
        'RadioButtonMotivoBaja2
        '
        Me.RadioButtonMotivoBaja2.AutoSize = True
        Me.RadioButtonMotivoBaja2.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonMotivoBaja2.Location = New System.Drawing.Point(17, 149)
        Me.RadioButtonMotivoBaja2.Name = "RadioButtonMotivoBaja2"
        Me.RadioButtonMotivoBaja2.Size = New System.Drawing.Size(277, 26)
        Me.RadioButtonMotivoBaja2.TabIndex = 199
        Me.RadioButtonMotivoBaja2.TabStop = True
        Me.RadioButtonMotivoBaja2.Text = "Solicitud directa del cliente"
        Me.RadioButtonMotivoBaja2.UseVisualStyleBackColor = True
        '
        'RadioButtonMotivoBaja1
        '
        Me.RadioButtonMotivoBaja1.AutoSize = True
        Me.RadioButtonMotivoBaja1.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RadioButtonMotivoBaja1.Location = New System.Drawing.Point(17, 116)
        Me.RadioButtonMotivoBaja1.Name = "RadioButtonMotivoBaja1"
        Me.RadioButtonMotivoBaja1.Size = New System.Drawing.Size(123, 26)
        Me.RadioButtonMotivoBaja1.TabIndex = 198
        Me.RadioButtonMotivoBaja1.TabStop = True
        Me.RadioButtonMotivoBaja1.Text = "Defunción"
        Me.RadioButtonMotivoBaja1.UseVisualStyleBackColor = True
        '
        'TextBoxNombreClienteBorrar
        '
        Me.TextBoxNombreClienteBorrar.BackColor = System.Drawing.Color.Gainsboro
        Me.TextBoxNombreClienteBorrar.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxNombreClienteBorrar.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxNombreClienteBorrar.Location = New System.Drawing.Point(17, 17)
        Me.TextBoxNombreClienteBorrar.Name = "TextBoxNombreClienteBorrar"
        Me.TextBoxNombreClienteBorrar.Size = New System.Drawing.Size(539, 22)
        Me.TextBoxNombreClienteBorrar.TabIndex = 197
        Me.TextBoxNombreClienteBorrar.Text = " "
        Me.TextBoxNombreClienteBorrar.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'LabelSalirBorrarCliente
        '
        Me.LabelSalirBorrarCliente.AutoSize = True
        Me.LabelSalirBorrarCliente.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSalirBorrarCliente.Location = New System.Drawing.Point(446, 319)
        Me.LabelSalirBorrarCliente.Name = "LabelSalirBorrarCliente"
        Me.LabelSalirBorrarCliente.Size = New System.Drawing.Size(48, 19)
        Me.LabelSalirBorrarCliente.TabIndex = 196
        Me.LabelSalirBorrarCliente.Text = "(Esc)"
        '
        'ButtonVolverCerrarCliente
        '
        Me.ButtonVolverCerrarCliente.Image = CType(resources.GetObject("ButtonVolverCerrarCliente.Image"), System.Drawing.Image)
        Me.ButtonVolverCerrarCliente.Location = New System.Drawing.Point(496, 280)
        Me.ButtonVolverCerrarCliente.Name = "ButtonVolverCerrarCliente"
        Me.ButtonVolverCerrarCliente.Size = New System.Drawing.Size(60, 60)
        Me.ButtonVolverCerrarCliente.TabIndex = 195
        Me.ButtonVolverCerrarCliente.UseVisualStyleBackColor = True
        '
        'TarjetaInformacion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1133, 815)
        Me.Controls.Add(Me.PanelBorrarCliente)
        Me.Controls.Add(Me.PanelInformacion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "TarjetaInformacion"
        Me.Text = "TarjetaInformacion"
        Me.PanelInformacion.ResumeLayout(False)
        Me.PanelInformacion.PerformLayout()
        CType(Me.PictureBoxNoNotificacion, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxSiNotificacion, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxEventos, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxNoEmail, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxSiEmail, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridVentas, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxNoTelefono, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxSiTelefono, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridTipos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel.ResumeLayout(False)
        Me.Panel.PerformLayout()
        CType(Me.PictureBoxAndando, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelNombreCliente.ResumeLayout(False)
        Me.PanelNombreCliente.PerformLayout()
        Me.PanelBorrarCliente.ResumeLayout(False)
        Me.PanelBorrarCliente.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelInformacion As System.Windows.Forms.Panel
    Friend WithEvents Panel As System.Windows.Forms.Panel
    Friend WithEvents LabelVieneDesde As System.Windows.Forms.Label
    Friend WithEvents LabelTicketMedio As System.Windows.Forms.Label
    Friend WithEvents LabelMediaArticulos As System.Windows.Forms.Label
    Friend WithEvents LabelUltimaVisita As System.Windows.Forms.Label
    Friend WithEvents DataGridVentas As System.Windows.Forms.DataGridView
    Friend WithEvents PanelNombreCliente As System.Windows.Forms.Panel
    Friend WithEvents LabelVisitasUltimoAño As System.Windows.Forms.Label
    Friend WithEvents DataGridTipos As System.Windows.Forms.DataGridView
    Friend WithEvents ButtonObservacionesCliente As System.Windows.Forms.Button
    Friend WithEvents LabelFicha As System.Windows.Forms.Label
    Friend WithEvents ButtonFicha As System.Windows.Forms.Button
    Friend WithEvents LabelVenta As System.Windows.Forms.Label
    Friend WithEvents ButtonCompraManual As System.Windows.Forms.Button
    Friend WithEvents LabelCanje As System.Windows.Forms.Label
    Friend WithEvents ButtonCanje As System.Windows.Forms.Button
    Friend WithEvents LabelVentas As System.Windows.Forms.Label
    Friend WithEvents ButtonListadoCompras As System.Windows.Forms.Button
    Friend WithEvents LabelCanjes As System.Windows.Forms.Label
    Friend WithEvents ButtonListadoCanjes As System.Windows.Forms.Button
    Friend WithEvents LabelDuplicado As System.Windows.Forms.Label
    Friend WithEvents ButtonDuplicadoTarjeta As System.Windows.Forms.Button
    Friend WithEvents ToolTipBotonesMenu As System.Windows.Forms.ToolTip
    Friend WithEvents PictureBoxNoTelefono As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxSiTelefono As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxAndando As System.Windows.Forms.PictureBox
    Friend WithEvents ButtonSalir As System.Windows.Forms.Button
    Friend WithEvents PictureBoxNoEmail As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxSiEmail As System.Windows.Forms.PictureBox
    Friend WithEvents LabelSalir As System.Windows.Forms.Label
    Friend WithEvents LabelObservaciones As System.Windows.Forms.Label
    Friend WithEvents LabelProximaCaducidad As System.Windows.Forms.Label
    Friend WithEvents ButtonEnviarSaldoSms As System.Windows.Forms.Button
    Friend WithEvents PictureBoxEventos As System.Windows.Forms.PictureBox
    Public WithEvents TextBoxNombreCliente As System.Windows.Forms.TextBox
    Friend WithEvents PictureBoxNoNotificacion As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBoxSiNotificacion As System.Windows.Forms.PictureBox
    Friend WithEvents PanelBorrarCliente As System.Windows.Forms.Panel
    Friend WithEvents ButtonBorrarCliente As System.Windows.Forms.Button
    Friend WithEvents LabelSalirBorrarCliente As System.Windows.Forms.Label
    Friend WithEvents ButtonVolverCerrarCliente As System.Windows.Forms.Button
    Public WithEvents TextBoxNombreClienteBorrar As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RadioButtonMotivoBaja3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonMotivoBaja2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonMotivoBaja1 As System.Windows.Forms.RadioButton
    Friend WithEvents LabelEnviar As System.Windows.Forms.Label
    Friend WithEvents ButtonEnviarBaja As System.Windows.Forms.Button
End Class
