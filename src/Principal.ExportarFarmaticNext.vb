' Copies article records and sale lines from the local SQL Server database, in limited batches,
' through the ActualizarArticu and ActualizarIdLineaVenta calls. ExportarFarmatic first runs
' ExportarFarmaticArticu on the Articu table and then reads Venta/LineaVenta rows; ExportarNext
' does both steps itself against the Articulos, Ventas and LineasVenta tables. Each step buffers
' rows in local arrays while its reader is open and makes the Actualizar calls only after the
' connection is closed. UltimoCN and RegistrosExportados are shared between calls: UltimoCN marks
' where the next article batch resumes, and a batch shorter than RegistrosExportacion resets it to
' "000000" before GrabarTablaExportaciones runs.
Imports System.Data.SqlClient 'libreria de sql server

Partial Public Class principal
    Inherits Form


    Public Sub ExportarFarmatic()
        ' The article batch runs first because it sets RegistrosExportados and advances UltimoCN,
        ' and the check at the end of this method uses both. The comparison is inclusive, so the
        ' article saved as UltimoCN last run is read again. Quotes are doubled because the value
        ' is placed inside the SQL text.
        ExportarFarmaticArticu(" IdArticu >= '" & Replace(UltimoCN, "'", "''") & "' Order by IdArticu")
        ' Each array has upper bound RegistrosExportacionLineaVenta, which is one slot more than
        ' the TOP limit on the query. Rows are stored at index Cont - 1.
        Dim LineaVentaIdVenta(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaFechaHora(RegistrosExportacionLineaVenta) As Date
        Dim LineaVentaXVend_IdVendedor(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaMaquina(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaTotalVenta(RegistrosExportacionLineaVenta) As Decimal
        Dim LineaVentaIdNLinea(RegistrosExportacionLineaVenta) As Integer
        Dim LineaVentaCodigo(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaStockActual(RegistrosExportacionLineaVenta) As Integer
        Dim LineaVentaDescripcion(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaCN(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaCantidad(RegistrosExportacionLineaVenta) As Integer
        Dim LineaVentaPUnit(RegistrosExportacionLineaVenta) As Decimal
        Dim LineaVentaImporteNeto(RegistrosExportacionLineaVenta) As Decimal
        Dim LineaVentaPVP(RegistrosExportacionLineaVenta) As Decimal

        ' Only sales with an id strictly greater than the value from DevolverUltimoIdVenta are
        ' read (see the Where clause below).
        Dim UltimoIdVenta As Decimal = DevolverUltimoIdVenta()
        Dim UltimoIdVentaContador As Decimal = 0
        Dim SqlString As String = ""
        Dim Cont As Integer = 0

        Try
            Using CnnVentas As New SqlConnection(CadenaLocal)
                CnnVentas.Open()

                ' TOP limits the number of lines, not sales. A sale can therefore be cut off
                ' part-way through its lines when the limit is reached.
                SqlString = "SELECT Top " & RegistrosExportacionLineaVenta & " Venta.IdVenta,FechaHora,XVend_IdVendedor,Maquina,TotalVenta,IdNLinea,Codigo,StockActual,LineaVenta.Descripcion,"
                SqlString = SqlString & " Cantidad,LineaVenta.PVP,LineaVenta.DescuentoLinea,LineaVenta.DescuentoOpera,ImporteNeto "
                SqlString = SqlString & " FROM Venta INNER JOIN LineaVenta ON Venta.IdVenta = LineaVenta.IdVenta "
                SqlString = SqlString & " INNER JOIN Articu ON Articu.IdArticu = LineaVenta.Codigo "
                SqlString = SqlString & " Where Venta.IdVenta > " & UltimoIdVenta

                'comprobamos si debemos exportar líneas de venta anteriores, con X días de antelación
                Dim LaFecha As Date = Now.AddDays(DiasAtrasExportacionLineasVenta * -1)
                ' The date literal is the year, then Ajustar2 of the month and of the day, then
                ' midnight. The filter therefore starts at the beginning of the day
                ' DiasAtrasExportacionLineasVenta days before now.
                SqlString = SqlString & " And FechaHora >= '" & Year(LaFecha) & Ajustar2(Month(LaFecha)) & Ajustar2(LaFecha.Day.ToString) & " 0:00:00' "
                ' Lines of type 'D' are dropped. So are lines of type 'R' that have
                ' RecetaPendiente 'C' and a negative Cantidad.
                SqlString = SqlString & " And Not TipoLinea = 'D' "
                SqlString = SqlString & " And Not (TipoLinea = 'R' And LineaVenta.RecetaPendiente = 'C' And Cantidad < 0) "
                ' Sorting by sale and then by line keeps all lines of one sale together. The
                ' new-sale detection in the loop depends on this.
                SqlString = SqlString & " Order by Venta.IdVenta,LineaVenta.IdNLinea "

                Dim Comando As New SqlCommand(SqlString, CnnVentas)
                Dim Resultado As SqlDataReader = Comando.ExecuteReader

                Dim UltimaVenta As Integer = 0
                ' The loop counts distinct sales, not lines. With RegistrosExportacion = 10 the
                ' limit is 12: lines of the first 11 sales are stored, and the first line of the
                ' 12th sale raises UltimaVenta to 12, fails the check below and ends the loop.
                Dim RegistrosVenta As Integer = RegistrosExportacion + 2

                While Resultado.Read And UltimaVenta < RegistrosVenta
                    Dim ImporteVentas As Decimal = 0
                    ' A row counts as a new sale when its IdVenta differs from the previous row's.
                    ' Only that first line gets TotalVenta; later lines of the same sale keep 0.
                    ' UltimoIdVentaContador starts at 0, so the first row read is treated as a new
                    ' sale.
                    If Not UltimoIdVentaContador = Resultado.Item("IdVenta") Then
                        ImporteVentas = Resultado.Item("TotalVenta")
                        UltimaVenta = UltimaVenta + 1
                    End If

                    If UltimaVenta < RegistrosVenta Then
                        Cont = Cont + 1
                        UltimoIdVentaContador = Resultado.Item("IdVenta")

                        'OBTENER EL EAN
                        Dim Sinonimos As String = ""
                        Dim ResultadoSinonimo As SqlDataReader
                        ' A second connection is needed because the main reader is still open on
                        ' CnnVentas, and a connection serves one open reader at a time.
                        Using CnnSinonimos As New SqlConnection(CadenaLocal)
                            CnnSinonimos.Open()
                            Dim SqlSelectSinonimo As String = "SELECT Sinonimo FROM Sinonimo Where IdArticu = @IdArticu"
                            Dim ComandoSinonimo As New SqlCommand(SqlSelectSinonimo, CnnSinonimos)
                            ComandoSinonimo.Parameters.AddWithValue("@IdArticu", Resultado.Item("Codigo"))
                            ResultadoSinonimo = ComandoSinonimo.ExecuteReader
                            Do While ResultadoSinonimo.Read
                                ' Each synonym is appended with an "EAN" prefix, so two synonyms
                                ' give "EAN<first>EAN<second>". An article with no synonyms gets
                                ' an empty string.
                                Sinonimos = Sinonimos & "EAN" & ResultadoSinonimo.Item("sinonimo")
                            Loop
                        End Using
                        ResultadoSinonimo.Close()
                        'FIN OBTENER EL EAN

                        Dim PUnit As Decimal = 0
                        Dim PVP As Decimal = 0
                        ' The unit price is the line gross minus both discounts, divided by the
                        ' quantity. For example, Cantidad 2, PVP 10, DescuentoLinea 1 and
                        ' DescuentoOpera 1 give (20 - 2) / 2 = 9. A zero quantity skips the
                        ' division and leaves both PUnit and PVP at 0.
                        If Not Resultado.Item("Cantidad") = 0 Then
                            PUnit = (Resultado.Item("Cantidad") * Resultado.Item("PVP")) - (Resultado.Item("DescuentoLinea") + Resultado.Item("DescuentoOpera"))
                            PUnit = PUnit / Resultado.Item("Cantidad")
                            PVP = Resultado.Item("PVP")
                        Else
                            PUnit = 0
                        End If

                        ' All fields are copied into the arrays so the main reader can finish
                        ' before any ActualizarIdLineaVenta call is made.
                        LineaVentaIdVenta(Cont - 1) = Resultado.Item("IdVenta")
                        LineaVentaFechaHora(Cont - 1) = Resultado.Item("FechaHora")
                        LineaVentaXVend_IdVendedor(Cont - 1) = Resultado.Item("XVend_IdVendedor")
                        LineaVentaMaquina(Cont - 1) = Resultado.Item("Maquina")
                        LineaVentaTotalVenta(Cont - 1) = ImporteVentas
                        LineaVentaIdNLinea(Cont - 1) = Resultado.Item("IdNLinea")
                        LineaVentaCodigo(Cont - 1) = Resultado.Item("Codigo")
                        LineaVentaStockActual(Cont - 1) = Resultado.Item("StockActual")
                        LineaVentaDescripcion(Cont - 1) = Resultado.Item("Descripcion")
                        LineaVentaCN(Cont - 1) = Sinonimos
                        LineaVentaCantidad(Cont - 1) = Resultado.Item("Cantidad")
                        LineaVentaPUnit(Cont - 1) = PUnit
                        LineaVentaImporteNeto(Cont - 1) = Resultado.Item("ImporteNeto")
                        LineaVentaPVP(Cont - 1) = PVP
                    End If
                End While
                Resultado.Close()
                CnnVentas.Close()
            End Using
        Catch ex As Exception
            ' Errors are only logged. Rows stored before the failure stay in the arrays and are
            ' still sent by the loop below.
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR LINEA DE VENTA FARMATIC" & ex.ToString, 0)
        End Try

        ' Only the first Cont slots hold data; the extra slots of each array are never sent.
        For i = 0 To Cont - 1
            ActualizarIdLineaVenta(LineaVentaIdVenta(i), LineaVentaFechaHora(i), LineaVentaXVend_IdVendedor(i), LineaVentaMaquina(i), LineaVentaTotalVenta(i), LineaVentaIdNLinea(i), LineaVentaCodigo(i), LineaVentaStockActual(i), LineaVentaDescripcion(i), LineaVentaCN(i), LineaVentaCantidad(i), LineaVentaPUnit(i), LineaVentaImporteNeto(i), LineaVentaPVP(i))
        Next

        ' RegistrosExportados comes from the article batch above. A count below
        ' RegistrosExportacion means the article table ran out, so the next run starts over from
        ' "000000". GrabarTablaExportaciones runs after this reset, so it sees the final UltimoCN.
        If RegistrosExportados < RegistrosExportacion Then
            UltimoCN = "000000"
        End If
        GrabarTablaExportaciones()

    End Sub
    ''' <summary>
    ''' SqlArticus is pasted directly after WHERE. It must carry both the filter and the ORDER BY
    ''' that make UltimoCN end on the last article read.
    ''' </summary>
    Public Sub ExportarFarmaticArticu(ByVal SqlArticus As String)
        ' The count starts again at zero for each batch. Callers compare it with
        ' RegistrosExportacion to detect the end of the table.
        RegistrosExportados = 0

        Dim ArticuIdArticu(RegistrosExportacion) As String
        Dim ArticuDenominacion(RegistrosExportacion) As String
        Dim ArticuCN(RegistrosExportacion) As String
        Dim ArticuPVP(RegistrosExportacion) As Decimal
        Dim ArticuPUC(RegistrosExportacion) As Decimal
        Dim ArticuStockActual(RegistrosExportacion) As Integer
        Dim ArticuStockMaximo(RegistrosExportacion) As Integer
        Dim ArticuStockMinimo(RegistrosExportacion) As Integer
        Dim jj As Integer

        Using CnnArticulos As New SqlConnection(CadenaLocal)
            CnnArticulos.Open()

            ' The query selects all columns, but only the ones read by name below are used.
            Dim SqlString As String = "SELECT TOP " & RegistrosExportacion & " * "

            SqlString = SqlString & " FROM Articu Where " & SqlArticus

            Dim Comando As New SqlCommand(SqlString, CnnArticulos)

            Dim Resultado As SqlDataReader
            Resultado = Comando.ExecuteReader

            Do While Resultado.Read

                RegistrosExportados = RegistrosExportados + 1
                ' UltimoCN is overwritten on every row. After the loop it holds the IdArticu of
                ' the last row read, which is where the next batch resumes.
                UltimoCN = CStr(Resultado.Item("IdArticu"))

                Dim Descripcion As String = ""

                Dim PVP As Decimal = 0
                Dim PUC As Decimal = 0
                Dim StockActual As Integer = 0
                Dim StockMaximo As Integer = 0
                Dim StockMinimo As Integer = 0

                ' A NULL column leaves its default: an empty description or 0 for the numeric
                ' fields.
                If Not IsDBNull(Resultado.Item("Descripcion")) Then Descripcion = Resultado.Item("Descripcion")
                If Not IsDBNull(Resultado.Item("PVP")) Then PVP = Resultado.Item("PVP")
                If Not IsDBNull(Resultado.Item("PUC")) Then PUC = Resultado.Item("PUC")
                If Not IsDBNull(Resultado.Item("StockActual")) Then StockActual = Resultado.Item("StockActual")
                If Not IsDBNull(Resultado.Item("StockMaximo")) Then StockMaximo = Resultado.Item("StockMaximo")
                If Not IsDBNull(Resultado.Item("StockMinimo")) Then StockMinimo = Resultado.Item("StockMinimo")

                'OBTENER EL EAN
                Dim Sinonimos As String = ""
                Dim ResultadoSinonimo As SqlDataReader
                Using CnnSinonimos As New SqlConnection(CadenaLocal)
                    CnnSinonimos.Open()
                    Dim SqlSelectSinonimo As String = "SELECT Sinonimo FROM Sinonimo Where IdArticu = @IdArticu"
                    Dim ComandoSinonimo As New SqlCommand(SqlSelectSinonimo, CnnSinonimos)
                    ' The synonym lookup is keyed on UltimoCN, which at this point holds the
                    ' current row's IdArticu.
                    ComandoSinonimo.Parameters.AddWithValue("@IdArticu", UltimoCN)
                    ResultadoSinonimo = ComandoSinonimo.ExecuteReader
                    Do While ResultadoSinonimo.Read
                        Sinonimos = Sinonimos & "EAN" & ResultadoSinonimo.Item("sinonimo")
                    Loop
                End Using
                ResultadoSinonimo.Close()
                'FIN OBTENER EL EAN

                Try
                    ArticuIdArticu(RegistrosExportados - 1) = UltimoCN
                    ArticuDenominacion(RegistrosExportados - 1) = Descripcion
                    ArticuCN(RegistrosExportados - 1) = Sinonimos
                    ArticuPVP(RegistrosExportados - 1) = PVP
                    ArticuPUC(RegistrosExportados - 1) = PUC
                    ArticuStockActual(RegistrosExportados - 1) = StockActual
                    ArticuStockMaximo(RegistrosExportados - 1) = StockMaximo
                    ArticuStockMinimo(RegistrosExportados - 1) = StockMinimo
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR FARMATIC ARTICU - LLENANDO MATRIZ." & ex.ToString, 0)
                End Try
            Loop
            Resultado.Close()
            CnnArticulos.Close()
        End Using

        For jj = 0 To RegistrosExportados - 1
            ' The description passes through QuitarSignos and is then cut to its first 200
            ' characters before ActualizarArticu receives it.
            ActualizarArticu(ArticuIdArticu(jj), Strings.Left(QuitarSignos(ArticuDenominacion(jj)), 200), ArticuCN(jj), ArticuPVP(jj), ArticuPUC(jj), ArticuStockActual(jj), ArticuStockMaximo(jj), ArticuStockMinimo(jj))
        Next
    End Sub

    ''' <summary>
    ''' Runs the article export and then the sale-line export in one call. State is saved between
    ''' the two steps, not at the end.
    ''' </summary>
    Public Sub ExportarNext()
        RegistrosExportados = 0

        Dim ArticuIdArticu(RegistrosExportacion) As String
        Dim ArticuDenominacion(RegistrosExportacion) As String
        Dim ArticuCN(RegistrosExportacion) As String
        Dim ArticuPVP(RegistrosExportacion) As Decimal
        Dim ArticuPUC(RegistrosExportacion) As Decimal
        Dim ArticuStockActual(RegistrosExportacion) As Integer
        Dim ArticuStockMaximo(RegistrosExportacion) As Integer
        Dim ArticuStockMinimo(RegistrosExportacion) As Integer
        Dim jj As Integer

        ' UltimoCN is converted to an integer here, so the reset value "000000" becomes 0 and the
        ' next batch starts from the first article.
        Dim UltimoId As Integer = UltimoCN

        Using CnnArticulos As New SqlConnection(CadenaLocal)
            CnnArticulos.Open()

            Dim SqlStringArticulos As String = "SELECT TOP " & RegistrosExportacion & " idArticulo,Denominacion,Pvp,PrecioCoste,Existencias,Minimo "

            ' Unlike the Articu query, the comparison here is strict, so the last article read is
            ' not repeated. Only articles with Trabajado = 1, or with Trabajado = 0 and positive
            ' existencias, are included.
            SqlStringArticulos = SqlStringArticulos & " FROM Articulos Where IdArticulo > " & UltimoId & " And (Trabajado = 1 OR (Trabajado = 0 AND existencias > 0)) Order by IdArticulo "

            Dim Comando As New SqlCommand(SqlStringArticulos, CnnArticulos)

            Dim Resultado As SqlDataReader
            Resultado = Comando.ExecuteReader

            Do While Resultado.Read

                RegistrosExportados = RegistrosExportados + 1
                ' The numeric id is kept in UltimoId for the barcode query below. It is converted
                ' back into UltimoCN after that query.
                UltimoId = Resultado.Item("IdArticulo")

                Dim Descripcion As String = ""

                Dim PVP As Decimal = 0
                Dim PUC As Decimal = 0
                Dim StockActual As Integer = 0
                Dim StockMaximo As Integer = 0
                Dim StockMinimo As Integer = 0

                If Not IsDBNull(Resultado.Item("Denominacion")) Then Descripcion = Resultado.Item("Denominacion")
                If Not IsDBNull(Resultado.Item("PVP")) Then PVP = Resultado.Item("PVP")
                If Not IsDBNull(Resultado.Item("PrecioCoste")) Then PUC = Resultado.Item("PrecioCoste")
                If Not IsDBNull(Resultado.Item("Existencias")) Then StockActual = Resultado.Item("Existencias")
                ' The Articulos query has no maximum-stock column, so this value is always sent as
                ' 0.
                StockMaximo = 0
                If Not IsDBNull(Resultado.Item("Minimo")) Then StockMinimo = Resultado.Item("Minimo")


                'OBTENER EL EAN
                Dim Sinonimos As String = ""
                Dim ResultadoSinonimo As SqlDataReader
                Using CnnSinonimos As New SqlConnection(CadenaLocal)
                    CnnSinonimos.Open()
                    ' At most ten auxiliary barcodes per article are added to the EAN string.
                    Dim SqlSelectSinonimo As String = "SELECT Top 10 CodigoBarrasAuxiliares FROM CodigoBarrasAuxiliares Where IdArticulo = " & UltimoId
                    Dim ComandoSinonimo As New SqlCommand(SqlSelectSinonimo, CnnSinonimos)
                    ResultadoSinonimo = ComandoSinonimo.ExecuteReader
                    Do While ResultadoSinonimo.Read
                        Sinonimos = Sinonimos & "EAN" & ResultadoSinonimo.Item("CodigoBarrasAuxiliares")
                    Loop
                End Using
                ResultadoSinonimo.Close()
                'FIN OBTENER EL EAN

                UltimoCN = Ajustar6(UltimoId)

                Try
                    ArticuIdArticu(RegistrosExportados - 1) = UltimoCN
                    ArticuDenominacion(RegistrosExportados - 1) = Descripcion
                    ArticuCN(RegistrosExportados - 1) = Sinonimos
                    ArticuPVP(RegistrosExportados - 1) = PVP
                    ArticuPUC(RegistrosExportados - 1) = PUC
                    ArticuStockActual(RegistrosExportados - 1) = StockActual
                    ArticuStockMaximo(RegistrosExportados - 1) = StockMaximo
                    ArticuStockMinimo(RegistrosExportados - 1) = StockMinimo
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR NEXT ARTICU - LLENANDO MATRIZ." & ex.ToString, 0)
                End Try
            Loop
            Resultado.Close()
            CnnArticulos.Close()
        End Using

        For jj = 0 To RegistrosExportados - 1
            ' The check keeps jj within the arrays' upper bound of RegistrosExportacion.
            If jj <= RegistrosExportacion Then ActualizarArticu(ArticuIdArticu(jj), Strings.Left(QuitarSignos(ArticuDenominacion(jj)), 200), ArticuCN(jj), ArticuPVP(jj), ArticuPUC(jj), ArticuStockActual(jj), ArticuStockMaximo(jj), ArticuStockMinimo(jj))
        Next

        ' The reset and save happen here, before the sale lines are read, so a failure in the
        ' sale-line part does not affect the saved UltimoCN.
        If RegistrosExportados < RegistrosExportacion Then
            UltimoCN = "000000"
        End If
        GrabarTablaExportaciones()
        'EXPORTACIÓN DE LÍNEAS DE VENTAS

        Dim LineaVentaIdVenta(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaFechaHora(RegistrosExportacionLineaVenta) As Date
        Dim LineaVentaXVend_IdVendedor(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaMaquina(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaTotalVenta(RegistrosExportacionLineaVenta) As Decimal
        Dim LineaVentaIdNLinea(RegistrosExportacionLineaVenta) As Integer
        Dim LineaVentaCodigo(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaStockActual(RegistrosExportacionLineaVenta) As Integer
        Dim LineaVentaDescripcion(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaCN(RegistrosExportacionLineaVenta) As String
        Dim LineaVentaCantidad(RegistrosExportacionLineaVenta) As Integer
        Dim LineaVentaPUnit(RegistrosExportacionLineaVenta) As Decimal
        Dim LineaVentaImporteNeto(RegistrosExportacionLineaVenta) As Decimal
        Dim LineaVentaPVP(RegistrosExportacionLineaVenta) As Decimal

        ' This query uses >=, so the sale with id DevolverUltimoIdVenta is read again. The Venta
        ' query in ExportarFarmatic uses a strict >.
        Dim UltimoIdVenta As Decimal = DevolverUltimoIdVenta()
        Dim UltimoIdVentaContador As Decimal = 0
        Dim SqlString As String = ""
        Dim Cont As Integer = 0
        Dim j As Integer

        Try
            Using CnnVentas As New SqlConnection(CadenaLocal)
                CnnVentas.Open()

                ' Both tables have an Importe column. The aliases ImporteLinea and ImporteVentas
                ' let the reader tell the line amount from the sale total.
                SqlString = "SELECT Top " & RegistrosExportacionLineaVenta & " Ventas.IdVenta,Fecha,IdVendedor,NPuesto,LineasVenta.Importe As ImporteLinea,IdArticulo,Existencias,Denominacion,"
                SqlString = SqlString & " Cantidad,PVP,DescLin,Ventas.Importe As ImporteVentas,Descuento,TotalPvp "
                SqlString = SqlString & " FROM Ventas INNER JOIN LineasVenta ON Ventas.IdVenta = LineasVenta.IdVenta "
                SqlString = SqlString & " Where Ventas.IdVenta >= " & UltimoIdVenta

                'comprobamos si debemos exportar líneas de venta anteriores, con X días de antelación
                Dim LaFecha As Date = Now
                LaFecha = LaFecha.AddDays(DiasAtrasExportacionLineasVenta * -1)
                SqlString = SqlString & " And Fecha >= '" & Year(LaFecha) & Ajustar2(Month(LaFecha)) & Ajustar2(LaFecha.Day.ToString) & " 0:00:00' "
                ' Only lines with IdTipoOpVenta 1 or 2 are exported.
                SqlString = SqlString & " And  (LineasVenta.IdTipoOpVenta = 1 OR LineasVenta.IdTipoOpVenta = 2) "
                SqlString = SqlString & " Order by Ventas.IdVenta,LineasVenta.IdLineaVenta "

                Dim Comando As New SqlCommand(SqlString, CnnVentas)
                Dim Resultado As SqlDataReader = Comando.ExecuteReader

                Dim UltimaVenta As Integer = 0
                Dim RegistrosVenta As Integer = RegistrosExportacion + 2

                ' j is the position of the line within its sale. It is incremented on every row
                ' and set back to 1 when a new sale starts, so a sale with three lines sends 1, 2
                ' and 3 as IdNLinea instead of the stored IdLineaVenta.
                While Resultado.Read And UltimaVenta < RegistrosVenta
                    j = j + 1
                    Dim ImporteVentas As Decimal = 0
                    If Not UltimoIdVentaContador = Resultado.Item("IdVenta") Then
                        ImporteVentas = Resultado.Item("ImporteVentas")
                        UltimaVenta = UltimaVenta + 1
                        j = 1
                    End If

                    If UltimaVenta < RegistrosVenta Then
                        Cont = Cont + 1
                        UltimoIdVentaContador = Resultado.Item("IdVenta")

                        'OBTENER EL EAN
                        Dim Sinonimos As String = ""
                        Dim ResultadoSinonimo As SqlDataReader
                        Using CnnSinonimos As New SqlConnection(CadenaLocal)
                            CnnSinonimos.Open()
                            Dim SqlSelectSinonimo As String = "SELECT Top 10 CodigoBarrasAuxiliares FROM CodigoBarrasAuxiliares Where IdArticulo = @IdArticulo"
                            Dim ComandoSinonimo As New SqlCommand(SqlSelectSinonimo, CnnSinonimos)
                            ComandoSinonimo.Parameters.AddWithValue("@IdArticulo", Resultado.Item("IdArticulo"))
                            ResultadoSinonimo = ComandoSinonimo.ExecuteReader
                            Do While ResultadoSinonimo.Read
                                Sinonimos = Sinonimos & "EAN" & ResultadoSinonimo.Item("CodigoBarrasAuxiliares")
                            Loop
                        End Using
                        ResultadoSinonimo.Close()
                        'FIN OBTENER EL EAN

                        Dim PUnit As Decimal = 0
                        Dim PVP As Decimal = 0
                        If Not Resultado.Item("Cantidad") = 0 Then
                            ' Only the DescLin discount is subtracted here. For example, Cantidad
                            ' 3, PVP 5 and DescLin 1.5 give (15 - 1.5) / 3 = 4.5. A zero quantity
                            ' leaves PUnit and PVP at 0.
                            PUnit = (Resultado.Item("Cantidad") * Resultado.Item("PVP")) - Resultado.Item("DescLin")
                            PUnit = PUnit / Resultado.Item("Cantidad")
                            PVP = Resultado.Item("PVP")
                        Else
                            PUnit = 0
                        End If

                        Dim XVend_IdVendedor As String = ""
                        ' A NULL seller is sent as an empty string, and a NULL Existencias below
                        ' is sent as 0.
                        If Not IsDBNull(Resultado.Item("IdVendedor")) Then XVend_IdVendedor = Resultado.Item("IdVendedor")

                        Dim ArtExistencias As Integer = 0
                        If Not IsDBNull(Resultado.Item("Existencias")) Then ArtExistencias = Resultado.Item("Existencias")

                        LineaVentaIdVenta(Cont - 1) = Resultado.Item("IdVenta")
                        LineaVentaFechaHora(Cont - 1) = Resultado.Item("Fecha")
                        LineaVentaXVend_IdVendedor(Cont - 1) = XVend_IdVendedor
                        LineaVentaMaquina(Cont - 1) = Resultado.Item("NPuesto")
                        LineaVentaTotalVenta(Cont - 1) = ImporteVentas
                        LineaVentaIdNLinea(Cont - 1) = j
                        ' The code goes through Ajustar6, the same form used for the article ids
                        ' exported above.
                        LineaVentaCodigo(Cont - 1) = Ajustar6(Resultado.Item("IdArticulo"))
                        LineaVentaStockActual(Cont - 1) = ArtExistencias
                        LineaVentaDescripcion(Cont - 1) = Resultado.Item("Denominacion")
                        LineaVentaCN(Cont - 1) = Sinonimos
                        LineaVentaCantidad(Cont - 1) = Resultado.Item("Cantidad")
                        LineaVentaPUnit(Cont - 1) = PUnit
                        ' The line amount from the ImporteLinea alias fills the slot that the
                        ' other export fills from ImporteNeto.
                        LineaVentaImporteNeto(Cont - 1) = Resultado.Item("ImporteLinea")
                        LineaVentaPVP(Cont - 1) = PVP
                    End If
                End While
                Resultado.Close()
                CnnVentas.Close()
            End Using
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR LINEA DE VENTA NEXT" & ex.ToString, 0)
        End Try

        ' The lines are sent after the connection has closed. Unlike ExportarFarmatic, nothing is
        ' reset or saved after this step.
        For i = 0 To Cont - 1
            ActualizarIdLineaVenta(LineaVentaIdVenta(i), LineaVentaFechaHora(i), LineaVentaXVend_IdVendedor(i), LineaVentaMaquina(i), LineaVentaTotalVenta(i), LineaVentaIdNLinea(i), LineaVentaCodigo(i), LineaVentaStockActual(i), LineaVentaDescripcion(i), LineaVentaCN(i), LineaVentaCantidad(i), LineaVentaPUnit(i), LineaVentaImporteNeto(i), LineaVentaPVP(i))
        Next
    End Sub

End Class
