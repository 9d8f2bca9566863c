' Sends the pharmacy's card-holder sales from the local Unycoop databases to a web API as sale
' lines, starting from the last sale the API reports as already processed. ActualizarPuntosUnycoop
' first asks the API for that sale id, or falls back to the newest local sale and records a marker
' line for it. It then reads the sale lines from that id on, finds each sale's client card,
' confirms the card through a second API call, and records each line as points, a redemption or a
' plain product line. Entries for the remaining-lines rule are collected during reading and posted
' afterwards, and the last sale id read becomes the new marker. OcultarApiKey masks the key in
' links written to the error log.
Imports System.Data.OleDb

Partial Public Class principal
    Inherits Form

    Sub ActualizarPuntosUnycoop()
        Dim objComando As OleDbCommand
        Dim SQL As String
        Dim EnlaceApi As String
        Dim FechaHoy As Date = Now
        Dim Ano As Integer = Year(FechaHoy)
        Dim Linea As Integer = 0
        Dim IdVentaTemp As Decimal = 0
        Dim NumMarcadoresVenta As Integer = 0
        Dim ImportePuntos As Decimal
        Dim ImporteCliente As Decimal
        Dim TarjetaTemp As String = ""
        ' Four parallel arrays, one entry per point line under the remaining-lines rule, all
        ' indexed by contadorIndice. Each starts with RegistrosExportacionLineaVenta + 1 slots and
        ' is grown together with the others.
        Dim TotalAplicarResto(RegistrosExportacionLineaVenta) As Object
        Dim PuntosAplicarResto(RegistrosExportacionLineaVenta) As Object
        Dim TarjetaAplicarResto(RegistrosExportacionLineaVenta) As Object
        Dim IdVentaAplicarResto(RegistrosExportacionLineaVenta) As Object
        Dim contadorIndice As Integer = 0
        ' The base link is built before the Try so the catch below can still log it when a later
        ' step fails.
        EnlaceApi = WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
        Try
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
            Dim CadenaSeguridad As String
            ' The concatenation order is part of the signature. It differs from the one used
            ' for EsCliente below.
            CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            EnlaceApi = EnlaceApi & "&Unycop=" & "SI"
            Dim xmlDoc As New Xml.XmlDocument
            ' With DTD processing prohibited, a response carrying a DTD makes the reader throw,
            ' which ends in the outer catch.
            Using lector As Xml.XmlReader = Xml.XmlReader.Create(EnlaceApi, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Prohibit})
                xmlDoc.Load(lector)
            End Using
            Dim nodelist As Xml.XmlNodeList
            nodelist = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' If the response has no Resultado node, Item(0) is Nothing and the access throws;
            ' IdUltimaVenta then keeps whatever value it held before the call.
            If nodelist.Item(0).InnerText = "OK" Then
                nodelist = xmlDoc.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                IdUltimaVenta = nodelist.Item(0).InnerText
            Else
                ' When the API does not answer OK, the newest local sale by date becomes the
                ' starting point, and a marker line with the MARCAR code is recorded for it. With
                ' no sales at all the start is 0.
                Try
                    'Recuperamos  Id_Venta
                    Dim objConexionTemp As OleDbConnection
                    Dim SQLCodigoTemp As String
                    Dim DatosTemp As OleDbDataReader
                    Dim objComandoTemp As OleDbCommand
                    objConexionTemp = New OleDbConnection(CadenaUnycoop("Ventas"))
                    objConexionTemp.Open()
                    SQLCodigoTemp = "SELECT Top 1 Id_Venta,Fecha FROM Ventas Order by Fecha Desc;"
                    objComandoTemp = New OleDbCommand(SQLCodigoTemp, objConexionTemp)
                    DatosTemp = objComandoTemp.ExecuteReader
                    If DatosTemp.Read Then
                        IdUltimaVenta = DatosTemp.Item("Id_Venta")
                    Else
                        IdUltimaVenta = 0
                    End If
                    DatosTemp.Close()
                    objConexionTemp.Close()

                    Dim FechaMarcador As Date = Now
                    GrabarLineaVenta(0, "", IdUltimaVenta, 0, FechaMarcador, IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 1, "MARCAR", "MARCADOR", 100, 100, 100, 100, 100, 100, 100, 1)
                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES. GRABANDO PRIMER MARCADOR. EnlaceApi:" & ex.ToString & OcultarApiKey(EnlaceApi), 1)
                End Try
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA. EnlaceApi:" & OcultarApiKey(EnlaceApi), 1)
        End Try
        '--- NUEVO ALGORITMO PARA ENVIAR VENTAS SIN TARJETA  CON SOLO MIRAR NPUEVAS VENTAS 
        Dim UltimaVentaLeida As Decimal = 0
        Dim TarjetaExiste As Integer = 0
        Dim objConexion As OleDbConnection
        Dim objDatosA As OleDbDataReader
        objConexion = New OleDbConnection(CadenaUnycoop("Ventas"))
        objConexion.Open()
        'Buscamos las Ventas  SIN TARJETAS
        SQL = "SELECT Ventas.Id_Venta,Id_Farmaco,Vendedor,Cliente,Fecha,Cantidad,PVP,Lineas_Venta.Importe,Lineas_Venta.DescLin "
        SQL = SQL & " FROM Ventas INNER JOIN Lineas_Venta "
        SQL = SQL & " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
        SQL = SQL & " where (Tipo = 1 OR Tipo = 2 OR Tipo = 3) "
        ' The comparison is >=, so the sale saved as the marker is read again. The date range
        ' is built from the run date and starts a year before it, so sales of last December
        ' still pending early in January are read.
        SQL = SQL & " And  Ventas.Id_Venta >= ? And Fecha >=#01/01/" & Ano - 1 & "# And Fecha <=#01/01/" & Ano + 1 & "# "
        SQL = SQL & " AND Cliente > 0 "
        SQL = SQL & " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"

        objComando = New OleDbCommand(SQL, objConexion)
        ' OleDb binds ? placeholders by position, not by name, so the single parameter fills the
        ' Id_Venta placeholder. CDec gives it a Decimal type.
        objComando.Parameters.AddWithValue("@IdUltimaVenta", CDec(IdUltimaVenta))
        objDatosA = objComando.ExecuteReader
        Do While objDatosA.Read
            UltimaVentaLeida = objDatosA.Item("Id_Venta")
            ' This counts rows read, not sales, including rows of sales that have no card; it is
            ' only tested for being above zero at the end.
            NumMarcadoresVenta = NumMarcadoresVenta + 1
            ' Rows come ordered by sale id, so a change of id marks the first line of a new sale.
            ' The card lookup and the API check run once per sale, and the lines after it reuse
            ' the result.
            If Not IdVentaTemp = objDatosA.Item("Id_Venta") Then
                IdVentaTemp = objDatosA.Item("Id_Venta")
                TarjetaExiste = 0
                TarjetaTemp = ""
                'Buscamos Cliente
                Dim objConexion2 As OleDbConnection
                Dim SQL2 As String
                Dim objDatos2 As OleDbDataReader
                Dim objComando3 As OleDbCommand
                objConexion2 = New OleDbConnection(CadenaUnycoop("Clientes"))
                objConexion2.Open()
                ' Column names come from configuration and go into the SQL text, while the prefix
                ' and client id are bound as positional parameters in the order they are added
                ' below.
                SQL2 = "SELECT Top 1 " & CampoTarjetaUnycoop
                SQL2 = SQL2 & "," & CampoTarjetaUnycoop2
                SQL2 = SQL2 & "," & CampoTarjetaUnycoop3
                SQL2 = SQL2 & "," & CampoTarjetaUnycoop4
                SQL2 = SQL2 & " FROM Clientes Where (" & CampoTarjetaUnycoop & " Like ? OR  "
                SQL2 = SQL2 & CampoTarjetaUnycoop2 & " Like ? OR  "
                SQL2 = SQL2 & CampoTarjetaUnycoop3 & " Like ? OR  "
                SQL2 = SQL2 & CampoTarjetaUnycoop4 & " Like ?)"
                SQL2 = SQL2 & "And Id_Cliente = ?"
                objComando3 = New OleDbCommand(SQL2, objConexion2)
                ' Each LIKE pattern is the card prefix followed by %, so a client matches when any
                ' of the four columns starts with InicioTarjetas.
                objComando3.Parameters.AddWithValue("@Tarjeta1", InicioTarjetas & "%")
                objComando3.Parameters.AddWithValue("@Tarjeta2", InicioTarjetas & "%")
                objComando3.Parameters.AddWithValue("@Tarjeta3", InicioTarjetas & "%")
                objComando3.Parameters.AddWithValue("@Tarjeta4", InicioTarjetas & "%")
                objComando3.Parameters.AddWithValue("@Cliente", objDatosA.Item("Cliente"))
                objDatos2 = objComando3.ExecuteReader
                If objDatos2.Read Then
                    ' The empty-string concatenation turns a null column into "" for the length
                    ' test, and AndAlso keeps Strings.Left from running on a value that failed it.
                    ' The first column that has both the right length and the right prefix wins.
                    If Len(objDatos2(CampoTarjetaUnycoop) & "") = LongitudTarjeta AndAlso InicioTarjetas = Strings.Left(objDatos2(CampoTarjetaUnycoop), Len(InicioTarjetas)) Then
                        TarjetaTemp = objDatos2(CampoTarjetaUnycoop)
                    ElseIf Len(objDatos2(CampoTarjetaUnycoop2) & "") = LongitudTarjeta AndAlso InicioTarjetas = Strings.Left(objDatos2(CampoTarjetaUnycoop2), Len(InicioTarjetas)) Then
                        TarjetaTemp = objDatos2(CampoTarjetaUnycoop2)
                    ElseIf Len(objDatos2(CampoTarjetaUnycoop3) & "") = LongitudTarjeta AndAlso InicioTarjetas = Strings.Left(objDatos2(CampoTarjetaUnycoop3), Len(InicioTarjetas)) Then
                        TarjetaTemp = objDatos2(CampoTarjetaUnycoop3)
                    Else
                        TarjetaTemp = objDatos2(CampoTarjetaUnycoop4)
                    End If
                    ' COMPROBAR SI LA TARJETA EXISTE.  SI EXISTE  SE GRABA LA LINEA   SINO QUE QUEDE GRABADA SIN TARJETA.
                    Try
                        EnlaceApi = WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                        EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
                        EnlaceApi = EnlaceApi & "&IdGrupo=" & IdGrupo & ""
                        EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & TarjetaTemp & ""
                        Dim CadenaSeguridad As String
                        ' The card number is part of the signed string, so the signature differs
                        ' for each card checked.
                        CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & ApiKey & IdSuperGrupo & IdGrupo & TarjetaTemp)
                        EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                        Dim xmlDoc As New Xml.XmlDocument
                        Using lector As Xml.XmlReader = Xml.XmlReader.Create(EnlaceApi, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Prohibit})
                            xmlDoc.Load(lector)
                        End Using
                        Dim nodelist As Xml.XmlNodeList
                        nodelist = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
                        ' On OK the card is replaced by the NumeroTarjeta the API returns. That
                        ' returned value is what the length and prefix test further down checks.
                        If nodelist.Item(0).InnerText = "OK" Then
                            nodelist = xmlDoc.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                            TarjetaExiste = 1
                            TarjetaTemp = nodelist.Item(0).InnerText
                        Else
                            TarjetaExiste = 0
                        End If
                    Catch ex As Exception
                        ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. ENLACE API:" & OcultarApiKey(EnlaceApi), 1)
                        ' Reading stops here; the marker is this sale, which the next run reads again.
                        Exit Do
                    End Try
                End If
                objDatos2.Close()
                objConexion2.Close()
                ' Linea numbers the recorded lines within one sale. It restarts at 1 for each
                ' sale and is raised only when a line is recorded.
                Linea = 1
            End If
            ' Only lines of sales whose card the API confirmed are recorded. The length and
            ' prefix are checked again because the fourth card column is taken unchecked
            ' above.
            If TarjetaExiste = 1 And Len(TarjetaTemp) = LongitudTarjeta And Strings.Left(TarjetaTemp, Len(InicioTarjetas)) = InicioTarjetas Then
                ' ImportePuntos starts at 1 and changes only when CNNoValido returns True. The
                ' remaining-lines test below uses the value 1 to skip lines whose points were not
                ' changed.
                ImportePuntos = 1
                ' From here on FechaHoy holds the sale date of the row, not the run date, and this
                ' date is what the points functions and the recorded line receive.
                FechaHoy = objDatosA.Item("Fecha")
                'No convertimos importe. Ahora se proces así. detectamos si es OTC y no lo convertimos a puntos
                If MenuTarjeta.CNNoValido(Ajustar6(objDatosA.Item("Id_Farmaco"))) = True Then
                    ' Convertimos a puntos A 0.00000001 AJUSTAMOS
                    ImportePuntos = MenuTarjeta.PuntosXEuros(Ajustar6(objDatosA.Item("Id_Farmaco")), FechaHoy, TarjetaTemp)
                    ImportePuntos = MenuTarjeta.PuntosXEurosExtras(ImportePuntos, FechaHoy, objDatosA.Item("Cantidad"))
                    ' Amounts are stored in hundredths. For example, Importe 1250 and DescLin 250
                    ' give an ImporteCliente of 10.
                    ImporteCliente = (objDatosA.Item("Importe") - objDatosA.Item("DescLin")) / 100
                    'APLICAMOS SALDO EXTRAS OFERTAS
                    If SaldoExtraOfertas > 0 Then
                        ' When SaldoExtraOfertas is set, it replaces the line amount. FormatNumber
                        ' gives two decimals without group separators, so the string converts back
                        ' to Decimal.
                        ImporteCliente = FormatNumber(SaldoExtraOfertas, 2, False, False, False)
                    End If
                    If AplicarRestoLineas = 1 And Not ImportePuntos = 1 Then
                        ' Arrays grow by doubling. For example, with
                        ' RegistrosExportacionLineaVenta 9 the upper bound is 9, and when the
                        ' tenth entry arrives (contadorIndice 10) all four arrays are resized to
                        ' upper bound 20, keeping their contents.
                        If contadorIndice > UBound(TotalAplicarResto) Then
                            ReDim Preserve TotalAplicarResto(2 * contadorIndice), PuntosAplicarResto(2 * contadorIndice), TarjetaAplicarResto(2 * contadorIndice), IdVentaAplicarResto(2 * contadorIndice)
                        End If
                        ' The total is always 0 for the entries collected here; only the points,
                        ' card and sale id vary.
                        TotalAplicarResto(contadorIndice) = 0
                        PuntosAplicarResto(contadorIndice) = ImportePuntos
                        TarjetaAplicarResto(contadorIndice) = TarjetaTemp
                        IdVentaAplicarResto(contadorIndice) = objDatosA.Item("Id_Venta")
                        contadorIndice = contadorIndice + 1
                    End If
                    Dim DescripcionArticulo As String = ""
                    Dim SQLDescripcion As String = "SELECT Top 1 Denominacion FROM Farmacos Where Id_Farmaco = ?"
                    ' If the description lookup fails, the error is logged and the line is still
                    ' recorded with an empty description.
                    Try
                        Dim objConexion5 As OleDbConnection
                        Dim objDatos5 As OleDbDataReader
                        Dim objComando5 As OleDbCommand

                        objConexion5 = New OleDbConnection(CadenaUnycoop("Farmacos"))
                        objConexion5.Open()

                        objComando5 = New OleDbCommand(SQLDescripcion, objConexion5)
                        objComando5.Parameters.AddWithValue("@Farmaco", objDatosA.Item("Id_Farmaco"))
                        objDatos5 = objComando5.ExecuteReader
                        If objDatos5.Read Then
                            DescripcionArticulo = objDatos5.Item("Denominacion")
                        End If
                        objDatos5.Close()
                        objConexion5.Close()

                    Catch ex As Exception
                        ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOSUNYCOP -  DENOMINACION. SQL=" & SQLDescripcion & ex.ToString, 1)
                    End Try


                    ' The points amount is ImportePuntos times ImporteCliente, and the last
                    ' numeric value scales it by RelacionPuntosEuros after rounding to four
                    ' decimals. For example, ImportePuntos 0.5 and ImporteCliente 10 give 5, and
                    ' with RelacionPuntosEuros 100 that becomes 500. Group separators are turned
                    ' off in every FormatNumber call.
                    GrabarLineaVenta(objDatosA.Item("Vendedor"), "", objDatosA.Item("Id_Venta"), 0, FechaHoy, IdFarmacia, TarjetaTemp, Linea, Ajustar6(objDatosA.Item("Id_Farmaco")), Strings.Left(QuitarSignos(DescripcionArticulo), 80), objDatosA.Item("Cantidad"), FormatNumber(objDatosA.Item("PVP") / 100, , , , False), FormatNumber(objDatosA.Item("Importe") / 100, , , , False), FormatNumber(objDatosA.Item("DescLin") / 100, , , , False), FormatNumber((objDatosA.Item("Importe") - objDatosA.Item("DescLin")) / 100, , , , False), FormatNumber(ImportePuntos * ImporteCliente, , , , False), CDbl(RelacionPuntosEuros) * CDbl(FormatNumber(ImportePuntos * ImporteCliente, 4, , , False)), 1)
                Else
                    Dim CodigoArticulo As String
                    Dim CantidadArticulo As String

                    CodigoArticulo = Ajustar6(objDatosA.Item("Id_Farmaco"))
                    CantidadArticulo = objDatosA.Item("Cantidad")

                    ' Cantidad is compared as text, so the redemption path is taken only when the
                    ' quantity is exactly -1 and the code matches the configured redemption code.
                    ' For example, PVP 500 gives a redemption amount of -5.
                    If CanjeoAutomatico = 1 And CodigoCanjeoAutomatico = CodigoArticulo And CantidadArticulo = "-1" Then
                        GrabarCanjeo(IdFarmacia, objDatosA.Item("Id_Venta"), FormatNumber(((objDatosA.Item("Cantidad") * objDatosA.Item("PVP")) / 100), , , , False), TarjetaTemp, objDatosA.Item("Vendedor"))
                    Else
                        ' For a plain product line, the totals come from Cantidad times PVP rather
                        ' than Importe, and discount and points are zero. For example, Cantidad 2
                        ' and PVP 350 record a total of 7.
                        GrabarLineaVenta(objDatosA.Item("Vendedor"), "", objDatosA.Item("Id_Venta"), 0, FechaHoy, IdFarmacia, TarjetaTemp, Linea, "PRODUC", "OTROS PRODUCTOS", objDatosA.Item("Cantidad"), FormatNumber(objDatosA.Item("PVP") / 100, , , , False), FormatNumber(((objDatosA.Item("Cantidad") * objDatosA.Item("PVP")) / 100), , , , False), FormatNumber(0, 2, , , False), FormatNumber(((objDatosA.Item("Cantidad") * objDatosA.Item("PVP")) / 100), , , , False), FormatNumber(0), FormatNumber(0, 4, , , False), 1)
                    End If
                End If

                ' Linea also advances after a redemption, so the next recorded line of the same
                ' sale skips that number.
                Linea = Linea + 1
            End If


        Loop
        objDatosA.Close()
        objConexion.Close()

        'AplicarRestoLineas
        For x As Integer = 0 To contadorIndice - 1
            Call MenuTarjeta.GrabarAplicarRestoLineas(IdVentaAplicarResto(x), TotalAplicarResto(x), PuntosAplicarResto(x), TarjetaAplicarResto(x))
        Next

        'Grabamos marcador
        If NumMarcadoresVenta > 0 Then
            If UltimaVentaLeida > 0 Then
                GrabarMarcadorLineaVenta(UltimaVentaLeida, IdFarmacia, 0)
            End If
        End If
    End Sub

    Private Function OcultarApiKey(ByVal Enlace As String) As String
        ' The guard returns the link unchanged when either value is null or empty; String.Replace
        ' throws when the value to replace is empty. Every occurrence of the key is replaced with
        ' asterisks.
        If String.IsNullOrEmpty(Enlace) OrElse String.IsNullOrEmpty(ApiKey) Then Return Enlace
        Return Enlace.Replace(ApiKey, "****")
    End Function
End Class
