<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NavegadorTarjeta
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.WebBrowserNavegador = New System.Windows.Forms.WebBrowser()
        Me.SuspendLayout()
        '
        'WebBrowserNavegador
        '
        Me.WebBrowserNavegador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowserNavegador.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserNavegador.Name = "WebBrowserNavegador"
        Me.WebBrowserNavegador.ScriptErrorsSuppressed = True
        Me.WebBrowserNavegador.TabIndex = 0
        '
        'NavegadorTarjeta
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(994, 600)
        Me.ControlBox = False
        Me.Controls.Add(Me.WebBrowserNavegador)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "NavegadorTarjeta"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WebBrowserNavegador As System.Windows.Forms.WebBrowser
End Class
