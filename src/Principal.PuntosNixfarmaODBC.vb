' Exports loyalty-card sales from a Nixfarma database, read through ODBC, to a remote web API, and
' records how far the export has got. ActualizarPuntosNixfarmaODBC first asks the API for the last
' exported operation number. If the API does not answer OK, it uses the highest local AH_VENTAS
' operation instead. It then reads every later sale line whose card code starts with
' InicioTarjetas and checks each card against the API before recording the line through
' GrabarLineaVenta or GrabarCanjeo. Lines for the resto step are buffered and sent after the
' reader closes, and the last operation read is saved with GrabarMarcadorLineaVenta.
Imports System.Data.Odbc
Imports MySql.Data.MySqlClient
Imports System.Xml
Imports System.Drawing.Printing

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The operation number saved at the end becomes the lower bound of the next call's query, so
    ''' each call continues from where the previous one stopped unless a failure lowered that
    ''' number.
    ''' </summary>
    Sub ActualizarPuntosNixfarmaODBC()
        ' Holds the OPERACION of the last row read. Rows are sorted by OPERACION, so after the
        ' loop it is the highest operation reached, and it is the value saved as the marker.
        Dim Operacion As Decimal
        ' Counts every row taken from the reader, including lines skipped because the card was not
        ' confirmed; while it stays 0 no marker is written.
        Dim FilasLeidas As Integer = 0
        Dim Fecha_Venta As Date
        Dim Sql As String
        Dim Total_Linea As Decimal
        Dim Dcto_Total As Decimal
        Dim Puntos As Decimal
        Dim NumeroTarjeta As String
        Dim EnlaceApi As String
        Dim Xmldoc As Xml.XmlDocument
        Dim XmlNodoList As Xml.XmlNodeList
        Dim CadenaSeguridad As String
        Dim SeguirLeyendo As Integer
        Dim LineasTemporal As Integer = 0
        ' These four arrays run in parallel, starting with indexes 0 to
        ' RegistrosExportacionLineaVenta and growing when full. LineasTemporal counts how many
        ' entries are filled.
        Dim ArrayLineasTotalAplicarResto(RegistrosExportacionLineaVenta) As Object
        Dim ArrayLineasPuntos(RegistrosExportacionLineaVenta) As Object
        Dim ArrayLineasOperacion(RegistrosExportacionLineaVenta) As Object
        Dim ArrayLineasNumeroTarjeta(RegistrosExportacionLineaVenta) As Object
        Dim PVP As Decimal
        ' Only used as the date of the line written when the API lookup does not return OK.
        Dim Fecha As DateTime = Now

        'NIXFARMAODBC
        EnlaceApi = variables.WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        Try
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            ' The hash covers these four values plus the key in this fixed order; reordering them
            ' changes the string sent as CadenaSeguridad.
            CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            EnlaceApi = EnlaceApi & "&Unycop=NO"
            Xmldoc = New XmlDocument
            Xmldoc.Load(EnlaceApi)
            XmlNodoList = Xmldoc.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' Only a Resultado of OK makes the API's IdUltimaVenta the starting point; any other
            ' answer falls back to the local database.
            If XmlNodoList.Item(0).InnerText = "OK" Then
                XmlNodoList = Xmldoc.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                variables.IdUltimaVenta = XmlNodoList.Item(0).InnerText
            Else
                Dim cn As New OdbcConnection(variables.CadenaLocal)
                Dim da As OdbcDataReader
                Dim buscar As String
                Dim comando As OdbcCommand

                ' rownum is numbered before sorting, so the ORDER BY sits inside the subquery.
                buscar = "SELECT * FROM (SELECT OPERACION FROM " & NombreTablaNixfarmaODBC("AH_VENTAS") & " Order by OPERACION Desc) WHERE rownum <= 1"
                comando = New OdbcCommand(buscar, cn)
                cn.Open()
                da = comando.ExecuteReader
                ' An empty AH_VENTAS leaves the start at 0, so every matching sale is read.
                If da.Read Then
                    variables.IdUltimaVenta = da("OPERACION")
                Else
                    variables.IdUltimaVenta = 0
                End If
                cn.Close()
                da.Close()
                comando.Dispose()
                cn.Dispose()
                ' Records the local starting point through GrabarLineaVenta as a line with fixed
                ' card, article and amount values, tagged with the operation number just found.
                GrabarLineaVenta(0, "", variables.IdUltimaVenta, 0, Fecha, variables.IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 0, "000000", "", 10, 10, 10, 10, 10, 10, 10, 1)
            End If
        Catch ex As Exception
            ' On any failure here IdUltimaVenta keeps whatever value variables already held, and
            ' the sale query below still runs with it; the key is masked in the logged link.
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA. EnlaceApi:" & Replace(EnlaceApi, variables.ApiKey, "****"), 0)
        End Try

        Sql = "SELECT "
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "CLI_CODIGO") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "FECHA_VENTA") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "USR_CODIGO") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AG_TARJETAS", "CODIGO_ID") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AG_TARJETAS", "COD_CLIENTE") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "LINEA_VENTA") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "ART_CODIGO") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "DESCRIPCION") & ","
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "UNIDADES") & ","
        ' Both money columns are scaled by 100 in SQL and divided back with two-decimal rounding
        ' in the loop, e.g. 3.456 becomes 345.6 and then 3.46.
        Sql = Sql & " (" & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "PVP_ORIGINAL_E") & " * 100) As PVP,"
        Sql = Sql & " (" & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "IMP_DTO_E") & " * 100) As Descuento"
        Sql = Sql & " FROM " & NombreTablaNixfarmaODBC("AH_VENTAS") & " "
        Sql = Sql & " INNER JOIN " & NombreTablaNixfarmaODBC("AG_TARJETAS") & " ON "
        Sql = Sql & NombreCampoNixfarmaODBC("AH_VENTAS", "CLI_CODIGO") & " = " & NombreCampoNixfarmaODBC("AG_TARJETAS", "COD_CLIENTE") & " "
        Sql = Sql & " INNER JOIN " & NombreTablaNixfarmaODBC("AH_VENTA_LINEAS") & " ON "
        Sql = Sql & " " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & " = " & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "VTA_OPERACION") & " "
        ' The two ? markers are bound by position to the parameters added below, so the order of
        ' the AddWithValue calls must match.
        Sql = Sql & " where " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & " > ? "
        Sql = Sql & " AND " & NombreCampoNixfarmaODBC("AG_TARJETAS", "CODIGO_ID") & " Like ?"
        Sql = Sql & " AND " & NombreCampoNixfarmaODBC("AH_VENTAS", "SITUACION") & " Like 'N'"
        Sql = Sql & " AND " & NombreCampoNixfarmaODBC("AH_VENTAS", "TIPO_OPERACION") & " Like 'V'"
        ' Sorting by operation and then by line keeps Operacion rising across the loop, which the
        ' final marker relies on.
        Sql = Sql & " ORDER BY " & NombreCampoNixfarmaODBC("AH_VENTAS", "OPERACION") & "," & NombreCampoNixfarmaODBC("AH_VENTA_LINEAS", "LINEA_VENTA") & ""

        Try
            Dim Conexion As New OdbcConnection(variables.CadenaLocal)
            Dim Consulta As New OdbcCommand(Sql, Conexion)
            Dim DatosSql As OdbcDataReader
            Consulta.Parameters.AddWithValue("@IdUltimaVenta", variables.IdUltimaVenta)
            ' The trailing % turns the LIKE into a prefix match on the card code, e.g.
            ' InicioTarjetas 1234 matches 12345678.
            Consulta.Parameters.AddWithValue("@InicioTarjetas", variables.InicioTarjetas & "%")
            Conexion.Open()
            DatosSql = Consulta.ExecuteReader
            SeguirLeyendo = 1
            ' After any line throws, SeguirLeyendo becomes 0 and no further rows are read, and
            ' the marker stays before the failed sale, so the next run reads it again.
            While DatosSql.Read() And SeguirLeyendo = 1
                Try
                    Operacion = DatosSql("OPERACION")
                    FilasLeidas = FilasLeidas + 1

                    EnlaceApi = variables.WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
                    EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
                    EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
                    EnlaceApi = EnlaceApi & "&IdGrupo=" & variables.IdGrupo & ""
                    EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & DatosSql("CODIGO_ID") & ""
                    ' Unlike the IdUltimaVenta call, the key comes before the group values here
                    ' and the card code is last; the hash must be built in this same order.
                    CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & variables.IdGrupo & DatosSql("CODIGO_ID"))
                    EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                    Xmldoc = New XmlDocument
                    Xmldoc.Load(EnlaceApi)
                    XmlNodoList = Xmldoc.SelectNodes("/ApiZalrotor/datos/Resultado")
                    ' When the card is not confirmed, the line is skipped. It still counts toward
                    ' FilasLeidas.
                    If XmlNodoList.Item(0).InnerText = "OK" Then
                        XmlNodoList = Xmldoc.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                        ' The card number returned by the API, not the raw CODIGO_ID, is used for
                        ' everything recorded from this line.
                        NumeroTarjeta = XmlNodoList.Item(0).InnerText
                        Dcto_Total = 0
                        ' A null or non-numeric discount counts as 0.
                        If IsNumeric(DatosSql("Descuento")) = True Then
                            Dcto_Total = FormatNumber(DatosSql("Descuento") / 100, 2)
                        Else
                            Dcto_Total = 0
                        End If

                        PVP = FormatNumber(DatosSql("PVP") / 100, 2)
                        Fecha_Venta = DatosSql("FECHA_VENTA")
                        ' When CNNoValido returns True the line earns points; otherwise it is
                        ' either an automatic redemption or recorded as a generic product with
                        ' zero points.
                        If MenuTarjeta.CNNoValido(DatosSql("ART_CODIGO")) = True Then
                            Puntos = MenuTarjeta.PuntosXEuros(DatosSql("ART_CODIGO"), Fecha_Venta, NumeroTarjeta)
                            ' The recorded points are RelacionPuntosEuros times Puntos times
                            ' Total_Linea, e.g. a factor of 2 on 11.00 gives 22.0000 before the
                            ' ratio is applied.
                            Puntos = MenuTarjeta.PuntosXEurosExtras(Puntos, Fecha_Venta, DatosSql("UNIDADES"))

                            ' E.g. 3 units at 4.20 with a 1.60 discount gives 12.60 - 1.60 =
                            ' 11.00.
                            Total_Linea = (DatosSql("UNIDADES") * PVP) - Dcto_Total
                            ' A positive SaldoExtraOfertas replaces the computed line total, and
                            ' the points are then based on that replaced total.
                            If variables.SaldoExtraOfertas > 0 Then
                                Total_Linea = FormatNumber(variables.SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                            End If
                            ' Lines with a points factor of exactly 1 are not buffered for the
                            ' resto step.
                            If variables.AplicarRestoLineas = 1 And Puntos <> 1 Then
                                ' With RegistrosExportacionLineaVenta at 100 the arrays hold
                                ' indexes 0 to 100; writing index 101 first resizes all four to 0
                                ' to 202.
                                If LineasTemporal > UBound(ArrayLineasPuntos) Then
                                    ReDim Preserve ArrayLineasTotalAplicarResto(2 * LineasTemporal), ArrayLineasPuntos(2 * LineasTemporal), ArrayLineasOperacion(2 * LineasTemporal), ArrayLineasNumeroTarjeta(2 * LineasTemporal)
                                End If
                                ArrayLineasTotalAplicarResto(LineasTemporal) = 0
                                ArrayLineasPuntos(LineasTemporal) = Puntos
                                ArrayLineasNumeroTarjeta(LineasTemporal) = NumeroTarjeta
                                ArrayLineasOperacion(LineasTemporal) = DatosSql("OPERACION")
                                LineasTemporal = LineasTemporal + 1
                            End If
                            'Fin Aplicar resto de Linea
                            GrabarLineaVenta(DatosSql("USR_CODIGO"), "", DatosSql("OPERACION"), 0, Fecha_Venta, variables.IdFarmacia, NumeroTarjeta, DatosSql("LINEA_VENTA"), DatosSql("ART_CODIGO"), Strings.Left(QuitarSignos(DatosSql("DESCRIPCION")), 80), DatosSql("UNIDADES"), Replace(FormatNumber(PVP, 2, , , TriState.False), ",", "."), FormatNumber(DatosSql("UNIDADES") * PVP, 2, , , TriState.False), FormatNumber(Dcto_Total, 2, , , TriState.False), FormatNumber((DatosSql("UNIDADES") * PVP) - Dcto_Total, 2, , , TriState.False), FormatNumber(Total_Linea, 2, , , TriState.False), Convert.ToDouble(variables.RelacionPuntosEuros) * FormatNumber(Puntos * Total_Linea, 4, , , TriState.False), 1)
                        Else
                            'Canjeo automatico desde NiXFarma
                            If variables.CanjeoAutomatico = 1 And variables.CodigoCanjeoAutomatico = CStr(DatosSql("ART_CODIGO")) And CStr(DatosSql("UNIDADES")) = "-1" Then
                                ' Only a single returned unit (UNIDADES -1) of the configured
                                ' redemption code, with CanjeoAutomatico on, becomes a redemption;
                                ' its amount is units times price less discount.
                                GrabarCanjeo(variables.IdFarmacia, DatosSql("OPERACION"), FormatNumber((DatosSql("UNIDADES") * PVP) - Dcto_Total, 2, , , TriState.False), NumeroTarjeta, DatosSql("USR_CODIGO"))
                            Else
                                ' Any other line is recorded as PRODUC / OTROS PRODUCTOS with
                                ' discount, total and points written as zero, though its net
                                ' amount still subtracts the discount.
                                GrabarLineaVenta(DatosSql("USR_CODIGO"), "", DatosSql("OPERACION"), 0, Fecha_Venta, variables.IdFarmacia, NumeroTarjeta, DatosSql("LINEA_VENTA"), "PRODUC", "OTROS PRODUCTOS", DatosSql("UNIDADES"), Replace(FormatNumber(PVP, 2, , , TriState.False), ",", "."), FormatNumber(DatosSql("UNIDADES") * PVP, 2, , , TriState.False), FormatNumber(0, 2, , , TriState.False), FormatNumber((DatosSql("UNIDADES") * PVP) - Dcto_Total, 2, , , TriState.False), FormatNumber(0, 2, , , TriState.False), FormatNumber(0, 4, , , TriState.False), 1)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. ENLACE API:" & Replace(EnlaceApi, variables.ApiKey, "****"), 0)
                    SeguirLeyendo = 0
                    ' E.g. a failure on operation 1500 saves 1499, so the next run's > condition
                    ' picks 1500 up again, including any of its lines recorded before the failure.
                    Operacion = Operacion - 1
                End Try
            End While
            ' The buffered resto lines are only sent after the reader and connection are closed.
            Conexion.Close()
            DatosSql.Close()
            Consulta.Dispose()
            Conexion.Dispose()
            Dim LineasCreadas As Integer
            For LineasCreadas = 0 To LineasTemporal - 1
                ' Each buffered entry starts with a TotalAplicarResto of 0 and is passed with its
                ' operation, points factor and card number.
                MenuTarjeta.GrabarAplicarRestoLineas(ArrayLineasOperacion(LineasCreadas), ArrayLineasTotalAplicarResto(LineasCreadas), ArrayLineasPuntos(LineasCreadas), ArrayLineasNumeroTarjeta(LineasCreadas))
            Next
        Catch ex As Exception
            ' A failure in the query or in the resto step skips the remaining resto calls, but the
            ' marker below is still written if any rows were read.
            ErrorGeneral("FALLA LA EXPORTACION DESDE NIXFARMA ODBC - ACTUALIZANDO VENTAS CON TARJETA (SQL - " & Sql & ")." & ex.ToString, 0)
        End Try

        If FilasLeidas > 0 Then
            ' An Operacion of 0 is never saved as a marker.
            If Operacion > 0 Then
                GrabarMarcadorLineaVenta(Operacion, variables.IdFarmacia, 0)
            End If
        End If

    End Sub

End Class
