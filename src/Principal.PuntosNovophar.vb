Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Security.Cryptography
Partial Public Class principal
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Sends card sales read from the history tables behind the local web service to the loyalty
    ''' service. The starting point is a date: only rows after FechaUltVenta are read, and at the
    ''' end the marker is written with id 0 and the date of the last row read. Sale ids are not
    ''' taken from the history. They are counted up from the last id the service returned, one per
    ''' recorded row. No Try covers the history read, so an exception there leaves the method before
    ''' the marker is written.
    ''' </summary>
    Sub ActualizarPuntosNovophar()
        Dim ultimaVenta As Integer
        Dim FechaUltVenta As Date
        Dim EnlaceApi As String
        Dim Sql As String
        Dim LineasGrabadasTotales As Integer = 0
        Dim NumeroRestoLineas As Integer = 0
        ' Parallel queue of leftover-line entries. Index i of each vector belongs to the same
        ' recorded line, and NumeroRestoLineas counts the filled entries.
        Dim VectorIdVenta(RegistrosExportacionLineaVenta) As Object
        Dim VectorTotal(RegistrosExportacionLineaVenta) As Object
        Dim VectorTarjeta(RegistrosExportacionLineaVenta) As Object
        Dim VectorPuntos(RegistrosExportacionLineaVenta) As Object
        EnlaceApi = WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
        Sql = ""
        Try
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
            ' The hash joins server, catalog, pharmacy, supergroup and key in this order. The
            ' EsCliente hash below uses another order and adds group and card, so neither string
            ' can stand in for the other.
            Dim CadenaSeguridad As String = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            EnlaceApi = EnlaceApi & "&Unycop=NO"
            Dim DocXml As New Xml.XmlDocument
            DocXml.Load(EnlaceApi)
            Dim NodoXml As Xml.XmlNodeList
            NodoXml = DocXml.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' Both the id and the date come from the service only when it answers OK. The date
            ' then decides which history rows are read.
            If (NodoXml.Item(0).InnerText = "OK") Then
                NodoXml = DocXml.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                ultimaVenta = NodoXml.Item(0).InnerText
                NodoXml = DocXml.SelectNodes("/ApiZalrotor/datos/FechaUltimaVenta")
                FechaUltVenta = NodoXml.Item(0).InnerText
            Else
                ' Without a service marker, ids restart from 0 and the newest FECHHIS in the local
                ' history becomes the starting date, so history up to that date is not sent.
                ultimaVenta = 0
                Try
                    ' The local web service takes an ODBC name and an SQL text in the link. It
                    ' answers with XML holding Resultado, TotalCampos and one CampoN element per
                    ' row, with lower-case field names.
                    Sql = ServidorWebLocal & "?NombreODBC=zalrotor&Sql=SELECT top 1 fechhis FROM historico.dbf order by fechhis Desc;"
                    Dim TablaXml As New Xml.XmlDocument
                    Dim NodoPrincipal As Xml.XmlNodeList
                    Dim NodoLectura As Xml.XmlNodeList
                    TablaXml.Load(Sql)
                    NodoPrincipal = TablaXml.SelectNodes("/TablaXml/Resultado")
                    ' When this query is not OK, FechaUltVenta keeps the default Date value, and
                    ' the marker line is still recorded with it.
                    If (NodoPrincipal.Item(0).InnerText = "OK") Then
                        NodoLectura = TablaXml.SelectNodes("/TablaXml/Campo1/fechhis")
                        FechaUltVenta = NodoLectura.Item(0).InnerText
                    End If
                    ' The marker line carries sale id 0, a placeholder card and article, and 10 in
                    ' every amount field.
                    GrabarLineaVenta(0, "", ultimaVenta, 0, FechaUltVenta, IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 0, "000000", "", 10, 10, 10, 10, 10, 10, 10, 1)
                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES. GRABANDO PRIMERA VENTA." & Sql & ". Error:" & ex.ToString, 1)
                    ' With no starting point the history is not read.
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA. EnlaceApi:" & EnlaceApi, 1)
            Exit Sub
        End Try

        ' The date is passed as the comma-separated arguments of DATETIME(), year first and
        ' without zero padding, so month 5 is written as "5", not "05".
        Dim FechaNumerica As String
        Dim Dia As String
        Dim Mes As String
        Dim Año As String
        Dim Hora As String
        Dim Minutos As String
        Dim Segundos As String
        Dia = FechaUltVenta.Day.ToString
        Mes = Month(FechaUltVenta)
        Año = Year(FechaUltVenta)
        Hora = Hour(FechaUltVenta)
        Minutos = Minute(FechaUltVenta)
        Segundos = Second(FechaUltVenta)
        FechaNumerica = Año & "," & Mes & "," & Dia & "," & Hora & "," & Minutos & "," & Segundos
        Dim ResultadoHistorico As Integer
        ResultadoHistorico = 0
        ' Sales and returns (MODOHIS V or D) joined to their customer are read oldest first. The
        ' exact card length and prefix are checked per row further down. The date comparison is
        ' strict, so a row carrying the marker date itself is not read again.
        Sql = ServidorWebLocal & "?NombreODBC=zalrotor&Sql=SELECT ORDHIS,ARTHIS,FECHHIS,CLIHIS,VENDHIS,CANTHIS,PVPHIS,FIDECLI FROM Historico.dbf INNER JOIN Clientes.dbf ON Historico.CLIHIS = Clientes.CODCLI Where (MODOHIS='V' OR MODOHIS='D') AND FIDECLI >='" & InicioTarjetas & "%' AND FECHHIS > DATETIME(" & FechaNumerica & ") order by FECHHIS"
        Dim TablaXmlHistorico As New Xml.XmlDocument
        Dim NodoPrincipalHistorico As Xml.XmlNodeList
        TablaXmlHistorico.Load(Sql)
        NodoPrincipalHistorico = TablaXmlHistorico.SelectNodes("/TablaXml/Resultado")
        ' If the answer is not OK, ResultadoHistorico stays 0, no row is processed and no marker
        ' is written.
        If (NodoPrincipalHistorico.Item(0).InnerText = "OK") Then
            NodoPrincipalHistorico = TablaXmlHistorico.SelectNodes("/TablaXml/TotalCampos")
            ResultadoHistorico = NodoPrincipalHistorico.Item(0).InnerText
        End If
        If (ResultadoHistorico > 0) Then
            ' Rows are numbered from Campo1 to CampoN, so the loop starts at 1.
            For Fila As Integer = 1 To ResultadoHistorico
                Dim ClienteValido As Integer
                ' Every row read counts here, whether or not it is recorded, so the marker also
                ' moves past rows with unconfirmed cards.
                LineasGrabadasTotales = LineasGrabadasTotales + 1
                Dim OrdenLinea As Integer
                ClienteValido = 0
                OrdenLinea = TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/ordhis").Item(0).InnerText
                Dim Codigo As String
                Codigo = TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/arthis").Item(0).InnerText
                Dim FechaVenta As Date
                FechaVenta = TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/fechhis").Item(0).InnerText
                ' Rows come in FECHHIS order, so after the loop this holds the date of the last
                ' row read, recorded or not.
                FechaUltVenta = FechaVenta
                Dim Cliente As String
                Cliente = TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/clihis").Item(0).InnerText
                Dim Vendedor As String
                Vendedor = TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/vendhis").Item(0).InnerText
                Dim Cantidad As Integer
                Cantidad = TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/canthis").Item(0).InnerText
                Dim Pvp As Decimal
                ' The dot is swapped for a comma before the text converts to Decimal. That
                ' conversion follows the current culture's decimal separator.
                Pvp = Replace(TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/pvphis").Item(0).InnerText, ".", ",")
                Dim Tarjeta As String
                Tarjeta = LTrim(RTrim(TablaXmlHistorico.SelectNodes("/TablaXml/Campo" & Fila & "/fidecli").Item(0).InnerText))
                ' A row goes to the service only if its trimmed card has exactly LongitudTarjeta
                ' characters and begins with InicioTarjetas. Otherwise ClienteValido stays 0 and
                ' the row is skipped.
                If (Len(Tarjeta) = LongitudTarjeta) Then
                    If (Strings.Left(Tarjeta, Len(InicioTarjetas)) = InicioTarjetas) Then
                        EnlaceApi = WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                        EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
                        EnlaceApi = EnlaceApi & "&IdGrupo=" & IdGrupo & ""
                        EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & Tarjeta & ""
                        Dim CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & ApiKey & IdSuperGrupo & IdGrupo & Tarjeta)
                        EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                        Dim DocXml As New Xml.XmlDocument
                        DocXml.Load(EnlaceApi)
                        Dim NodoXml As Xml.XmlNodeList
                        NodoXml = DocXml.SelectNodes("/ApiZalrotor/datos/Resultado")
                        If (NodoXml.Item(0).InnerText = "OK") Then
                            NodoXml = DocXml.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                            ' The number returned by the service replaces the local one, and that
                            ' is the one recorded.
                            Tarjeta = NodoXml.Item(0).InnerText
                            ClienteValido = 1
                        End If
                    End If
                End If
                ' Rows with a non-numeric article code are skipped, and so are rows whose card
                ' wasn't confirmed. Neither kind takes a sale id.
                If ((ClienteValido = 1) And (IsNumeric(Codigo) = True)) Then
                    ' Each recorded row gets the next id, as its own sale. With a service marker
                    ' of 500, the first three recorded rows get 501, 502 and 503.
                    ultimaVenta = ultimaVenta + 1
                    If MenuTarjeta.CNNoValido(Codigo) = True Then
                        Dim Puntos As Decimal
                        Puntos = MenuTarjeta.PuntosXEuros(Codigo, FechaVenta, Tarjeta)
                        Puntos = MenuTarjeta.PuntosXEurosExtras(Puntos, FechaVenta, Cantidad)
                        Dim CosteLinea As Decimal
                        ' For 2 units at 3.50 the line cost is 7.00. A positive SaldoExtraOfertas
                        ' replaces it outright.
                        CosteLinea = Cantidad * Pvp
                        If (SaldoExtraOfertas > 0) Then
                            CosteLinea = FormatNumber(SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                        End If
                        If (AplicarRestoLineas = 1) And (Puntos <> 1) Then
                            ' When the queue is full it doubles. With 10 slots (indexes 0 to 9),
                            ' the eleventh entry finds NumeroRestoLineas 10 above 9, and the
                            ' vectors grow to indexes 0 to 20.
                            If NumeroRestoLineas > UBound(VectorTotal) Then
                                ReDim Preserve VectorIdVenta(2 * NumeroRestoLineas), VectorTotal(2 * NumeroRestoLineas), VectorTarjeta(2 * NumeroRestoLineas), VectorPuntos(2 * NumeroRestoLineas)
                            End If
                            VectorTotal(NumeroRestoLineas) = 0
                            VectorPuntos(NumeroRestoLineas) = Puntos
                            VectorTarjeta(NumeroRestoLineas) = Tarjeta
                            VectorIdVenta(NumeroRestoLineas) = ultimaVenta
                            NumeroRestoLineas = NumeroRestoLineas + 1
                        End If
                        Dim TotalArticulos As Integer
                        Dim NombreArticulo As String
                        TotalArticulos = 0
                        NombreArticulo = ""
                        ' The name lookup goes through the same local web service. If the answer
                        ' is not OK, the line is sent with an empty description.
                        Sql = ServidorWebLocal & "?NombreODBC=zalrotor&Sql=SELECT NOMBRE FROM Articulos.dbf Where CODIGO ='" & Codigo & "'"
                        Dim TablaXmlDes As New Xml.XmlDocument
                        Dim NodoPrincipalDes As Xml.XmlNodeList
                        TablaXmlDes.Load(Sql)
                        NodoPrincipalDes = TablaXmlDes.SelectNodes("/TablaXml/Resultado")
                        If (NodoPrincipalDes.Item(0).InnerText = "OK") Then
                            NodoPrincipalDes = TablaXmlDes.SelectNodes("/TablaXml/TotalCampos")
                            TotalArticulos = NodoPrincipalDes.Item(0).InnerText
                            NombreArticulo = LTrim(RTrim(TablaXmlDes.SelectNodes("/TablaXml/Campo1/nombre").Item(0).InnerText))
                        End If
                        ' No discount is sent, so gross and net are both Cantidad*Pvp. PuntosLinea
                        ' is Puntos*CosteLinea to 2 decimals, and the last amount is
                        ' RelacionPuntosEuros times that product to 4 decimals. A factor of 1 on
                        ' 7.00 with a ratio of 0.1 gives 7.00 and 0.7.
                        GrabarLineaVenta(Vendedor, "", ultimaVenta, 0, FechaVenta, IdFarmacia, Tarjeta, OrdenLinea, Codigo, Strings.Left(QuitarSignos(NombreArticulo), 80), Cantidad, Replace(FormatNumber(Pvp, 2, , , TriState.False), ",", "."), FormatNumber(Cantidad * Pvp, 2, , , TriState.False), FormatNumber(0, 2, , , TriState.False), FormatNumber(Cantidad * Pvp, 2, , , TriState.False), FormatNumber(Puntos * CosteLinea, 2, , , TriState.False), RelacionPuntosEuros * FormatNumber(Puntos * CosteLinea, 4, , , TriState.False), 1)
                    ElseIf (CanjeoAutomatico = 1) And (CodigoCanjeoAutomatico = Codigo) And (Cantidad = -1) Then
                        GrabarCanjeo(IdFarmacia, ultimaVenta, FormatNumber(Cantidad * Pvp, 2, , , TriState.False), Tarjeta, Vendedor)
                    Else
                        ' Any other such code is sent as the generic product with zero points and
                        ' zero discount.
                        GrabarLineaVenta(Vendedor, "", ultimaVenta, 0, FechaVenta, IdFarmacia, Tarjeta, OrdenLinea, "PRODUC", "OTROS PRODUCTOS", Cantidad, Replace(FormatNumber(Pvp, 2, , , TriState.False), ",", "."), FormatNumber(Cantidad * Pvp, 2, , , TriState.False), FormatNumber(0, 2, , , TriState.False), FormatNumber(Cantidad * Pvp, 2, , , TriState.False), FormatNumber(0, 2, , , TriState.False), FormatNumber(0, 4, , , TriState.False), 1)
                    End If
                End If
            Next
            ' Leftover-line entries are applied only after every row has been recorded, in the
            ' order they were queued.
            For Indice = 0 To NumeroRestoLineas - 1
                Call MenuTarjeta.GrabarAplicarRestoLineas(VectorIdVenta(Indice), VectorTotal(Indice), VectorPuntos(Indice), VectorTarjeta(Indice))
            Next
        End If
        ' The marker is written with id 0 and the date of the last row read, as soon as any row
        ' was read.
        If (LineasGrabadasTotales > 0) Then
            GrabarMarcadorLineaVenta(0, IdFarmacia, FechaUltVenta)
        End If
    End Sub
    ''' <summary>
    ''' Sends one sale line to the service as query-string fields, and logs any failure rather than
    ''' throwing it. The parameters are declared without a type, so they are Object and callers pass
    ''' numbers or text. The amount fields have any dot replaced by a comma, so "3.50" goes out as
    ''' "3,50".
    ''' </summary>
    Sub GrabarLineaVenta(ByVal IdVendedor, ByVal IdUsuario, ByVal IdVenta, ByVal Manual, ByVal Fecha, ByVal IdFarmacia, ByVal NumeroTarjeta, ByVal IdLinea, ByVal Codigo, ByVal Descripcion, ByVal Cantidad, ByVal Pvp, ByVal ImporteBruto, ByVal Descuento, ByVal ImporteNeto, ByVal PuntosLinea, ByVal CosteLinea, ByVal Activa)
        Dim EnlaceApi As String
        ' Set first so the Catch can log it even when the failure happens before the link is
        ' built.
        EnlaceApi = ""
        Try
            Dim FechaApi As String
            ' FechaApiSql is handed the year, month, day, hour, minute and second as separate
            ' values.
            FechaApi = FechaApiSql(Year(Fecha), Month(Fecha), Fecha.Day.ToString, Hour(Fecha), Minute(Fecha), Second(Fecha))
            EnlaceApi = WebApiZalrotor & "GrabarLineaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
            EnlaceApi = EnlaceApi & "&IdVendedor=" & IdVendedor & ""
            EnlaceApi = EnlaceApi & "&IdUsuario=" & IdUsuario & ""
            EnlaceApi = EnlaceApi & "&IdVenta=" & IdVenta & ""
            EnlaceApi = EnlaceApi & "&Manual=" & Manual & ""
            EnlaceApi = EnlaceApi & "&Fecha=" & FechaApi & ""
            EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & NumeroTarjeta & ""
            EnlaceApi = EnlaceApi & "&IdLinea=" & IdLinea & ""
            EnlaceApi = EnlaceApi & "&Codigo=" & Codigo & ""
            ' The description goes through QuitarSignos here even when the caller has already
            ' applied it.
            EnlaceApi = EnlaceApi & "&Descripcion=" & QuitarSignos(Descripcion) & ""
            EnlaceApi = EnlaceApi & "&Cantidad=" & Cantidad & ""
            EnlaceApi = EnlaceApi & "&Pvp=" & Replace(Pvp, ".", ",") & ""
            EnlaceApi = EnlaceApi & "&ImporteBruto=" & Replace(ImporteBruto, ".", ",") & ""
            EnlaceApi = EnlaceApi & "&Descuento=" & Replace(Descuento, ".", ",") & ""
            EnlaceApi = EnlaceApi & "&ImporteNeto=" & Replace(ImporteNeto, ".", ",") & ""
            EnlaceApi = EnlaceApi & "&PuntosLinea=" & Replace(PuntosLinea, ".", ",") & ""
            EnlaceApi = EnlaceApi & "&CosteLinea=" & Replace(CosteLinea, ".", ",") & ""
            EnlaceApi = EnlaceApi & "&Activa=" & Activa & ""
            ' The hash covers only the connection fields, in the same order as the IdUltimaVenta
            ' request, and none of the line values.
            Dim CadenaSeguridad As String = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            Dim DocXml As New Xml.XmlDocument
            DocXml.Load(EnlaceApi)
            Dim NodoXml As Xml.XmlNodeList
            NodoXml = DocXml.SelectNodes("/ApiZalrotor/datos/Resultado")
            ' A non-OK answer is only logged. The caller is not told and carries on with its next
            ' line.
            If (NodoXml.Item(0).InnerText <> "OK") Then
                ErrorGeneral("FALLA EXPORTACIONES GRABAR LINEA VENTA. Enlace Api:" & EnlaceApi & "", 1)
            End If
        Catch ex As Exception
            ErrorGeneral("FALLA EXPORTACIONES GRABAR LINEA VENTA(2). Enlace Api:" & EnlaceApi & ". " & ex.ToString & "", 1)
        End Try

    End Sub

End Class
