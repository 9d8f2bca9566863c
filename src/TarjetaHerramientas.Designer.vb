<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TarjetaHerramientas
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TarjetaHerramientas))
        Me.PanelHerramientas = New System.Windows.Forms.Panel()
        Me.LabelSalir = New System.Windows.Forms.Label()
        Me.PanelMultitarjeta = New System.Windows.Forms.Panel()
        Me.ButtonNuevaTarjeta = New System.Windows.Forms.Button()
        Me.LabelListadoTarjetas = New System.Windows.Forms.Label()
        Me.LabelAltaNuevaTarjeta = New System.Windows.Forms.Label()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.LabelNumeroTarjeta = New System.Windows.Forms.Label()
        Me.TextBoxNuevaTarjeta = New System.Windows.Forms.TextBox()
        Me.ListBoxMultitarjetas = New System.Windows.Forms.ListBox()
        Me.ButtonSalir = New System.Windows.Forms.Button()
        Me.PanelHerramientas.SuspendLayout()
        Me.PanelMultitarjeta.SuspendLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelHerramientas
        '
        Me.PanelHerramientas.BackColor = System.Drawing.Color.Transparent
        Me.PanelHerramientas.Controls.Add(Me.LabelSalir)
        Me.PanelHerramientas.Controls.Add(Me.PanelMultitarjeta)
        Me.PanelHerramientas.Controls.Add(Me.ButtonSalir)
        Me.PanelHerramientas.Location = New System.Drawing.Point(14, 16)
        Me.PanelHerramientas.Name = "PanelHerramientas"
        Me.PanelHerramientas.Size = New System.Drawing.Size(800, 512)
        Me.PanelHerramientas.TabIndex = 5
        '
        'LabelSalir
        '
        Me.LabelSalir.AutoSize = True
        Me.LabelSalir.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSalir.Location = New System.Drawing.Point(672, 479)
        Me.LabelSalir.Name = "LabelSalir"
        Me.LabelSalir.Size = New System.Drawing.Size(48, 19)
        Me.LabelSalir.TabIndex = 206
        Me.LabelSalir.Text = "(Esc)"
        '
        'PanelMultitarjeta
        '
        Me.PanelMultitarjeta.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelMultitarjeta.Controls.Add(Me.ButtonNuevaTarjeta)
        Me.PanelMultitarjeta.Controls.Add(Me.LabelListadoTarjetas)
        Me.PanelMultitarjeta.Controls.Add(Me.LabelAltaNuevaTarjeta)
        Me.PanelMultitarjeta.Controls.Add(Me.PictureBox6)
        Me.PanelMultitarjeta.Controls.Add(Me.LabelNumeroTarjeta)
        Me.PanelMultitarjeta.Controls.Add(Me.TextBoxNuevaTarjeta)
        Me.PanelMultitarjeta.Controls.Add(Me.ListBoxMultitarjetas)
        Me.PanelMultitarjeta.Location = New System.Drawing.Point(10, 13)
        Me.PanelMultitarjeta.Name = "PanelMultitarjeta"
        Me.PanelMultitarjeta.Size = New System.Drawing.Size(772, 328)
        Me.PanelMultitarjeta.TabIndex = 71
        '
        'ButtonNuevaTarjeta
        '
        Me.ButtonNuevaTarjeta.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ButtonNuevaTarjeta.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ButtonNuevaTarjeta.ForeColor = System.Drawing.Color.Transparent
        Me.ButtonNuevaTarjeta.Image = CType(resources.GetObject("ButtonNuevaTarjeta.Image"), System.Drawing.Image)
        Me.ButtonNuevaTarjeta.Location = New System.Drawing.Point(232, 99)
        Me.ButtonNuevaTarjeta.Name = "ButtonNuevaTarjeta"
        Me.ButtonNuevaTarjeta.Size = New System.Drawing.Size(60, 60)
        Me.ButtonNuevaTarjeta.TabIndex = 196
        Me.ButtonNuevaTarjeta.TabStop = False
        Me.ButtonNuevaTarjeta.UseVisualStyleBackColor = True
        '
        'LabelListadoTarjetas
        '
        Me.LabelListadoTarjetas.AutoSize = True
        Me.LabelListadoTarjetas.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelListadoTarjetas.Location = New System.Drawing.Point(437, 20)
        Me.LabelListadoTarjetas.Name = "LabelListadoTarjetas"
        Me.LabelListadoTarjetas.Size = New System.Drawing.Size(312, 24)
        Me.LabelListadoTarjetas.TabIndex = 105
        Me.LabelListadoTarjetas.Text = "Listado de Tarjetas del Cliente"
        '
        'LabelAltaNuevaTarjeta
        '
        Me.LabelAltaNuevaTarjeta.AutoSize = True
        Me.LabelAltaNuevaTarjeta.Font = New System.Drawing.Font("Arial", 28.0!, System.Drawing.FontStyle.Bold)
        Me.LabelAltaNuevaTarjeta.Location = New System.Drawing.Point(27, 10)
        Me.LabelAltaNuevaTarjeta.Name = "LabelAltaNuevaTarjeta"
        Me.LabelAltaNuevaTarjeta.Size = New System.Drawing.Size(349, 45)
        Me.LabelAltaNuevaTarjeta.TabIndex = 104
        Me.LabelAltaNuevaTarjeta.Text = "Alta Nueva Tarjeta"
        '
        'PictureBox6
        '
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(137, 192)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(122, 115)
        Me.PictureBox6.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox6.TabIndex = 73
        Me.PictureBox6.TabStop = False
        '
        'LabelNumeroTarjeta
        '
        Me.LabelNumeroTarjeta.AutoSize = True
        Me.LabelNumeroTarjeta.BackColor = System.Drawing.Color.Transparent
        Me.LabelNumeroTarjeta.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelNumeroTarjeta.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.LabelNumeroTarjeta.Location = New System.Drawing.Point(43, 63)
        Me.LabelNumeroTarjeta.Name = "LabelNumeroTarjeta"
        Me.LabelNumeroTarjeta.Size = New System.Drawing.Size(126, 16)
        Me.LabelNumeroTarjeta.TabIndex = 72
        Me.LabelNumeroTarjeta.Text = "Número Tarjeta:"
        '
        'TextBoxNuevaTarjeta
        '
        Me.TextBoxNuevaTarjeta.BackColor = System.Drawing.Color.White
        Me.TextBoxNuevaTarjeta.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBoxNuevaTarjeta.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxNuevaTarjeta.Location = New System.Drawing.Point(175, 61)
        Me.TextBoxNuevaTarjeta.MaxLength = 13
        Me.TextBoxNuevaTarjeta.Name = "TextBoxNuevaTarjeta"
        Me.TextBoxNuevaTarjeta.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.TextBoxNuevaTarjeta.Size = New System.Drawing.Size(188, 23)
        Me.TextBoxNuevaTarjeta.TabIndex = 61
        Me.TextBoxNuevaTarjeta.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ListBoxMultitarjetas
        '
        Me.ListBoxMultitarjetas.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBoxMultitarjetas.FormattingEnabled = True
        Me.ListBoxMultitarjetas.ItemHeight = 18
        Me.ListBoxMultitarjetas.Location = New System.Drawing.Point(426, 50)
        Me.ListBoxMultitarjetas.Name = "ListBoxMultitarjetas"
        Me.ListBoxMultitarjetas.Size = New System.Drawing.Size(334, 256)
        Me.ListBoxMultitarjetas.TabIndex = 0
        Me.ListBoxMultitarjetas.TabStop = False
        '
        'ButtonSalir
        '
        Me.ButtonSalir.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ButtonSalir.Image = CType(resources.GetObject("ButtonSalir.Image"), System.Drawing.Image)
        Me.ButtonSalir.Location = New System.Drawing.Point(722, 438)
        Me.ButtonSalir.Name = "ButtonSalir"
        Me.ButtonSalir.Size = New System.Drawing.Size(60, 60)
        Me.ButtonSalir.TabIndex = 205
        Me.ButtonSalir.UseVisualStyleBackColor = True
        '
        'TarjetaHerramientas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(829, 548)
        Me.Controls.Add(Me.PanelHerramientas)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "TarjetaHerramientas"
        Me.Text = "TarjetaHerramientas"
        Me.PanelHerramientas.ResumeLayout(False)
        Me.PanelHerramientas.PerformLayout()
        Me.PanelMultitarjeta.ResumeLayout(False)
        Me.PanelMultitarjeta.PerformLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelHerramientas As System.Windows.Forms.Panel
    Friend WithEvents PanelMultitarjeta As System.Windows.Forms.Panel
    Friend WithEvents ListBoxMultitarjetas As System.Windows.Forms.ListBox
    Friend WithEvents LabelNumeroTarjeta As System.Windows.Forms.Label
    Friend WithEvents TextBoxNuevaTarjeta As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents LabelListadoTarjetas As System.Windows.Forms.Label
    Friend WithEvents LabelAltaNuevaTarjeta As System.Windows.Forms.Label
    Friend WithEvents LabelSalir As System.Windows.Forms.Label
    Friend WithEvents ButtonSalir As System.Windows.Forms.Button
    Friend WithEvents ButtonNuevaTarjeta As Button
End Class
