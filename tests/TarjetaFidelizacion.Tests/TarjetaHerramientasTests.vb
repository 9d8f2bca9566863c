''' <summary>
''' Checks on the UI thread that, for pharmacy 100197 with thirteen-digit cards, the tools form pads
''' a typed number and enables its add button.
''' </summary>
Public Class TarjetaHerramientasTests
    Inherits PruebaConEntorno

    <Fact>
    Public Sub LaTarjetaDeLaFarmacia100197ConUnCeroMenosSeCompletaYSePuedeDarDeAlta()
        Entorno.Arrancar()
        variables.IdFarmacia = "100197"
        variables.InicioTarjetas = "000000"
        variables.LongitudTarjeta = 13
        Entorno.EnUi(Sub()
                         Dim Herramientas As New TarjetaHerramientas()
                         Herramientas.Show()
                         ' Twelve digits are typed; the assertion expects one leading zero added
                         ' to reach 13.
                         Herramientas.TextBoxNuevaTarjeta.Text = "000001234567"
                         Assert.Equal("0000001234567", Herramientas.TextBoxNuevaTarjeta.Text)
                         Assert.True(Herramientas.ButtonNuevaTarjeta.Enabled)
                         Herramientas.Close()
                     End Sub)
    End Sub
End Class
