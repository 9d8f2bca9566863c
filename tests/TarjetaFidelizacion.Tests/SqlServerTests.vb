Public Class SqlServerTests
    Inherits PruebaConEntorno

    Private Const Farmatic = "Server=127.0.0.1;Port=13306;Database=Farmatic;Uid=sa;Pwd=clave"
    Private Const NextBd = "Server=127.0.0.1;Port=13306;Database=Next;Uid=sa;Pwd=clave"
    Private Const Consejo = "Server=127.0.0.1;Port=13306;Database=Consejo;Uid=sa;Pwd=clave"

    Private Sub PrepararFarmatic(ParamArray Sentencias As String())
        Entorno.IniciarSqlServer()
        E.CargarFarmacia("100001")
        Entorno.Sql(Farmatic, {"DELETE FROM Venta", "DELETE FROM LineaVenta", "DELETE FROM Cliente", "DELETE FROM Articu", "DELETE FROM Sinonimo"}.Concat(Sentencias).ToArray())
    End Sub

    <Fact>
    Public Sub FarmaticSinMarcadorEnLaApiGrabaLaUltimaVentaLocalComoInicio()
        PrepararFarmatic("INSERT INTO Venta VALUES (60, 1, '2026-12-01 09:00:00', 'V1', 'CAJA1', 10), (61, 1, '2026-12-01 09:30:00', 'V1', 'CAJA1', 10)")
        Entorno.Ejecutar(Function(p) p.BW_Actualizacion)
        Dim Inicio = Assert.Single(E.Api.Lineas)
        Assert.Equal({"61", "ZZZZZZZZZZZZZZZZZZZZZZZZ"}, {Inicio("IdVenta"), Inicio("NumeroTarjeta")})
    End Sub

    <Fact>
    Public Sub FarmaticActualizarPuntosRegistraLasLineasDeLosClientesConTarjeta()
        PrepararFarmatic("INSERT INTO Cliente VALUES (1, '2700000000017'), (2, '2700000000031'), (3, '1234')",
                         "INSERT INTO Venta VALUES (501, 1, '2026-12-10 10:00:00', 'V1', 'CAJA1', 12), (502, 2, '2026-12-10 11:00:00', 'V1', 'CAJA1', 5), " &
                         "(503, 1, '2026-12-11 12:00:00', 'V2', 'CAJA2', -3), (504, 3, '2026-12-11 13:00:00', 'V2', 'CAJA2', 5)",
                         "INSERT INTO LineaVenta VALUES (501, 1, '123456', 'Crema solar', 2, 5.5, 11, 1, 0, 10, 'V', NULL), (501, 2, '999999', 'Bolsa', 1, 2, 2, 0, 0, 2, 'V', NULL), " &
                         "(502, 1, '123456', 'Crema solar', 1, 5, 5, 0, 0, 5, 'V', NULL), (503, 1, '777777', 'Canje', -1, 3, -3, 0, 0, -3, 'V', NULL), (504, 1, '123456', 'Crema solar', 1, 5, 5, 0, 0, 5, 'V', NULL)")
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarMarcadorLineaVenta(500, "100001", 0))
        Entorno.Ejecutar(Function(p) p.BW_Actualizacion)

        Assert.Equal(2, E.Api.Lineas.Count)
        Dim Puntos = E.Api.Lineas(0)
        Assert.Equal({"501", "V1", "2700000000017", "123456", "Crema solar", "2", "5,50", "10,00", "10"},
                     {Puntos("IdVenta"), Puntos("IdVendedor"), Puntos("NumeroTarjeta"), Puntos("Codigo"), Puntos("Descripcion"), Puntos("Cantidad"), Puntos("Pvp"), Puntos("PuntosLinea"), Puntos("CosteLinea")})
        Dim Otros = E.Api.Lineas(1)
        Assert.Equal({"501", "PRODUC", "OTROS PRODUCTOS", "0,00"}, {Otros("IdVenta"), Otros("Codigo"), Otros("Descripcion"), Otros("PuntosLinea")})
        Dim Canjeo = Assert.Single(E.Api.Canjeos)
        Assert.Equal({"503", "2700000000017", "-3,00"}, {Canjeo("IdVenta"), Canjeo("NumeroTarjeta"), Canjeo("ImporteNeto")})
        Assert.Equal("503", E.Api.Marcadores.Last()("IdVenta"))
        Assert.Empty(E.Api.Errores.Select(Function(x) Left(x("TextoError"), 300)))
    End Sub
End Class
