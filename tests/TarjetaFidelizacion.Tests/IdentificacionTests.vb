Imports System.IO

Public Class IdentificacionTests
    Inherits PruebaConEntorno

    <Fact>
    Public Sub SinArchivoDeIdentificacionPrincipalSeCierraYSeMuestraMenuTarjeta()
        ' With no identification file, principal ends closed and MenuTarjeta is the form left
        ' open, its title being the two text variables joined.
        Entorno.Arrancar()
        Assert.Empty(Entorno.Abiertos(Of principal)())
        Assert.Equal(variables.TextoFormulario & variables.TextoFormularioMenuTarjeta, Entorno.EnUi(Function() Entorno.Forms.MenuTarjeta.Text))
    End Sub

    <Fact>
    Public Sub UnArchivoNoValidoSeReescribeYSeRechaza()
        File.WriteAllText(Entorno.ArchivoIdentificacion, "VPN100001123456" & "11")
        Entorno.Arrancar()
        Assert.Empty(Entorno.Abiertos(Of principal)())
        ' A rejected file is overwritten so that it begins with ten x characters, and no routine
        ' counts as loaded.
        Assert.StartsWith("xxxxxxxxxx", File.ReadAllText(Entorno.ArchivoIdentificacion))
        Assert.Equal(0, variables.RutinasCargadas)
    End Sub
End Class
