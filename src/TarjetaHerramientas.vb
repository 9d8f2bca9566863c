' A form for entering a new extra card number. Loading the form runs RutinaInicial, which attaches
' it to the Inicio parent, centres and styles the controls and focuses the entry box. Each change
' to the box is cleaned and checked against the shared LongitudTarjeta and InicioTarjetas
' settings. A valid number builds an API query and enables the add button. Clicking that button
' reads an XML result from _EnlaceApi, then refreshes the list and clears the box. Escape or the
' exit button closes the form, and resizing centres the panel again.
Imports System.Xml

Public Class TarjetaHerramientas

    ' ###################################################################################################################
    ' COLOCAR FORMULARIO EN PANTALLA
    ' ###################################################################################################################
    Public Sub Colocar()

        ControlBox = False
        WindowState = FormWindowState.Maximized
        ' Centres the panel on the maximized form. For example, with a form Width of 1000 and a
        ' panel Width of 400, X is 500 - 200 = 300. The divisions give Double values, which are
        ' converted to Integer when the Point is built. Both Load and SizeChanged call this, so
        ' the panel stays centred.
        PanelHerramientas.Location = New Point(Width / 2 - PanelHerramientas.Width / 2, Height / 2 - PanelHerramientas.Height / 2)
    End Sub

    ' ###################################################################################################################
    ' RUTINA INICIAL (AL ACCEDER AL FORMULARIO)
    ' ###################################################################################################################
    Private Sub RutinaInicial()

        ' The parent is set before Colocar, so the maximize takes place inside the Inicio
        ' container.
        MdiParent = Inicio
        Colocar()
        BackColor = ColorFondo
        PanelHerramientas.BackColor = ColorFondo
        PanelMultitarjeta.BackColor = ColorFondoPaneles

        LabelAltaNuevaTarjeta.ForeColor = ColorTexto
        LabelAltaNuevaTarjeta.Font = TipoLetra24
        LabelListadoTarjetas.ForeColor = ColorTexto
        LabelListadoTarjetas.Font = TipoLetra14

        ' The add button starts hidden. TextChanged shows it once the box has any text, but
        ' enables it only for a valid number.
        ButtonNuevaTarjeta.Visible = False
        With ButtonSalir
            .ForeColor = ColorTextoButton
            .BackColor = ColorFondoButtonSalir
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        LabelNumeroTarjeta.ForeColor = ColorTexto
        LabelNumeroTarjeta.Font = TipoLetra10
        TextBoxNuevaTarjeta.ForeColor = ColorTextoTextBox
        TextBoxNuevaTarjeta.BackColor = ColorFondoTextBox
        TextBoxNuevaTarjeta.Font = TipoLetra10
        ' MaxLength stops typing past the full card length. The zero-padding path below accepts an
        ' entry one character short of that length.
        TextBoxNuevaTarjeta.MaxLength = LongitudTarjeta
        ListBoxMultitarjetas.ForeColor = ColorTextoTextBox
        ListBoxMultitarjetas.BackColor = ColorFondoTextBox
        ListBoxMultitarjetas.Font = TipoLetra12

        With ButtonNuevaTarjeta
            .ForeColor = ColorTextoButton
            .BackColor = ColorFondoButton
            .Font = TipoLetra10
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = Color.DimGray
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.BorderColor = ColorBordeButtonRaton
            .FlatAppearance.MouseOverBackColor = ColorFondoButtonRaton
        End With

        LabelSalir.ForeColor = ColorTexto
        LabelSalir.Font = TipoLetra11

        RellenarListBoxTarjetas()

        ' The parent is focused first, then the caret goes to the card box so typing starts there.
        Inicio.Focus()
        TextBoxNuevaTarjeta.Focus()
    End Sub

    ' ###################################################################################################################
    ' RELLENAR LISTBOX TARJETAS
    ' ###################################################################################################################
    Public Sub RellenarListBoxTarjetas()

    End Sub

    ' ###################################################################################################################
    ' EVENTO TECLAS PULSADAS EN FORMULARIO
    ' ###################################################################################################################
    Private Sub TarjetaHerramientas_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    ' ###################################################################################################################
    ' AL CARGAR EL FORMULARIO
    ' ###################################################################################################################
    Private Sub TarjetaHerramientas_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        RutinaInicial()
    End Sub

    ' ###################################################################################################################
    ' AL CAMBIAR DE TAMAÑO EL FORMULARIO
    ' ###################################################################################################################
    Private Sub TarjetaHerramientas_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged

        ' Setting WindowState inside Colocar can raise SizeChanged again. Once the form is
        ' maximized, the repeated call only sets the same values.
        Colocar()
    End Sub

    ' ###################################################################################################################
    ' EVENTO CLICK EN BOTON SALIR
    ' ###################################################################################################################
    Private Sub ButtonSalir_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonSalir.Click

        Close()
    End Sub

    ' ###################################################################################################################
    ' EVENTO CAMBIO TECLA EN TEXTBOX NUEVA TARJETA
    ' ###################################################################################################################
    Private Sub TextBoxNuevaTarjeta_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxNuevaTarjeta.TextChanged

        ' Set to 1 only when all three format checks below pass.
        Dim _TarjetaValida As Integer = 0

        ' When a "$" is removed, this assignment changes Text and runs the handler again with the
        ' cleaned value before this call goes on.
        TextBoxNuevaTarjeta.Text = Replace(TextBoxNuevaTarjeta.Text, "$", "")

        ' Visibility depends only on length, so a partial or invalid entry still shows the button,
        ' though disabled.
        If Len(TextBoxNuevaTarjeta.Text) > 0 Then
            ButtonNuevaTarjeta.Visible = True
        Else
            ButtonNuevaTarjeta.Visible = False
        End If

        ' COMPROBAR QUE EL NUMERO DE TARJETA INICIA POR EL PREFIJO DE TARJETAS
        If IsNumeric(TextBoxNuevaTarjeta.Text) Then
            ' The number must have exactly LongitudTarjeta characters and start with
            ' InicioTarjetas. For example, with 13 and "000000", "0000001234567" passes, but
            ' "1000001234567" and "000000123456" fail.
            If Len(TextBoxNuevaTarjeta.Text) = LongitudTarjeta Then
                If Microsoft.VisualBasic.Left(TextBoxNuevaTarjeta.Text, Len(InicioTarjetas)) = InicioTarjetas Then
                    _TarjetaValida = 1
                End If
            End If
        End If

        ' SI ES LA FARMACIA 100197, AÑADE UN 0 A LA TARJETA
        If InicioTarjetas = "000000" And Len(TextBoxNuevaTarjeta.Text) = LongitudTarjeta - 1 And Microsoft.VisualBasic.Left(TextBoxNuevaTarjeta.Text, 5) = "00000" And IdFarmacia = "100197" Then
            ' Prepending the zero raises TextChanged again, so the padded number is checked in
            ' that nested call, and this call leaves the button as that one set it. If
            ' LongitudTarjeta is 13, a 12-character entry such as "000001234567" becomes 13
            ' characters.
            TextBoxNuevaTarjeta.Text = "0" + TextBoxNuevaTarjeta.Text
            Exit Sub
        End If

        If _TarjetaValida = 1 Then

            Dim _Mensaje As String = ""
            Dim _EnlaceApi As String = ""
            Dim _Resultado As Integer = 0

            Try

                ' The query string carries the server, catalogue, key, pharmacy and group ids, and
                ' the typed card number as parameters.
                _EnlaceApi = WebApiZalrotor & "cliente/ComprobarNuevaTarjetaExtra.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
                _EnlaceApi = _EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                _EnlaceApi = _EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
                _EnlaceApi = _EnlaceApi & "&IdGrupo=" & IdGrupo & ""
                _EnlaceApi = _EnlaceApi & "&NumeroTarjetaExtra=" & TextBoxNuevaTarjeta.Text & ""

            Catch ex As Exception
                principal.ErrorGeneral("ERROR TARJETA HERRAMIENTAS - NUEVA TARJETA EXTRA. ENLACE API:" & _EnlaceApi, 1)
            End Try

            ' A result of 1 means the number is already in use. Clearing the box re-enters this
            ' handler with empty text, which hides the button.
            If _Resultado = 1 Then
                _Mensaje = "YA EXISTE UN CLIENTE CON ESTE NUMERO DE TARJETA. POR FAVOR, ASEGURESE DE QUE LA NUEVA TARJETA NO ESTA SIENDO YA UTILIZADA."
                MsgBox(_Mensaje, MsgBoxStyle.Critical)
                _TarjetaValida = 0
                TextBoxNuevaTarjeta.Text = ""
            End If
            ButtonNuevaTarjeta.Enabled = True
        Else
            ' Any entry that fails a format check leaves the add button disabled.
            ButtonNuevaTarjeta.Enabled = False
        End If


    End Sub

    ' ###################################################################################################################
    ' EVENTO CLICK EN BOTON ALTA NUEVA TARJETA
    ' ###################################################################################################################
    Private Sub ButtonNuevaTarjeta_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonNuevaTarjeta.Click

        Dim _EnlaceApi As String = ""
        Try
            Dim _Xml As New XmlDocument()
            ' With no resolver, the document does not fetch DTDs or external entities it
            ' references.
            _Xml.XmlResolver = Nothing
            _Xml.Load(_EnlaceApi)

            ' The reply must have a Resultado node under ApiZalrotor/datos, and any text other
            ' than "OK" is reported. If the node is missing, Item(0) is Nothing and reading
            ' InnerText throws, so the Catch reports the same error.
            Dim _Nodes As XmlNodeList = _Xml.SelectNodes("/ApiZalrotor/datos/Resultado")
            If _Nodes.Item(0).InnerText <> "OK" Then
                principal.ErrorGeneral("ERROR TARJETA HERRAMIENTAS - NUEVA TARJETA EXTRA. ENLACE API:" & _EnlaceApi, 1)
            End If

        Catch ex As Exception
            principal.ErrorGeneral("ERROR TARJETA HERRAMIENTAS - NUEVA TARJETA EXTRA. ENLACE API:" & _EnlaceApi, 1)
        End Try

        ' The list is refreshed and the box cleared whether or not the call succeeded. Clearing
        ' runs TextChanged, which hides the button again.
        RellenarListBoxTarjetas()
        TextBoxNuevaTarjeta.Text = ""

    End Sub

End Class
