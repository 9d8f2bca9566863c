Public Class PantallaError
    ''' <summary>
    ''' This is read only once, in Load, so it must be set before the form is shown; if left empty,
    ''' the text box stays blank.
    ''' </summary>
    Public TextoErrorFormularioError As String = "" 'Se usará para poder insertar un mensaje que será cargado en el texto importante de este formulario.

    Private Sub PantallaError_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' As an MDI child of Inicio, this form also closes when Inicio closes.
        MdiParent = Inicio
        Me.BackColor = variables.ColorFondo
        Me.ControlBox = False
        Me.Text = "GESTION DE ERRORES."
        Me.WindowState = FormWindowState.Maximized
        'Aplicar los colores de fondo de la configuración seleccionada a los diversos paneles de la pantalla
        Me.PanelFormularioError.BackColor = variables.ColorFondoPaneles
        Me.LabelTituloError.ForeColor = variables.ColorTexto
        Me.LabelTituloError.Font = variables.TipoLetra24
        Me.TextBoxTextoError.ForeColor = variables.ColorTextoTextBox
        Me.TextBoxTextoError.Font = variables.TipoLetra10

        'Escribir el mensaje que hay en la variable, en el textbox.
        TextBoxTextoError.Text = TextoErrorFormularioError

        'Aplicar los colores a los botones de la pantalla
        With ButtonCerrar
            .Font = variables.TipoLetra10
            .ForeColor = variables.ColorTextoButton
            .BackColor = variables.ColorFondoButton
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderColor = variables.ColorBordeButtonRaton
            .FlatAppearance.BorderSize = 2
            .FlatAppearance.MouseOverBackColor = Color.FromArgb(192, 192, 255)
        End With

        'desplazar el panel principal de forma centrada
        Me.PanelFormularioError.Location = New Point(((Width / 2) - (Me.PanelFormularioError.Width / 2)), ((Height / 2) - (Me.PanelFormularioError.Height / 2)))

        ' With an Interval of 30000 ms, the timer ticks every 30 seconds.
        Me.TimerVolverComprobar.Enabled = True

    End Sub

    Private Sub TimerVolverComprobar_Tick(sender As Object, e As EventArgs) Handles TimerVolverComprobar.Tick
        ' Volver a comprobar: se cierra esta pantalla y principal repite su comprobación de inicio.
        TimerVolverComprobar.Enabled = False
        Close()
        principal.TimerInicio.Enabled = True
    End Sub

    Private Sub ButtonCerrar_Click(sender As Object, e As EventArgs) Handles ButtonCerrar.Click
        Try
            '"ForzarCerradoAplicacion" Sirve para indicar que se realizará siempre en este punto el cierre de la pantalla principal, antes del cierre de las ventanas hijas.
            'Y que además se cerrará toda la aplicación, sin pasar por la pantalla principal
            Inicio.ForzarCerradoAplicacion = 1
            CerrarAplicacion = 1

            Close()
            Inicio.Close()

        Catch ex As Exception

            principal.ErrorGeneral("ERROR PANTALLAERROR - ERROR AL SALIR DE LA APLICACION" & ex.ToString, 0)
        End Try
    End Sub

End Class
