' Exports a batch of product records and then a batch of recent sale lines, reading the pharmacy
' databases through OleDb connection strings from CadenaUnycoop. The product phase runs one
' single-row query per pass, walking Farmacos in ID_Farmaco order from variables.UltimoCN. It
' fills parallel arrays and then hands each filled slot to ActualizarArticu. The sales phase
' splits the ID from DevolverUltimoIdVentaUnicop into year and sale number, picks the matching
' year's database, and enriches each joined sale line with product name, stock and barcode before
' calling ActualizarIdLineaVenta. variables.UltimoCN and variables.RegistrosExportados are shared
' state advanced as the loop runs, and GrabarTablaExportaciones is called at the end.
Imports System.Data.OleDb
Partial Public Class principal
    Inherits System.Windows.Forms.Form
#Region "Exportaciones Unycoop"
    ''' <summary>
    ''' Exporta los artículos cuyo ID_Farmaco sea mayor que variables.UltimoCN y las últimas líneas de venta
    ''' </summary>
    Public Sub ExportarUnycoopUltimas()
        Dim i As Integer
        Dim UltimaDescripcion As String = ""
        Dim cnHelp As OleDbConnection
        Dim sql As String
        Dim cm As OleDbCommand
        Dim dr As OleDbDataReader
        Dim UltimoCodigoBarras As String
        Dim StockReal As Integer
        Dim StockIdeal As Integer = 0
        ' Each array has upper bound RegistrosExportacion, so it holds RegistrosExportacion + 1
        ' slots, and the same index across all of them describes one product.
        Dim ArrCodigo(variables.RegistrosExportacion) As String
        Dim ArrEan(variables.RegistrosExportacion) As String
        Dim ArrDescripcion(variables.RegistrosExportacion) As String
        Dim ArrPVP(variables.RegistrosExportacion) As Decimal
        Dim ArrPC(variables.RegistrosExportacion) As Decimal
        Dim ArrStockReal(variables.RegistrosExportacion) As Integer
        Dim ArrStockIdeal(variables.RegistrosExportacion) As Integer
        Dim UltimoIdFarmaco As Integer
        variables.RegistrosExportados = 0
        ' UltimoIdFarmaco drives the query and variables.UltimoCN keeps the same ID in Ajustar6
        ' form, so both advance together pass by pass.
        UltimoIdFarmaco = variables.UltimoCN
        ' The counter is raised before it is used, so the loop makes at most RegistrosExportacion
        ' + 1 passes and fills at most indexes 0 to RegistrosExportacion, the arrays' upper bound.
        While variables.RegistrosExportados <= variables.RegistrosExportacion
            variables.RegistrosExportados += 1
            ' Per-pass values are reset so a null column leaves zero or empty, not the previous
            ' product's value.
            StockReal = 0
            StockIdeal = 0
            UltimaDescripcion = ""
            Dim decPVP As Decimal = 0
            Dim decPC As Decimal = 0
            Try
                cnHelp = New OleDbConnection(CadenaUnycoop("Farmacos"))
                cnHelp.Open()
                sql = "SELECT Top 1 Id_Farmaco,denominacion,existencias,Stock,pvp,pvf,pcmedio,PC_U_Entrada "
                sql += "FROM Farmacos "
                ' Each pass fetches only the next product above UltimoIdFarmaco, so products are
                ' walked in ID_Farmaco order. Rows with negative stock are skipped.
                sql += "Where ID_Farmaco > " & UltimoIdFarmaco
                sql += " And stock >= 0"
                sql += " Order by ID_Farmaco"
                cm = New OleDbCommand(sql, cnHelp)
                dr = cm.ExecuteReader
                If dr.Read() Then
                    ' The ID is taken first so that both the catch message and the next pass use
                    ' this product even if reading a later column fails.
                    UltimoIdFarmaco = dr.Item("Id_Farmaco")
                    variables.UltimoCN = (Ajustar6(UltimoIdFarmaco))
                    If Not IsDBNull(dr.Item("denominacion")) Then UltimaDescripcion = Strings.Left(QuitarSignos(dr.Item("denominacion")), 45)
                    If Not IsDBNull(dr.Item("existencias")) Then StockReal = dr.Item("existencias")
                    If Not IsDBNull(dr.Item("stock")) Then StockIdeal = dr.Item("stock")
                    ' Prices are stored in hundredths: a pvp of 1250 becomes 12.50.
                    If Not IsDBNull(dr.Item("pvp")) Then decPVP = FormatNumber(dr.Item("pvp") / 100, 2)
                    decPC = 0
                    ' The purchase price prefers PC_U_Entrada when it is positive and falls back
                    ' to pcmedio only when PC_U_Entrada is non-null and not positive. PC_U_Entrada
                    ' 0 with pcmedio 800 gives 8.00, while a null PC_U_Entrada leaves 0 whatever
                    ' pcmedio holds.
                    If Not IsDBNull(dr.Item("PC_U_Entrada")) Then
                        If dr.Item("PC_U_Entrada") > 0 Then
                            decPC = FormatNumber(dr.Item("PC_U_Entrada") / 100, 2)
                        ElseIf Not IsDBNull(dr.Item("pcmedio")) Then
                            If dr.Item("pcmedio") > 0 Then
                                decPC = FormatNumber(dr.Item("pcmedio") / 100, 2)
                            End If
                        End If
                    End If
                Else
                    ' With no product above UltimoIdFarmaco, the batch ends without this pass's slot
                    ' and the next run starts again from the first product.
                    UltimoIdFarmaco = 0
                    variables.UltimoCN = Ajustar6(UltimoIdFarmaco)
                    ' The counter was raised at the start of the pass, so undoing it keeps
                    ' RegistrosExportados equal to the number of filled slots.
                    variables.RegistrosExportados = variables.RegistrosExportados - 1
                End If
                dr.Close()
                cnHelp.Close()
            Catch ex As Exception
                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP DATOS DEL ARTICULO (" & Ajustar6(UltimoIdFarmaco) & "). UltimoCN = " & variables.UltimoCN & ". Descripcion = " & UltimaDescripcion & ". Stock= " & StockReal & ". PVP= " & decPVP & ". PUC= " & decPC & "." & ex.ToString, 0)
                ' On a read failure the slot is given back and the loop stops, and the products
                ' gathered so far are still written below.
                variables.RegistrosExportados = variables.RegistrosExportados - 1
                Exit While
            End Try
            ' UltimoIdFarmaco is 0 only when the end of Farmacos was reached, so the barcode
            ' lookup and slot filling are skipped.
            If UltimoIdFarmaco = 0 Then Exit While
            UltimoCodigoBarras = ""
            Try
                Dim cnCodBarras As OleDbConnection
                Dim sqlCodBarras As String
                Dim cmCodBarras As OleDbCommand
                Dim drCodBarras As OleDbDataReader
                cnCodBarras = New OleDbConnection(CadenaUnycoop("Tablas"))
                cnCodBarras.Open()
                ' When a product has several barcodes, the last non-null one read wins, prefixed
                ' with "EAN". A lookup failure is only logged, and the product keeps an empty EAN.
                sqlCodBarras = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & UltimoIdFarmaco
                cmCodBarras = New OleDbCommand(sqlCodBarras, cnCodBarras)
                drCodBarras = cmCodBarras.ExecuteReader
                While drCodBarras.Read
                    If Not IsDBNull(drCodBarras.Item("Cod_Barra")) Then UltimoCodigoBarras = "EAN" & drCodBarras.Item("Cod_Barra")
                End While
                drCodBarras.Close()
                cnCodBarras.Close()
            Catch ex As Exception
                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP - COD BARRAS." & ex.ToString, 0)
            End Try
            Try
                ' The slot index is the counter minus one because the counter was raised at the
                ' start of the pass, so the first product lands in slot 0.
                ArrCodigo(variables.RegistrosExportados - 1) = variables.UltimoCN
                ArrDescripcion(variables.RegistrosExportados - 1) = Strings.Left(QuitarSignos(UltimaDescripcion), 200)
                ArrEan(variables.RegistrosExportados - 1) = UltimoCodigoBarras
                ArrPVP(variables.RegistrosExportados - 1) = decPVP
                ArrPC(variables.RegistrosExportados - 1) = decPC
                ArrStockReal(variables.RegistrosExportados - 1) = StockReal
                ArrStockIdeal(variables.RegistrosExportados - 1) = StockIdeal
            Catch ex As Exception
                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP - LLENANDO MATRIZ." & ex.ToString, 0)
            End Try
        End While
        'UPDATES
        For i = 0 To variables.RegistrosExportados - 1
            ' Only the filled slots, 0 to RegistrosExportados - 1, are written, so a batch cut
            ' short by the end of the table or an error writes fewer products.
            ActualizarArticu(ArrCodigo(i), Strings.Left(QuitarSignos(ArrDescripcion(i)), 200), ArrEan(i), ArrPVP(i), ArrPC(i), ArrStockReal(i), 0, ArrStockIdeal(i))
        Next i
        Try
            Dim cnHelp1 As OleDbConnection
            Dim sql1 As String
            Dim cm1 As OleDbCommand
            Dim dr1 As OleDbDataReader
            ' Sales arrays have upper bound RegistrosExportacionLineaVenta. The query returns at
            ' most that many rows and contadorreg rises at most once per row, so indexes stay in
            ' range.
            Dim IdVenta(RegistrosExportacionLineaVenta) As String
            Dim Fecha(RegistrosExportacionLineaVenta) As Date
            Dim Vendedor(RegistrosExportacionLineaVenta) As String
            Dim TPV(RegistrosExportacionLineaVenta) As String
            Dim Importe2(RegistrosExportacionLineaVenta) As Decimal
            Dim Linea(RegistrosExportacionLineaVenta) As Integer
            Dim IdFarmaco2(RegistrosExportacionLineaVenta) As String
            Dim StockReal2(RegistrosExportacionLineaVenta) As Integer
            Dim denominacion2(RegistrosExportacionLineaVenta) As String
            Dim Ean13b(RegistrosExportacionLineaVenta) As String
            Dim cantidad2(RegistrosExportacionLineaVenta) As Integer
            Dim PVP2(RegistrosExportacionLineaVenta) As Decimal
            Dim importeLinea(RegistrosExportacionLineaVenta) As Decimal
            Dim PVPACC(RegistrosExportacionLineaVenta) As Decimal
            ' The first four characters of the last exported ID are the year and the last six the
            ' sale number, so an ID ending in 000154 starts the search after sale 154.
            Dim ultimoId1 As String = DevolverUltimoIdVentaUnicop()
            Dim ano1 As String = Strings.Left(ultimoId1, 4)
            Dim ultimoId1b As Decimal = Strings.Right(ultimoId1, 6)
            Dim Base1 = "Ventas"
            ' Sales of the current year are read from the Ventas database, and an earlier year
            ' from the database named Hst followed by that year.
            If CInt(ano1) <> Year(Now) Then Base1 = "Hst" & ano1
            Dim id1 As Integer = 0
            Dim UltimoIdVenta1 As Decimal = 0
            Dim contadorreg As Integer = 0
            cnHelp1 = New OleDbConnection(CadenaUnycoop(Base1))
            cnHelp1.Open()

            ' Only sale types 1, 2 and 3 within the calendar year of ano1 are read. Ordering by
            ' Id_Venta keeps all lines of one sale consecutive, which the grouping below depends
            ' on.
            sql1 = "SELECT Top " & RegistrosExportacionLineaVenta & " Ventas.Id_Venta,Fecha,Vendedor,NPuesto,Ventas.Importe as ImporteVentas,ID_Farmaco,Cantidad,PVP,LIneas_Venta.Importe As ImporteLinea "
            sql1 += " FROM Ventas INNER JOIN Lineas_Venta "
            sql1 += " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
            sql1 += " where (Tipo = 1 OR Tipo = 2 OR Tipo = 3) "
            sql1 += " And  Ventas.Id_Venta > " & ultimoId1b & " "
            sql1 += " And Fecha >=#01/01/" & ano1 & "#"
            sql1 += " And Fecha <#01/01/" & CInt(ano1) + 1 & "# "
            sql1 += " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"
            cm1 = New OleDbCommand(sql1, cnHelp1)
            dr1 = cm1.ExecuteReader
            Dim reg1 As Integer = 0
            'Cogemos este numero de registros para colocar un dia despues el ultimo Id
            Dim LimiteRegistros As Integer = variables.RegistrosExportacion + 2
            ' reg1 counts distinct sales and id1 numbers lines within a sale, restarting at 1 on
            ' each new Id_Venta. The sale total is set only on a sale's first line, so its other
            ' lines carry 0.
            While (dr1.Read()) And (reg1 < LimiteRegistros)
                id1 = id1 + 1
                Dim TotalVenta As Decimal = 0
                If UltimoIdVenta1 <> dr1.Item("Id_Venta") Then
                    TotalVenta = dr1.Item("ImporteVentas") / 100
                    id1 = 1
                    reg1 = reg1 + 1
                End If
                ' A new sale that brings reg1 up to the limit is not stored, and the loop then
                ' ends at the next condition check. With RegistrosExportacion 10, the limit is 12
                ' and at most 11 sales are exported.
                If reg1 < LimiteRegistros Then
                    UltimoIdVenta1 = dr1.Item("Id_Venta")
                    Dim sqlLinea1 As String
                    Dim IdFarmaco As String = ""
                    Dim denominacion As String = ""
                    Dim EAN As String
                    Dim cnDenominacion1 As OleDbConnection
                    Dim cmDenominacion1 As OleDbCommand
                    Dim drDenominacion1 As OleDbDataReader
                    ' Each line opens its own connection to look up the product. A line whose
                    ' product is missing is skipped without taking a slot.
                    sqlLinea1 = "SELECT Top 1 Denominacion,Existencias FROM Farmacos Where Id_Farmaco = " & dr1.Item("Id_Farmaco")
                    Try
                        cnDenominacion1 = New OleDbConnection(CadenaUnycoop("Farmacos"))
                        cnDenominacion1.Open()
                        cmDenominacion1 = New OleDbCommand(sqlLinea1, cnDenominacion1)
                        drDenominacion1 = cmDenominacion1.ExecuteReader
                        If drDenominacion1.Read Then
                            ' Only a line whose product is found takes a slot.
                            contadorreg = contadorreg + 1
                            IdFarmaco = Ajustar6(dr1.Item("Id_Farmaco"))
                            denominacion = drDenominacion1.Item("Denominacion")
                            StockReal = 0
                            If Not IsDBNull(drDenominacion1.Item("existencias")) Then StockReal = drDenominacion1.Item("existencias")
                            'EAN13
                            EAN = ""
                            Try
                                Dim cnCB1 As OleDbConnection
                                Dim sqlCB1 As String
                                Dim cmCB1 As OleDbCommand
                                Dim drCB1 As OleDbDataReader
                                cnCB1 = New OleDbConnection(CadenaUnycoop("Tablas"))
                                cnCB1.Open()
                                sqlCB1 = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & dr1.Item("Id_Farmaco")
                                cmCB1 = New OleDbCommand(sqlCB1, cnCB1)
                                drCB1 = cmCB1.ExecuteReader
                                While drCB1.Read
                                    ' Same rule as the product phase: the last non-null barcode
                                    ' wins, and a failure leaves EAN empty.
                                    If Not IsDBNull(drCB1.Item("Cod_Barra")) Then EAN = "EAN" & drCB1.Item("Cod_Barra")
                                End While
                                drCB1.Close()
                                cnCB1.Close()
                            Catch ex As Exception
                                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP LINEA VENTA - COD BARRAS." & ex.ToString, 0)
                            End Try
                            ' The sale ID is rebuilt as the year followed by the Ajustar6 form of
                            ' the sale number, the same shape that is split at the start of this
                            ' phase.
                            IdVenta(contadorreg - 1) = ano1 & Ajustar6(dr1.Item("Id_Venta"))
                            Fecha(contadorreg - 1) = dr1.Item("Fecha")
                            Vendedor(contadorreg - 1) = dr1.Item("Vendedor")
                            TPV(contadorreg - 1) = dr1.Item("NPuesto")
                            Importe2(contadorreg - 1) = TotalVenta
                            Linea(contadorreg - 1) = id1
                            IdFarmaco2(contadorreg - 1) = IdFarmaco
                            StockReal2(contadorreg - 1) = StockReal
                            denominacion2(contadorreg - 1) = denominacion
                            Ean13b(contadorreg - 1) = EAN
                            cantidad2(contadorreg - 1) = dr1.Item("Cantidad")
                            ' PVP2 and PVPACC receive the same unit price, converted from
                            ' hundredths.
                            PVP2(contadorreg - 1) = dr1.Item("PVP") / 100
                            importeLinea(contadorreg - 1) = dr1.Item("ImporteLinea") / 100
                            PVPACC(contadorreg - 1) = dr1.Item("PVP") / 100
                        End If
                        drDenominacion1.Close()
                        cnDenominacion1.Close()
                    Catch ex As Exception
                        ' A failed lookup is logged with its SQL, and processing continues with
                        ' the next sale line.
                        ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOSUNYCOP -  DENOMINACION. SQL=" & sqlLinea1 & "" & ex.ToString, 0)
                    End Try
                End If
            End While
            dr1.Close()
            cnHelp1.Close()
            ' Lines are written only after the reader and connection are closed, in query order.
            For i = 0 To contadorreg - 1
                ActualizarIdLineaVenta(IdVenta(i), Fecha(i), Vendedor(i), TPV(i), Importe2(i), Linea(i), IdFarmaco2(i), StockReal2(i), denominacion2(i), Ean13b(i), cantidad2(i), PVP2(i), importeLinea(i), PVPACC(i))
            Next i
            ' When a past-year database yields at most one sale, a marker line is written for the
            ' following year, with ID that year plus Ajustar6(1), dated the first of January and
            ' carrying "MARCAR" as its product.
            If reg1 <= 1 And Base1 <> "Ventas" Then
                Dim IdVentax As String
                IdVentax = (CInt(ano1) + 1) & Ajustar6(1)
                ActualizarIdLineaVenta(IdVentax, CDate("01/01/" & CInt(ano1) + 1 & ""), "0", "", 0, 0, "MARCAR", 0, "", "", 0, 0, 0, 0)
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR LINEA DE VENTA UNYCOP" & ex.ToString, 0)
        End Try
        ' Sales-phase errors are caught above, so this call is reached even when that phase fails.
        GrabarTablaExportaciones()
    End Sub

#End Region
End Class
