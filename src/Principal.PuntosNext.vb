' Exports new loyalty-card sales lines from the local sales database. It first gets a marker sale
' id, IdUltimaVenta, from the web API, or falls back to the highest local IdVenta. It then reads
' at most RegistrosExportacionLineaVenta lines of later sales, checks each card with the API,
' prices each line in points, and buffers the results in parallel arrays. After reading, it drops
' a sale that the row limit cut short, writes the buffered lines through GrabarLineaVenta and
' MenuTarjeta.GrabarAplicarRestoLineas, and stores the new marker through
' GrabarMarcadorLineaVenta, so the next run starts after it.
Imports System.Xml
Imports System.Windows.Forms
Imports System.Diagnostics.Process
Imports System.Data.SqlClient
Partial Public Class principal
    Inherits System.Windows.Forms.Form

    'RegistrosExportacionLineaVenta. Número de lineas de ventas que se exportan

#Region "FUNCIONES DEL PROGRAMA"
    Public Sub ActualizarPuntosNext()
        Dim Cmd As SqlCommand
        Dim Cadena As String

        ' FilasLeidas counts every row read, even rows whose card is rejected or whose processing
        ' fails, and later decides both the trim of a cut sale and whether the marker is written.
        Dim FilasLeidas As Integer = 0
        ' idVentaGrupoAnt starts at the Decimal default of 0, so the first row always counts as a
        ' new sale and its line number starts at 1.
        Dim idVentaGrupo, idVentaGrupoAnt As Decimal
        Dim idLineaVentaGrupo As Integer = 0
        Dim NumeroLineasVenta As Integer
        Dim contRestoLineas As Integer = 0
        ' A VB array declared with bound n has n + 1 slots, so these arrays hold one more entry
        ' than the TOP limit can ever return.
        Dim ArrayTotalRestoLinea(RegistrosExportacionLineaVenta) As Object
        Dim ArrayPuntosRestoLinea(RegistrosExportacionLineaVenta) As Object
        Dim ArrayTarjetasRestoLinea(RegistrosExportacionLineaVenta) As Object
        Dim ArrayVentasRestoLinea(RegistrosExportacionLineaVenta) As Object

        '----------------------------------------------
        'ALMACENAR VENTAS PARA TODOS LOS GRUPOS *******
        '----------------------------------------------
        Dim EnlaceApi As String
        ' The URL is built piece by piece and the API key travels in the query string, which is
        ' why the error log below masks it.
        EnlaceApi = WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
        Try
            '+++++++DATOS DEVUELTOS POR EL API+++++++++++++++++++++++++++++++++++++++++ 
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
            'COMPROBAR SEGURIDAD
            Dim CadenaSeguridad As String
            ' The check value is the SHA-1 of the server, catalogue, pharmacy, super-group and key
            ' joined in this order; the client check further down joins its values in a different
            ' order.
            CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            EnlaceApi = EnlaceApi & "&Unycop=NO"
            'CARGAMOS LA RESPUESTA DEL API
            Dim DevApi As New XmlDocument
            ' Loading the URL performs the HTTP request and parses the reply; a network failure or
            ' malformed XML raises here and goes to the outer Catch.
            DevApi.Load(EnlaceApi)
            Dim NodoList As Xml.XmlNodeList
            NodoList = DevApi.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' If the Resultado node is missing, Item(0) is Nothing and the access raises, which is
            ' handled by the same outer Catch as a failed request.
            If NodoList.Item(0).InnerText = "OK" Then
                NodoList = DevApi.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                IdUltimaVenta = NodoList.Item(0).InnerText
            Else
                '-----------------------------------------
                'NO EXISTE EL APIZALROTOR/IDULTIMAVENTA
                '----------------------------------------- 
                Dim ConsultaUltimaVenta As String = ""
                Try
                    ' This takes the newest local sale, so when the API has no marker the export
                    ' starts after everything already present instead of resending old sales.
                    ConsultaUltimaVenta = "SELECT Top 1 IdVenta FROM Ventas Order by IdVenta Desc;"
                    Using CNX = New SqlConnection(CadenaLocal)
                        CNX.Open()
                        Dim CMDX As New SqlCommand(ConsultaUltimaVenta, CNX)
                        Dim regd As SqlDataReader = CMDX.ExecuteReader()
                        If regd.Read() Then
                            IdUltimaVenta = regd.Item("IdVenta")
                        Else
                            ' With no sales at all the marker is 0, and every later sale id is
                            ' above it.
                            IdUltimaVenta = 0
                        End If
                        regd.Close()
                        CNX.Close()
                    End Using
                    Dim FechaUltimaVenta As DateTime
                    FechaUltimaVenta = Now
                    ' The placeholder line carries the chosen IdVenta together with fixed card,
                    ' code and amount values, so that marker is recorded through the same
                    ' line-writing routine.
                    GrabarLineaVenta(0, "", IdUltimaVenta, 0, FechaUltimaVenta, IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 0, "000000", "", 10, 10, 10, 10, 10, 10, 10, 1)
                Catch ex As Exception
                    ' If this fallback fails, IdUltimaVenta keeps whatever value the class field
                    ' already held when the query below runs.
                    ErrorGeneral("ERROR EXPORTACIONES. GRABANDO PRIMERA VENTA." + ConsultaUltimaVenta + ". Error:" + ex.ToString(), 1)
                End Try
            End If
        Catch ex As Exception
            ' The API key is replaced by asterisks before the URL goes into the error log.
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA.Ex:" + ex.ToString() + ". EnlaceApi:" + Replace(EnlaceApi, ApiKey, "***"), 1)
        End Try

        '----------------------------------------------
        'FIN ALMACENAR VENTAS PARA TODOS LOS GRUPOS ***
        '----------------------------------------------
        Dim ArrayIdVendedor(RegistrosExportacionLineaVenta), ArrayIdVenta(RegistrosExportacionLineaVenta), ArrayManual(RegistrosExportacionLineaVenta), ArrayFecha(RegistrosExportacionLineaVenta), ArrayNumeroTarjeta(RegistrosExportacionLineaVenta), ArrayIdLineaVenta(RegistrosExportacionLineaVenta) As Object
        ' These arrays are filled at the same index for each accepted line and are read together
        ' by the write loop, so they must stay in step.
        Dim ArrayCodigo(RegistrosExportacionLineaVenta), ArrayDescripcion(RegistrosExportacionLineaVenta), ArrayCantidad(RegistrosExportacionLineaVenta), ArrayPvp(RegistrosExportacionLineaVenta) As Object
        Dim ArrayImporteBruto(RegistrosExportacionLineaVenta), ArrayDescuento(RegistrosExportacionLineaVenta), ArrayImporteNeto(RegistrosExportacionLineaVenta), ArrayPuntosLinea(RegistrosExportacionLineaVenta) As Object
        Dim ArrayCosteLinea(RegistrosExportacionLineaVenta), ArrayActiva(RegistrosExportacionLineaVenta) As Object

        '----------------------------------------------
        'ACTUALIZAR PUNTOS ****************************
        '----------------------------------------------
        Using CNX = New SqlConnection(CadenaLocal)
            CNX.Open()
            '--sentencia para saber las ventas y las lineas de esas ventas
            Cadena = "SELECT Top " & RegistrosExportacionLineaVenta & " "
            Cadena = Cadena & " Ventas.IdVenta, "
            Cadena = Cadena & " Ventas.IdCliente, "
            Cadena = Cadena & " Ventas.Fecha, "
            Cadena = Cadena & " Ventas.IdVendedor, "
            Cadena = Cadena & " ClientesCodigosIdentFidelizacion.Codigo, "
            Cadena = Cadena & " LineasVenta.idArticulo, "
            Cadena = Cadena & " LineasVenta.Denominacion, "
            Cadena = Cadena & " LineasVenta.Cantidad, "
            Cadena = Cadena & " LineasVenta.PVP, "
            Cadena = Cadena & " LineasVenta.Importe, "
            Cadena = Cadena & " LineasVenta.DescLin, "
            Cadena = Cadena & " LineasVenta.Importe "
            Cadena = Cadena & " FROM Ventas INNER JOIN ClientesCodigosIdentFidelizacion ON Ventas.IdCliente = ClientesCodigosIdentFidelizacion.IdCliente"
            Cadena = Cadena & " INNER JOIN LineasVenta ON Ventas.IdVenta = LineasVenta.IdVenta "
            ' Only sales after the marker are read, so each run continues where the last stored
            ' marker left off.
            Cadena = Cadena & " WHERE Ventas.IdVenta > @IdUltimaVenta "
            ' The card prefix is passed as a parameter and joined to a wildcard, so only codes
            ' that start with InicioTarjetas match.
            Cadena = Cadena & " AND ClientesCodigosIdentFidelizacion.Codigo Like @InicioTarjetas + '%'"
            ' Only lines of operation type 1 are exported.
            Cadena = Cadena & " AND LineasVenta.idTipoOpVenta = 1 "
            ' Ordering by sale and then line keeps each sale's lines together, which both the line
            ' numbering below and the trim of a cut sale depend on.
            Cadena = Cadena & " ORDER BY Ventas.IdVenta,LineasVenta.IdLineaVenta"

            'EJECUTAMOS LA SENTENCIA SQL
            Cmd = New SqlCommand(Cadena, CNX)
            Cmd.Parameters.AddWithValue("@IdUltimaVenta", IdUltimaVenta)
            Cmd.Parameters.AddWithValue("@InicioTarjetas", InicioTarjetas)

            ' The reader stays open for the whole loop while each row also makes its own HTTP call
            ' to the API.
            Dim LectorVentas As SqlDataReader = Cmd.ExecuteReader()

            '--Bucle para recorrer todas las lineas de venta
            While LectorVentas.Read()
                Try
                    ' The sale id is taken before the card check, so rejected and failing rows
                    ' still advance the marker.
                    idVentaGrupo = LectorVentas.Item("IdVenta")
                    FilasLeidas = FilasLeidas + 1
                    ' Lines are renumbered inside each sale from 1. For example, rows of sales 5,
                    ' 5, 6 get line numbers 1, 2, 1.
                    If idVentaGrupoAnt <> idVentaGrupo Then
                        idLineaVentaGrupo = 1
                    Else
                        idLineaVentaGrupo = idLineaVentaGrupo + 1
                    End If
                    idVentaGrupoAnt = idVentaGrupo
                    '-----------------------------------------------------------------
                    'COMPROBAMOS SI EL CLIENTE EXISTE USANDO EL API
                    '-----------------------------------------------------------------
                    EnlaceApi = WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
                    EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                    EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
                    EnlaceApi = EnlaceApi & "&IdGrupo=" & IdGrupo & ""
                    ' The card code from the database is trimmed on both sides before it is sent
                    ' and before it is hashed.
                    EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & LTrim(RTrim(LectorVentas.Item("Codigo"))) & ""
                    'COMPROBAR SEGURIDAD
                    Dim CadenaSeguridad As String
                    CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & ApiKey & IdSuperGrupo & IdGrupo & LTrim(RTrim(LectorVentas.Item("Codigo"))))
                    EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                    'CARGAMOS LA RESPUESTA DEL API
                    Dim devapi As New XmlDocument
                    devapi.Load(EnlaceApi)
                    Dim NodoList As Xml.XmlNodeList
                    NodoList = devapi.SelectNodes("/ApiZalrotor/datos/Resultado")
                    ' Rows whose card the API does not accept use no array slot and write nothing.
                    If NodoList.Item(0).InnerText = "OK" Then
                        '-----------------------------------------------------
                        'EL CLIENTE EXISTE, SE ACTUALIZA LOS PUNTOS DE LAS LINEAS DE VENTAS
                        '-----------------------------------------------------
                        NodoList = devapi.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                        Dim NumeroTarjeta As String
                        Dim FechaVenta As DateTime
                        ' The card number written out is the one the API returns, not the raw
                        ' database code.
                        NumeroTarjeta = NodoList.Item(0).InnerText
                        FechaVenta = LectorVentas.Item("Fecha")
                        Dim CodigoArticulo As String = Ajustar6(LectorVentas.Item("idArticulo"))
                        ' The slot count grows before branching, so index NumeroLineasVenta - 1 is
                        ' this line's slot in every branch below.
                        NumeroLineasVenta = NumeroLineasVenta + 1
                        If MenuTarjeta.CNNoValido(CodigoArticulo) Then
                            ' The factor from PuntosXEuros is adjusted by PuntosXEurosExtras using
                            ' the date and quantity, and is then multiplied by the line amount to
                            ' give points.
                            Dim puntos As Decimal = MenuTarjeta.PuntosXEuros(CodigoArticulo, FechaVenta, NumeroTarjeta)
                            puntos = MenuTarjeta.PuntosXEurosExtras(puntos, FechaVenta, LectorVentas.Item("Cantidad"))
                            Dim ImporteLinea As Decimal = LectorVentas.Item("Importe")
                            'SE UTILIZAN PARA SACAR PUNTOS EN LA LINEA DE VENTAS RESTO AL APLICAR LOS PUNTOS EXTRAS
                            If SaldoExtraOfertas > 0 Then
                                ' When SaldoExtraOfertas is positive, its value rounded to two
                                ' decimals replaces the line amount used for points and cost; the
                                ' exported gross and net amounts still use the database Importe.
                                ImporteLinea = FormatNumber(SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                            End If
                            ' Lines are queued for the remainder process only when
                            ' AplicarRestoLineas is 1 and the factor is not exactly 1. Their total
                            ' is stored as 0 and their points as the factor itself, not points
                            ' times amount.
                            If AplicarRestoLineas = 1 And puntos <> 1 Then
                                'ESTO LO USAMOS PARA RESTAR PUNTOS A OPERACIONES ANTIGUAS APLICANDO RESTOS
                                ArrayTotalRestoLinea(contRestoLineas) = 0
                                'PASAMOS LOS PUNTOS NEGATIVOS
                                ArrayPuntosRestoLinea(contRestoLineas) = puntos
                                ArrayTarjetasRestoLinea(contRestoLineas) = NumeroTarjeta
                                ArrayVentasRestoLinea(contRestoLineas) = LectorVentas.Item("IdVenta")
                                contRestoLineas += 1
                            End If

                            'LO USAMOS PARA USAR EN 2017
                            ArrayIdVendedor(NumeroLineasVenta - 1) = LectorVentas.Item("IdVendedor")
                            ArrayIdVenta(NumeroLineasVenta - 1) = LectorVentas.Item("IdVenta")
                            ArrayManual(NumeroLineasVenta - 1) = 0
                            ArrayFecha(NumeroLineasVenta - 1) = FechaVenta
                            ArrayNumeroTarjeta(NumeroLineasVenta - 1) = NumeroTarjeta
                            ArrayIdLineaVenta(NumeroLineasVenta - 1) = idLineaVentaGrupo
                            ArrayCodigo(NumeroLineasVenta - 1) = CodigoArticulo
                            ' The description is passed through QuitarSignos and then cut to its
                            ' first 80 characters.
                            ArrayDescripcion(NumeroLineasVenta - 1) = Strings.Left(QuitarSignos(LectorVentas.Item("Denominacion")), 80)
                            ArrayCantidad(NumeroLineasVenta - 1) = LectorVentas.Item("Cantidad")
                            ' Only the PVP has a comma replaced by a dot. The other FormatNumber
                            ' results keep the decimal separator of the current culture.
                            ArrayPvp(NumeroLineasVenta - 1) = Replace(FormatNumber(LectorVentas.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False), ",", ".")
                            ArrayImporteBruto(NumeroLineasVenta - 1) = FormatNumber(LectorVentas.Item("Importe"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ArrayDescuento(NumeroLineasVenta - 1) = FormatNumber(LectorVentas.Item("DescLin"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ' Net amount is Importe minus DescLin. For example, Importe 20 and
                            ' DescLin 2 give 18.00.
                            ArrayImporteNeto(NumeroLineasVenta - 1) = FormatNumber(LectorVentas.Item("Importe") - LectorVentas.Item("DescLin"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ' Points are factor times amount, rounded to two decimals. For
                            ' example, a factor of 0.05 on 20 euros gives 1.00.
                            ArrayPuntosLinea(NumeroLineasVenta - 1) = FormatNumber(puntos * ImporteLinea, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ' The four-decimal points string is converted back to a number when
                            ' multiplied, so with RelacionPuntosEuros at 0.01 the 1.0000 points
                            ' above cost 0.01.
                            ArrayCosteLinea(NumeroLineasVenta - 1) = RelacionPuntosEuros * FormatNumber(puntos * ImporteLinea, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                            ArrayActiva(NumeroLineasVenta - 1) = 1
                        Else
                            'PARA COMPROBAR SI ES EL CODIgO DE CANJEO AUTOMATICO
                            If CanjeoAutomatico = 1 And CodigoCanjeoAutomatico = CodigoArticulo And LectorVentas.Item("Cantidad") = -1 Then
                                ' A redemption records no line, so it gives its slot back.
                                NumeroLineasVenta = NumeroLineasVenta - 1
                                ' The redemption is recorded straight away through GrabarCanjeo
                                ' with the line amount, the API card number and the seller.
                                GrabarCanjeo(IdFarmacia, LectorVentas.Item("IdVenta"), FormatNumber(LectorVentas.Item("Importe"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False), NumeroTarjeta, LectorVentas.Item("IdVendedor"))
                            Else
                                'LO USAMOS PARA USAR EN 2017
                                ArrayIdVendedor(NumeroLineasVenta - 1) = LectorVentas.Item("IdVendedor")
                                ArrayIdVenta(NumeroLineasVenta - 1) = LectorVentas.Item("IdVenta")
                                ArrayManual(NumeroLineasVenta - 1) = 0
                                ArrayFecha(NumeroLineasVenta - 1) = FechaVenta
                                ArrayNumeroTarjeta(NumeroLineasVenta - 1) = NumeroTarjeta
                                ArrayIdLineaVenta(NumeroLineasVenta - 1) = idLineaVentaGrupo
                                ' Lines not on the points path and not a redemption are exported
                                ' under the generic code PRODUC with zero points and zero cost.
                                ArrayCodigo(NumeroLineasVenta - 1) = "PRODUC"
                                ArrayDescripcion(NumeroLineasVenta - 1) = "OTROS PRODUCTOS"
                                ArrayCantidad(NumeroLineasVenta - 1) = LectorVentas.Item("Cantidad")
                                ArrayPvp(NumeroLineasVenta - 1) = Replace(FormatNumber(LectorVentas.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False), ",", ".")
                                ' For these lines the gross amount is recomputed as quantity times
                                ' PVP, with no discount, so net equals gross.
                                ArrayImporteBruto(NumeroLineasVenta - 1) = FormatNumber(LectorVentas.Item("Cantidad") * LectorVentas.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                ArrayDescuento(NumeroLineasVenta - 1) = FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                ArrayImporteNeto(NumeroLineasVenta - 1) = FormatNumber(LectorVentas.Item("Cantidad") * LectorVentas.Item("PVP"), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                ArrayPuntosLinea(NumeroLineasVenta - 1) = FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                ArrayCosteLinea(NumeroLineasVenta - 1) = FormatNumber(0, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                ArrayActiva(NumeroLineasVenta - 1) = 1
                            End If
                        End If
                    Else
                        'EL CLIENTE NO EXISTE SE IGNORA EN EL PROCESO DE ACTUALIZACIÓN DE PUNTOS.
                    End If
                Catch ex As Exception
                    ' A failing row is logged with the masked URL and the loop goes on to the next
                    ' row, so one bad row does not stop the export.
                    ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. " + ex.ToString() + ". ENLACE API:" + Replace(EnlaceApi, ApiKey, "***"), 1)
                End Try
            End While
            LectorVentas.Close()
            CNX.Close()
            ' When the TOP limit ended the read inside a sale that is not the only one read, that
            ' sale's lines are left for the next run, and the marker stays before it.
            If FilasLeidas = RegistrosExportacionLineaVenta And idLineaVentaGrupo < FilasLeidas Then
                ' Buffered lines of the cut sale are always at the end of the arrays because of
                ' the ordering. For example, with a limit of 100 where rows 96 to 100 belong to
                ' sale 812, those five lines are dropped and the marker becomes 811. If all 100
                ' rows are one sale, nothing is dropped, so the run still moves forward.
                Do While NumeroLineasVenta > 0 AndAlso ArrayIdVenta(NumeroLineasVenta - 1) = idVentaGrupo : NumeroLineasVenta -= 1 : Loop
                ' Queued remainder lines of the same cut sale are removed too, so the next run
                ' does not apply them a second time.
                Do While contRestoLineas > 0 AndAlso ArrayVentasRestoLinea(contRestoLineas - 1) = idVentaGrupo : contRestoLineas -= 1 : Loop
                ' Subtracting 1 puts the marker below the cut sale, so the next run's greater-than
                ' filter reads that sale again in full.
                idVentaGrupo = idVentaGrupo - 1
            End If

            '***********************************************************************
            'CONSTRUIR INSERT 2017 -- GESTIONPRO e ZALROTOR **************
            '***********************************************************************

            'GRABAR  UNA A UNA LAS LINEAS DE la INSERT *******************
            For i As Integer = 0 To NumeroLineasVenta - 1

                ' Lines are written one call at a time in read order. The pharmacy id comes from
                ' the class field, not from the arrays.
                GrabarLineaVenta(ArrayIdVendedor(i), "", ArrayIdVenta(i), ArrayManual(i), ArrayFecha(i), IdFarmacia, ArrayNumeroTarjeta(i), ArrayIdLineaVenta(i), ArrayCodigo(i), ArrayDescripcion(i), ArrayCantidad(i), ArrayPvp(i), ArrayImporteBruto(i), ArrayDescuento(i), ArrayImporteNeto(i), ArrayPuntosLinea(i), ArrayCosteLinea(i), ArrayActiva(i))

            Next

            'GRABAR EL RESTO DE LAS LINEAS DE VENTAS QUE APLICAN AL RESTO *******************
            For i As Integer = 0 To contRestoLineas - 1
                ' Remainder lines are written after all sales lines, each with its sale, total,
                ' points and card.
                MenuTarjeta.GrabarAplicarRestoLineas(ArrayVentasRestoLinea(i), ArrayTotalRestoLinea(i), ArrayPuntosRestoLinea(i), ArrayTarjetasRestoLinea(i))
            Next
        End Using

        ' When no row was read, the stored marker is left unchanged.
        If FilasLeidas > 0 Then
            ' The marker is the IdVenta of the last row read, which the ORDER BY makes the
            ' highest, or the one before it when the TOP limit cut that sale. It is set before the
            ' card check, so sales whose card was rejected or whose row raised an error still move
            ' the marker past them.
            If idVentaGrupo > 0 Then
                ' A marker of 0 or below is never written.
                GrabarMarcadorLineaVenta(idVentaGrupo, IdFarmacia, 0)
            End If
        End If
    End Sub

#End Region

End Class
