' Sends the card points service the sale lines of the previous calendar year that come after the
' last sale id the service already holds. It first asks the web API for that id, then reads the
' joined sales and lines from that year's history database in sale order. At each new sale it
' finds the customer's card in the Clientes database and confirms it through the API. Lines are
' recorded only for confirmed cards, with points worked out through MenuTarjeta. Lines whose
' points multiplier is not 1 are gathered in parallel arrays and passed to
' MenuTarjeta.GrabarAplicarRestoLineas only after the history reader and connection are closed.
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Security.Permissions
Imports System.Xml
Imports System.Security.Cryptography

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    Public Sub ActualizarPuntosUnycoopPeriodoAnterior()

        ' Counts the entries stored in the four Vector_ arrays and is the next free index; it
        ' starts at 0.
        Dim Contador As Integer
        ' Parallel arrays filled at the same index, starting with indices 0 to
        ' RegistrosExportacionLineaVenta and growing when full.
        Dim Vector_NumeroTarjeta(RegistrosExportacionLineaVenta)
        Dim Vector_Puntos(RegistrosExportacionLineaVenta)
        Dim Vector_Total(RegistrosExportacionLineaVenta)
        Dim Vector_IdVenta(RegistrosExportacionLineaVenta)
        Dim FechaActual As Date
        Dim AnyoActual As Integer
        Dim AnyoAnterior As Integer
        ' The period is always the calendar year before the year of the current clock, in whatever
        ' month the routine runs.
        FechaActual = Now
        AnyoActual = Year(FechaActual)
        AnyoAnterior = Year(FechaActual) - 1

        Dim Sqlunycoop As String
        Dim EnlaceApi As String
        Dim CadenaSeguridad As String

        EnlaceApi = variables.WebApiZalrotor & "articulos/IdUltimaVentaPeriodoAnterior.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        Try
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            ' CadenaSeguridad is the getSHA1Hash of these values in a fixed order. The order
            ' differs from the FichaCliente call below, so each concatenation is kept as written.
            CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

            Dim ResultadoApi As Xml.XmlDocument = New Xml.XmlDocument
            ResultadoApi.Load(EnlaceApi)
            Dim RespuestaApi As XmlNodeList
            RespuestaApi = ResultadoApi.SelectNodes("/ApiZalrotor/datos/Resultado")

            ' Only an OK result replaces variables.IdUltimaVenta. Any other result, or a failure
            ' caught below, leaves its previous value, and that value is the lower bound for the
            ' sales query.
            If RespuestaApi.Item(0).InnerText = "OK" Then
                RespuestaApi = ResultadoApi.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                variables.IdUltimaVenta = CInt(RespuestaApi.Item(0).InnerText)
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA PERIODO ANTERIOR. EnlaceApi:" & EnlaceApi, 1)
        End Try

        Dim IdVenta As Decimal = 0
        Dim Linea As Integer = 0
        Dim NumeroTarjeta As String = ""
        Dim ClienteExiste As Integer = 0

        ' The history database is chosen by appending the previous year's number to Hst.
        Dim conexionMdb As OleDb.OleDbConnection = New OleDb.OleDbConnection(CadenaUnycoop("Hst" & AnyoAnterior))
        conexionMdb.Open()
        Sqlunycoop = "SELECT Ventas.Id_Venta,Id_Farmaco,Vendedor,Cliente,Fecha,Cantidad,PVP,Lineas_Venta.Importe,Lineas_Venta.DescLin "
        Sqlunycoop = Sqlunycoop & " FROM Ventas INNER JOIN Lineas_Venta "
        Sqlunycoop = Sqlunycoop & " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
        ' The dates run from 1 January of the previous year up to and including 1 January of the
        ' current year. Type 3 rows count only when the sale total is positive. Cliente > 0 leaves
        ' out sales without a customer.
        Sqlunycoop = Sqlunycoop & " where (Tipo = 1 OR Tipo = 2 OR (Tipo = 3 And Ventas.Importe > 0)) And  Ventas.Id_Venta > " & variables.IdUltimaVenta & " And Fecha >=#01/01/" & AnyoAnterior & "# And Fecha <=#01/01/" & AnyoActual & "# AND Cliente > 0"
        ' Ordering by sale id lets the loop detect a new sale by a change of Id_Venta. Without it,
        ' one sale's lines would be split and its customer looked up again.
        Sqlunycoop = Sqlunycoop + " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"

        Dim comandoMdb As OleDb.OleDbCommand = New OleDb.OleDbCommand(Sqlunycoop, conexionMdb)

        Dim lectorMDB As OleDb.OleDbDataReader = comandoMdb.ExecuteReader()

        Dim SqlClientes As String

        While lectorMDB.Read()

            ' IdVenta starts at 0, so the first row opens a new sale unless its id is 0.
            If Not IdVenta = lectorMDB("Id_Venta") Then
                'Nueva venta. Buscamos tarjeta
                IdVenta = lectorMDB("Id_Venta")
                ' Both are reset so that a customer without a usable card does not inherit the
                ' previous sale's card.
                ClienteExiste = 0
                NumeroTarjeta = ""
                'Obtenemos datos del cliente. Si no tiene tarjeta, o no es valida no se generan puntos.
                Dim ConexionSQLUnycoop3 As OleDb.OleDbConnection
                ConexionSQLUnycoop3 = New OleDb.OleDbConnection(CadenaUnycoop("Clientes"))
                ConexionSQLUnycoop3.Open()
                ' A row is returned only if at least one of the four configured card fields starts
                ' with InicioTarjetas.
                SqlClientes = "SELECT Top 1 " & variables.CampoTarjetaUnycoop & "," & variables.CampoTarjetaUnycoop2 & "," & variables.CampoTarjetaUnycoop3 & "," & variables.CampoTarjetaUnycoop4 & " FROM Clientes Where (" & variables.CampoTarjetaUnycoop & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop2 & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop3 & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop4 & " Like '" & variables.InicioTarjetas & "%')And Id_Cliente = " & lectorMDB("Cliente")
                Dim comando3 As OleDb.OleDbCommand = New OleDb.OleDbCommand(SqlClientes, ConexionSQLUnycoop3)
                Dim lector3 As OleDb.OleDbDataReader = comando3.ExecuteReader()
                If lector3.Read() Then
                    ' The fields are tried in order, and the first with LongitudTarjeta characters
                    ' and the InicioTarjetas prefix wins. Appending an empty string turns a null
                    ' field into empty text before Len.
                    If Len(lector3.Item(variables.CampoTarjetaUnycoop) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(lector3.Item(variables.CampoTarjetaUnycoop), Len(variables.InicioTarjetas)) Then
                        NumeroTarjeta = lector3.Item(variables.CampoTarjetaUnycoop)
                    Else
                        If Len(lector3.Item(variables.CampoTarjetaUnycoop2) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(lector3.Item(variables.CampoTarjetaUnycoop2), Len(variables.InicioTarjetas)) Then
                            NumeroTarjeta = lector3.Item(variables.CampoTarjetaUnycoop2)
                        Else
                            If Len(lector3.Item(variables.CampoTarjetaUnycoop3) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(lector3.Item(variables.CampoTarjetaUnycoop3), Len(variables.InicioTarjetas)) Then
                                NumeroTarjeta = lector3.Item(variables.CampoTarjetaUnycoop3)
                            Else
                                ' The fourth field is taken without the length and prefix check. A
                                ' wrong value is still rejected by the test before points are
                                ' worked out.
                                NumeroTarjeta = lector3.Item(variables.CampoTarjetaUnycoop4)
                            End If
                        End If
                    End If
                    Try

                        EnlaceApi = variables.WebApiZalrotor & "cliente/FichaCliente.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
                        EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
                        EnlaceApi = EnlaceApi & "&IdGrupo=" & variables.IdGrupo & ""
                        EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & NumeroTarjeta & ""

                        ' Here the API key is hashed before the group ids, and the card number
                        ' comes last, unlike the first signature.
                        CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & variables.IdGrupo & NumeroTarjeta)
                        EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                        Dim ResultadoApi As Xml.XmlDocument = New Xml.XmlDocument
                        ResultadoApi.Load(EnlaceApi)

                        Dim RespuestaApi As XmlNodeList
                        RespuestaApi = ResultadoApi.SelectNodes("/ApiZalrotor/datos/Resultado")

                        ' On OK, the card number sent back by the API replaces the local one. On
                        ' any other result, ClienteExiste is 0 and the sale's lines are skipped.
                        If RespuestaApi.Item(0).InnerText = "OK" Then
                            RespuestaApi = ResultadoApi.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                            ClienteExiste = 1
                            NumeroTarjeta = RespuestaApi.Item(0).InnerText
                        Else
                            ClienteExiste = 0
                        End If

                    Catch ex As Exception
                        ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS PERIODO ANTERIOR. CLIENTE EXISTE. ENLACE API:" & EnlaceApi, 1)
                    End Try

                End If

                lector3.Close()
                ConexionSQLUnycoop3.Close()
                ' Linea numbers the recorded lines within one sale and restarts at 1 for each
                ' sale.
                Linea = 1
            End If
            ' A row is recorded only when the API confirmed the customer and the card has the
            ' configured length and prefix. Rows of other sales are read and ignored.
            If ClienteExiste = 1 And Len(NumeroTarjeta) = variables.LongitudTarjeta And Strings.Left(NumeroTarjeta, Len(variables.InicioTarjetas)) = variables.InicioTarjetas Then

                'Calculamos puntaje de la venta
                Dim ValorPuntos As Decimal = 1
                Dim FechaVenta As Date = lectorMDB("Fecha")
                ' When MenuTarjeta.CNNoValido returns True for the Ajustar6 code, the product
                ' earns points. Otherwise it goes to the redemption or generic product branch with
                ' zero points.
                If MenuTarjeta.CNNoValido(Ajustar6(lectorMDB("Id_Farmaco"))) = True Then
                    ValorPuntos = MenuTarjeta.PuntosXEuros(Ajustar6(lectorMDB("Id_Farmaco")), FechaVenta, NumeroTarjeta)
                    ValorPuntos = MenuTarjeta.PuntosXEurosExtras(ValorPuntos, FechaVenta, lectorMDB("Cantidad"))
                    ' Importe and DescLin are in hundredths: Importe 1250 and DescLin 250 give
                    ' (1250 - 250) / 100 = 10.00.
                    Dim ImporteLinea As Decimal = (lectorMDB("Importe") - lectorMDB("DescLin")) / 100
                    ' A positive SaldoExtraOfertas replaces the amount used for points, rounded to
                    ' two decimals. The recorded sale amounts still come from Importe and DescLin.
                    If variables.SaldoExtraOfertas > 0 Then
                        ImporteLinea = FormatNumber(variables.SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                    End If
                    If variables.AplicarRestoLineas = 1 And ValorPuntos <> 1 Then 'variable configurable
                        ' The arrays grow by doubling. With RegistrosExportacionLineaVenta = 10
                        ' the bounds are 0 to 10; when Contador reaches 11 they become 0 to 22,
                        ' and earlier values are kept.
                        If Contador > UBound(Vector_Total) Then
                            ReDim Preserve Vector_NumeroTarjeta(2 * Contador), Vector_Puntos(2 * Contador), Vector_Total(2 * Contador), Vector_IdVenta(2 * Contador)
                        End If
                        ' The total is always stored as 0. Each qualifying line adds its own
                        ' entry, so a sale with several such lines appears several times.
                        Vector_Total(Contador) = 0
                        Vector_Puntos(Contador) = ValorPuntos
                        Vector_NumeroTarjeta(Contador) = NumeroTarjeta
                        Vector_IdVenta(Contador) = lectorMDB("Id_Venta")
                        Contador = Contador + 1
                    End If
                    Dim DenominacionFarmaco As String = ""
                    Dim SqlDenominacion As String = "SELECT Top 1 Denominacion FROM Farmacos Where Id_Farmaco = " & lectorMDB("Id_Farmaco")
                    Try
                        Dim ConexionSQLUnycoop2 As OleDb.OleDbConnection
                        ConexionSQLUnycoop2 = New OleDb.OleDbConnection(CadenaUnycoop("Farmacos"))
                        ConexionSQLUnycoop2.Open()
                        Dim comando2 As OleDb.OleDbCommand = New OleDb.OleDbCommand(SqlDenominacion, ConexionSQLUnycoop2)
                        Dim lector2 As OleDb.OleDbDataReader = comando2.ExecuteReader()
                        ' If the product is not found or the lookup fails, the name stays empty
                        ' and the line is still recorded.
                        If lector2.Read() Then DenominacionFarmaco = lector2("Denominacion")
                        lector2.Close()
                        ConexionSQLUnycoop2.Close()
                    Catch ex As Exception
                        ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOSUNYCOP PERIODO ANTERIOR -  DENOMINACION. SQL=" & SqlDenominacion & vbCrLf & ex.ToString, 1)
                    End Try
                    ' The points column is ValorPuntos * ImporteLinea, e.g. 2 * 10.00 = 20.00. The
                    ' next column multiplies that, rounded to four decimals, by
                    ' RelacionPuntosEuros, so 0.5 gives 10.
                    GrabarLineaVenta(lectorMDB("Vendedor"), "", lectorMDB("Id_Venta"), 0, FechaVenta, variables.IdFarmacia, NumeroTarjeta, Linea, Ajustar6(lectorMDB("Id_Farmaco")), Strings.Left(QuitarSignos(DenominacionFarmaco), 80), lectorMDB("Cantidad"), FormatNumber(lectorMDB("PVP") / 100, , , , False), FormatNumber(lectorMDB("Importe") / 100, , , , False), FormatNumber(lectorMDB("DescLin") / 100, , , , False), FormatNumber((lectorMDB("Importe") - lectorMDB("DescLin")) / 100, , , , False), FormatNumber(ValorPuntos * ImporteLinea, , , , False), Convert.ToDouble(variables.RelacionPuntosEuros) * FormatNumber(ValorPuntos * ImporteLinea, 4, , , False), 1)
                Else
                    Dim LineaCodigoComercial As String = Ajustar6(lectorMDB("Id_Farmaco"))
                    Dim Cantidad As String = lectorMDB("Cantidad")
                    ' Cantidad is compared as text. Only a row whose quantity reads -1 and whose
                    ' code equals CodigoCanjeoAutomatico is recorded as a redemption, valued at
                    ' Cantidad * PVP / 100.
                    If variables.CanjeoAutomatico = 1 And variables.CodigoCanjeoAutomatico = LineaCodigoComercial And Cantidad = "-1" Then
                        GrabarCanjeo(variables.IdFarmacia, lectorMDB("Id_Venta"), FormatNumber((lectorMDB("Cantidad") * lectorMDB("PVP")) / 100, , , , False), NumeroTarjeta, lectorMDB("Vendedor"))
                    Else
                        ' Other rows are recorded under the fixed code PRODUC, with Cantidad * PVP
                        ' / 100 as the amount and zero discount and points. Importe and DescLin
                        ' are not used here.
                        GrabarLineaVenta(lectorMDB("Vendedor"), "", lectorMDB("Id_Venta"), 0, FechaVenta, variables.IdFarmacia, NumeroTarjeta, Linea, "PRODUC", "OTROS PRODUCTOS", lectorMDB("Cantidad"), FormatNumber(lectorMDB("PVP") / 100, , , , False), FormatNumber((lectorMDB("Cantidad") * lectorMDB("PVP")) / 100, , , , False), FormatNumber(0, 2, , , False), FormatNumber((lectorMDB("Cantidad") * lectorMDB("PVP")) / 100, , , , False), FormatNumber(0), FormatNumber(0, 4, , , False), 1)
                    End If
                End If
                ' Linea advances for redemptions too, so the line numbers of a sale skip the value
                ' taken by a redemption.
                Linea = Linea + 1
            End If
        End While
        lectorMDB.Close()
        conexionMdb.Close()

        ' Entries are sent one call each, in the order they were read. With none collected, the
        ' loop does not run.
        For i = 0 To Contador - 1
            MenuTarjeta.GrabarAplicarRestoLineas(Vector_IdVenta(i), Vector_Total(i), Vector_Puntos(i), Vector_NumeroTarjeta(i))
        Next

    End Sub

End Class
