''' <summary>
''' Covers the Farmatic and Next back ends for the points update and the export, and the Consejo
''' catalogue export, against three databases on the same server under different names. Farmatic
''' tests use pharmacy 100001 through PrepararFarmatic, and Next tests use pharmacy 100002 with the
''' shared TablasNext list. Each test seeds rows and then runs Entorno.ActualizarPuntos,
''' Entorno.Exportar or principal's Consejo exports. It checks the Api collections and the cursors
''' held in variables, and a second run in the same test checks what the first run's marker or
''' cursor leaves for it.
''' </summary>
Public Class SqlServerTests
    Inherits PruebaConEntorno

    Private Const Farmatic = "Server=127.0.0.1;Port=13306;Database=Farmatic;Uid=sa;Pwd=clave"
    Private Const NextBd = "Server=127.0.0.1;Port=13306;Database=Next;Uid=sa;Pwd=clave"
    Private Const Consejo = "Server=127.0.0.1;Port=13306;Database=Consejo;Uid=sa;Pwd=clave"

    ''' <summary>
    ''' Shared by both Next tests, so they seed the same five tables.
    ''' </summary>
    Private Shared ReadOnly TablasNext As String() = {"Ventas", "LineasVenta", "ClientesCodigosIdentFidelizacion", "Articulos", "CodigoBarrasAuxiliares"}

    Private Sub PrepararFarmatic(ParamArray Sentencias As String())
        E.Preparar("100001", Farmatic, {"Venta", "LineaVenta", "Cliente", "Articu", "Sinonimo"}, Sentencias)
    End Sub

    <Fact>
    Public Sub FarmaticSinMarcadorEnLaApiGrabaLaUltimaVentaLocalComoInicio()
        ' With two local sales and no marker, the later one, 61, becomes the starting line.
        PrepararFarmatic("INSERT INTO Venta VALUES (60, 1, '2026-12-01 09:00:00', 'V1', 'CAJA1', 10), (61, 1, '2026-12-01 09:30:00', 'V1', 'CAJA1', 10)")
        Entorno.ActualizarPuntos()
        Dim Inicio = Assert.Single(E.Api.Lineas)
        Assert.Equal({"61", "ZZZZZZZZZZZZZZZZZZZZZZZZ"}, {Inicio("IdVenta"), Inicio("NumeroTarjeta")})
    End Sub

    <Fact>
    Public Sub FarmaticActualizarPuntosRegistraLasLineasDeLosClientesConTarjeta()
        ' Only sale 501 yields lines; 502 and 504 add none, and 503 is the redemption of -3.
        PrepararFarmatic("INSERT INTO Cliente VALUES (1, '2700000000017'), (2, '2700000000031'), (3, '1234')",
                         "INSERT INTO Venta VALUES (501, 1, '2026-12-10 10:00:00', 'V1', 'CAJA1', 12), (502, 2, '2026-12-10 11:00:00', 'V1', 'CAJA1', 5), " &
                         "(503, 1, '2026-12-11 12:00:00', 'V2', 'CAJA2', -3), (504, 3, '2026-12-11 13:00:00', 'V2', 'CAJA2', 5)",
                         "INSERT INTO LineaVenta VALUES (501, 1, '123456', 'Crema solar', 2, 5.5, 11, 1, 0, 10, 'V', NULL), (501, 2, '999999', 'Bolsa', 1, 2, 2, 0, 0, 2, 'V', NULL), " &
                         "(502, 1, '123456', 'Crema solar', 1, 5, 5, 0, 0, 5, 'V', NULL), (503, 1, '777777', 'Canje', -1, 3, -3, 0, 0, -3, 'V', NULL), (504, 1, '123456', 'Crema solar', 1, 5, 5, 0, 0, 5, 'V', NULL)")
        Entorno.EnUi(Sub() Entorno.Forms.principal.GrabarMarcadorLineaVenta(500, "100001", 0))
        Entorno.ActualizarPuntos()

        ' Lines are read by position, so the order of sale 501's two lines is part of what is
        ' checked.
        Assert.Equal(2, E.Api.Lineas.Count)
        Dim Puntos = E.Api.Lineas(0)
        Assert.Equal({"501", "V1", "2700000000017", "123456", "Crema solar", "2", "5,50", "10,00", "10"},
                     {Puntos("IdVenta"), Puntos("IdVendedor"), Puntos("NumeroTarjeta"), Puntos("Codigo"), Puntos("Descripcion"), Puntos("Cantidad"), Puntos("Pvp"), Puntos("PuntosLinea"), Puntos("CosteLinea")})
        Dim Otros = E.Api.Lineas(1)
        Assert.Equal({"501", "PRODUC", "OTROS PRODUCTOS", "0,00"}, {Otros("IdVenta"), Otros("Codigo"), Otros("Descripcion"), Otros("PuntosLinea")})
        ' The redemption is sale 503, whose line of -1 unit at 3 is sent as -3,00.
        Dim Canjeo = Assert.Single(E.Api.Canjeos)
        Assert.Equal({"503", "2700000000017", "-3,00"}, {Canjeo("IdVenta"), Canjeo("NumeroTarjeta"), Canjeo("ImporteNeto")})
        Assert.Equal("503", E.Api.Marcadores.Last()("IdVenta"))
        Assert.Empty(E.Api.Errores)
    End Sub

    <Fact>
    Public Sub NextArrancaDesdeLaUltimaVentaLocalYLuegoRegistraLasLineasConTarjeta()
        ' The first run has no marker, so sale 600 becomes the start line and the rows added next
        ' come after it.
        E.Preparar("100002", NextBd, TablasNext,
                   "INSERT INTO Ventas VALUES (600, 1, '2026-12-01 09:00:00', 'V1', 'P1', 5, 0, 5)")
        Entorno.ActualizarPuntos()
        Assert.Equal({"600", "ZZZZZZZZZZZZZZZZZZZZZZZZ"}, {E.Api.Lineas.Single()("IdVenta"), E.Api.Lineas.Single()("NumeroTarjeta")})

        Entorno.Sql(NextBd, "INSERT INTO ClientesCodigosIdentFidelizacion VALUES (1, '2700000000024'), (2, '2700000000031')",
                    "INSERT INTO Ventas VALUES (601, 1, '2026-12-10 10:00:00', 'V1', 'P1', 12, 0, 12), (602, 2, '2026-12-10 11:00:00', 'V1', 'P1', 5, 0, 5), (603, 1, '2026-12-11 12:00:00', 'V2', 'P2', -3, 0, -3)",
                    "INSERT INTO LineasVenta VALUES (601, 1, 123456, 'Crema solar', 2, 5.5, 11, 1, 3, 1), (601, 2, 999999, 'Bolsa', 1, 2, 2, 0, 3, 1), (601, 3, 123456, 'Devuelta', 1, 5, 5, 0, 3, 3), " &
                    "(602, 1, 123456, 'Crema solar', 1, 5, 5, 0, 3, 1), (603, 1, 777777, 'Canje', -1, 3, -3, 0, 3, 1)")
        Entorno.ActualizarPuntos()

        ' Skip(1) drops the start line left by the first run.
        Dim Lineas = E.Api.Lineas.Skip(1).ToList()
        Assert.Equal(2, Lineas.Count)
        ' Next reports both amounts: ImporteNeto is the net 10,00, but the points and the cost
        ' follow the gross 2 x 5.50 = 11.
        Assert.Equal({"601", "1", "2700000000024", "123456", "Crema solar", "2", "5,50", "10,00", "11,00", "11"},
                     {Lineas(0)("IdVenta"), Lineas(0)("IdLinea"), Lineas(0)("NumeroTarjeta"), Lineas(0)("Codigo"), Lineas(0)("Descripcion"), Lineas(0)("Cantidad"), Lineas(0)("Pvp"), Lineas(0)("ImporteNeto"), Lineas(0)("PuntosLinea"), Lineas(0)("CosteLinea")})
        Assert.Equal({"601", "2", "PRODUC", "OTROS PRODUCTOS", "0,00"}, {Lineas(1)("IdVenta"), Lineas(1)("IdLinea"), Lineas(1)("Codigo"), Lineas(1)("Descripcion"), Lineas(1)("PuntosLinea")})
        Assert.Equal({"603", "2700000000024", "-3,00"}, {E.Api.Canjeos.Single()("IdVenta"), E.Api.Canjeos.Single()("NumeroTarjeta"), E.Api.Canjeos.Single()("ImporteNeto")})
        Assert.Equal("603", E.Api.Marcadores.Last()("IdVenta"))
        Assert.Empty(E.Api.Errores)
    End Sub

    <Fact>
    Public Sub FarmaticExportaArticulosYLineasYGuardaElCursor()
        PrepararFarmatic("INSERT INTO Articu VALUES ('123456', 'Crema solar', 5.5, 3.2, 20, 40, 2), ('234567', 'Jarabe', 4.75, 2, 5, 10, 1)",
                         "INSERT INTO Sinonimo VALUES ('123456', '8470001234567'), ('123456', '8412345678905')",
                         "INSERT INTO Venta VALUES (701, 1, NOW(), 'V1', 'CAJA1', 11)",
                         "INSERT INTO LineaVenta VALUES (701, 1, '123456', 'Crema solar', 2, 5.5, 11, 1, 0, 10, 'V', NULL), (701, 2, '234567', 'Jarabe', 1, 4.75, 4.75, 0, 0, 4.75, 'D', NULL), " &
                         "(701, 3, '234567', 'Jarabe', -1, 4.75, -4.75, 0, 0, -4.75, 'R', 'C')")
        variables.UltimoCN = "000000"
        variables.RegistrosExportacion = 2
        Entorno.Exportar()

        Assert.Equal({"123456", "234567"}, E.Api.Articulos.Select(Function(a) a("IdArticu")))
        ' Articu's fifth, sixth and seventh columns land in StockActual, StockMaximo and
        ' StockMinimo, and both synonyms are joined into one Ean string.
        Assert.Equal({"5.50", "3.20", "20", "40", "2", "EAN8470001234567EAN8412345678905"},
                     {E.Api.Articulos(0)("pvp"), E.Api.Articulos(0)("puc"), E.Api.Articulos(0)("StockActual"), E.Api.Articulos(0)("StockMaximo"), E.Api.Articulos(0)("StockMinimo"), E.Api.Articulos(0)("Ean")})
        Dim Linea = E.Api.LineasVentaExportadas.Single()
        ' Net unit price: (2 x 5.50 - 1.00) / 2.
        Assert.Equal({"701", "V1", "CAJA1", "11.00", "1", "123456", "20", "EAN8470001234567EAN8412345678905", "5.00", "10.00", "5.50"},
                     {Linea("IdVenta"), Linea("IdVendedor"), Linea("Maquina"), Linea("TotalVenta"), Linea("IdLinea"), Linea("IdArticu"), Linea("StockActual"), Linea("Eans"), Linea("pvp"), Linea("ImporteNetoLinea"), Linea("pvpbruto")})
        ' The cursor left is 234567, the last article in the batch of 2.
        Assert.Equal("234567", E.Api.Exportaciones("100001")("UltimoCN"))

        ' The second run sends no new sale line and returns the cursor to 000000.
        Entorno.Exportar()
        Assert.Equal("234567", E.Api.Articulos.Last()("IdArticu"))
        Assert.Single(E.Api.LineasVentaExportadas)
        Assert.Equal("000000", E.Api.Exportaciones("100001")("UltimoCN"))
    End Sub

    <Fact>
    Public Sub NextExportaArticulosYLineasYGuardaElCursor()
        E.Preparar("100002", NextBd, TablasNext,
                   "INSERT INTO Articulos VALUES (123456, 'Crema solar', 5.5, 3.2, 20, 2, 1), (200000, 'Sin trabajar', 1, 1, 0, 0, 0), (234567, 'Jarabe', 4.75, 2, 5, 1, 0)",
                    "INSERT INTO CodigoBarrasAuxiliares VALUES (123456, '8470001234567')",
                    "INSERT INTO Ventas VALUES (801, 1, NOW(), 'V1', 'P1', 11, 0, 11)",
                    "INSERT INTO LineasVenta VALUES (801, 1, 123456, 'Crema solar', 2, 5.5, 10, 1, 20, 1), (801, 2, 234567, 'Jarabe', 1, 4.75, 4.75, 0, 5, 3)")
        variables.UltimoCN = "000000"
        variables.RegistrosExportacion = 2
        Entorno.Exportar()

        Assert.Equal({"123456", "234567"}, E.Api.Articulos.Select(Function(a) a("IdArticu")))
        Assert.Equal({"5.50", "3.20", "20", "0", "2", "EAN8470001234567"},
                     {E.Api.Articulos(0)("pvp"), E.Api.Articulos(0)("puc"), E.Api.Articulos(0)("StockActual"), E.Api.Articulos(0)("StockMaximo"), E.Api.Articulos(0)("StockMinimo"), E.Api.Articulos(0)("Ean")})
        Dim Linea = E.Api.LineasVentaExportadas.Single()
        ' pvp is the net line amount over the quantity: 10.00 / 2 = 5.00.
        Assert.Equal({"801", "V1", "P1", "11.00", "1", "123456", "20", "EAN8470001234567", "2", "5.00", "10.00"},
                     {Linea("IdVenta"), Linea("IdVendedor"), Linea("Maquina"), Linea("TotalVenta"), Linea("IdLinea"), Linea("IdArticu"), Linea("StockActual"), Linea("Eans"), Linea("Cantidad"), Linea("pvp"), Linea("ImporteNetoLinea")})
        Assert.Equal("234567", E.Api.Exportaciones("100002")("UltimoCN"))

        ' Nothing lies after the cursor, so no article is added and the cursor falls back to
        ' 000000.
        Entorno.Exportar()
        Assert.Equal(2, E.Api.Articulos.Count)
        Assert.Equal("000000", E.Api.Exportaciones("100002")("UltimoCN"))
    End Sub

    <Fact>
    Public Sub ExportacionConsejoEnviaCadaTandaYMueveElCursor()
        PrepararFarmatic()
        ' The Consejo tables are emptied here so that each export sees exactly these rows.
        Entorno.Sql(Consejo, "DELETE FROM LABOR", "DELETE FROM Espepara", "DELETE FROM Acti", "DELETE FROM GRUPOS",
                    "INSERT INTO LABOR VALUES ('L0001', 'Laboratorio Uno', 'Calle 1', 'Madrid', 'Madrid', '28001', '910000001'), ('L0002', 'Laboratorio Dos', NULL, NULL, NULL, NULL, NULL)",
                    "INSERT INTO Espepara VALUES ('123456', 'Crema', '50 ml', 'L0001', 'D02', 'TSI', 'Urea', '10%', 'N')",
                    "INSERT INTO Acti VALUES (5, 'Urea', 'CH4N2O', 60.06, 1), (9, 'Agua', 'H2O', 18.015, NULL)",
                    "INSERT INTO GRUPOS VALUES ('G1', 'H', 'Grupo uno'), ('G2', 'H', 'Grupo dos'), ('G3', 'H', 'Grupo tres')")
        ' Each cursor starts at a value that sorts before every seeded code: AAAAA, 000000, 0 and
        ' A, which are also the values the cursors return to later.
        variables.UltimoCodigoLabor = "AAAAA" : variables.UltimoCodigoEspepara = "000000" : variables.UltimoCodigoActi = 0 : variables.UltimoCodigoGrupoHomogeneo = "A"
        ' One batch sends laboratories in tens, products in thirties, active ingredients in tens
        ' and groups in twos, all through principal.
        Dim Tanda = Sub()
                        Entorno.EnUi(Sub()
                                         Dim P = Entorno.Forms.principal
                                         P.ExportarLabor(10) : P.ExportarEspepara(30) : P.ExportarActi(10) : P.ExportarGrupo(2)
                                     End Sub)
                    End Sub
        Tanda()
        Assert.Empty(E.Api.Errores)
        Assert.Equal({"L0001", "L0002"}, E.Api.Consejo("ExportarLabor.asp").Select(Function(r) r("Codigo")))
        Assert.Equal("Laboratorio Uno", E.Api.Consejo("ExportarLabor.asp")(0)("NombreLabor"))
        Assert.Equal("Crema", E.Api.Consejo("ExportarEspePara.asp").Single()("Nombre"))
        ' Peso goes out with three decimals, so 60.06 becomes 60.060.
        Assert.Equal({"60.060", "18.015"}, E.Api.Consejo("ExportarPrincipiosActivos.asp").Select(Function(r) r("Peso")))
        ' A full batch of groups is flagged and the cursor stays on its last code.
        Assert.Equal({"G1", "G2"}, E.Api.Consejo("ExportarGrupoHomogeneo.asp").Select(Function(r) r("CodigoGrupo")))
        ' The second of the two rows, the one that fills the batch, carries 1.
        Assert.Equal({"0", "1"}, E.Api.Consejo("ExportarGrupoHomogeneo.asp").Select(Function(r) r("ActualizarExportaciones")))
        ' Labor, Espepara and Acti returned fewer rows than their batch sizes, yet their cursors
        ' still move to the last code sent.
        Assert.Equal({"L0002", "123456", "9", "G2"}, {variables.UltimoCodigoLabor, variables.UltimoCodigoEspepara, CStr(variables.UltimoCodigoActi), variables.UltimoCodigoGrupoHomogeneo})

        ' The next batch finds nothing after the cursors, except the third group: each empty batch goes back to its start.
        Tanda()
        ' The group cursor moves on from G2, so only G3 is sent.
        Assert.Equal("G3", E.Api.Consejo("ExportarGrupoHomogeneo.asp").Last()("CodigoGrupo"))
        Assert.Equal({"AAAAA", "000000", "0", "G3"}, {variables.UltimoCodigoLabor, variables.UltimoCodigoEspepara, CStr(variables.UltimoCodigoActi), variables.UltimoCodigoGrupoHomogeneo})
        ' The second batch adds no laboratory, so the two from the first batch remain.
        Assert.Equal(2, E.Api.Consejo("ExportarLabor.asp").Count)
    End Sub
End Class
