' Exports loyalty points for card-holder sales from the local sales database. It first sets
' `variables.IdUltimaVenta` from the web API. If the API does not answer OK, it falls back to the
' highest local `IdVenta` and writes a start marker line. It then reads the sale lines after that
' id whose client card matches the configured prefix, checking each sale's card against the API
' once and buffering one record per line in parallel arrays that share one counter. Only after the
' reader is closed are the buffered lines written, the rest-lines entries handed to `MenuTarjeta`,
' and a marker with the last sale id read stored.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Caps both the rows read per run and the upper bound of every buffer array. VB array bounds
    ''' are inclusive, so each array has 1001 slots, one more than the query can return. The cap
    ''' counts joined sale lines, not sales.
    ''' </summary>
    Private Const RegistrosExportacionLineaVenta As Integer = 1000

    ''' <summary>
    ''' API calls and individual rows are wrapped in `Try` and logged through `ErrorGeneral` with
    ''' level 1, so they never stop the run. The main query, the buffered writes and the final
    ''' marker have no `Try` here, so their exceptions reach the caller.
    ''' </summary>
    Public Sub ActualizarPuntosFarmatic()
        Dim i As Integer
        Dim IdVenta As Decimal
        Dim IdVentaAnterior As Decimal
        Dim TarjetasFidelizacion As SqlCommand
        Dim TarjetasFidelizacionSql As String
        Dim TarjetasFidelizacionReader As SqlDataReader
        Dim nodes As XmlNodeList
        Dim doc As XmlDocument
        Dim ClienteValido As Integer
        Dim NumeroRegistrosActualizar As Integer
        Dim NumeroRegistrosActualizarAplicarRestoLineas As Integer
        Dim TotalAPuntosLinea() As Object
        Dim SaldoRestoLineasPuntos() As Object
        Dim NumeroTarjetaAplicarRestoLineas() As Object
        Dim IdVentaAplicarRestoLineas() As Object
        Dim EnlaceApi As String
        Dim ConsultaUltimaVenta As String
        Dim FechaVenta As DateTime
        Dim PuntosLinea As Decimal
        Dim i1 As Integer
        Dim i2 As Integer
        Dim NumeroTarjetaCliente As String
        Dim cadenaSeguridad As String

        'Añadido 12/09/2017
        'Ajusta variables.IdUltimaVenta con la consulta al Api en la base de datos de pedidos de Zalrotor
        NumeroRegistrosActualizarAplicarRestoLineas = 0
        NumeroRegistrosActualizar = 0
        IdVenta = 0
        ' The query string carries server, catalogue, key, pharmacy and supergroup, plus a hash of
        ' those same values.
        EnlaceApi = variables.WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        Try

            EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            cadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & cadenaSeguridad & ""

            EnlaceApi = EnlaceApi & "&Unycop=NO"

            doc = New XmlDocument
            ' `XmlReader.Create` with a URL fetches the response over HTTP. `DtdProcessing.Ignore`
            ' skips any DTD in it instead of failing or expanding it.
            Using lectorXml As XmlReader = XmlReader.Create(EnlaceApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                doc.Load(lectorXml)
            End Using

            nodes = doc.SelectNodes("/ApiZalrotor/datos/Resultado")

            ' If the `Resultado` node is missing, `Item(0)` returns Nothing and `InnerText`
            ' throws. The outer catch then logs it and `IdUltimaVenta` keeps whatever value it had
            ' before.
            If nodes.Item(0).InnerText = "OK" Then
                'Bien, obtiene el campo
                nodes = doc.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                variables.IdUltimaVenta = nodes.Item(0).InnerText
            Else
                'Error en la llamada al Api:
                ConsultaUltimaVenta = ""
                'Lee la última venta
                Try

                    ' Fallback to the highest local sale id, with 0 when the table is empty. The
                    ' main query then starts after every sale already present, so older sales are
                    ' not exported.
                    ConsultaUltimaVenta = "SELECT Top 1 IdVenta FROM Venta Order by IdVenta Desc;"
                    Using Conexion As New SqlConnection(variables.CadenaLocal)
                        Conexion.Open()
                        TarjetasFidelizacion = New SqlCommand(ConsultaUltimaVenta, Conexion)
                        TarjetasFidelizacionReader = TarjetasFidelizacion.ExecuteReader
                        If TarjetasFidelizacionReader.Read = True Then
                            variables.IdUltimaVenta = TarjetasFidelizacionReader.Item("IdVenta")
                        Else
                            variables.IdUltimaVenta = 0
                        End If
                        TarjetasFidelizacionReader.Close()
                        Conexion.Close()
                    End Using
                    FechaVenta = Now
                    'Graba la venta inicio para que en la siguiente consulta no de error.
                    GrabarLineaVenta(0, "", variables.IdUltimaVenta, 0, FechaVenta, variables.IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 0, "000000", "", 10, 10, 10, 10, 10, 10, 10, 1)
                Catch ex As Exception

                    ' This log includes the SQL text and the full exception. The outer handler
                    ' logs only the URL, with the key masked.
                    ErrorGeneral("ERROR EXPORTACIONES. GRABANDO PRIMERA VENTA." & ConsultaUltimaVenta & ". Error:" & ex.ToString, 1)

                End Try
            End If

        Catch ex As Exception
            ' The API key is replaced by asterisks before the URL is logged.
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA. EnlaceApi:" & Replace(EnlaceApi, variables.ApiKey, "****"), 1)
        End Try
        'Fin añadido

        Dim TareaActiva(RegistrosExportacionLineaVenta) As Object
        Dim TareaNumeroTarjeta(RegistrosExportacionLineaVenta) As Object
        Dim TareaIdVenta(RegistrosExportacionLineaVenta) As Object
        Dim TareaIdVendedor(RegistrosExportacionLineaVenta) As Object
        Dim TareaManual(RegistrosExportacionLineaVenta) As Object
        Dim TareaFecha(RegistrosExportacionLineaVenta) As Object
        Dim TareaIdLinea(RegistrosExportacionLineaVenta) As Object
        Dim TareaCodigo(RegistrosExportacionLineaVenta) As Object
        Dim TareaDescripcion(RegistrosExportacionLineaVenta) As Object
        Dim TareaCantidad(RegistrosExportacionLineaVenta) As Object
        Dim TareaPvp(RegistrosExportacionLineaVenta) As Object
        Dim TareaImporteBruto(RegistrosExportacionLineaVenta) As Object
        Dim TareaDescuento(RegistrosExportacionLineaVenta) As Object
        Dim TareaImporteNeto(RegistrosExportacionLineaVenta) As Object
        Dim TareaPuntosLinea(RegistrosExportacionLineaVenta) As Object
        Dim TareaCosteLinea(RegistrosExportacionLineaVenta) As Object
        ' These four arrays hold the rest-lines entries and are indexed by their own counter,
        ' separate from the line buffer.
        ReDim TotalAPuntosLinea(RegistrosExportacionLineaVenta)
        ReDim SaldoRestoLineasPuntos(RegistrosExportacionLineaVenta)
        ReDim NumeroTarjetaAplicarRestoLineas(RegistrosExportacionLineaVenta)
        ReDim IdVentaAplicarRestoLineas(RegistrosExportacionLineaVenta)

        Using Conexion As New SqlConnection(variables.CadenaLocal)
            Conexion.Open()
            ' The row limit is concatenated from the constant. The sale id and card prefix are
            ' passed as parameters.
            TarjetasFidelizacionSql = "SELECT Top " & RegistrosExportacionLineaVenta & " "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " Venta.IdVenta, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " Venta.XClie_IdCliente, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " Venta.FechaHora, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " Venta.XVend_IdVendedor, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " Cliente.FIS_FAX, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.IdNLinea, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.Codigo, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.Descripcion, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.Cantidad, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.PVP, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.ImporteBruto, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.DescuentoLinea, "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " LineaVenta.ImporteNeto "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " FROM Venta INNER JOIN Cliente ON Venta.XClie_IdCliente = Cliente.IdCliente"
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " INNER JOIN LineaVenta ON Venta.IdVenta = LineaVenta.IdVenta "
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " WHERE Venta.IdVenta > @IdUltimaVenta "
            ' Only clients whose `FIS_FAX` starts with `InicioTarjetas` are read. Any `%` or `_`
            ' inside the prefix would act as a LIKE wildcard.
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + "AND FIS_FAX Like @InicioTarjetas"
            ' Ordering by sale and then line keeps the lines of one sale contiguous, which the
            ' once-per-sale API check relies on. It also leaves `IdVenta` holding the highest sale
            ' id of the batch when the loop ends.
            TarjetasFidelizacionSql = TarjetasFidelizacionSql + " ORDER BY Venta.IdVenta,LineaVenta.IdNLinea"
            TarjetasFidelizacion = New SqlCommand(TarjetasFidelizacionSql, Conexion)
            TarjetasFidelizacion.Parameters.AddWithValue("@IdUltimaVenta", variables.IdUltimaVenta)
            TarjetasFidelizacion.Parameters.AddWithValue("@InicioTarjetas", variables.InicioTarjetas & "%")
            TarjetasFidelizacionReader = TarjetasFidelizacion.ExecuteReader
            ' Starting at 0 makes the first row trigger the API check for any positive `IdVenta`.
            IdVentaAnterior = 0
            NumeroTarjetaCliente = ""
            ClienteValido = 0
            Do While TarjetasFidelizacionReader.Read = True
                Try
                    'Cada cambio de venta(Idventa)
                    IdVenta = TarjetasFidelizacionReader.Item("IdVenta")
                    ' Counts every row read, whether or not its client proves valid. The final
                    ' marker is written only when this is above zero.
                    i = i + 1

                    ' The API is called once per sale. ClienteValido and NumeroTarjetaCliente carry
                    ' over to the following lines of the same sale. If the call throws,
                    ' IdVentaAnterior is not updated, so the next line of that sale calls the API
                    ' again.
                    If IdVentaAnterior <> IdVenta Then
                        'Cuando cambia la venta consultamos la venta.

                        EnlaceApi = variables.WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
                        ' Same base call as the first request, with the group and the trimmed
                        ' `FIS_FAX` card number added.
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia + ""
                        EnlaceApi = EnlaceApi + "&IdSuperGrupo=" + variables.IdSuperGrupo + ""
                        EnlaceApi = EnlaceApi + "&IdGrupo=" + variables.IdGrupo + ""
                        EnlaceApi = EnlaceApi + "&NumeroTarjeta=" + LTrim(RTrim(TarjetasFidelizacionReader.Item("FIS_FAX"))) + ""
                        cadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & variables.IdGrupo & LTrim(RTrim(TarjetasFidelizacionReader.Item("FIS_FAX"))))
                        EnlaceApi = EnlaceApi + "&CadenaSeguridad=" + cadenaSeguridad + ""
                        'Llamada a la api
                        doc = New XmlDocument
                        Using lectorXml As XmlReader = XmlReader.Create(EnlaceApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                            doc.Load(lectorXml)
                        End Using

                        nodes = doc.SelectNodes("/ApiZalrotor/datos/Resultado")

                        If nodes.Item(0).InnerText = "OK" Then
                            'Bien, obtiene el campo "clientevalido
                            ClienteValido = 1
                            'Guarda el número de tarjeta
                            nodes = doc.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                            ' The card number stored for the sale's lines is the one the API
                            ' returns, not the raw `FIS_FAX` value.
                            NumeroTarjetaCliente = nodes.Item(0).InnerText
                        Else
                            'Cliente No válido
                            ClienteValido = 0
                            NumeroTarjetaCliente = ""
                        End If
                    End If

                    IdVentaAnterior = TarjetasFidelizacionReader.Item("IdVenta")
                    If ClienteValido = 1 Then


                        FechaVenta = TarjetasFidelizacionReader.Item("FechaHora")
                        ' The slot is reserved before branching. Its index is the counter minus 1,
                        ' so the first line goes to slot 0, and every branch that records a line
                        ' writes to that same index.
                        NumeroRegistrosActualizar = NumeroRegistrosActualizar + 1
                        If My.Forms.MenuTarjeta.CNNoValido(TarjetasFidelizacionReader.Item("Codigo")) = True Then
                            ' The per-euro rate comes from the product code, sale date and card.
                            ' It is then adjusted by the extras rule, using the date and quantity.
                            PuntosLinea = My.Forms.MenuTarjeta.PuntosXEuros(TarjetasFidelizacionReader.Item("Codigo"), FechaVenta, NumeroTarjetaCliente)
                            PuntosLinea = My.Forms.MenuTarjeta.PuntosXEurosExtras(PuntosLinea, FechaVenta, TarjetasFidelizacionReader.Item("Cantidad"))
                            Dim CalculoAPuntosLinea As Decimal = TarjetasFidelizacionReader.Item("ImporteNeto")
                            ' A positive `SaldoExtraOfertas` replaces the line's net amount as the
                            ' base the rate is multiplied by. It is read after the two calls
                            ' above, rounded to two decimals and converted back to `Decimal`.
                            If variables.SaldoExtraOfertas > 0 Then
                                CalculoAPuntosLinea = FormatNumber(variables.SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                            End If
                            ' An entry is queued only when the flag is 1 and the rate is not
                            ' exactly 1. The total is always 0 and the rate goes in as the
                            ' balance. The queue is applied only after all lines are written. It
                            ' grows at most once per valid line, so it stays within the 1001
                            ' slots.
                            If variables.AplicarRestoLineas = 1 And PuntosLinea <> 1 Then
                                TotalAPuntosLinea(NumeroRegistrosActualizarAplicarRestoLineas) = 0
                                SaldoRestoLineasPuntos(NumeroRegistrosActualizarAplicarRestoLineas) = PuntosLinea
                                NumeroTarjetaAplicarRestoLineas(NumeroRegistrosActualizarAplicarRestoLineas) = NumeroTarjetaCliente
                                IdVentaAplicarRestoLineas(NumeroRegistrosActualizarAplicarRestoLineas) = TarjetasFidelizacionReader.Item("IdVenta")
                                NumeroRegistrosActualizarAplicarRestoLineas = NumeroRegistrosActualizarAplicarRestoLineas + 1
                            End If

                            TareaIdVendedor(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("XVend_IdVendedor")
                            TareaIdVenta(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("IdVenta") ' IdVenta
                            TareaManual(NumeroRegistrosActualizar - 1) = 0
                            TareaFecha(NumeroRegistrosActualizar - 1) = FechaVenta
                            TareaNumeroTarjeta(NumeroRegistrosActualizar - 1) = NumeroTarjetaCliente
                            TareaIdLinea(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("IdNLinea")
                            TareaCodigo(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("Codigo")
                            ' Text is passed through `QuitarSignos` first and then cut to 80
                            ' characters.
                            TareaDescripcion(NumeroRegistrosActualizar - 1) = Strings.Left(QuitarSignos(TarjetasFidelizacionReader.Item("Descripcion")), 80)
                            TareaCantidad(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("Cantidad")
                            ' Formatted with two decimals and no thousands grouping, then any
                            ' comma is turned into a dot. For example, 3.5 on a comma-decimal
                            ' culture gives "3.50". The other amounts keep the culture's
                            ' separator.
                            TareaPvp(NumeroRegistrosActualizar - 1) = Replace(FormatNumber(TarjetasFidelizacionReader.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False), ",", ".")
                            TareaImporteBruto(NumeroRegistrosActualizar - 1) = FormatNumber(TarjetasFidelizacionReader.Item("ImporteBruto"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            TareaDescuento(NumeroRegistrosActualizar - 1) = FormatNumber(TarjetasFidelizacionReader.Item("DescuentoLinea"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            TareaImporteNeto(NumeroRegistrosActualizar - 1) = FormatNumber(TarjetasFidelizacionReader.Item("ImporteNeto"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ' Points are rate times base, to two decimals. For example, a rate of
                            ' 0.05 on a net of 12.40 gives 0.62.
                            TareaPuntosLinea(NumeroRegistrosActualizar - 1) = FormatNumber(PuntosLinea * CalculoAPuntosLinea, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ' Cost is `RelacionPuntosEuros` times the same product, taken to four
                            ' decimals before the multiplication. With a ratio of 0.5, the example
                            ' above gives 0.31.
                            TareaCosteLinea(NumeroRegistrosActualizar - 1) = variables.RelacionPuntosEuros * FormatNumber(PuntosLinea * CalculoAPuntosLinea, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            TareaActiva(NumeroRegistrosActualizar - 1) = 1
                        Else
                            ' VB `And` evaluates every operand. The line counts as a redemption
                            ' only when automatic redemption is on, the code matches, and the
                            ' quantity is exactly -1.
                            If variables.CanjeoAutomatico = 1 And variables.CodigoCanjeoAutomatico = TarjetasFidelizacionReader.Item("codigo") And TarjetasFidelizacionReader.Item("Cantidad") = -1 Then
                                ' A redemption records no line, so it gives its slot back.
                                NumeroRegistrosActualizar = NumeroRegistrosActualizar - 1
                                ' Unlike ordinary lines, a redemption is written at once, while
                                ' the reader is still open.
                                GrabarCanjeo(variables.IdFarmacia, TarjetasFidelizacionReader.Item("IdVenta"), FormatNumber(TarjetasFidelizacionReader.Item("ImporteNeto"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False), NumeroTarjetaCliente, TarjetasFidelizacionReader.Item("XVend_IdVendedor"))
                            Else
                                'Hay una linea de venta cuyo PVP vende código que no está contemplado en la tabla articulospuntos:
                                TareaIdVendedor(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("XVend_IdVendedor")
                                TareaIdVenta(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("IdVenta") ' IdVenta
                                TareaManual(NumeroRegistrosActualizar - 1) = 0
                                TareaFecha(NumeroRegistrosActualizar - 1) = FechaVenta
                                TareaNumeroTarjeta(NumeroRegistrosActualizar - 1) = NumeroTarjetaCliente
                                TareaIdLinea(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("IdNLinea")
                                ' Products that do not qualify are recorded under a generic code
                                ' and text with zero points and cost, so the sale's line still
                                ' appears.
                                TareaCodigo(NumeroRegistrosActualizar - 1) = "PRODUC"
                                TareaDescripcion(NumeroRegistrosActualizar - 1) = "OTROS PRODUCTOS"
                                TareaCantidad(NumeroRegistrosActualizar - 1) = TarjetasFidelizacionReader.Item("Cantidad")
                                TareaPvp(NumeroRegistrosActualizar - 1) = Replace(FormatNumber(TarjetasFidelizacionReader.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False), ",", ".")
                                ' Gross and net come from quantity times PVP rather than the
                                ' stored amounts, with zero discount. For example, 2 × 4.25 gives
                                ' 8.50, and a negative quantity gives a negative amount.
                                TareaImporteBruto(NumeroRegistrosActualizar - 1) = FormatNumber(TarjetasFidelizacionReader.Item("Cantidad") * TarjetasFidelizacionReader.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                TareaDescuento(NumeroRegistrosActualizar - 1) = FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                TareaImporteNeto(NumeroRegistrosActualizar - 1) = FormatNumber(TarjetasFidelizacionReader.Item("Cantidad") * TarjetasFidelizacionReader.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                TareaPuntosLinea(NumeroRegistrosActualizar - 1) = FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                TareaCosteLinea(NumeroRegistrosActualizar - 1) = FormatNumber(0, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                TareaActiva(NumeroRegistrosActualizar - 1) = 1
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failing row is logged and the loop moves on to the next row.
                    ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. " + ex.ToString + ". ENLACE API:" + Replace(EnlaceApi, variables.ApiKey, "****"), 1)
                End Try
            Loop
            ' All rows are read and the reader is closed before any buffered line is written.
            TarjetasFidelizacionReader.Close()
            Conexion.Close()
            ' Slots are written in read order, from 0 up to the last reserved one.
            For i1 = 0 To NumeroRegistrosActualizar - 1 Step 1
                'Grabar el resto de campos.
                GrabarLineaVenta(TareaIdVendedor(i1), "", TareaIdVenta(i1), TareaManual(i1), TareaFecha(i1), variables.IdFarmacia, TareaNumeroTarjeta(i1), TareaIdLinea(i1), TareaCodigo(i1), TareaDescripcion(i1), TareaCantidad(i1), TareaPvp(i1), TareaImporteBruto(i1), TareaDescuento(i1), TareaImporteNeto(i1), TareaPuntosLinea(i1), TareaCosteLinea(i1), TareaActiva(i1))
            Next i1
            ' Rest-lines entries are applied only after every line of the batch has been written.
            For i2 = 0 To NumeroRegistrosActualizarAplicarRestoLineas - 1 Step 1
                My.Forms.MenuTarjeta.GrabarAplicarRestoLineas(IdVentaAplicarRestoLineas(i2), TotalAPuntosLinea(i2), SaldoRestoLineasPuntos(i2), NumeroTarjetaAplicarRestoLineas(i2))
            Next
        End Using
        ' The marker takes the sale id of the last row read. Given the ordering, that is the
        ' highest id in the batch, even when that sale's client was not valid.
        If i > 0 Then
            If IdVenta > 0 Then
                GrabarMarcadorLineaVenta(IdVenta, variables.IdFarmacia, 0)
            End If
        End If
    End Sub
End Class
