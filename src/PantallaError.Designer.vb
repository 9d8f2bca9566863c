<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PantallaError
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.PanelFormularioError = New System.Windows.Forms.Panel()
        Me.ButtonCerrar = New System.Windows.Forms.Button()
        Me.LabelTituloError = New System.Windows.Forms.Label()
        Me.TextBoxTextoError = New System.Windows.Forms.TextBox()
        Me.TimerVolverComprobar = New System.Windows.Forms.Timer(Me.components)
        Me.PanelFormularioError.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelFormularioError
        '
        Me.PanelFormularioError.Controls.Add(Me.ButtonCerrar)
        Me.PanelFormularioError.Controls.Add(Me.LabelTituloError)
        Me.PanelFormularioError.Controls.Add(Me.TextBoxTextoError)
        Me.PanelFormularioError.Location = New System.Drawing.Point(26, 27)
        Me.PanelFormularioError.Name = "PanelFormularioError"
        Me.PanelFormularioError.Size = New System.Drawing.Size(800, 512)
        Me.PanelFormularioError.TabIndex = 1
        '
        'ButtonCerrar
        '
        Me.ButtonCerrar.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonCerrar.Location = New System.Drawing.Point(323, 462)
        Me.ButtonCerrar.Name = "ButtonCerrar"
        Me.ButtonCerrar.Size = New System.Drawing.Size(188, 30)
        Me.ButtonCerrar.TabIndex = 2
        Me.ButtonCerrar.Text = "Cerrar Aplicación"
        Me.ButtonCerrar.UseVisualStyleBackColor = True
        '
        'LabelTituloError
        '
        Me.LabelTituloError.AutoSize = True
        Me.LabelTituloError.Font = New System.Drawing.Font("Verdana", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTituloError.Location = New System.Drawing.Point(211, 17)
        Me.LabelTituloError.Name = "LabelTituloError"
        Me.LabelTituloError.Size = New System.Drawing.Size(440, 38)
        Me.LabelTituloError.TabIndex = 1
        Me.LabelTituloError.Text = "ERROR EN EL SISTEMA:"
        '
        'TextBoxTextoError
        '
        Me.TextBoxTextoError.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxTextoError.Location = New System.Drawing.Point(18, 68)
        Me.TextBoxTextoError.Multiline = True
        Me.TextBoxTextoError.Name = "TextBoxTextoError"
        Me.TextBoxTextoError.Size = New System.Drawing.Size(767, 379)
        Me.TextBoxTextoError.TabIndex = 0
        Me.TextBoxTextoError.TabStop = False
        '
        'TimerVolverComprobar
        '
        Me.TimerVolverComprobar.Interval = 30000
        '
        'PantallaError
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(865, 573)
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelFormularioError)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "PantallaError"
        Me.Text = "PantallaError"
        Me.PanelFormularioError.ResumeLayout(False)
        Me.PanelFormularioError.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelFormularioError As System.Windows.Forms.Panel
    Friend WithEvents ButtonCerrar As System.Windows.Forms.Button
    Friend WithEvents LabelTituloError As System.Windows.Forms.Label
    Friend WithEvents TextBoxTextoError As System.Windows.Forms.TextBox
    Friend WithEvents TimerVolverComprobar As System.Windows.Forms.Timer
End Class
