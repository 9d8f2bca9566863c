''' <summary>
''' Shows a customer card screen inside the Inicio MDI parent, with a row of menu buttons and a
''' second panel for recording a customer removal with a reason. On Load, RutinaInicial attaches the
''' form to Inicio, calls Colocar to maximize the form and center both panels, applies the shared
''' colours and fonts, and lays out the menu buttons according to the CanjeoAutomatico and
''' TerminalUsoAutomatico settings. Colocar runs again on every resize so the panels stay centered.
''' Menu clicks go through the Abrir methods: the card-duplicate button shows TarjetaHerramientas
''' and the other menu buttons close it. ButtonBorrarCliente_Click and CerrarPanelBorrarCliente swap
''' PanelInformacion and PanelBorrarCliente, and the send button appears once a reason option
''' changes.
''' </summary>
Public Class TarjetaInformacion

    ''' <summary>
    ''' Width and height in pixels for the six menu buttons. The fixed x positions chosen in
    ''' RutinaInicial assume 110: in the six-button layout the first button spans 21 to 131 and the
    ''' next starts at 150, so a width above 129 makes neighbours overlap.
    ''' </summary>
    Dim AnchuraBotonesMenu As Integer = 110
    Dim AlturaBotonesMenu As Integer = 110
    Dim TotalPuntosCliente As Decimal = 0

    Private Sub RutinaInicial()

        ' Attaches the form as an MDI child of Inicio and copies its caption from principal. This
        ' routine runs again whenever AbrirInformacion is called, so each assignment here sets a
        ' value outright rather than adding to one.
        MdiParent = Inicio
        Text = principal.Text

        ' Colocar maximizes the form and centers the panels before any styling, so the panel
        ' positions are based on the maximized size.
        Colocar()

        '-----------------------------------------------------------------------------------------
        'COLORES DE FONDO
        '-----------------------------------------------------------------------------------------
        BackColor = ColorFondo

        PanelInformacion.BackColor = ColorFondo
        PanelNombreCliente.BackColor = ColorFondoPaneles
        TextBoxNombreCliente.Font = TipoLetra14
        TextBoxNombreCliente.ForeColor = ColorTexto
        TextBoxNombreCliente.BackColor = ColorFondoPaneles
        TextBoxNombreClienteBorrar.Font = TipoLetra14
        TextBoxNombreClienteBorrar.ForeColor = ColorTexto
        TextBoxNombreClienteBorrar.BackColor = ColorFondo

        Panel.BackColor = ColorFondoPaneles

        LabelVisitasUltimoAño.ForeColor = ColorTexto
        LabelVisitasUltimoAño.Font = TipoLetra11
        LabelUltimaVisita.ForeColor = ColorTexto
        LabelUltimaVisita.Font = TipoLetra11
        LabelMediaArticulos.ForeColor = ColorTexto
        LabelMediaArticulos.Font = TipoLetra11
        LabelTicketMedio.ForeColor = ColorTexto
        LabelTicketMedio.Font = TipoLetra11
        LabelVieneDesde.ForeColor = ColorTexto
        LabelVieneDesde.Font = TipoLetra11
        LabelProximaCaducidad.ForeColor = ColorTexto
        LabelProximaCaducidad.Font = TipoLetra11

        PanelBorrarCliente.BackColor = ColorFondo

        '-----------------------------------------------------------------------------------------
        'BOTON FICHA
        '-----------------------------------------------------------------------------------------
        With ButtonFicha
            ' Each menu button gets its size from the fields above and a flat 2-pixel border. The
            ' later BorderColor assignment replaces the DimGray one, and MouseOverBackColor
            ' supplies the hover colour.
            .BackColor = ColorFondoButton
            .Width = AnchuraBotonesMenu
            .Height = AlturaBotonesMenu
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON DUPLICADO TARJETA
        '-----------------------------------------------------------------------------------------
        With ButtonDuplicadoTarjeta
            .BackColor = ColorFondoButton
            .Width = AnchuraBotonesMenu
            .Height = AlturaBotonesMenu
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON COMPRA / VENTA MANUAL
        '-----------------------------------------------------------------------------------------
        With ButtonCompraManual
            .BackColor = ColorFondoButton
            .Width = AnchuraBotonesMenu
            .Height = AlturaBotonesMenu
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON CANJEO MANUAL
        '-----------------------------------------------------------------------------------------
        With ButtonCanje
            .BackColor = ColorFondoButton
            .Width = AnchuraBotonesMenu
            .Height = AlturaBotonesMenu
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON LISTADO COMPRAS NO TRATADAS
        '-----------------------------------------------------------------------------------------
        With ButtonListadoCompras
            .BackColor = ColorFondoButton
            .Width = AnchuraBotonesMenu
            .Height = AlturaBotonesMenu
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON LISTADO CANJEOS NO TRATADOS
        '-----------------------------------------------------------------------------------------
        With ButtonListadoCanjes
            .BackColor = ColorFondoButton
            .Width = AnchuraBotonesMenu
            .Height = AlturaBotonesMenu
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON SALIR
        '-----------------------------------------------------------------------------------------
        With ButtonSalir
            ' The exit button and the two removal-panel buttons keep their designer size and use
            ' the exit background and TipoLetra10 instead of the menu sizing.
            .BackColor = ColorFondoButtonSalir
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON VOLVER PANEL BORRAR CLIENTE
        '-----------------------------------------------------------------------------------------
        With ButtonVolverCerrarCliente
            .BackColor = ColorFondoButtonSalir
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON BORRAR CLIENTE
        '-----------------------------------------------------------------------------------------
        With ButtonBorrarCliente
            .BackColor = ColorFondoButtonSalir
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON OBSERVACIONES CLIENTE
        '-----------------------------------------------------------------------------------------
        With ButtonObservacionesCliente
            ' The observations, send and SMS buttons set their text colour explicitly and use a
            ' thinner 1-pixel border. The observations button uses the smaller TipoLetra6.
            .ForeColor = ColorTextoButton
            .BackColor = ColorFondoButton
            .Font = TipoLetra6
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 1
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON ENVIAR BAJA
        '-----------------------------------------------------------------------------------------
        With ButtonEnviarBaja
            .ForeColor = ColorTextoButton
            .BackColor = ColorFondoButton
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 1
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTON ENVIAR SMS SALDO PUNTOS
        '-----------------------------------------------------------------------------------------
        With ButtonEnviarSaldoSms
            .ForeColor = ColorTextoButton
            .BackColor = ColorFondoButton
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Drawing.Color.DimGray
            .FlatAppearance.BorderSize = 1
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        '-----------------------------------------------------------------------------------------
        'BOTONES MENU FICHA
        '-----------------------------------------------------------------------------------------
        LabelFicha.ForeColor = ColorTexto
        LabelFicha.Font = TipoLetra11
        LabelVenta.ForeColor = ColorTexto
        LabelVenta.Font = TipoLetra11
        LabelVentas.ForeColor = ColorTexto
        LabelVentas.Font = TipoLetra11
        LabelCanje.ForeColor = ColorTexto
        LabelCanje.Font = TipoLetra11
        LabelCanjes.ForeColor = ColorTexto
        LabelCanjes.Font = TipoLetra11
        LabelDuplicado.ForeColor = ColorTexto
        LabelDuplicado.Font = TipoLetra11
        LabelObservaciones.ForeColor = ColorTexto
        LabelObservaciones.Font = TipoLetra11
        LabelSalir.ForeColor = ColorTexto
        LabelSalir.Font = TipoLetra11
        LabelSalirBorrarCliente.ForeColor = ColorTexto
        LabelSalirBorrarCliente.Font = TipoLetra11

        '-----------------------------------------------------------------------------------------
        'TOOLTIP BOTONES MENU
        '-----------------------------------------------------------------------------------------
        ToolTipBotonesMenu.SetToolTip(ButtonFicha, "Ficha de Cliente")
        ' SetToolTip replaces any text already attached to a control, so repeated runs of
        ' RutinaInicial do not stack tooltips. The send and SMS buttons get no tooltip.
        ToolTipBotonesMenu.SetToolTip(ButtonDuplicadoTarjeta, "Duplicado de Tarjeta")
        ToolTipBotonesMenu.SetToolTip(ButtonCompraManual, "Nueva Venta Manual")
        ToolTipBotonesMenu.SetToolTip(ButtonCanje, "Nuevo Canje")
        ToolTipBotonesMenu.SetToolTip(ButtonListadoCompras, "Listado de Ventas")
        ToolTipBotonesMenu.SetToolTip(ButtonListadoCanjes, "Listado de Canjes")
        ToolTipBotonesMenu.SetToolTip(ButtonObservacionesCliente, "Observaciones del Cliente")
        ToolTipBotonesMenu.SetToolTip(ButtonSalir, "Salir del Cliente")


        '-----------------------------------------------------------------------------------------
        'CONFIGURACION
        '-----------------------------------------------------------------------------------------
        Dim PosY As Integer = 73
        ' Shared row coordinates: buttons sit at y 73 and their captions at y 185, which leaves a
        ' 2-pixel gap below each 110-pixel-high button (73 + 110 = 183).
        Dim PosY_Label As Integer = 185

        ' When both settings equal 1, the manual exchange button and its caption are hidden and
        ' the other five buttons spread out about 160 pixels apart. Any other combination shows
        ' all six about 128 pixels apart. And evaluates both comparisons, which makes no
        ' difference for these integer tests.
        If CanjeoAutomatico = 1 And TerminalUsoAutomatico = 1 Then

            ButtonCanje.Visible = False
            LabelCanje.Visible = False

            ' Five positions from 21 to 660 leave roughly 50-pixel gaps between the 110-pixel
            ' buttons. Each caption has its own x so it sits under its button.
            ButtonFicha.Location = New System.Drawing.Point(21, PosY)
            ButtonCompraManual.Location = New System.Drawing.Point(182, PosY)
            ButtonListadoCompras.Location = New System.Drawing.Point(341, PosY)
            ButtonListadoCanjes.Location = New System.Drawing.Point(500, PosY)
            ButtonDuplicadoTarjeta.Location = New System.Drawing.Point(660, PosY)

            LabelFicha.Location = New System.Drawing.Point(36, PosY_Label)
            LabelVenta.Location = New System.Drawing.Point(168, PosY_Label)
            LabelVentas.Location = New System.Drawing.Point(354, PosY_Label)
            LabelCanjes.Location = New System.Drawing.Point(514, PosY_Label)
            LabelDuplicado.Location = New System.Drawing.Point(660, PosY_Label)

        Else

            ' The exchange button and caption are made visible explicitly because an earlier run
            ' of RutinaInicial, through AbrirInformacion, may have hidden them under the other
            ' settings.
            ButtonCanje.Visible = True
            LabelCanje.Visible = True

            ' Six positions from 21 to 660 leave roughly 18-pixel gaps, and the last button ends
            ' at 770.
            ButtonFicha.Location = New System.Drawing.Point(21, PosY)
            ButtonCompraManual.Location = New System.Drawing.Point(150, PosY)
            ButtonListadoCompras.Location = New System.Drawing.Point(278, PosY)
            ButtonCanje.Location = New System.Drawing.Point(407, PosY)
            ButtonListadoCanjes.Location = New System.Drawing.Point(533, PosY)
            ButtonDuplicadoTarjeta.Location = New System.Drawing.Point(660, PosY)

            ' LabelFicha is not moved in this branch, so it keeps whatever position it already
            ' has.
            LabelVenta.Location = New System.Drawing.Point(136, PosY_Label)
            LabelVentas.Location = New System.Drawing.Point(291, PosY_Label)
            LabelCanje.Location = New System.Drawing.Point(423, PosY_Label)
            LabelCanjes.Location = New System.Drawing.Point(547, PosY_Label)
            LabelDuplicado.Location = New System.Drawing.Point(660, PosY_Label)

        End If

        ' Only a value of exactly 1 lets the user open the removal panel. Any other value,
        ' including 0, leaves ButtonBorrarCliente disabled.
        If ModificacionFichaCliente = 1 Then
            ButtonBorrarCliente.Enabled = True
        Else
            ButtonBorrarCliente.Enabled = False
        End If


        '-----------------------------------------------------------------------------------------
        'FOCO
        '-----------------------------------------------------------------------------------------
        Inicio.Focus()
        ' Inicio is focused first so the MDI parent is active, then focus is requested for the
        ' customer-name panel.
        PanelNombreCliente.Focus()

    End Sub

    Private Sub TarjetaInformacion_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

    End Sub

    Private Sub TarjetaInformacion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RutinaInicial()
    End Sub

    Sub Colocar()

        '-----------------------------------------------------------------------------------------
        'MAXIMIZADO Y SIN BOTONES ENVENTANA
        '-----------------------------------------------------------------------------------------
        ControlBox = False
        ' Maximizing changes the size, which can raise SizeChanged and call Colocar again from
        ' inside itself. Once the form is maximized, setting the same state changes nothing, so
        ' the nesting stops.
        WindowState = FormWindowState.Maximized
        ' Centers the panel in the form. In VB, / yields a Double and the conversion to Integer
        ' rounds half to even: a 1025-pixel-wide form and an 800-pixel panel give 512.5 - 400 =
        ' 112.5, which becomes x 112. A panel wider than the form gets a negative x, so its left
        ' edge falls outside the visible area.
        PanelInformacion.Location = New System.Drawing.Point((Width / 2) - (PanelInformacion.Width / 2), (Height / 2) - (PanelInformacion.Height / 2))
        ' The removal panel is centered the same way, so whichever of the two panels is showing
        ' sits in the middle.
        PanelBorrarCliente.Location = New System.Drawing.Point((Width / 2) - (PanelBorrarCliente.Width / 2), (Height / 2) - (PanelBorrarCliente.Height / 2))

    End Sub

    Private Sub TarjetaInformacion_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Re-centers both panels after every resize, including the maximize that Colocar itself
        ' performs.
        Colocar()
    End Sub

    Sub AbrirInformacion()
        ' Closes the tools form, then rebuilds this screen. RutinaInicial reapplies styling, the
        ' button layout and the permission check, so changed settings take effect.
        TarjetaHerramientas.Close()
        RutinaInicial()
    End Sub

    ''' <summary>
    ''' This and the following Abrir methods only close TarjetaHerramientas. The menu click handlers
    ''' below call them.
    ''' </summary>
    Sub AbrirCompras()
        TarjetaHerramientas.Close()
    End Sub

    Sub AbrirCanjeos()
        TarjetaHerramientas.Close()
    End Sub

    Sub AbrirNuevaCompra()
        TarjetaHerramientas.Close()
    End Sub

    Sub AbrirNuevoCanjeo()
        TarjetaHerramientas.Close()
    End Sub

    Sub AbrirFicha()
        TarjetaHerramientas.Close()
    End Sub

    Sub AbrirHerramientas()
        ' Show opens the tools form without blocking, so this form stays usable while it is open.
        ' Any of the other Abrir methods closes it again.
        TarjetaHerramientas.Show()
    End Sub

    Private Sub ButtonFicha_Click(sender As Object, e As EventArgs) Handles ButtonFicha.Click
        AbrirFicha()
    End Sub

    Private Sub ButtonCompraManual_Click(sender As Object, e As EventArgs) Handles ButtonCompraManual.Click
        AbrirNuevaCompra()
    End Sub

    Private Sub ButtonCanje_Click(sender As Object, e As EventArgs) Handles ButtonCanje.Click
        AbrirNuevoCanjeo()
    End Sub

    Private Sub ButtonListadoCompras_Click(sender As Object, e As EventArgs) Handles ButtonListadoCompras.Click
        AbrirCompras()
    End Sub

    Private Sub ButtonListadoCanjes_Click(sender As Object, e As EventArgs) Handles ButtonListadoCanjes.Click
        AbrirCanjeos()
    End Sub


    Private Sub ButtonDuplicadoTarjeta_Click(sender As Object, e As EventArgs) Handles ButtonDuplicadoTarjeta.Click
        ' The card-duplicate button is the only menu button that opens the tools form.
        AbrirHerramientas()
    End Sub

    Private Sub ButtonBorrarCliente_Click(sender As Object, e As EventArgs) Handles ButtonBorrarCliente.Click

        ' Swaps the information panel for the removal panel. The information panel is disabled as
        ' well as hidden, so its controls cannot take focus or keys while the removal panel is
        ' active.
        PanelInformacion.Enabled = False
        PanelInformacion.Visible = False
        PanelBorrarCliente.Visible = True
        PanelBorrarCliente.Enabled = True

        ' Clears any reason left from a previous visit. Unchecking a radio button that was checked
        ' raises its CheckedChanged handler, which shows the send button, so the hiding below must
        ' come after these lines.
        RadioButtonMotivoBaja1.Checked = False
        RadioButtonMotivoBaja2.Checked = False
        RadioButtonMotivoBaja3.Checked = False

        ButtonEnviarBaja.Visible = False
        LabelEnviar.Visible = False

        ' Focus starts on the back button, so a key press that clicks the focused button returns
        ' to the information panel instead of sending.
        ButtonVolverCerrarCliente.Focus()

    End Sub

    Sub CerrarPanelBorrarCliente()
        ' Reverses ButtonBorrarCliente_Click. The chosen reason and the send button state are left
        ' as they are here and are reset the next time the panel opens.
        PanelBorrarCliente.Enabled = False
        PanelBorrarCliente.Visible = False
        PanelInformacion.Visible = True
        PanelInformacion.Enabled = True
    End Sub

    Private Sub ButtonVolverCerrarCliente_Click(sender As Object, e As EventArgs) Handles ButtonVolverCerrarCliente.Click
        CerrarPanelBorrarCliente()
    End Sub

    Private Sub RadioButtonMotivoBaja1_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonMotivoBaja1.CheckedChanged
        ' CheckedChanged fires both when this reason is selected and when it is cleared, and both
        ' cases reveal the send button and its caption.
        ButtonEnviarBaja.Visible = True
        LabelEnviar.Visible = True
    End Sub

    Private Sub RadioButtonMotivoBaja2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonMotivoBaja2.CheckedChanged
        ' Same as the first reason: selecting or clearing this option shows the send button and
        ' its caption.
        ButtonEnviarBaja.Visible = True
        LabelEnviar.Visible = True
    End Sub

    Private Sub RadioButtonMotivoBaja3_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonMotivoBaja3.CheckedChanged
        ' Same as the first reason. With all three handlers alike, picking any reason makes the
        ' send button visible.
        ButtonEnviarBaja.Visible = True
        LabelEnviar.Visible = True
    End Sub
End Class
