''' <summary>
''' Checks the points run and the export for pharmacy 100007, whose sales, clients, articles and
''' barcodes sit in the ges tables. Each test seeds the tables through Preparar, may set a sale
''' marker or an export cursor, then runs Entorno.ActualizarPuntos or Entorno.Exportar and reads
''' what reached the Api collections: Lineas, Canjeos, Marcadores, Articulos, LineasVentaExportadas
''' and Exportaciones. Later runs in the same test add rows with Entorno.Sql and check that the
''' marker or cursor left by the earlier run decides what is read next.
''' </summary>
Public Class FarmanagerTests
    Inherits PruebaConEntorno

    Private Sub Preparar(ParamArray Sentencias As String())
        ' Every test here uses pharmacy 100007, this connection string and these six tables; only
        ' the insert statements differ.
        E.Preparar("100007", "Server=127.0.0.1;Port=13306;Database=farmanager;Uid=farmanager;Pwd=clave", {"ges301", "ges302", "ges051", "ges101", "ges103", "ges106"}, Sentencias)
    End Sub

    <Fact>
    Public Sub SinMarcadorEnLaApiGrabaLaUltimaVentaLocalComoInicio()
        ' Sale 50 is the only local sale, so it becomes the starting line: the start goes into
        ' Lineas with a card made of Z's, not into Marcadores.
        Preparar("INSERT INTO ges301 VALUES (50, 1, '2026-12-01 09:00:00', 3, 10)")
        Entorno.ActualizarPuntos()
        Dim Inicio = Assert.Single(E.Api.Lineas)
        Assert.Equal("50", Inicio("IdVenta"))
        Assert.Equal("ZZZZZZZZZZZZZZZZZZZZZZZZ", Inicio("NumeroTarjeta"))
        Assert.Empty(E.Api.Marcadores)
    End Sub

    <Fact>
    Public Sub ActualizarPuntosRegistraLasLineasDeLosClientesConTarjeta()
        Preparar("INSERT INTO ges051 VALUES (1, '2700000000017'), (2, '2700000000031'), (3, '1234')",
                 "INSERT INTO ges301 VALUES (101, 1, '2026-12-10 10:00:00', 7, 12), (102, 2, '2026-12-10 11:00:00', 7, 5), (100, 1, '2026-12-09 12:00:00', 8, -3), (104, 3, '2026-12-11 13:00:00', 8, 4)",
                 "INSERT INTO ges302 VALUES (101, 1, '8470001234567', 'Crema solar', 2, 5, 0, 10), (101, 2, '8470009999994', 'Bolsa', 1, 2, 0, 2), (102, 1, '8470001234567', 'Crema solar', 1, 5, 0, 5), " &
                 "(100, 3, '8470007777771', 'Canje de puntos', -1, 3, 0, -3), (104, 1, '8470001234567', 'Crema solar', 1, 4, 0, 4)")
        ' Setting the marker at 99 makes sales from 100 on eligible for this run.
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarMarcadorLineaVenta(99, "100007", 0))
        Entorno.ActualizarPuntos()

        ' Only sale 101 yields lines: sales 102 and 104 add none, and sale 100 goes to Canjeos
        ' instead.
        Assert.Equal(2, E.Api.Lineas.Count)
        ' The query orders by sale only, so the lines of one sale come in any order.
        Dim Puntos = E.Api.Lineas.Single(Function(l) l("Codigo") = "123456")
        ' Barcode 8470001234567 is sent as code 123456, its six digits after 847000; two units at
        ' 5 give 10,00 points and a cost of 10, with a comma decimal.
        Assert.Equal({"101", "2700000000017", "123456", "Crema solar", "2", "10,00", "10"},
                     {Puntos("IdVenta"), Puntos("NumeroTarjeta"), Puntos("Codigo"), Puntos("Descripcion"), Puntos("Cantidad"), Puntos("PuntosLinea"), Puntos("CosteLinea")})
        ' The Bolsa line, barcode 8470009999994, is sent under the generic PRODUC code with zero
        ' points rather than under its own code.
        Dim Otros = E.Api.Lineas.Single(Function(l) l("Codigo") = "PRODUC")
        Assert.Equal({"101", "PRODUC", "OTROS PRODUCTOS", "0,00"}, {Otros("IdVenta"), Otros("Codigo"), Otros("Descripcion"), Otros("PuntosLinea")})
        ' The redemption, read first, is worth its line's amount.
        Dim Canjeo = Assert.Single(E.Api.Canjeos)
        Assert.Equal({"100", "2700000000017", "-3,00"}, {Canjeo("IdVenta"), Canjeo("NumeroTarjeta"), Canjeo("ImporteNeto")})
        ' After the first run the last marker is sale 102, not 104.
        Assert.Equal("102", E.Api.Marcadores.Last()("IdVenta"))

        ' A sale whose line fails stops the run, and the marker stays before it.
        Entorno.Sql("Server=127.0.0.1;Port=13306;Database=farmanager;Uid=farmanager;Pwd=clave", "INSERT INTO ges301 VALUES (105, 1, NOW(), 7, 5), (106, 1, NOW(), 7, 5)",
                    "INSERT INTO ges302 VALUES (105, 1, '8470001234567', 'Crema solar', 1, NULL, 0, 5), (106, 1, '8470001234567', 'Crema solar', 1, 5, 0, 5)")
        ' Sale 105 has NULL in its sixth column, so it fails, and sale 106 behind it is not sent
        ' either.
        Entorno.ActualizarPuntos()
        Assert.Equal(2, E.Api.Lineas.Count)
        Assert.Equal("104", E.Api.Marcadores.Last()("IdVenta"))
    End Sub

    <Fact>
    Public Sub ExportarEnviaArticulosYLineasYGuardaElCursor()
        Preparar("INSERT INTO ges101 VALUES (1, 'Crema solar', 12.5, 0, 0, 0, 8), (2, 'Jarabe', 0, 0, 4.75, 0, 3), (3, 'Sin codigo', 1, 0, 0, 0, 1)",
                 "INSERT INTO ges103 VALUES (1, '8470001234567'), (1, '8412345678905'), (2, '8470002345678'), (3, '1234')",
                 "INSERT INTO ges106 VALUES (1, '8470001234567', 20), (2, '8470002345678', 5), (3, '1234', 0)",
                 "INSERT INTO ges301 VALUES (201, 1, NOW(), 4, 17.25)",
                 "INSERT INTO ges302 VALUES (201, 1, '8470001234567', 'Crema solar', 1, 12.5, 0, 12.5), (201, 2, '8470002345678', 'Jarabe', 2, 4.75, 4.75, 4.75)")
        ' The export starts with the article cursor at 000000 and a batch size of 2 records.
        variables.UltimoCN = "000000"
        variables.RegistrosExportacion = 2
        Entorno.Exportar()

        ' One row per barcode of the article (the given join); a code outside 847000 goes as 000000.
        Assert.Equal({"123456", "123456", "234567", "000000"}, E.Api.Articulos.Select(Function(a) a("IdArticu")))
        ' Article 1 has two barcodes, so both of its rows carry one Ean string made of each
        ' barcode with an EAN prefix.
        Assert.Equal("EAN8470001234567EAN8412345678905", E.Api.Articulos(0)("Ean"))
        Assert.Equal("20", E.Api.Articulos(0)("StockActual"))
        Assert.Equal({"12.50", "4.75"}, {E.Api.Articulos(0)("pvp"), E.Api.Articulos(2)("pvp")})
        Assert.Equal(2, E.Api.LineasVentaExportadas.Count)
        Dim Linea = E.Api.LineasVentaExportadas.Single(Function(l) l("IdArticu") = "234567")
        ' Net unit price: (2 x 4.75 - 4.75) / 2.
        Assert.Equal({"201", "Jarabe", "2", "2.375", "4.75"}, {Linea("IdVenta"), Linea("Descripcion"), Linea("Cantidad"), Linea("pvp"), Linea("ImporteNetoLinea")})
        Assert.Equal({"17.25", "0"}, E.Api.LineasVentaExportadas.Select(Function(l) l("TotalVenta")))
        Assert.Equal("000003", E.Api.Exportaciones("100007")("UltimoCN"))

        ' Nothing after the cursor: a short batch sets it back to the start.
        Entorno.Exportar()
        Assert.Equal(2, E.Api.LineasVentaExportadas.Count)
        Assert.Equal("000000", E.Api.Exportaciones("100007")("UltimoCN"))

        ' 301 lines pending: the second line of the last sale is read too.
        Entorno.Sql("Server=127.0.0.1;Port=13306;Database=farmanager;Uid=farmanager;Pwd=clave", "INSERT INTO ges301 VALUES (202, 1, NOW(), 4, 299), (203, 1, NOW(), 4, 2)",
                    "INSERT INTO ges302 SELECT 202, 1, '8470001234567', 'Crema solar', 1, 1, 0, 1 FROM seq_1_to_299", "INSERT INTO ges302 VALUES (203, 1, '8470001234567', 'Crema solar', 1, 1, 0, 1), (203, 2, '8470002345678', 'Jarabe', 1, 1, 0, 1)")
        ' Sale 202 fills 299 lines, so the two lines of sale 203 come at 300 and 301.
        Entorno.Exportar()
        Assert.Equal(2, E.Api.LineasVentaExportadas.Where(Function(l) l("IdVenta") = "203").Count())
    End Sub
End Class
