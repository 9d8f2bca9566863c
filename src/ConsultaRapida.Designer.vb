<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConsultaRapida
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConsultaRapida))
        Me.PanelNavegadorConsulta = New System.Windows.Forms.Panel()
        Me.WebBrowserNavegadorConsulta = New System.Windows.Forms.WebBrowser()
        Me.PanelNavegadorConsulta.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelNavegadorConsulta
        '
        Me.PanelNavegadorConsulta.Controls.Add(Me.WebBrowserNavegadorConsulta)
        Me.PanelNavegadorConsulta.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelNavegadorConsulta.Location = New System.Drawing.Point(0, 0)
        Me.PanelNavegadorConsulta.Name = "PanelNavegadorConsulta"
        Me.PanelNavegadorConsulta.Size = New System.Drawing.Size(405, 161)
        Me.PanelNavegadorConsulta.TabIndex = 0
        '
        'WebBrowserNavegadorConsulta
        '
        Me.WebBrowserNavegadorConsulta.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowserNavegadorConsulta.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowserNavegadorConsulta.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserNavegadorConsulta.Name = "WebBrowserNavegadorConsulta"
        Me.WebBrowserNavegadorConsulta.ScriptErrorsSuppressed = True
        Me.WebBrowserNavegadorConsulta.ScrollBarsEnabled = False
        Me.WebBrowserNavegadorConsulta.Size = New System.Drawing.Size(405, 161)
        Me.WebBrowserNavegadorConsulta.TabIndex = 0
        '
        'ConsultaRapida
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(405, 161)
        Me.Controls.Add(Me.PanelNavegadorConsulta)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConsultaRapida"
        Me.ShowInTaskbar = False
        Me.Text = "ConsultaRapida "
        Me.TopMost = True
        Me.PanelNavegadorConsulta.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelNavegadorConsulta As System.Windows.Forms.Panel
    Friend WithEvents WebBrowserNavegadorConsulta As System.Windows.Forms.WebBrowser
End Class
