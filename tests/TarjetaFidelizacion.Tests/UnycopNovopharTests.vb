''' <summary>
''' Seeds Unycop and Novophar pharmacy tables through E.Preparar, optionally stores a starting
''' marker through the main form on the UI thread, then runs Entorno.ActualizarPuntos or
''' Entorno.Exportar and checks what reaches E.Api. Card holders' sale lines become point lines,
''' lines of uncatalogued articles go out as PRODUC, negative amounts become canjeos, and the newest
''' sale read becomes the marker.
''' </summary>
Public Class UnycopNovopharTests
    Inherits PruebaConEntorno

    ''' <summary>
    ''' Both connections reach the same local server port; the Unycop one names no database, so
    ''' every statement qualifies its tables with the schema.
    ''' </summary>
    Private Const Unycop = "Server=127.0.0.1;Port=13306;Uid=unycop;Pwd=clave"
    Private Const Novophar = "Server=127.0.0.1;Port=13306;Database=novophar;Uid=novophar;Pwd=clave"
    Private Shared ReadOnly Anio As String = CStr(Now.Year)

    Private Sub PrepararUnycop(ParamArray Sentencias As String())
        ' Every Unycop test gets pharmacy 100006, the same two Farmacos rows and one barcode, with
        ' its own statements run after them.
        E.Preparar("100006", Unycop, {"Ventas.Ventas", "Ventas.Lineas_Venta", "Clientes.Clientes", "Farmacos.Farmacos", "Tablas.Codigo_Barra"},
                   {"INSERT INTO Farmacos.Farmacos VALUES (123456, 'Crema solar', 20, 3, 550, 400, 300, 320), (234567, 'Jarabe', 5, 1, 475, 300, 200, 0)",
                    "INSERT INTO Tablas.Codigo_Barra VALUES (123456, '8470001234567')"}.Concat(Sentencias).ToArray())
    End Sub

    <Fact>
    Public Sub UnycopSinMarcadorEnLaApiGrabaLaUltimaVentaLocalComoInicio()
        ' With no marker stored, the only line sent marks sale 80 with the all-Z card and code
        ' MARCAR.
        PrepararUnycop($"INSERT INTO Ventas.Ventas VALUES (80, '{Anio}-01-01 09:00:00', 'V1', 1, 'P1', 500, 1)")
        Entorno.ActualizarPuntos()
        Dim Inicio = Assert.Single(E.Api.Lineas)
        Assert.Equal({"80", "ZZZZZZZZZZZZZZZZZZZZZZZZ", "MARCAR"}, {Inicio("IdVenta"), Inicio("NumeroTarjeta"), Inicio("Codigo")})
    End Sub

    <Fact>
    Public Sub UnycopActualizarPuntosRegistraLasLineasDeLosClientesConTarjeta()
        ' Only customer 1's card leads to entries: sales 902 and 904, by customers 2 and 3, yield
        ' none.
        PrepararUnycop("INSERT INTO Clientes.Clientes VALUES (1, '2700000000017', '', '', ''), (2, NULL, '2700000000031', '', ''), (3, '1234', '', '', '')",
                       $"INSERT INTO Ventas.Ventas VALUES (901, '{Anio}-01-01 10:00:00', 'V1', 1, 'P1', 1200, 1), (902, '{Anio}-01-01 11:00:00', 'V1', 2, 'P1', 500, 1), " &
                       $"(903, '{Anio}-01-01 12:00:00', 'V2', 1, 'P2', -300, 1), (904, '{Anio}-01-01 13:00:00', 'V2', 3, 'P2', 500, 1)",
                       "INSERT INTO Ventas.Lineas_Venta VALUES (901, 123456, 2, 550, 1100, 100), (901, 999999, 1, 200, 200, 0), (902, 123456, 1, 500, 500, 0), (903, 777777, -1, 300, -300, 0), (904, 123456, 1, 500, 500, 0)")
        ' Marker 900 makes sales 901 to 904 the pending ones.
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarMarcadorLineaVenta(900, "100006", 0))
        Entorno.ActualizarPuntos()

        Assert.Equal(2, E.Api.Lineas.Count)
        Dim Puntos = E.Api.Lineas(0)
        ' For sale 901, price 550 becomes 5,50, and 1100 less the 100 in the last column gives
        ' 10,00, which the points equal.
        Assert.Equal({"901", "V1", "2700000000017", "123456", "Crema solar", "2", "5,50", "10,00", "10,00", "10", "1"},
                     {Puntos("IdVenta"), Puntos("IdVendedor"), Puntos("NumeroTarjeta"), Puntos("Codigo"), Puntos("Descripcion"), Puntos("Cantidad"), Puntos("Pvp"), Puntos("ImporteNeto"), Puntos("PuntosLinea"), Puntos("CosteLinea"), Puntos("Activa")})
        ' Article 999999 is not in Farmacos, so its line goes out as PRODUC.
        Assert.Equal({"901", "PRODUC", "OTROS PRODUCTOS"}, {E.Api.Lineas(1)("IdVenta"), E.Api.Lineas(1)("Codigo"), E.Api.Lineas(1)("Descripcion")})
        ' Sale 903's -300 total surfaces as a canjeo of -3,00 on customer 1's card.
        Assert.Equal({"903", "2700000000017", "-3,00"}, {E.Api.Canjeos.Single()("IdVenta"), E.Api.Canjeos.Single()("NumeroTarjeta"), E.Api.Canjeos.Single()("ImporteNeto")})
        ' The marker advances to 904 even though that sale produced no points line.
        Assert.Equal("904", E.Api.Marcadores.Last()("IdVenta"))
        Assert.Empty(E.Api.Errores)
    End Sub

    <Fact>
    Public Sub UnycopExportaArticulosYLineasYGuardaElCursor()
        PrepararUnycop($"INSERT INTO Ventas.Ventas VALUES (951, '{Anio}-01-01 10:00:00', 'V1', 1, 'P1', 1100, 1)",
                       "INSERT INTO Ventas.Lineas_Venta VALUES (951, 123456, 2, 550, 1100, 0), (951, 555555, 1, 100, 100, 0)")
        variables.UltimoCN = "000000"
        Entorno.Exportar()

        ' The batch ends with the last article: no blank record, no second pass from the first.
        Assert.Equal({"123456", "234567"}, E.Api.Articulos.Select(Function(a) a("IdArticu")))
        Dim Crema = E.Api.Articulos(0)
        ' The last entry price is the cost when there is one.
        Assert.Equal({"Crema solar", "5.50", "3.20", "20", "EAN8470001234567"}, {Crema("Descripcion"), Crema("pvp"), Crema("puc"), Crema("StockActual"), Crema("Ean")})
        ' Jarabe's last entry price is 0, so puc falls back to the preceding 200, giving 2.00.
        Assert.Equal("2.00", E.Api.Articulos(1)("puc"))
        ' The line of an article missing from Farmacos is not sent.
        Dim Linea = E.Api.LineasVentaExportadas.Single()
        ' Sale 951 is padded to six digits after the year, and the 1100 total becomes 11.
        Assert.Equal({Anio & "000951", "V1", "P1", "11", "123456", "Crema solar", "EAN8470001234567", "2", "5.5"},
                     {Linea("IdVenta"), Linea("IdVendedor"), Linea("Maquina"), Linea("TotalVenta"), Linea("IdArticu"), Linea("Descripcion"), Linea("Eans"), Linea("Cantidad"), Linea("pvp")})
        ' Past the last article the next run starts over from the first.
        Assert.Equal("000000", E.Api.Exportaciones("100006")("UltimoCN"))
    End Sub

    <Fact>
    Public Sub NovopharRegistraLasLineasDeLosClientesConTarjetaTrasLaUltimaFecha()
        E.Preparar("100008", Novophar, {"historico", "clientes", "articulos"},
                   "INSERT INTO clientes VALUES (1, '2700000000017'), (2, '2700000000031')",
                    "INSERT INTO articulos VALUES ('123456', 'Crema solar')",
                    "INSERT INTO historico VALUES (5, '123456', '2026-12-09 18:00:00', 1, 'V1', 1, 5.5, 'V'), (1, '123456', '2026-12-10 10:00:00', 1, 'V1', 2, 5.5, 'V'), " &
                    "(2, '999999', '2026-12-10 10:01:00', 1, 'V1', 1, 2, 'V'), (3, '123456', '2026-12-10 11:00:00', 2, 'V1', 1, 5, 'V'), (4, '777777', '2026-12-11 12:00:00', 1, 'V2', -1, 3, 'D')")
        ' The stored marker time sits after the first historico row, so that row is skipped.
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarMarcadorLineaVenta(0, "100008", #12/9/2026 8:00:00 PM#))
        Entorno.ActualizarPuntos()

        Assert.Equal(2, E.Api.Lineas.Count)
        Dim Puntos = E.Api.Lineas(0)
        ' Quantity 2 at 5.5 gives 11,00 points and a cost of 11.
        Assert.Equal({"1", "1", "2700000000017", "123456", "Crema solar", "2", "5,50", "11,00", "11"},
                     {Puntos("IdVenta"), Puntos("IdLinea"), Puntos("NumeroTarjeta"), Puntos("Codigo"), Puntos("Descripcion"), Puntos("Cantidad"), Puntos("Pvp"), Puntos("PuntosLinea"), Puntos("CosteLinea")})
        Assert.Equal({"2", "PRODUC", "OTROS PRODUCTOS"}, {E.Api.Lineas(1)("IdVenta"), E.Api.Lineas(1)("Codigo"), E.Api.Lineas(1)("Descripcion")})
        ' The returned article at quantity -1 and price 3 becomes a -3,00 canjeo.
        Assert.Equal({"3", "-3,00"}, {E.Api.Canjeos.Single()("IdVenta"), E.Api.Canjeos.Single()("ImporteNeto")})
        ' The marker keeps the time of the newest historico row read.
        Assert.Equal("2026-12-11 12:00:00", E.Api.Marcadores.Last()("FechaUltimaVenta"))
    End Sub
End Class
