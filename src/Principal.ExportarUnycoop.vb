' Copies product and sales data from the Unycop databases into this program's own records, using
' OleDb connections built by CadenaUnycoop and writing through ActualizarArticu and
' ActualizarIdLineaVenta. Each call to ExportarUnycoop first exports products, switching mode on
' every call by flipping variables.ExportamosArticulosMenosActualizados. One run refreshes the
' products picked by DevolverArticulosMenosActualizados; the next walks the catalogue in ID order,
' resuming from variables.UltimoCN. It then exports sale lines newer than the id returned by
' DevolverUltimoIdVentaUnicop, reading either the current Ventas table or a yearly Hst table, and
' looks up each item's barcode in Tablas. Failures inside the query blocks are logged through
' ErrorGeneral and are not raised.
Imports System.Math
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Net.Mail
Imports System.Data.SqlClient

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each call exports one batch. The state that carries over between calls (mode flag, UltimoCN,
    ''' batch sizes) lives in variables, so repeated calls move through the data step by step.
    ''' </summary>
    Sub ExportarUnycoop()
        ' Counts the slots used in the sequential mode below, where it serves as the array index.
        ' It must start at zero on every call.
        variables.RegistrosExportados = 0
        Dim M As Integer
        Dim DescripcionDestino As String = ""
        Dim EAN As String = ""
        Dim PVP As Decimal
        Dim PUC As Decimal
        Dim STOCK As Integer
        Dim StockTotal As Integer
        ' Flips the mode on every call. A stored 1 becomes 0, which runs the sequential catalogue
        ' walk and saves the exports table. A stored 0 becomes 1, which builds a filter of the
        ' least-updated products and refreshes only those.
        If variables.ExportamosArticulosMenosActualizados = 1 Then
            variables.ExportamosArticulosMenosActualizados = 0
        Else
            variables.ExportamosArticulosMenosActualizados = 1
            variables.SqlArticulosMenosActualizados = DevolverArticulosMenosActualizados()
            ' Drops the first four characters of the filter text. The string needs at least four
            ' characters, because a shorter one gives Strings.Right a negative length, which it
            ' rejects with an exception outside any Try.
            variables.SqlArticulosMenosActualizados = Strings.Right(variables.SqlArticulosMenosActualizados, Len(variables.SqlArticulosMenosActualizados) - 4)

            ' Renames the column to the Farmacos key, then removes quotes and runs of a space
            ' followed by zeros, so the filter can be placed straight into the WHERE clause of the
            ' query below.
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, "IdArticu", "ID_Farmaco")
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, "'", "")
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, " 0", "")
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, " 00", "")
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, " 000", "")
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, " 0000", "")
            variables.SqlArticulosMenosActualizados = Replace(variables.SqlArticulosMenosActualizados, " 00000", "")
        End If
        If variables.ExportamosArticulosMenosActualizados = 1 Then
            Dim CadenaArticulos As String
            Try
                Dim ConexionOrigen5 As New OleDb.OleDbConnection(CadenaUnycoop("Farmacos"))
                Dim ComandoOrigen5 As OleDb.OleDbCommand
                ConexionOrigen5.Open()
                ' Takes at most RegistrosExportacion products that match the filter. The filter
                ' text is pasted into the SQL inside parentheses, so it must be a valid boolean
                ' expression.
                CadenaArticulos = "SELECT Top " & variables.RegistrosExportacion & " Id_Farmaco,denominacion,existencias,Stock,pvp,pvf,pcmedio,PC_U_Entrada FROM Farmacos Where (" & variables.SqlArticulosMenosActualizados & ")"
                ComandoOrigen5 = New OleDb.OleDbCommand(CadenaArticulos, ConexionOrigen5)
                Dim DatosLectura5 As OleDb.OleDbDataReader = ComandoOrigen5.ExecuteReader
                Do While DatosLectura5.Read
                    ' Resets every value for each row, so a null column gives zero or empty and
                    ' never the previous product's value.
                    EAN = ""
                    M = 0
                    STOCK = 0
                    PVP = 0
                    PUC = 0
                    DescripcionDestino = ""
                    If Not IsDBNull(DatosLectura5.Item("denominacion")) Then DescripcionDestino = QuitarSignos(DatosLectura5.Item("denominacion"))
                    ' existencias goes to M and stock to STOCK. They are passed as the sixth and
                    ' eighth arguments, the same positions the sequential mode uses for STOCK and
                    ' StockTotal.
                    If Not IsDBNull(DatosLectura5.Item("existencias")) Then M = DatosLectura5.Item("existencias")
                    If Not IsDBNull(DatosLectura5.Item("stock")) Then STOCK = DatosLectura5.Item("stock")
                    ' Prices are stored in hundredths. For example, pvp 1250 becomes 12.50.
                    If Not IsDBNull(DatosLectura5.Item("pvp")) Then PVP = FormatNumber(DatosLectura5.Item("pvp") / 100, 2)
                    PUC = 0
                    ' The unit cost is PC_U_Entrada when it is above zero, otherwise pcmedio when
                    ' it is above zero, otherwise 0. For example, PC_U_Entrada 0 and pcmedio 830
                    ' give 8.30. When PC_U_Entrada is null, pcmedio is not tried and the cost
                    ' stays 0.
                    If Not IsDBNull(DatosLectura5.Item("PC_U_Entrada")) Then
                        If DatosLectura5.Item("PC_U_Entrada") > 0 Then
                            PUC = FormatNumber(DatosLectura5.Item("PC_U_Entrada") / 100, 2)
                        Else
                            If Not IsDBNull(DatosLectura5.Item("pcmedio")) Then
                                If DatosLectura5.Item("pcmedio") > 0 Then PUC = FormatNumber(DatosLectura5.Item("pcmedio") / 100, 2)
                            End If
                        End If
                    End If
                    Try
                        ' Opens a separate connection to Tablas for each product while the
                        ' Farmacos reader is still open.
                        Dim ConexionOrigen9 As New OleDb.OleDbConnection(CadenaUnycoop("Tablas"))
                        Dim ComandoOrigen9 As OleDb.OleDbCommand
                        ConexionOrigen9.Open()
                        CadenaArticulos = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & DatosLectura5.Item("ID_Farmaco")
                        ComandoOrigen9 = New OleDb.OleDbCommand(CadenaArticulos, ConexionOrigen9)
                        Dim DatosLectura9 As OleDb.OleDbDataReader = ComandoOrigen9.ExecuteReader
                        ' Keeps the last non-null barcode read. With no ORDER BY, the winner among
                        ' several barcodes depends on the order the database returns them. A
                        ' product with no barcode keeps an empty EAN.
                        Do While DatosLectura9.Read
                            If Not IsDBNull(DatosLectura9.Item("Cod_Barra")) Then EAN = "EAN" & DatosLectura9.Item("Cod_Barra")
                        Loop
                        DatosLectura9.Close()
                        ConexionOrigen9.Close()
                    Catch ex As Exception
                        ' A barcode failure is only logged, and the product is still exported with
                        ' whatever EAN was read.
                        ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP - COD BARRAS." & ex.ToString, 0)
                    End Try

                    ' Each product is written as soon as it is read. The ID goes through Ajustar6,
                    ' the description is cut to 200 characters, and the seventh argument is always
                    ' 0.
                    ActualizarArticu(Ajustar6(DatosLectura5.Item("ID_Farmaco")), Strings.Left(DescripcionDestino, 200), EAN, PVP, PUC, M, 0, STOCK)
                Loop
                DatosLectura5.Close()
                ConexionOrigen5.Close()

            Catch ex As Exception
                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP - ULTIMAS EXPORTADAS" & ex.ToString, 0)
            End Try
        End If
        If variables.ExportamosArticulosMenosActualizados = 0 Then
            '    ------------------------------------------------------------
            '    exportamos articulos desde el ultimo registro exportado
            '    ------------------------------------------------------------
            Dim IdOrigen As Integer

            ' Each array has RegistrosExportacion + 1 elements, indexes 0 to RegistrosExportacion,
            ' matching the number of passes the loop below can make.
            Dim MatrizIdsOrigen(variables.RegistrosExportacion) As String
            Dim MatrizDescripcionOrigen(variables.RegistrosExportacion) As String
            Dim MatrizEanOrigen(variables.RegistrosExportacion) As String
            Dim MatrizPvpOrigen(variables.RegistrosExportacion) As Decimal
            Dim MatrizPucOrigen(variables.RegistrosExportacion) As Decimal
            Dim MatrizStockOrigen(variables.RegistrosExportacion) As Integer
            Dim MatrizStockTotalOrigen(variables.RegistrosExportacion) As Integer

            Dim CadenaArticulos As String
            IdOrigen = variables.UltimoCN
            ' The count is raised before use, so the loop makes RegistrosExportacion + 1 passes.
            ' For example, with 3 the passes get counts 1, 2, 3 and 4 and fill indexes 0 to 3.
            Do While variables.RegistrosExportados <= variables.RegistrosExportacion
                variables.RegistrosExportados = variables.RegistrosExportados + 1
                STOCK = 0
                StockTotal = 0
                DescripcionDestino = ""
                PVP = 0
                PUC = 0
                Try
                    Dim ConexionOrigen5 As New OleDb.OleDbConnection(CadenaUnycoop("Farmacos"))
                    Dim ComandoOrigen5 As OleDb.OleDbCommand
                    ConexionOrigen5.Open()
                    ' Fetches one product per pass: the next ID above IdOrigen that has a price or
                    ' stock and is marked Trabajado. Ordering by ID makes this a cursor over the
                    ' catalogue.
                    CadenaArticulos = "SELECT Top 1 Id_Farmaco,denominacion,existencias,Stock,pvp,pvf,pcmedio,PC_U_Entrada FROM Farmacos Where ID_Farmaco > " & IdOrigen & " And (Pvp > 0 OR Stock > 0) and Trabajado = True Order by ID_Farmaco"
                    ComandoOrigen5 = New OleDb.OleDbCommand(CadenaArticulos, ConexionOrigen5)
                    Dim DatosLectura5 As OleDb.OleDbDataReader = ComandoOrigen5.ExecuteReader
                    If DatosLectura5.Read Then
                        IdOrigen = DatosLectura5.Item("Id_Farmaco")
                        ' UltimoCN moves forward right away, so the next run resumes after this
                        ' product even if a later step of this pass fails.
                        variables.UltimoCN = Ajustar6(IdOrigen)
                        If Not IsDBNull(DatosLectura5.Item("denominacion")) Then DescripcionDestino = QuitarSignos(DatosLectura5.Item("denominacion"))
                        If Not IsDBNull(DatosLectura5.Item("existencias")) Then STOCK = DatosLectura5.Item("existencias")
                        If Not IsDBNull(DatosLectura5.Item("stock")) Then StockTotal = DatosLectura5.Item("stock")
                        If Not IsDBNull(DatosLectura5.Item("pvp")) Then PVP = FormatNumber(DatosLectura5.Item("pvp") / 100, 2)
                        PUC = 0
                        If Not IsDBNull(DatosLectura5.Item("PC_U_Entrada")) Then
                            If DatosLectura5.Item("PC_U_Entrada") > 0 Then
                                PUC = FormatNumber(DatosLectura5.Item("PC_U_Entrada") / 100, 2)
                            Else
                                If Not IsDBNull(DatosLectura5.Item("pcmedio")) Then
                                    If DatosLectura5.Item("pcmedio") > 0 Then PUC = FormatNumber(DatosLectura5.Item("pcmedio") / 100, 2)
                                End If
                            End If
                        End If
                    Else
                        ' With no product left, the batch ends without this pass's slot and the
                        ' next run starts again from the first product.
                        IdOrigen = 0
                        variables.UltimoCN = Ajustar6(IdOrigen)
                        variables.RegistrosExportados = variables.RegistrosExportados - 1
                    End If
                    DatosLectura5.Close()
                    ConexionOrigen5.Close()
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP DATOS DEL ARTICULO (" & Ajustar6(IdOrigen) & "). UltimoCN = " & variables.UltimoCN & ". Descripcion = " & DescripcionDestino & ". Stock= " & STOCK & ". PVP= " & PVP & ". PUC= " & PUC & "." & ex.ToString, 0)
                    ' On a read failure the slot is given back and the walk stops. Products
                    ' already stored in the arrays are still exported below.
                    variables.RegistrosExportados = variables.RegistrosExportados - 1
                    Exit Do
                End Try
                ' IdOrigen is 0 only after the end-of-catalogue reset above, so no barcode lookup
                ' or slot is done for the missing product.
                If IdOrigen = 0 Then Exit Do
                EAN = ""
                Try
                    Dim ConexionOrigen9 As New OleDb.OleDbConnection(CadenaUnycoop("Tablas"))
                    Dim ComandoOrigen9 As OleDb.OleDbCommand
                    ConexionOrigen9.Open()
                    CadenaArticulos = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & IdOrigen
                    ComandoOrigen9 = New OleDb.OleDbCommand(CadenaArticulos, ConexionOrigen9)
                    Dim DatosLectura9 As OleDb.OleDbDataReader = ComandoOrigen9.ExecuteReader
                    Do While DatosLectura9.Read
                        If Not IsDBNull(DatosLectura9.Item("Cod_Barra")) Then EAN = "EAN" & DatosLectura9.Item("Cod_Barra")
                    Loop
                    DatosLectura9.Close()
                    ConexionOrigen9.Close()
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP - COD BARRAS." & ex.ToString, 0)
                End Try

                Try
                    ' Slot index is the count minus one. The stored ID is the padded UltimoCN, and
                    ' the description goes through QuitarSignos again before the 200-character
                    ' cut.
                    MatrizIdsOrigen(variables.RegistrosExportados - 1) = variables.UltimoCN
                    MatrizDescripcionOrigen(variables.RegistrosExportados - 1) = Strings.Left(QuitarSignos(DescripcionDestino), 200)
                    MatrizEanOrigen(variables.RegistrosExportados - 1) = EAN
                    MatrizPvpOrigen(variables.RegistrosExportados - 1) = PVP
                    MatrizPucOrigen(variables.RegistrosExportados - 1) = PUC
                    MatrizStockOrigen(variables.RegistrosExportados - 1) = STOCK
                    MatrizStockTotalOrigen(variables.RegistrosExportados - 1) = StockTotal

                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP - LLENANDO MATRIZ." & ex.ToString, 0)
                End Try

            Loop
            ' Writes happen only after every read connection has been closed. When no product was
            ' found, the count is 0 and nothing is written.
            For M = 0 To variables.RegistrosExportados - 1
                ActualizarArticu(MatrizIdsOrigen(M), Strings.Left(QuitarSignos(MatrizDescripcionOrigen(M)), 200), MatrizEanOrigen(M), MatrizPvpOrigen(M), MatrizPucOrigen(M), MatrizStockOrigen(M), 0, MatrizStockTotalOrigen(M))
            Next

        End If
        Dim IdOrigenLineaVenta() As String
        Dim FechaOrigenLineaVenta() As Date
        Dim VendedorOrigenLineaVenta() As String
        Dim PuestoOrigenLineaVenta() As String
        Dim ImporteOrigenLineaVenta() As Decimal
        Dim RegistroOrigenLineaVenta() As Integer
        Dim ArticuloOrigenLineaVenta() As String
        Dim CantidadVendidaLineaVenta() As Integer
        Dim DenominacionArticuloLineaVenta() As String
        Dim EANarticuloLineaVenta() As String
        Dim StockArticuloLineaVenta() As Integer
        Dim PvpLineaVenta() As Decimal
        Dim ImporteLineaVenta() As Decimal
        Dim PvpBrutoLineaVenta() As Decimal
        Try
            ' Each array has RegistrosExportacionLineaVenta + 1 elements. Top 1000 keeps
            ' XLineasGuardadas at 1000 or less, so the index stays within 0 to 999.
            ReDim IdOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim FechaOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim VendedorOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim PuestoOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim ImporteOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim RegistroOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim ArticuloOrigenLineaVenta(RegistrosExportacionLineaVenta)
            ReDim CantidadVendidaLineaVenta(RegistrosExportacionLineaVenta)
            ReDim DenominacionArticuloLineaVenta(RegistrosExportacionLineaVenta)
            ReDim EANarticuloLineaVenta(RegistrosExportacionLineaVenta)
            ReDim StockArticuloLineaVenta(RegistrosExportacionLineaVenta)
            ReDim PvpLineaVenta(RegistrosExportacionLineaVenta)
            ReDim ImporteLineaVenta(RegistrosExportacionLineaVenta)
            ReDim PvpBrutoLineaVenta(RegistrosExportacionLineaVenta)

            ' Splits the last exported sale id: the first four characters give the year and the
            ' last six give the sale number to continue after.
            Dim UltimaVentaExportada As String = DevolverUltimoIdVentaUnicop()
            Dim IdYear As String
            Dim UltimaVentaExportadaNum As Decimal
            IdYear = Strings.Left(UltimaVentaExportada, 4)
            UltimaVentaExportadaNum = CDec(Strings.Right(UltimaVentaExportada, 6))
            Dim TablaVentas As String = "Ventas"
            ' A year other than the current one selects the history table Hst plus the year, which
            ' is passed to CadenaUnycoop as the connection name.
            If CInt(IdYear) <> Year(Now) Then TablaVentas = "Hst" & IdYear

            Dim XLineasGuardadas As Integer = 0
            Dim XIdVentaActual As Decimal = 0
            Dim XLinea As Integer = 0

            Dim CadenaVentas As String
            Dim ConexionOrigen5 As New OleDb.OleDbConnection(CadenaUnycoop(TablaVentas))
            Dim ComandoOrigen5 As OleDb.OleDbCommand
            ConexionOrigen5.Open()

            ' Caps the read at RegistrosExportacionLineaVenta lines and keeps only Tipo 1, 2 and
            ' 3. Ordering by Id_Venta keeps each sale's lines together, which the new-sale check
            ' below depends on.
            CadenaVentas = "SELECT Top " & RegistrosExportacionLineaVenta & " Ventas.Id_Venta,Fecha,Vendedor,NPuesto,Ventas.Importe as ImporteVentas,ID_Farmaco,Cantidad,PVP,LIneas_Venta.Importe As ImporteLinea,LIneas_Venta.DescLin As DescuentoLinea "
            CadenaVentas = CadenaVentas & " FROM Ventas INNER JOIN Lineas_Venta "
            CadenaVentas = CadenaVentas & " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
            CadenaVentas = CadenaVentas & " where (Tipo = 1 OR Tipo = 2 OR Tipo = 3) "
            CadenaVentas = CadenaVentas & " And  Ventas.Id_Venta > " & UltimaVentaExportadaNum & " "
            ' Limits rows to the chosen year, from the first of January of IdYear up to, but not
            ' including, the first of January of the next year.
            CadenaVentas = CadenaVentas & " And Fecha >=#01/01/" & IdYear & "# And Fecha <#01/01/" & (CInt(IdYear) + 1) & "# "
            CadenaVentas = CadenaVentas & " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"

            ComandoOrigen5 = New OleDb.OleDbCommand(CadenaVentas, ConexionOrigen5)
            Dim DatosLectura5 As OleDb.OleDbDataReader = ComandoOrigen5.ExecuteReader
            Dim ContaRegistros As Integer = 0
            ' This limit counts sales, not lines. For example, RegistrosExportacion 10 gives 12:
            ' sales 1 to 11 are kept, and the first line of the 12th sale ends the loop.
            Dim TotalRegistros As Integer = variables.RegistrosExportacion + 2
            Dim XImporteVenta As Decimal
            Do While DatosLectura5.Read And ContaRegistros < TotalRegistros
                XLinea = XLinea + 1
                XImporteVenta = 0
                ' The sale total is taken only on the first line of each sale and is 0 on the
                ' rest, so it is counted once per sale. XLinea numbers the lines within a sale,
                ' starting at 1.
                If XIdVentaActual <> DatosLectura5.Item("Id_Venta") Then
                    XImporteVenta = DatosLectura5.Item("ImporteVentas") / 100
                    XLinea = 1
                    ContaRegistros = ContaRegistros + 1
                End If
                ' Skips the line that opened a sale beyond the limit, so that sale is left whole
                ' for a later run.
                If ContaRegistros < TotalRegistros Then
                    XIdVentaActual = DatosLectura5.Item("Id_Venta")
                    Dim XId_FarmacoCN As String = ""
                    Dim XDescripcion As String = ""
                    ' Looks up each line's name and stock in Farmacos. A line whose product is
                    ' missing is dropped, but XLinea has already counted it, so the saved line
                    ' numbers can skip a value.
                    Dim SqlDenominacion As String = "SELECT Top 1 Denominacion,Existencias FROM Farmacos Where Id_Farmaco = " & DatosLectura5.Item("Id_Farmaco")
                    Try
                        Dim ConexionOrigen2 As New OleDb.OleDbConnection(CadenaUnycoop("Farmacos"))
                        Dim ComandoOrigen2 As OleDb.OleDbCommand
                        ConexionOrigen2.Open()
                        ComandoOrigen2 = New OleDb.OleDbCommand(SqlDenominacion, ConexionOrigen2)
                        Dim DatosLectura2 As OleDb.OleDbDataReader = ComandoOrigen2.ExecuteReader
                        If DatosLectura2.Read Then
                            ' Only a line whose product is found in Farmacos takes a slot.
                            XLineasGuardadas = XLineasGuardadas + 1
                            XId_FarmacoCN = Ajustar6(DatosLectura5.Item("Id_Farmaco"))
                            XDescripcion = DatosLectura2.Item("Denominacion")
                            STOCK = 0
                            If Not IsDBNull(DatosLectura2.Item("existencias")) Then STOCK = DatosLectura2.Item("existencias")
                            EAN = ""

                            Try
                                Dim ConexionOrigen9 As New OleDb.OleDbConnection(CadenaUnycoop("Tablas"))
                                Dim ComandoOrigen9 As OleDb.OleDbCommand
                                ConexionOrigen9.Open()
                                Dim CadenaArticulos As String = "SELECT Cod_Barra  FROM Codigo_Barra where ID_Farmaco = " & DatosLectura5.Item("Id_Farmaco")
                                ComandoOrigen9 = New OleDb.OleDbCommand(CadenaArticulos, ConexionOrigen9)
                                Dim DatosLectura9 As OleDb.OleDbDataReader = ComandoOrigen9.ExecuteReader
                                Do While DatosLectura9.Read
                                    If Not IsDBNull(DatosLectura9.Item("Cod_Barra")) Then EAN = "EAN" & DatosLectura9.Item("Cod_Barra")
                                Loop
                                DatosLectura9.Close()
                                ConexionOrigen9.Close()
                            Catch ex As Exception
                                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR UNYCOP LINEA VENTA - COD BARRAS." & ex.ToString, 0)
                            End Try

                            ' Builds the id as the year followed by Ajustar6 of the sale id. This
                            ' is the same shape split at the top of this block: four characters of
                            ' year, then the last six as the number.
                            IdOrigenLineaVenta(XLineasGuardadas - 1) = IdYear & Ajustar6(DatosLectura5.Item("Id_Venta"))
                            FechaOrigenLineaVenta(XLineasGuardadas - 1) = DatosLectura5.Item("Fecha")
                            VendedorOrigenLineaVenta(XLineasGuardadas - 1) = DatosLectura5.Item("Vendedor")
                            PuestoOrigenLineaVenta(XLineasGuardadas - 1) = DatosLectura5.Item("NPuesto")
                            ImporteOrigenLineaVenta(XLineasGuardadas - 1) = XImporteVenta
                            RegistroOrigenLineaVenta(XLineasGuardadas - 1) = XLinea
                            ArticuloOrigenLineaVenta(XLineasGuardadas - 1) = XId_FarmacoCN
                            StockArticuloLineaVenta(XLineasGuardadas - 1) = STOCK
                            DenominacionArticuloLineaVenta(XLineasGuardadas - 1) = XDescripcion
                            EANarticuloLineaVenta(XLineasGuardadas - 1) = EAN
                            CantidadVendidaLineaVenta(XLineasGuardadas - 1) = DatosLectura5.Item("Cantidad")
                            PvpLineaVenta(XLineasGuardadas - 1) = DatosLectura5.Item("PVP") / 100
                            ' The line amount is net of the line discount and converted from
                            ' hundredths. For example, Importe 1500 and DescLin 200 give 13.00.
                            ImporteLineaVenta(XLineasGuardadas - 1) = (DatosLectura5.Item("ImporteLinea") - DatosLectura5.Item("DescuentoLinea")) / 100
                            ' The net price and the gross price both take PVP / 100.
                            PvpBrutoLineaVenta(XLineasGuardadas - 1) = DatosLectura5.Item("PVP") / 100
                        End If
                        DatosLectura2.Close()
                        ConexionOrigen2.Close()
                    Catch ex As Exception
                        ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOSUNYCOP -  DENOMINACION. " & ex.ToString, 0)
                    End Try
                End If
            Loop
            DatosLectura5.Close()
            ConexionOrigen5.Close()
            Dim X As Integer

            ' Lines are written after the sales reader is closed. When XLineasGuardadas is 0,
            ' nothing is written.
            For X = 0 To XLineasGuardadas - 1
                ActualizarIdLineaVenta(IdOrigenLineaVenta(X), FechaOrigenLineaVenta(X), VendedorOrigenLineaVenta(X), PuestoOrigenLineaVenta(X), ImporteOrigenLineaVenta(X), RegistroOrigenLineaVenta(X), ArticuloOrigenLineaVenta(X), StockArticuloLineaVenta(X), DenominacionArticuloLineaVenta(X), EANarticuloLineaVenta(X), CantidadVendidaLineaVenta(X), PvpLineaVenta(X), ImporteLineaVenta(X), PvpBrutoLineaVenta(X))
            Next
            ' When a history year gave at most one sale, writes a placeholder line with an id made
            ' of the next year and Ajustar6("1"), dated the first of January of that year, with
            ' article MARCAR and zeros elsewhere. If DevolverUltimoIdVentaUnicop returns that id
            ' on the next run, its year prefix selects the next year's table.
            If ContaRegistros <= 1 And TablaVentas <> "Ventas" Then
                Dim XIdVentaNn As String = CInt(IdYear) + 1 & Ajustar6("1")
                ActualizarIdLineaVenta(XIdVentaNn, CDate("01/01/" & (CInt(IdYear) + 1) & ""), "0", "", 0, 0, "MARCAR", 0, "", "", 0, 0, 0, 0)
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR LINEA DE VENTA UNYCOP" & ex.ToString, 0)
        End Try
        ' The exports table is saved only after sequential-mode runs, which happen on every other
        ' call.
        If variables.ExportamosArticulosMenosActualizados = 0 Then GrabarTablaExportaciones()
    End Sub
End Class
