' Exports pharmacy data read over ODBC in two passes. The first pass reads a batch of articles
' with their stock, prices and barcode and hands each one to ActualizarArticu. The second pass
' reads sale lines newer than the last exported operation and hands each one to
' ActualizarIdLineaVenta. Progress between calls is kept in the class-level UltimoCN, an article
' code cursor, and in the id returned by DevolverUltimoIdVenta. Per-row lookups open their own
' connections while the main reader is still open, and GrabarTablaExportaciones runs at the end.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    Public Sub ExportarNixfarmaODBC()

        Dim Sql As String
        Dim Comando As OdbcCommand
        Dim Conexion As OdbcConnection


        Dim dr As OdbcDataReader
        ' Holds the highest sale operation already exported; only sales with a greater OPERACION
        ' are read.
        Dim UltId As Decimal

        ' Counts distinct article codes in this batch; a zero count at the end resets the article
        ' cursor.
        RegistrosExportados = 0

        ' The inner query sorts by code and then by ACTUALES descending, so the first row of each
        ' code has its largest stock. The outer rownum caps rows, not distinct codes, at
        ' RegistrosExportacionLineaVenta. Codes are compared as text, from just above UltimoCN up
        ' to '999999'.
        Sql = " SELECT * FROM ("
        Sql = Sql & "SELECT CODIGO, DESCRIPCION, (PVP_EUROS * 100) As PVP, ACTUALES, STOCK_MIN, STOCK_MAX, EAN_13 "
        Sql = Sql & " FROM " & NombreTablaNixfarmaODBC("AB_ARTICULOS") & " INNER JOIN " & NombreTablaNixfarmaODBC("AC_EXISTENCIAS") & " ON "
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AB_ARTICULOS", "CODIGO") & " = " & NombreCampoNixfarmaODBC("AC_EXISTENCIAS", "ART_CODIGO") & " "
        Sql = Sql & " Where CODIGO > ? AND CODIGO <='999999' ORDER BY CODIGO,ACTUALES DESC) WHERE rownum <= " & RegistrosExportacionLineaVenta

        Conexion = New OdbcConnection(CadenaLocal)
        Comando = New OdbcCommand(Sql, Conexion)
        ' The single ? is bound by position; when UltimoCN is Nothing an empty string is bound, so
        ' the batch starts at the lowest code.
        Comando.Parameters.AddWithValue("@CODIGO", If(UltimoCN, ""))

        Conexion.Open()
        dr = Comando.ExecuteReader()

        Dim CodigoBarraProducto As String
        Dim StockProducto As Integer
        Dim StockMinProducto As Integer
        Dim StockMaxProducto As Integer
        Dim PvpProducto As Decimal
        Dim PucProducto As Decimal
        Dim CodigoAnterior As String = ""
        Dim SqlPuc As String


        While dr.Read()
            ' UltimoCN moves on with every row, so after the loop it holds the last code read and
            ' the next call resumes after it.
            UltimoCN = dr("CODIGO")
            ' The join can yield several existence rows per article, and only the first one is
            ' exported. For example, rows 000123/5 and 000123/2 produce one export with stock 5.
            If UltimoCN <> CodigoAnterior Then
                RegistrosExportados += 1
                CodigoAnterior = UltimoCN
                ' These are reset so that values from the previous article never carry over when a
                ' field is null or its lookup fails.
                StockProducto = 0
                StockMaxProducto = 0
                StockMinProducto = 0
                PvpProducto = 0
                PucProducto = 0
                CodigoBarraProducto = ""

                ' The latest non-null purchase price by FECHA is read on a second connection. Any
                ' failure is logged, PUC stays 0, and the article is still exported.
                Try
                    'Sacamos el precio de Ultima Compra.
                    SqlPuc = "SELECT * FROM (SELECT (PUC_EUROS * 100) AS PUC FROM " & NombreTablaNixfarmaODBC("AB_PRECIOS") & " "
                    SqlPuc = SqlPuc & " WHERE ART_CODIGO = ? AND PUC_EUROS IS NOT NULL ORDER BY FECHA DESC) WHERE rownum <= 1"

                    Dim Comando3 As OdbcCommand
                    Dim Conexion3 As OdbcConnection
                    Dim dr3 As OdbcDataReader

                    Conexion3 = New OdbcConnection(CadenaLocal)
                    Comando3 = New OdbcCommand(SqlPuc, Conexion3)
                    Comando3.Parameters.AddWithValue("@ART_CODIGO", If(UltimoCN, ""))

                    Conexion3.Open()
                    dr3 = Comando3.ExecuteReader()

                    If dr3.Read() Then
                        If Not IsDBNull(dr3("PUC")) Then
                            If IsNumeric(dr3("PUC")) = True Then
                                ' The price came back multiplied by 100; it is divided back and
                                ' rounded to two decimals, so 3.456 becomes 345.6 and then 3.46.
                                PucProducto = FormatNumber(dr3("PUC") / 100, 2)
                            End If
                        End If
                    End If

                    Conexion3.Close()
                    dr3.Close()
                    Comando3.Dispose()
                    Conexion3.Dispose()
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR NIXFARMA - CALCULANDO PUC (" & UltimoCN & ")." & ex.ToString, 0)
                End Try

                'Sacamos las existencias actuales.
                Try
                    ' Each field is kept only when it is non-null and numeric, otherwise it stays
                    ' 0. An error here is logged and the article is exported with the values read
                    ' so far.
                    If Not IsDBNull(dr("Actuales")) And IsNumeric(dr("Actuales")) = True Then
                        StockProducto = dr("Actuales")
                    End If

                    If Not IsDBNull(dr("Stock_Min")) And IsNumeric(dr("Stock_Min")) = True Then
                        StockMinProducto = dr("Stock_Min")
                    End If

                    If Not IsDBNull(dr("Stock_Max")) And IsNumeric(dr("Stock_Max")) = True Then
                        StockMaxProducto = dr("Stock_Max")
                    End If

                    If Not IsDBNull(dr("pvp")) And IsNumeric(dr("pvp")) = True Then
                        PvpProducto = FormatNumber(dr("PVP") / 100, 2)
                    End If

                    ' The barcode is stored without a prefix here, unlike sale lines, which get
                    ' "EAN".
                    If Not IsDBNull(dr("Ean_13")) Then
                        CodigoBarraProducto = dr("Ean_13")
                    End If
                Catch ex As Exception
                    ErrorGeneral("ERROR PRINCIPAL - EXPORTAR NIXFARMA - CALCULANDO STOCKS (" & UltimoCN & ")." & ex.ToString, 0)
                End Try

                ' The description is cut to 200 characters before QuitarSignos runs.
                ActualizarArticu(UltimoCN, QuitarSignos(Strings.Left(dr("Descripcion"), 200)), CodigoBarraProducto, PvpProducto, PucProducto, StockProducto, StockMaxProducto, StockMinProducto)
            End If

        End While
        Conexion.Close()
        dr.Close()
        Comando.Dispose()
        Conexion.Dispose()

        UltId = DevolverUltimoIdVenta()
        Sql = "SELECT "

        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "FECHA_VENTA") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "USR_CODIGO") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "LINEA_VENTA") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "ART_CODIGO") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "DESCRIPCION") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "UNIDADES") & ","
        Sql = Sql & " (" & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "PVP_ORIGINAL_E") & " * 100) As PVP,"
        Sql = Sql & " (" & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "PVP_APORTACION_E") & " * 100) As PVP_PAGADO,"
        Sql = Sql & " (" & NombreCampoNixfarmaODBC("AH_VENTAS", "IMPORTE_LINEAS_E") & " * 100) As TotalVenta,"
        Sql = Sql & " (" & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "IMP_DTO_E") & " * 100) As Descuento "
        Sql = Sql & " FROM " & NombreTablaNixfarmaODBC("AH_VENTAS") & " "
        Sql = Sql & " INNER JOIN " & NombreTablaNixfarmaODBC("AH_VENTA_LINEAS") & " ON "
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & " = " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "VTA_OPERACION") & " "
        ' UltId is concatenated into the text. The date bound is 1 January of the year two before
        ' the current one, compared against a text literal.
        Sql = Sql & " where " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & " > " & UltId & " "
        Sql = Sql & "AND FECHA_VENTA >='01/01/" & Year(Now()) - 2 & "'"

        ' With UltId 0 there is no upper bound, so the whole date window is read in one pass.
        ' Otherwise a window of RegistrosExportacion operation numbers is read from the first sale
        ' after UltId, e.g. with UltId 5000 and that sale 5003, 5001 to 5003 + RegistrosExportacion.
        If UltId > 0 Then
            Sql = Sql & " AND " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & " <= (SELECT MIN(OPERACION) FROM " & NombreTablaNixfarmaODBC("AH_VENTAS")
            Sql = Sql & " WHERE OPERACION > ? AND SITUACION Like 'N' AND TIPO_OPERACION Like 'V') + ?"
        End If
        ' Only sales with SITUACION 'N' and TIPO_OPERACION 'V' are exported. These are the same
        ' filters the subquery uses, so the window starts at a sale that is itself exported.
        Sql = Sql & " AND " & NombreCampoNixfarmaODBC("AH_VENTAS", "SITUACION") & " Like 'N'"
        Sql = Sql & " AND " & NombreCampoNixfarmaODBC("AH_VENTAS", "TIPO_OPERACION") & " Like 'V'"
        Sql = Sql & " ORDER BY " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & "," & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "LINEA_VENTA") & ""
        Try
            Dim Descuento As Decimal
            Dim PvpLinea As Decimal
            Dim PvpPagadoLinea As Decimal
            Dim PvpReduccionLinea As Decimal
            Dim TotalLinea As Decimal
            Dim StockProductoLinea As Integer
            Dim FechaVentaLinea As Date
            Dim DescripcionProductoLinea As String
            Dim CodigoBarraProductoLinea As String
            Dim ResultadoLinea As Integer

            Dim SqlExistencias As String

            Dim conn As New OdbcConnection(CadenaLocal)
            Dim cmd As New OdbcCommand(Sql, conn)
            Dim rd As OdbcDataReader
            ' ODBC placeholders are positional, so UltId must be added before RegistrosExportacion
            ' to match their order in the subquery. Both are added only when the window clause,
            ' and so its placeholders, is present.
            If UltId > 0 Then
                cmd.Parameters.AddWithValue("@UltId", UltId)
                cmd.Parameters.AddWithValue("@RegistrosExportacion", RegistrosExportacion)
            End If

            conn.Open()
            rd = cmd.ExecuteReader()
            ' ResultadoLinea starts at 1. The loop ends at the first line for which
            ' ActualizarIdLineaVenta returns any other value, and later lines stay unread until a
            ' later call.
            ResultadoLinea = 1
            While rd.Read() And ResultadoLinea = 1
                Descuento = 0

                ' A null or non-numeric discount counts as zero.
                If IsNumeric(rd("Descuento")) Then
                    Descuento = FormatNumber(rd("Descuento") / 100, 2)
                Else
                    Descuento = 0
                End If

                PvpLinea = FormatNumber(rd("PVP") / 100, 2)
                PvpPagadoLinea = FormatNumber(rd("PVP_PAGADO") / 100, 2)
                TotalLinea = 0

                If CInt(rd("LINEA_VENTA")) = 1 Then
                    TotalLinea = FormatNumber(rd("TotalVenta") / 100, 2)
                End If

                ' For example, a paid price of 10.00 with a discount of 1.50 gives 8.50.
                PvpReduccionLinea = PvpPagadoLinea - Descuento
                FechaVentaLinea = rd("FECHA_VENTA")
                ' Unlike the article pass, QuitarSignos runs before the text is cut, here to 190
                ' characters.
                DescripcionProductoLinea = Strings.Left(QuitarSignos(rd("DESCRIPCION")), 190)
                StockProductoLinea = 0
                CodigoBarraProductoLinea = ""

                'Sacamos las existencias actuales.
                SqlExistencias = " SELECT * FROM ("
                SqlExistencias = SqlExistencias & "SELECT ACTUALES, EAN_13 "
                SqlExistencias = SqlExistencias & " FROM " & NombreTablaNixfarmaODBC("AB_ARTICULOS") & " INNER JOIN " & NombreTablaNixfarmaODBC("AC_EXISTENCIAS") & " ON "
                SqlExistencias = SqlExistencias & " " & NombreCampoNixfarmaODBC("AB_ARTICULOS", "CODIGO") & " = " & NombreCampoNixfarmaODBC("AC_EXISTENCIAS", "ART_CODIGO") & " "
                ' Like the article pass, this takes the existence row with the highest ACTUALES,
                ' so an article with several rows reports its largest stock.
                SqlExistencias = SqlExistencias & " Where CODIGO = ? ORDER BY ACTUALES DESC) WHERE rownum <= 1"

                Dim conn1 As New OdbcConnection(CadenaLocal)
                Dim cmd1 As New OdbcCommand(SqlExistencias, conn1)
                Dim rd1 As OdbcDataReader
                ' The placeholder is bound to the current sale line's article code.
                cmd1.Parameters.AddWithValue("@CODIGO", rd("ART_CODIGO"))

                conn1.Open()
                rd1 = cmd1.ExecuteReader()

                If rd1.Read() Then
                    If Not IsDBNull(rd1("Actuales")) And IsNumeric(rd1("Actuales")) = True Then
                        StockProductoLinea = rd1("Actuales")
                    End If

                    If Not IsDBNull(rd1("Ean_13")) Then
                        ' Sale-line barcodes carry an "EAN" prefix in front of the stored code.
                        CodigoBarraProductoLinea = "EAN" & rd1("Ean_13")
                    End If

                End If

                rd1.Close()
                cmd1.Dispose()
                conn1.Dispose()

                ' The return value decides whether the loop goes on. PvpLinea is passed both
                ' before and after the reduced price, and an empty string goes in the fourth
                ' position.
                ResultadoLinea = ActualizarIdLineaVenta(rd("OPERACION"), FechaVentaLinea, rd("USR_CODIGO"), "", TotalLinea, rd("LINEA_VENTA"),
                                                    rd("ART_CODIGO"), StockProductoLinea, DescripcionProductoLinea, CodigoBarraProductoLinea,
                                                    rd("UNIDADES"), PvpLinea, PvpReduccionLinea, PvpLinea)
            End While

            rd.Close()
            cmd.Dispose()
            conn.Dispose()

        Catch ex As Exception
            ' Any error ends the sale-line pass for this call; it is logged and the cursor
            ' handling below still runs.
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR NIXFARMA ODBC - EXPORTAR LINEA VENTA " & ex.ToString, 0)
        End Try

        ' An empty article batch means the code range is exhausted, so the cursor resets to
        ' "000000" and the next call starts over from the lowest codes.
        If RegistrosExportados = 0 Then
            UltimoCN = "000000"
        End If

        ' This runs whether or not either pass raised an error.
        GrabarTablaExportaciones()

    End Sub
End Class
