''' <summary>
''' Calls MenuTarjeta's points helpers and its resto-lineas posting directly on the form through
''' Entorno.EnUi, with the variables module set by hand. The tests check which codes earn points,
''' how the dated offer changes the points factor, and where a posting lands: in Api.RestoLineas, or
''' in PantallaError's text when it is rejected.
''' </summary>
Public Class MenuTarjetaTests
    Inherits PruebaConEntorno

    <Fact>
    Public Sub CNNoValidoNiegaPuntosALosCodigosDeLaListaYAlCodigoVacio()
        ' RutinaInicial joins the API's general and pharmacy lists into CadenaCodigosNoValidos.
        variables.CadenaCodigosNoValidos = "999999;" & "888888;"
        ' CNNoValido returns True for codes outside the list, given as text or as a number, and
        ' False for listed codes, the empty string and DBNull.
        Entorno.EnUi(Sub()
                         Dim Menu = Entorno.Forms.MenuTarjeta
                         Assert.True(Menu.CNNoValido("123456"))
                         Assert.True(Menu.CNNoValido(654321))
                         Assert.False(Menu.CNNoValido("999999"))
                         Assert.False(Menu.CNNoValido("888888"))
                         Assert.False(Menu.CNNoValido(""))
                         Assert.False(Menu.CNNoValido(DBNull.Value))
                     End Sub)
    End Sub

    <Fact>
    Public Sub PuntosXEurosAplicaLaOfertaSoloDentroDeSusFechas()
        E.CargarFarmacia("100001")
        variables.RelacionPuntosEuros = 2
        variables.OfertaEntreFechasRelacionPuntosEuros = 5
        variables.OfertaEntreFechasDesde = #12/1/2026#
        variables.OfertaEntreFechasHasta = #12/10/2026#
        Entorno.EnUi(Sub()
                         Dim Menu = Entorno.Forms.MenuTarjeta
                         ' With OfertaEntreFechas at 0 the offer is ignored, even on a day inside
                         ' its window.
                         variables.OfertaEntreFechas = 0
                         Assert.Equal(1D, Menu.PuntosXEuros("123456", #12/5/2026#, "2700000000017"))
                         variables.OfertaEntreFechas = 1
                         ' Inside the window the factor is 2.5, the offer's 5 over the base 2;
                         ' outside the window it is 1.
                         Assert.Equal(2.5D, Menu.PuntosXEuros("123456", #12/1/2026#, "2700000000017"))
                         ' The bounds count whole days: the evening of the last day still gets the
                         ' offer, while a minute before the first day and the day after the last
                         ' do not.
                         Assert.Equal(2.5D, Menu.PuntosXEuros("123456", #12/10/2026 8:30:00 PM#, "2700000000017"))
                         Assert.Equal(1D, Menu.PuntosXEuros("123456", #11/30/2026 11:59:00 PM#, "2700000000017"))
                         Assert.Equal(1D, Menu.PuntosXEuros("123456", #12/11/2026#, "2700000000017"))
                         ' PuntosXEurosExtras returns the 7 points unchanged here and leaves
                         ' SaldoExtraOfertas at zero.
                         Assert.Equal(7D, Menu.PuntosXEurosExtras(7D, #12/5/2026#, 3))
                         Assert.Equal(0D, variables.SaldoExtraOfertas)
                     End Sub)
    End Sub

    <Fact>
    Public Sub GrabarAplicarRestoLineasRegistraLaEntradaEnLaApi()
        E.CargarFarmacia("100001")
        Entorno.EnUi(Sub() Entorno.Forms.MenuTarjeta.GrabarAplicarRestoLineas(4711, 0, 2.5D, "2700000000017"))
        Dim Registro = Assert.Single(E.Api.RestoLineas)
        Assert.Equal("4711", Registro("IdVenta"))
        Assert.Equal("0", Registro("Total"))
        ' Points are posted with a comma decimal, unlike the dot used in the export fields.
        Assert.Equal("2,5", Registro("Puntos"))
        Assert.Equal("2700000000017", Registro("NumeroTarjeta"))
        Assert.Empty(Entorno.Abiertos(Of PantallaError)())
    End Sub

    <Fact>
    Public Sub GrabarAplicarRestoLineasRechazadoSeInformaEnLaPantallaDeError()
        E.CargarFarmacia("100001")
        ' Changing ApiKey alone makes the posting fail, so nothing reaches RestoLineas and the
        ' error screen names the operation.
        variables.ApiKey = "OTRA"
        Entorno.EnUi(Sub() Entorno.Forms.MenuTarjeta.GrabarAplicarRestoLineas(4711, 0, 2.5D, "2700000000017"))
        Assert.Empty(E.Api.RestoLineas)
        Assert.Contains("GRABAR APLICAR RESTO LINEAS", Entorno.EnUi(Function() Entorno.Forms.PantallaError.TextBoxTextoError.Text))
    End Sub
End Class
