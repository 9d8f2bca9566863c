<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Inicio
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Inicio))
        Me.ChequearBBDDToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CarpetaArchivoToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HerramientasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnvíoIndividualesSMSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MaxiBúsquedaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecetaContinuaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PruebaPingServidorToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.VersiónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChequearBBDDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CerrarSesiónToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuMenuTarjetaInformacion = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuPrincipalCompras = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuPrincipalCanjeos = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuTarjetaNuevaCompra = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuTarjetaCanjeoPuntos = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuTarjetaFicha = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuTarjetaHerramientas = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelTituloAplicacion = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ChequearBBDDToolStripMenuItem2
        '
        Me.ChequearBBDDToolStripMenuItem2.Name = "ChequearBBDDToolStripMenuItem2"
        Me.ChequearBBDDToolStripMenuItem2.Size = New System.Drawing.Size(119, 20)
        Me.ChequearBBDDToolStripMenuItem2.Text = "Chequear &BBDD"
        '
        'CarpetaArchivoToolStripMenuItem1
        '
        Me.CarpetaArchivoToolStripMenuItem1.Name = "CarpetaArchivoToolStripMenuItem1"
        Me.CarpetaArchivoToolStripMenuItem1.Size = New System.Drawing.Size(218, 22)
        Me.CarpetaArchivoToolStripMenuItem1.Text = "Carpeta &Archivo"
        '
        'HerramientasToolStripMenuItem
        '
        Me.HerramientasToolStripMenuItem.Name = "HerramientasToolStripMenuItem"
        Me.HerramientasToolStripMenuItem.Size = New System.Drawing.Size(104, 20)
        Me.HerramientasToolStripMenuItem.Text = "&Herramientas"
        '
        'EnvíoIndividualesSMSToolStripMenuItem
        '
        Me.EnvíoIndividualesSMSToolStripMenuItem.Name = "EnvíoIndividualesSMSToolStripMenuItem"
        Me.EnvíoIndividualesSMSToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.EnvíoIndividualesSMSToolStripMenuItem.Text = "Envío Individuales SMS"
        '
        'MaxiBúsquedaToolStripMenuItem
        '
        Me.MaxiBúsquedaToolStripMenuItem.Name = "MaxiBúsquedaToolStripMenuItem"
        Me.MaxiBúsquedaToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.MaxiBúsquedaToolStripMenuItem.Text = "Maxi-Búsqueda de Artículos"
        '
        'RecetaContinuaToolStripMenuItem
        '
        Me.RecetaContinuaToolStripMenuItem.Name = "RecetaContinuaToolStripMenuItem"
        Me.RecetaContinuaToolStripMenuItem.Size = New System.Drawing.Size(259, 22)
        Me.RecetaContinuaToolStripMenuItem.Text = "Receta Continua"
        '
        'PruebaPingServidorToolStripMenuItem1
        '
        Me.PruebaPingServidorToolStripMenuItem1.Name = "PruebaPingServidorToolStripMenuItem1"
        Me.PruebaPingServidorToolStripMenuItem1.Size = New System.Drawing.Size(218, 22)
        Me.PruebaPingServidorToolStripMenuItem1.Text = "Prueba &Ping Servidor"
        '
        'VersiónToolStripMenuItem
        '
        Me.VersiónToolStripMenuItem.Name = "VersiónToolStripMenuItem"
        Me.VersiónToolStripMenuItem.Size = New System.Drawing.Size(96, 20)
        Me.VersiónToolStripMenuItem.Text = "&Acerca de ..."
        '
        'ChequearBBDDToolStripMenuItem
        '
        Me.ChequearBBDDToolStripMenuItem.Name = "ChequearBBDDToolStripMenuItem"
        Me.ChequearBBDDToolStripMenuItem.Size = New System.Drawing.Size(123, 20)
        Me.ChequearBBDDToolStripMenuItem.Text = "A&yuda Programa"
        '
        'CerrarSesiónToolStripMenuItem
        '
        Me.CerrarSesiónToolStripMenuItem.Name = "CerrarSesiónToolStripMenuItem"
        Me.CerrarSesiónToolStripMenuItem.Size = New System.Drawing.Size(105, 20)
        Me.CerrarSesiónToolStripMenuItem.Text = "Cerrar &Sesión"
        '
        'MenuMenuTarjetaInformacion
        '
        Me.MenuMenuTarjetaInformacion.Name = "MenuMenuTarjetaInformacion"
        Me.MenuMenuTarjetaInformacion.Size = New System.Drawing.Size(93, 20)
        Me.MenuMenuTarjetaInformacion.Text = "Información"
        '
        'MenuPrincipalCompras
        '
        Me.MenuPrincipalCompras.Name = "MenuPrincipalCompras"
        Me.MenuPrincipalCompras.Size = New System.Drawing.Size(75, 20)
        Me.MenuPrincipalCompras.Text = "Compras"
        '
        'MenuPrincipalCanjeos
        '
        Me.MenuPrincipalCanjeos.Name = "MenuPrincipalCanjeos"
        Me.MenuPrincipalCanjeos.Size = New System.Drawing.Size(71, 20)
        Me.MenuPrincipalCanjeos.Text = "Canjeos"
        '
        'MenuTarjetaNuevaCompra
        '
        Me.MenuTarjetaNuevaCompra.Name = "MenuTarjetaNuevaCompra"
        Me.MenuTarjetaNuevaCompra.Size = New System.Drawing.Size(112, 20)
        Me.MenuTarjetaNuevaCompra.Text = "Nueva Compra"
        '
        'MenuTarjetaCanjeoPuntos
        '
        Me.MenuTarjetaCanjeoPuntos.Name = "MenuTarjetaCanjeoPuntos"
        Me.MenuTarjetaCanjeoPuntos.Size = New System.Drawing.Size(108, 20)
        Me.MenuTarjetaCanjeoPuntos.Text = "Nuevo Canjeo"
        '
        'MenuTarjetaFicha
        '
        Me.MenuTarjetaFicha.Name = "MenuTarjetaFicha"
        Me.MenuTarjetaFicha.Size = New System.Drawing.Size(99, 20)
        Me.MenuTarjetaFicha.Text = "Ficha Cliente"
        '
        'MenuTarjetaHerramientas
        '
        Me.MenuTarjetaHerramientas.Name = "MenuTarjetaHerramientas"
        Me.MenuTarjetaHerramientas.Size = New System.Drawing.Size(104, 20)
        Me.MenuTarjetaHerramientas.Text = "Herramientas"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Panel1.Controls.Add(Me.LabelTituloAplicacion)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(817, 27)
        Me.Panel1.TabIndex = 24
        '
        'LabelTituloAplicacion
        '
        Me.LabelTituloAplicacion.AutoSize = True
        Me.LabelTituloAplicacion.Location = New System.Drawing.Point(33, 7)
        Me.LabelTituloAplicacion.Name = "LabelTituloAplicacion"
        Me.LabelTituloAplicacion.Size = New System.Drawing.Size(108, 13)
        Me.LabelTituloAplicacion.TabIndex = 122
        Me.LabelTituloAplicacion.Text = "LabelTituloAplicacion"
        '
        'Inicio
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.ClientSize = New System.Drawing.Size(817, 570)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(817, 570)
        Me.MinimumSize = New System.Drawing.Size(817, 570)
        Me.Name = "Inicio"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ChequearBBDDToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CarpetaArchivoToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HerramientasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnvíoIndividualesSMSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MaxiBúsquedaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecetaContinuaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PruebaPingServidorToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VersiónToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChequearBBDDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CerrarSesiónToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuMenuTarjetaInformacion As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuPrincipalCompras As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuPrincipalCanjeos As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuTarjetaNuevaCompra As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuTarjetaCanjeoPuntos As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuTarjetaFicha As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuTarjetaHerramientas As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents LabelTituloAplicacion As System.Windows.Forms.Label

End Class
