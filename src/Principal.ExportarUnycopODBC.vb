' Exports a batch of product records and then a batch of sales lines, read over ODBC with
' connection strings from CadenaUnycopODBC. Each record is passed to ActualizarArticu or
' ActualizarIdLineaVenta, and GrabarTablaExportaciones runs afterwards. Products are read one per
' query, resuming after the Id held in the shared UltimoCN and moving it forward. Successive calls
' therefore walk the table in batches and start again from the beginning once the table is
' exhausted. Sales resume after the year and sale number returned by DevolverUltimoIdVentaUnicop.
' Each phase fills local arrays first and makes its update calls only afterwards.
Imports System.Drawing.Printing
Imports System
Imports System.IO.Ports
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Array
Imports System.Data.Odbc



Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Failures are contained per stage. A product read error ends the product batch, but what was
    ''' already collected is still exported. A barcode error leaves that record's barcode empty. A
    ''' sales error abandons only the sales phase, so GrabarTablaExportaciones still runs unless an
    ''' error reaches the outermost handler.
    ''' </summary>
    Public Sub ExportarUnycopODBC()
        Try

            ' RegistrosExportados is shared state and also counts the filled product slots; both
            ' the reading loop and the export loop below depend on it.
            RegistrosExportados = 0


            Dim Denominacion As String
            Denominacion = ""
            ' VB array bounds are inclusive. With RegistrosExportacion = 2, for example, the slots
            ' are 0, 1 and 2, and the counter goes 1, 2, 3 before the While test fails.
            Dim ArregloExportarCN(RegistrosExportacion) As String
            Dim ArregloExportarDenominacion(RegistrosExportacion) As String
            Dim ArregloExportarEAN(RegistrosExportacion) As String
            Dim ArregloPVP(RegistrosExportacion) As Decimal
            Dim ArregloPCM(RegistrosExportacion) As Decimal
            Dim ArregloExistencias(RegistrosExportacion) As Integer
            Dim ArregloStock(RegistrosExportacion) As Integer
            Dim UltimoId As Integer
            ' UltimoId is the cursor: each query asks for the first product with a larger Id, so
            ' the batch resumes where the stored UltimoCN left off.
            UltimoId = UltimoCN

            ' The counter is incremented before use, so at most slots 0 through RegistrosExportacion
            ' are filled, matching the arrays' inclusive upper bound.
            While RegistrosExportados <= RegistrosExportacion
                RegistrosExportados = RegistrosExportados + 1
                Dim Existencias As Integer
                Existencias = 0
                Dim PVP As Decimal
                PVP = 0
                Dim PCM As Decimal
                PCM = 0
                Denominacion = ""
                Dim Stock As Integer = 0
                Try
                    Dim SqlSelect As String
                    ' Only products with pvp > 0 qualify, and Top 1 with Order by Id returns just
                    ' the next product after the cursor, so each pass costs one connection and one
                    ' query.
                    SqlSelect = "SELECT Top 1 Id_Farmaco,denominacion,existencias,Stock,pvp,pvf,pcmedio,PC_U_Entrada FROM Farmacos Where ID_Farmaco > " & UltimoId & " And pvp > 0 Order by ID_Farmaco"
                    Dim connection As New OdbcConnection(CadenaUnycopODBC("Farmacos"))
                    Dim command As New OdbcCommand(SqlSelect, connection)
                    connection.Open()
                    Dim reader As OdbcDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        UltimoId = reader("Id_Farmaco")
                        ' The shared cursor advances as soon as a row is read, before the
                        ' remaining fields are converted, so the next call starts after this
                        ' product.
                        UltimoCN = Ajustar6(UltimoId)
                        If Not IsDBNull(reader("denominacion")) Then
                            ' The name has signs removed by QuitarSignos and is cut to its first
                            ' 45 characters.
                            Denominacion = Strings.Left(QuitarSignos(reader("denominacion")), 45)
                        End If
                        If Not IsDBNull(reader("existencias")) Then
                            Existencias = reader("existencias")
                        End If
                        If Not IsDBNull(reader("stock")) Then
                            Stock = reader("stock")
                        End If
                        If Not IsDBNull(reader("pvp")) Then
                            ' Prices are stored in hundredths: a pvp of 1250 becomes 12.50.
                            ' FormatNumber yields text rounded to two decimals, which VB converts
                            ' back to Decimal on assignment.
                            PVP = FormatNumber((reader("pvp") / 100), 2)
                        End If
                        ' The cost prefers PC_U_Entrada when it is above zero. It falls back to
                        ' pcmedio only when PC_U_Entrada is present but not positive. If
                        ' PC_U_Entrada is null, or neither value is positive, the cost stays 0.
                        ' For example, PC_U_Entrada 0 with pcmedio 875 gives 8.75.
                        PCM = 0
                        If Not IsDBNull(reader("PC_U_Entrada")) Then
                            If reader("PC_U_Entrada") > 0 Then
                                PCM = FormatNumber((reader("PC_U_Entrada") / 100), 2)
                            Else
                                If Not IsDBNull(reader("pcmedio")) Then
                                    If reader("pcmedio") > 0 Then
                                        PCM = FormatNumber((reader("pcmedio") / 100), 2)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Resetting the cursor to 0 also ends this batch at the check after the
                        ' Try.
                        UltimoId = 0
                        UltimoCN = Ajustar6(UltimoId)
                        ' With no product left, the batch ends without this pass's slot, and the
                        ' next run reads from the lowest Id again.
                        RegistrosExportados = RegistrosExportados - 1
                    End If
                    connection.Close()
                    reader.Close()
                    command.Dispose()
                    connection.Dispose()
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP ODBC DATOS DEL ARTICULO (" & Ajustar6(UltimoId) & "). UltimoCN = " & UltimoCN & ". Descripcion = " & Denominacion & ". Stock= " & Existencias & ". PVP= " & PVP & ". PUC= " & PCM & "." & ex.ToString, 0)
                    ' The slot claimed at the top of this pass is given back and the loop stops;
                    ' products from earlier passes are still exported below.
                    RegistrosExportados = RegistrosExportados - 1
                    Exit While
                End Try
                ' A zero cursor here can only come from the branch that found no product.
                If UltimoId = 0 Then Exit While
                Dim CodigoBarra As String
                CodigoBarra = ""
                Try
                    Dim SqlSelect As String
                    SqlSelect = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & UltimoId
                    Dim connection As New OdbcConnection(CadenaUnycopODBC("Tablas"))
                    Dim command As New OdbcCommand(SqlSelect, connection)
                    connection.Open()
                    Dim reader As OdbcDataReader = command.ExecuteReader()
                    ' When a product has several barcodes, each non-null one overwrites the last,
                    ' so the final row returned is kept. With no barcode, the value stays empty.
                    While reader.Read()
                        If Not IsDBNull(reader("Cod_Barra")) Then
                            CodigoBarra = "EAN" & reader("Cod_Barra")
                        End If
                    End While
                    connection.Close()
                    reader.Close()
                    command.Dispose()
                    connection.Dispose()
                Catch ex As Exception
                    ' A barcode failure does not skip the product; it is stored with an empty
                    ' barcode.
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP ODBC - COD BARRAS." & ex.ToString, 0)
                End Try
                Try
                    ' The index is the counter minus one, because the counter was incremented at
                    ' the start of the pass.
                    ArregloExportarCN(RegistrosExportados - 1) = UltimoCN
                    ArregloExportarDenominacion(RegistrosExportados - 1) = Strings.Left(QuitarSignos(Denominacion), 200)
                    ArregloExportarEAN(RegistrosExportados - 1) = CodigoBarra
                    ArregloPVP(RegistrosExportados - 1) = PVP
                    ArregloPCM(RegistrosExportados - 1) = PCM
                    ArregloExistencias(RegistrosExportados - 1) = Existencias
                    ArregloStock(RegistrosExportados - 1) = Stock
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP ODBC - LLENANDO MATRIZ." & ex.ToString, 0)
                End Try
            End While
            Dim i As Integer
            ' Update calls run only after the whole batch has been read; with zero products
            ' collected, the body never runs.
            For i = 0 To RegistrosExportados - 1
                ActualizarArticu(ArregloExportarCN(i), Strings.Left(QuitarSignos(ArregloExportarDenominacion(i)), 200), ArregloExportarEAN(i), ArregloPVP(i), ArregloPCM(i), ArregloExistencias(i), 0, ArregloStock(i))
            Next
            'LINEA DE VENTA SQL
            Try

                ' Each array has RegistrosExportacionLineaVenta + 1 slots, at least the number of
                ' lines the Top clause can return, so every stored line fits.
                Dim ArregloExportarIdLineaVenta(RegistrosExportacionLineaVenta) As String
                Dim ArregloExportarFecha(RegistrosExportacionLineaVenta) As Date
                Dim ArregloExportarVendedor(RegistrosExportacionLineaVenta) As String
                Dim ArregloExportarIdDispensadora(RegistrosExportacionLineaVenta) As String
                Dim ArregloExportarImporte(RegistrosExportacionLineaVenta) As Decimal
                Dim ArregloExportarIdLinea(RegistrosExportacionLineaVenta) As Integer
                Dim ArregloExportarCN_SQL(RegistrosExportacionLineaVenta) As String
                Dim ArregloExportarStock(RegistrosExportacionLineaVenta) As Integer
                Dim ArregloExportarDenominacion_SQL(RegistrosExportacionLineaVenta) As String
                Dim ArregloExportarEAN_SQL(RegistrosExportacionLineaVenta) As String
                Dim ArregloExportarCantidadLinea(RegistrosExportacionLineaVenta) As Integer
                Dim ArregloExportarImporteUnitario(RegistrosExportacionLineaVenta) As Decimal
                Dim ArregloExportarImporteLinea(RegistrosExportacionLineaVenta) As Decimal
                Dim ArregloExportarPV(RegistrosExportacionLineaVenta) As Decimal

                Dim SqlSelect As String
                Dim UltimoIdVentaNum As Decimal
                Dim UltimoIdVenta As String
                ' The returned key is split into a four-character year and a sale number taken
                ' from its last six characters; a key ending in 000145 gives sale number 145.
                UltimoIdVenta = DevolverUltimoIdVentaUnicop()
                Dim UltimoAño As String = Strings.Left(UltimoIdVenta, 4)
                ' The six-character text becomes a Decimal by implicit conversion, so a
                ' non-numeric tail raises an error and abandons the sales phase.
                UltimoIdVentaNum = Strings.Right(UltimoIdVenta, 6)
                Dim RegistrosExportados_SQL As Integer
                RegistrosExportados_SQL = 0
                Dim UltimaVenta As Decimal
                UltimaVenta = 0
                Dim LineaVenta As Integer
                LineaVenta = 0
                SqlSelect = "SELECT Top " & RegistrosExportacionLineaVenta & " Ventas.Id_Venta,Fecha,Vendedor,NPuesto,Ventas.Importe as ImporteVentas,ID_Farmaco,Cantidad,PVP,LIneas_Venta.Importe As ImporteLinea "
                SqlSelect = SqlSelect & " FROM Ventas INNER JOIN Lineas_Venta "
                SqlSelect = SqlSelect & " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
                SqlSelect = SqlSelect & " where (Tipo = 1 OR Tipo = 2 OR Tipo = 3) "
                SqlSelect = SqlSelect & " And  Ventas.Id_Venta > " & UltimoIdVentaNum & " "
                ' The # literals limit sales to the year taken from the key, from 1 January of
                ' that year up to but not including 1 January of the next. Sales dated in a later
                ' year are not returned by this query.
                SqlSelect = SqlSelect & " And Fecha >=#01/01/" & CInt(UltimoAño) & "# And Fecha <#01/01/" & CInt(UltimoAño) + 1 & "# "
                ' Ordering by sale first keeps all lines of a sale together, and the change
                ' detection below depends on that.
                SqlSelect = SqlSelect & " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"
                Dim connection As New OdbcConnection(CadenaUnycopODBC("Ventas"))
                Dim command As New OdbcCommand(SqlSelect, connection)
                connection.Open()
                Dim reader As OdbcDataReader = command.ExecuteReader()
                Dim NumeroVentas As Integer
                NumeroVentas = 0
                Dim TopeRegistros As Integer
                ' The sale cap is the product batch size plus 2. For example, with
                ' RegistrosExportacion = 3 the cap is 5: the fifth distinct sale raises
                ' NumeroVentas to 5, its line is skipped and the loop ends. Four sales are
                ' exported and the fifth is left for a later call.
                TopeRegistros = RegistrosExportacion + 2
                ' Read is evaluated first, so the row that trips the cap has been consumed but is
                ' not stored.
                While reader.Read() And NumeroVentas < TopeRegistros
                    LineaVenta = LineaVenta + 1
                    Dim ImporteVenta As Decimal
                    ImporteVenta = 0
                    ' Lines arrive grouped by sale, so a change of Id_Venta marks the first line
                    ' of a new sale. Only that line carries the sale total; the other lines keep
                    ' 0, so the total is counted once. LineaVenta restarts at 1 and gives
                    ' each line's position inside its sale.
                    If UltimaVenta <> reader("Id_Venta") Then
                        ImporteVenta = reader("ImporteVentas") / 100
                        LineaVenta = 1
                        NumeroVentas = NumeroVentas + 1
                    End If
                    ' This is false only for the line that opened the sale that reached the cap.
                    If NumeroVentas < TopeRegistros Then
                        UltimaVenta = reader("Id_Venta")
                        Dim CodigoArticulo As String = ""
                        Dim Denominacion_SQL As String = ""
                        Dim SqlDenominacion As String
                        ' Name and stock come from Farmacos through a separate query per line,
                        ' each on its own connection while the sales reader stays open.
                        SqlDenominacion = "SELECT Top 1 Denominacion,Existencias FROM Farmacos Where Id_Farmaco = " & reader("Id_Farmaco")
                        Try
                            Dim connection1 As New OdbcConnection(CadenaUnycopODBC("Farmacos"))
                            Dim command1 As New OdbcCommand(SqlDenominacion, connection1)
                            connection1.Open()
                            Dim reader1 As OdbcDataReader = command1.ExecuteReader()
                            ' A line whose product is not found in Farmacos is not stored and takes
                            ' no slot.
                            If reader1.Read() Then
                                RegistrosExportados_SQL = RegistrosExportados_SQL + 1
                                ' The slot counter rises only when the product exists, so the
                                ' arrays stay packed with no gaps.
                                CodigoArticulo = Ajustar6(reader("Id_Farmaco"))
                                Denominacion_SQL = reader1("Denominacion")
                                Dim Stock As Integer
                                Stock = 0
                                If Not IsDBNull(reader1("existencias")) Then
                                    Stock = reader1("existencias")
                                End If
                                ' The barcode rule matches the product phase: the last non-null
                                ' Cod_Barra wins with an EAN prefix, and the value stays empty
                                ' when there is none or the query fails.
                                Dim CodigoBarra_SQL As String = ""
                                Try
                                    Dim SqlSelect4 As String
                                    SqlSelect4 = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & reader("Id_Farmaco")
                                    Dim connection4 As New OdbcConnection(CadenaUnycopODBC("Tablas"))
                                    Dim command4 As New OdbcCommand(SqlSelect4, connection4)
                                    connection4.Open()
                                    Dim reader4 As OdbcDataReader = command4.ExecuteReader()
                                    While reader4.Read()
                                        If Not IsDBNull(reader4("Cod_Barra")) Then
                                            CodigoBarra_SQL = "EAN" & reader4("Cod_Barra")
                                        End If
                                    End While
                                    connection4.Close()
                                    reader4.Close()
                                    command4.Dispose()
                                    connection4.Dispose()
                                Catch ex As Exception
                                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP ODBC LINEA VENTA - COD BARRAS." & ex.ToString, 0)
                                End Try
                                ' The line key is the stored year followed by Ajustar6 of the sale
                                ' id, the same year-first shape that is split at the start of this
                                ' phase.
                                ArregloExportarIdLineaVenta(RegistrosExportados_SQL - 1) = UltimoAño & Ajustar6(reader("Id_Venta"))
                                ArregloExportarFecha(RegistrosExportados_SQL - 1) = reader("Fecha")
                                ArregloExportarVendedor(RegistrosExportados_SQL - 1) = reader("Vendedor")
                                ArregloExportarIdDispensadora(RegistrosExportados_SQL - 1) = reader("NPuesto")
                                ArregloExportarImporte(RegistrosExportados_SQL - 1) = ImporteVenta
                                ' LineaVenta is incremented for every row read, including lines
                                ' whose product was not found, so stored line numbers within a
                                ' sale can skip values.
                                ArregloExportarIdLinea(RegistrosExportados_SQL - 1) = LineaVenta
                                ArregloExportarCN_SQL(RegistrosExportados_SQL - 1) = CodigoArticulo
                                ArregloExportarStock(RegistrosExportados_SQL - 1) = Stock
                                ArregloExportarDenominacion_SQL(RegistrosExportados_SQL - 1) = Denominacion_SQL
                                ArregloExportarEAN_SQL(RegistrosExportados_SQL - 1) = CodigoBarra_SQL
                                ArregloExportarCantidadLinea(RegistrosExportados_SQL - 1) = reader("Cantidad")
                                ' The unit price and the PV field both receive PVP / 100;
                                ' ImporteLinea is the line total, also in hundredths.
                                ArregloExportarImporteUnitario(RegistrosExportados_SQL - 1) = reader("PVP") / 100
                                ArregloExportarImporteLinea(RegistrosExportados_SQL - 1) = reader("ImporteLinea") / 100
                                ArregloExportarPV(RegistrosExportados_SQL - 1) = reader("PVP") / 100
                            End If
                            connection1.Close()
                            reader1.Close()
                            command1.Dispose()
                            connection1.Dispose()
                        Catch ex As Exception
                            ' The failed lookup is logged with its SQL, and reading continues with
                            ' the next sales line.
                            ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOS UNYCOP ODBC -  DENOMINACION. SQL=" & SqlDenominacion & "" & ex.ToString, 0)
                        End Try
                    End If
                End While
                ' The sales reader is closed before any ActualizarIdLineaVenta call, so the
                ' updates run with no ODBC reader open.
                connection.Close()
                reader.Close()
                command.Dispose()
                connection.Dispose()
                Dim k As Integer
                ' Only stored lines are sent, in the order they were read: by sale, then product,
                ' then descending quantity.
                For k = 0 To RegistrosExportados_SQL - 1
                    ActualizarIdLineaVenta(ArregloExportarIdLineaVenta(k), ArregloExportarFecha(k), ArregloExportarVendedor(k), ArregloExportarIdDispensadora(k), ArregloExportarImporte(k), ArregloExportarIdLinea(k), ArregloExportarCN_SQL(k),
                     ArregloExportarStock(k), ArregloExportarDenominacion_SQL(k), ArregloExportarEAN_SQL(k), ArregloExportarCantidadLinea(k), ArregloExportarImporteUnitario(k),
                     ArregloExportarImporteLinea(k), ArregloExportarPV(k))
                Next
            Catch ex As Exception
                ' Any sales error ends up here and skips every pending line update; product
                ' updates already made stand.
                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR LINEA DE VENTA UNYCOP ODBC: " & ex.ToString, 0)
            End Try
            ' This runs after both phases, including when the sales phase failed.
            GrabarTablaExportaciones()
        Catch ex As Exception
            ' Only errors outside the inner handlers reach here, and in that case
            ' GrabarTablaExportaciones is skipped.
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP ODBC GENERAL: " & ex.ToString, 0)
        End Try
    End Sub

End Class
