''' <summary>
''' Runs the points update and the export for pharmacy 100004 against the NIXFARMA tables, in the
''' same steps as the other back ends: seed through Preparar, run Entorno.ActualizarPuntos or
''' Entorno.Exportar, then read the Api collections. Unlike the Farmanager test, the two point lines
''' are read by position, so their order is part of what is checked. The export test runs three
''' times and checks that the cursor stored in Exportaciones moves forward, falls back to the start,
''' and is not stopped by a cancelled sale.
''' </summary>
Public Class NixfarmaTests
    Inherits PruebaConEntorno

    Private Const Nixfarma = "Server=127.0.0.1;Port=13306;Database=NIXFARMA;Uid=nixfarma;Pwd=clave"

    Private Sub Preparar(ParamArray Sentencias As String())
        E.Preparar("100004", Nixfarma, {"AH_VENTAS", "AH_VENTA_LINEAS", "AG_TARJETAS", "AB_ARTICULOS", "AC_EXISTENCIAS", "AB_PRECIOS"}, Sentencias)
    End Sub

    <Fact>
    Public Sub SinMarcadorEnLaApiGrabaLaUltimaVentaLocalComoInicio()
        ' The only local sale, 70, becomes the starting line with a card made of Z's.
        Preparar("INSERT INTO AH_VENTAS VALUES (70, 1, '2026-12-01 09:00:00', 'U1', 'N', 'V', 5)")
        Entorno.ActualizarPuntos()
        Dim Inicio = Assert.Single(E.Api.Lineas)
        Assert.Equal({"70", "ZZZZZZZZZZZZZZZZZZZZZZZZ"}, {Inicio("IdVenta"), Inicio("NumeroTarjeta")})
    End Sub

    <Fact>
    Public Sub ActualizarPuntosRegistraLasLineasDeLosClientesConTarjeta()
        ' Only sale 301 yields lines: 302 and 305 add none, 304 carries A where the others carry
        ' N, and 303 is the redemption.
        Preparar("INSERT INTO AG_TARJETAS VALUES ('2700000000017', 1), ('2700000000031', 2), ('1234', 3)",
                 "INSERT INTO AH_VENTAS VALUES (301, 1, '2026-12-10 10:00:00', 'U1', 'N', 'V', 12), (302, 2, '2026-12-10 11:00:00', 'U1', 'N', 'V', 5), " &
                 "(303, 1, '2026-12-11 12:00:00', 'U2', 'N', 'V', -3), (304, 1, '2026-12-11 13:00:00', 'U2', 'A', 'V', 5), (305, 3, '2026-12-11 14:00:00', 'U2', 'N', 'V', 5)",
                 "INSERT INTO AH_VENTA_LINEAS VALUES (301, 1, '123456', 'Crema solar', 2, 5.5, 5.5, 1), (301, 2, '999999', 'Bolsa', 1, 2, 2, 0), (302, 1, '123456', 'Crema solar', 1, 5, 5, 0), " &
                 "(303, 1, '777777', 'Canje', -1, 3, 3, 0), (304, 1, '123456', 'Crema solar', 1, 5, 5, 0), (305, 1, '123456', 'Crema solar', 1, 5, 5, 0)")
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarMarcadorLineaVenta(300, "100004", 0))
        Entorno.ActualizarPuntos()

        Assert.Equal(2, E.Api.Lineas.Count)
        Dim Puntos = E.Api.Lineas(0)
        ' 2 x 5.50 less a 1.00 discount.
        Assert.Equal({"301", "2700000000017", "123456", "Crema solar", "2", "10,00", "10"},
                     {Puntos("IdVenta"), Puntos("NumeroTarjeta"), Puntos("Codigo"), Puntos("Descripcion"), Puntos("Cantidad"), Puntos("PuntosLinea"), Puntos("CosteLinea")})
        Dim Otros = E.Api.Lineas(1)
        Assert.Equal({"301", "PRODUC", "OTROS PRODUCTOS", "0,00"}, {Otros("IdVenta"), Otros("Codigo"), Otros("Descripcion"), Otros("PuntosLinea")})
        ' The redemption comes from sale 303, whose line of -1 unit at 3 is sent as -3,00.
        Dim Canjeo = Assert.Single(E.Api.Canjeos)
        Assert.Equal({"303", "2700000000017", "-3,00"}, {Canjeo("IdVenta"), Canjeo("NumeroTarjeta"), Canjeo("ImporteNeto")})
        Assert.Equal("303", E.Api.Marcadores.Last()("IdVenta"))
    End Sub

    <Fact>
    Public Sub ExportarEnviaArticulosYLineasYGuardaElCursor()
        ' Article 123456 has two AB_PRECIOS rows, 7 and 8, and puc shows 8.00, the one with the
        ' later date.
        Preparar("INSERT INTO AB_ARTICULOS VALUES ('123456', 'Crema solar', 12.5, '8470001234567'), ('234567', 'Jarabe', 4.75, NULL)",
                 "INSERT INTO AC_EXISTENCIAS VALUES ('123456', 20, 2, 40), ('234567', 5, 1, 10)",
                 "INSERT INTO AB_PRECIOS VALUES ('123456', 7, '2026-01-01'), ('123456', 8, '2026-06-01')",
                 "INSERT INTO AH_VENTAS VALUES (401, 1, NOW(), 'U1', 'N', 'V', 17.25)",
                 "INSERT INTO AH_VENTA_LINEAS VALUES (401, 1, '123456', 'Crema solar', 1, 12.5, 12.5, 0), (401, 2, '234567', 'Jarabe', 1, 4.75, 4.75, 0)")
        variables.UltimoCN = "000000"
        Entorno.Exportar()

        Assert.Equal({"123456", "234567"}, E.Api.Articulos.Select(Function(a) a("IdArticu")))
        Dim Crema = E.Api.Articulos(0)
        ' StockActual, StockMinimo and StockMaximo come from AC_EXISTENCIAS in that column order;
        ' Ean is the bare barcode, while the sale line's Eans adds the EAN prefix.
        Assert.Equal({"12.50", "8.00", "20", "2", "40", "8470001234567"}, {Crema("pvp"), Crema("puc"), Crema("StockActual"), Crema("StockMinimo"), Crema("StockMaximo"), Crema("Ean")})
        Assert.Equal({"1", "2"}, E.Api.LineasVentaExportadas.Select(Function(l) l("IdLinea")))
        Dim Linea = E.Api.LineasVentaExportadas(0)
        Assert.Equal({"401", "123456", "17.25", "EAN8470001234567", "20"}, {Linea("IdVenta"), Linea("IdArticu"), Linea("TotalVenta"), Linea("Eans"), Linea("StockActual")})
        ' The cursor left is 234567, the last article sent.
        Assert.Equal("234567", E.Api.Exportaciones("100004")("UltimoCN"))

        ' The next run finds nothing after the cursor and the API's last sale: the cursor goes back.
        Entorno.Exportar()
        Assert.Equal(2, E.Api.LineasVentaExportadas.Count)
        Assert.Equal("000000", E.Api.Exportaciones("100004")("UltimoCN"))

        ' A window of 50 operations after the last sale holding only a cancelled one does not stop the export.
        Entorno.Sql(Nixfarma, "INSERT INTO AH_VENTAS VALUES (402, 1, NOW(), 'U1', 'A', 'V', 5), (460, 1, NOW(), 'U1', 'N', 'V', 4.75)",
                    "INSERT INTO AH_VENTA_LINEAS VALUES (402, 1, '234567', 'Jarabe', 1, 5, 5, 0), (460, 1, '234567', 'Jarabe', 1, 4.75, 4.75, 0)")
        ' Sale 401 was the last sent; 402 is cancelled and 460 lies beyond 401 plus 50, yet 460 is
        ' still exported.
        Entorno.Exportar()
        Assert.Equal("460", E.Api.LineasVentaExportadas.Last()("IdVenta"))
    End Sub
End Class
