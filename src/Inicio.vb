Public Class Inicio
    Public ForzarCerradoAplicacion As Integer = 0
    Private ex As Int32
    Private ey As Int32
    Private Arrastre As Boolean

    Private Sub Inicio_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Dim pResp As Integer
        ' Any nonzero value closes without asking.
        If Me.ForzarCerradoAplicacion = 0 Then
            pResp = MsgBox("¿Desea cerrar '" & "Tarjeta de Fidelización " & variables.NombreGrupo & "'?", vbOKCancel)
            ' Cancel keeps the window open.
            If pResp = MsgBoxResult.Cancel Then
                variables.CerrarAplicacion = 0
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub Inicio_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RutinaInicial()
    End Sub

    Public Shared Function PrevInstance() As Boolean
        ' The array includes this process, so an upper bound above 0 means two or more copies;
        ' otherwise the result stays False.
        If UBound(Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
            PrevInstance = True
        End If
    End Function

    Sub RutinaInicial()
        MenuTarjeta.Visible = False
        'aquí se establece el nombre que aparece en la aplicación, emparentado con la empresa, esto lo he incorporado a variables para que sirva de recordatorio.
        Me.Text = TextoFormulario

        Panel1.BackColor = ColorTexto
        LabelTituloAplicacion.Text = TextoFormulario

        LabelTituloAplicacion.ForeColor = Color.White
        LabelTituloAplicacion.Font = TipoLetra8

        ' Set before Show so the screen opens inside this form.
        principal.MdiParent = Me
        principal.Show()
    End Sub


End Class
