' Exports sales lines for loyalty-card customers from a Unycop database over ODBC and records
' points for them. ActualizarPuntosUnycopODBC first asks the web service for the last exported
' sale id; if the service does not answer OK, it uses the newest sale in Ventas and writes a
' marker line instead. It then reads up to RegistrosExportacionLineaVenta sale lines after that id
' within the current year. For each sale it looks up the client's card and confirms it with the
' service, then buffers one output line per card row in parallel arrays. Buffered lines and
' rest-lines entries are written only after the sales reader closes, and the stored marker then
' moves to the last sale read.
Imports System.Xml
Imports MySql.Data.MySqlClient
Imports System.Data.Odbc

Partial Public Class principal
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Uses shared settings from variables and RegistrosExportacionLineaVenta, the row limit that
    ''' also sizes every buffer. Its only output is through GrabarLineaVenta, GrabarCanjeo,
    ''' GrabarAplicarRestoLineas and GrabarMarcadorLineaVenta; nothing is returned.
    ''' </summary>
    Public Sub ActualizarPuntosUnycopODBC()
        ' These arrays run in parallel: index i across all of them describes one output line, and
        ' CounterExportadas is how many entries are in use.
        Dim IdVendedor() As Object
        Dim IdVenta() As Object
        Dim IdArticulo() As Object
        Dim Cantidad() As Object
        Dim Manual() As Object
        Dim Descripcion() As Object
        Dim Pvp() As Object
        Dim ImporteBruto() As Object
        Dim Descuento() As Object
        Dim ImporteNeto() As Object
        Dim Fecha() As Object
        Dim IdLinea() As Object
        Dim PuntosLinea() As Object
        Dim CosteLinea() As Object
        Dim Activa() As Object

        Dim SQLOdbcVentas As String
        Dim ConexionOdbc As OdbcConnection
        Dim LectorVentas As OdbcDataReader
        Dim ComandoOdbc As OdbcCommand

        Dim NumeroTarjetaCliente As String
        Dim NumeroTarjeta() As Object
        Dim UltimaVentaGrabar As Decimal

        Dim DescripcionArticulo As String
        Dim SQLOdbcClientes As String
        Dim ConexionCliente As OdbcConnection
        Dim LectorClientes As OdbcDataReader
        Dim ComandoClientes As OdbcCommand
        Dim FechaHoy As Date = Now
        Dim AnioVenta As Integer = Year(FechaHoy)

        Dim SQLDescripcionArticulo As String
        Dim ConexionArticuloODBC As OdbcConnection
        Dim LectorArticulo As OdbcDataReader
        Dim ComandoArticulo As OdbcCommand
        ' Declared with upper bound RegistrosExportacionLineaVenta, so they hold one more slot
        ' than the query can return rows, and NumeroRestoLineas can never index past the end.
        Dim ArrayRestoTotal(RegistrosExportacionLineaVenta) As Object
        Dim ArrayRestoPuntos(RegistrosExportacionLineaVenta) As Object
        Dim ArrayRestoTarjeta(RegistrosExportacionLineaVenta) As Object
        Dim ArrayRestoIdVenta(RegistrosExportacionLineaVenta) As Object
        Dim NumeroRestoLineas As Integer
        Dim Puntos As Decimal
        Dim FechaVenta As Date

        Dim Linea As Integer
        Dim CounterExportadas As Integer
        Dim TarjetaValida As Integer
        ' IdVentaLeida ends as the Id_Venta of the last row read, PrimeraVenta holds the first
        ' row's id, and CounterProcesadas counts every row read, card or not; the three drive the
        ' trimming and the marker after the loop.
        Dim IdVentaLeida As Decimal
        Dim PrimeraVenta As Decimal
        Dim CounterProcesadas As Integer
        Dim EnlaceApi As String

        ' The query string carries server, catalog and key, and more parameters are appended
        ' inside the Try so a failure while building them is also logged.
        EnlaceApi = variables.WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        Try

            EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            Dim CadenaSeguridad As String = ""
            ' The hash covers server, catalog, pharmacy, super group and key in this exact order
            ' and is sent alongside the plain values.
            CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            EnlaceApi = EnlaceApi & "&Unycop=SI"
            Dim DocXml As XmlDocument = New XmlDocument()
            ' XmlDocument.Load fetches the URL and parses the reply; a network error, bad XML or a
            ' missing Resultado node throws into the outer Catch.
            DocXml.Load(EnlaceApi)
            Dim NodeList As XmlNodeList
            NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/Resultado")
            If NodeList.Item(0).InnerText = "OK" Then
                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                variables.IdUltimaVenta = NodeList.Item(0).InnerText
            Else
                Try
                    ' Fallback start point: the newest sale by Fecha, so older sales that were
                    ' never exported are skipped by the query below.
                    SQLOdbcVentas = "SELECT Top 1 Id_Venta,Fecha FROM Ventas Order by Fecha Desc;"
                    ConexionOdbc = New OdbcConnection(CadenaUnycopODBC("Ventas"))
                    ComandoOdbc = New OdbcCommand(SQLOdbcVentas, ConexionOdbc)
                    ConexionOdbc.Open()
                    LectorVentas = ComandoOdbc.ExecuteReader()
                    If LectorVentas.Read() Then
                        variables.IdUltimaVenta = LectorVentas.Item("Id_Venta")
                    Else
                        ' An empty Ventas table starts the export from id 0, so every sale in the
                        ' year range qualifies.
                        variables.IdUltimaVenta = 0
                    End If
                    ConexionOdbc.Close()
                    LectorVentas.Close()
                    ComandoOdbc.Dispose()
                    ConexionOdbc.Dispose()
                    Dim FechaMarcador As Date = Now
                    ' Records the chosen starting id as a marker line with placeholder values, so
                    ' later calls to the service can return it.
                    GrabarLineaVenta(0, "", variables.IdUltimaVenta, 0, FechaMarcador, variables.IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 1, "MARCAR", "MARCADOR", 100, 100, 100, 100, 100, 100, 100, 1)

                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES. UNYCOP ODBC GRABANDO PRIMER MARCADOR. EnlaceApi:" & ex.ToString & EnlaceApi, 1)
                End Try
            End If
        Catch ex As Exception
            ' IdUltimaVenta keeps whatever value it held before this call.
            ErrorGeneral("ERROR EXPORTACIONES. UNYCOP ODBC BUSCANDO IDULTIMAVENTA. EnlaceApi:" & EnlaceApi, 1)
        End Try

        ' All working state is reset on each call, and ReDim clears the buffers, so nothing
        ' carries over between runs.
        UltimaVentaGrabar = 0
        CounterExportadas = 0
        Linea = 0
        NumeroTarjetaCliente = ""
        TarjetaValida = 0
        ReDim IdVendedor(RegistrosExportacionLineaVenta)
        ReDim IdVenta(RegistrosExportacionLineaVenta)
        ReDim Manual(RegistrosExportacionLineaVenta)
        ReDim NumeroTarjeta(RegistrosExportacionLineaVenta)
        ReDim Cantidad(RegistrosExportacionLineaVenta)
        ReDim Descripcion(RegistrosExportacionLineaVenta)
        ReDim Pvp(RegistrosExportacionLineaVenta)
        ReDim ImporteBruto(RegistrosExportacionLineaVenta)
        ReDim Descuento(RegistrosExportacionLineaVenta)
        ReDim ImporteNeto(RegistrosExportacionLineaVenta)
        ReDim Fecha(RegistrosExportacionLineaVenta)
        ReDim IdLinea(RegistrosExportacionLineaVenta)
        ReDim PuntosLinea(RegistrosExportacionLineaVenta)
        ReDim CosteLinea(RegistrosExportacionLineaVenta)
        ReDim Activa(RegistrosExportacionLineaVenta)
        ReDim IdArticulo(RegistrosExportacionLineaVenta)

        ' Amount columns (PVP, Importe, DescLin) are read as cents and divided by 100 further
        ' down.
        SQLOdbcVentas = "SELECT Top " & RegistrosExportacionLineaVenta & " Ventas.Id_Venta,Id_Farmaco,Vendedor,Cliente,Fecha,Cantidad,PVP,Lineas_Venta.Importe,Lineas_Venta.DescLin "
        SQLOdbcVentas = SQLOdbcVentas & " FROM Ventas INNER JOIN Lineas_Venta "
        SQLOdbcVentas = SQLOdbcVentas & " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
        SQLOdbcVentas = SQLOdbcVentas & " where (Tipo = 1 OR Tipo = 2 OR Tipo = 3) "
        ' The date window runs from January 1 of the current year through midnight of the next
        ' January 1, both ends included. Rows before that, even with a higher Id_Venta, are not
        ' read.
        SQLOdbcVentas = SQLOdbcVentas & " And  Ventas.Id_Venta > ? And Fecha >=#01/01/" & AnioVenta & "#" & " And Fecha <=#01/01/" & AnioVenta + 1 & "# "
        SQLOdbcVentas = SQLOdbcVentas & " AND Cliente > 0 "
        ' Ordering by Id_Venta keeps each sale's lines together, which the change-of-sale test
        ' below depends on.
        SQLOdbcVentas = SQLOdbcVentas & " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"
        'Conexion con Unycop Ventas
        ConexionOdbc = New OdbcConnection(CadenaUnycopODBC("Ventas"))
        ComandoOdbc = New OdbcCommand(SQLOdbcVentas, ConexionOdbc)
        ' ODBC binds by position to the single ? marker, so the parameter name is not used.
        ' InvariantCulture lets a numeric string from the XML reply convert without regional
        ' separators.
        ComandoOdbc.Parameters.Add("@IdUltimaVenta", OdbcType.Decimal).Value = Convert.ToDecimal(variables.IdUltimaVenta, System.Globalization.CultureInfo.InvariantCulture)
        ConexionOdbc.Open()
        LectorVentas = ComandoOdbc.ExecuteReader()
        While LectorVentas.Read()
            IdVentaLeida = LectorVentas.Item("Id_Venta")
            CounterProcesadas = CounterProcesadas + 1
            ' Keeping the first id lets the trimming step tell whether more than one sale was
            ' read.
            If CounterProcesadas = 1 Then PrimeraVenta = IdVentaLeida
            ' UltimaVentaGrabar starts at 0, so the first row always triggers the client lookup.
            ' After that it runs once per sale, and all rows of a sale share the card result.
            If Not (UltimaVentaGrabar = LectorVentas.Item("Id_Venta")) Then
                UltimaVentaGrabar = LectorVentas.Item("Id_Venta")
                TarjetaValida = 0
                NumeroTarjetaCliente = ""


                'comprobar si el cliente tiene tarjeta
                'Buscar Si el Cliente es de la Tarjeta 
                SQLOdbcClientes = "SELECT Top 1 " & variables.CampoTarjetaUnycoop & "," & variables.CampoTarjetaUnycoop2 & "," & variables.CampoTarjetaUnycoop3 & "," & variables.CampoTarjetaUnycoop4 & " FROM Clientes Where (" & variables.CampoTarjetaUnycoop & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop2 & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop3 & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop4 & " Like '" & variables.InicioTarjetas & "%')And Id_Cliente = " & LectorVentas.Item("Cliente")
                Try
                    ConexionCliente = New OdbcConnection(CadenaUnycopODBC("Clientes"))
                    ComandoClientes = New OdbcCommand(SQLOdbcClientes, ConexionCliente)
                    ConexionCliente.Open()
                    LectorClientes = ComandoClientes.ExecuteReader()
                    If (LectorClientes.Read()) Then
                        ' Takes the first of fields one to three whose length equals
                        ' LongitudTarjeta and that starts with the prefix. For example, with
                        ' prefix 99 and length 13, a 13-character value starting 99 in field two
                        ' wins when field one is blank.
                        If Len(LectorClientes.Item(variables.CampoTarjetaUnycoop) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(LectorClientes.Item(variables.CampoTarjetaUnycoop), Len(variables.InicioTarjetas)) Then
                            NumeroTarjetaCliente = LectorClientes.Item(variables.CampoTarjetaUnycoop)
                        ElseIf Len(LectorClientes.Item(variables.CampoTarjetaUnycoop2) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(LectorClientes.Item(variables.CampoTarjetaUnycoop2), Len(variables.InicioTarjetas)) Then
                            NumeroTarjetaCliente = LectorClientes.Item(variables.CampoTarjetaUnycoop2)
                        ElseIf Len(LectorClientes.Item(variables.CampoTarjetaUnycoop3) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(LectorClientes.Item(variables.CampoTarjetaUnycoop3), Len(variables.InicioTarjetas)) Then
                            NumeroTarjetaCliente = LectorClientes.Item(variables.CampoTarjetaUnycoop3)
                        Else
                            ' The fourth field is taken without the length and prefix test; the
                            ' check before export still applies to whatever number ends up in
                            ' NumeroTarjetaCliente.
                            NumeroTarjetaCliente = LectorClientes.Item(variables.CampoTarjetaUnycoop4)
                        End If
                        Try
                            ' Asks the service whether this card belongs to a registered customer
                            ' of the pharmacy and group.
                            EnlaceApi = variables.WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
                            EnlaceApi = EnlaceApi & "&IdFarmacia=" & variables.IdFarmacia & ""
                            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
                            EnlaceApi = EnlaceApi & "&IdGrupo=" & variables.IdGrupo & ""
                            EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & NumeroTarjetaCliente & ""
                            Dim CadenaSeguridad As String = ""
                            ' The hash order here differs from the first call: ApiKey comes before
                            ' IdSuperGrupo, and IdGrupo and the card number are appended.
                            CadenaSeguridad = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & variables.IdGrupo & NumeroTarjetaCliente)
                            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                            Dim DocXml As XmlDocument = New XmlDocument()
                            DocXml.Load(EnlaceApi)
                            Dim NodeList As XmlNodeList
                            NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/Resultado")
                            ' TarjetaValida becomes 1 only when the service answers OK, and the
                            ' card number is then replaced by the one the service returns.
                            If NodeList.Item(0).InnerText = "OK" Then
                                NodeList = DocXml.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                                TarjetaValida = 1
                                NumeroTarjetaCliente = NodeList.Item(0).InnerText
                            Else
                                TarjetaValida = 0
                            End If
                        Catch ex As Exception
                            ' On an exception TarjetaValida stays at 0 from the reset above, so no
                            ' lines of this sale are exported as card lines.
                            ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. ENLACE API:" & EnlaceApi, 1)
                        End Try
                    End If
                    ConexionCliente.Close()
                    LectorClientes.Close()
                    ComandoClientes.Dispose()
                    ConexionCliente.Dispose()
                Catch ExC As Exception
                    ErrorGeneral("FALLA ACTUALIZAR PUNTOS UNYCOP ODBC -  BUSCANDO CLIENTE EN UNYCOP. SQL=" & SQLOdbcClientes & ExC.ToString, 1)
                End Try
                'codigo=0 - No es cliente, No tiene tarjeta
                'codigo=1 - Si Es cliente, si tiene tarjeta 
                Linea = 1
            End If
            ' A row is exported only for a service-confirmed card that also has the configured
            ' length and prefix; rows of sales without one are read but produce no line.
            If TarjetaValida = 1 And Len(NumeroTarjetaCliente) = variables.LongitudTarjeta And variables.InicioTarjetas = Strings.Left(NumeroTarjetaCliente, Len(variables.InicioTarjetas)) Then
                'Es tarjeta de fidelizacion, Actualizar puntos del cliente
                CounterExportadas = CounterExportadas + 1
                ' Puntos stays 1 when no rate is computed, and 1 is also the value the rest-lines
                ' rule treats as no special rate.
                Puntos = 1
                FechaVenta = LectorVentas.Item("Fecha")
                ' When MenuTarjeta.CNNoValido returns True for the six-character code, the row
                ' earns points and keeps its real product data. Otherwise it becomes a redemption
                ' or a generic zero-point line.
                If MenuTarjeta.CNNoValido(Ajustar6(LectorVentas.Item("Id_Farmaco"))) Then
                    ' The base rate depends on product, sale date and card, and PuntosXEurosExtras
                    ' then adjusts it by date and quantity.
                    Puntos = MenuTarjeta.PuntosXEuros(Ajustar6(LectorVentas.Item("Id_Farmaco")), FechaVenta, NumeroTarjetaCliente)
                    Puntos = MenuTarjeta.PuntosXEurosExtras(Puntos, FechaVenta, LectorVentas.Item("Cantidad"))
                    Dim ImporteTotalLineaEuros As Decimal
                    ' Amounts are in cents: Importe 1250 with DescLin 250 gives (1250 - 250) / 100
                    ' = 10 euros.
                    ImporteTotalLineaEuros = ((LectorVentas.Item("Importe") - LectorVentas.Item("DescLin")) / 100)
                    If variables.SaldoExtraOfertas > 0 Then
                        ' A positive SaldoExtraOfertas replaces the line amount, formatted to two
                        ' decimals, as the base for points and cost.
                        ImporteTotalLineaEuros = FormatNumber(variables.SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                    End If
                    ' Only rows with a rate other than 1 are queued for GrabarAplicarRestoLineas,
                    ' each with a total of 0 and its own sale id so trimming can drop them.
                    If variables.AplicarRestoLineas = 1 And Puntos <> 1 Then
                        ArrayRestoTotal(NumeroRestoLineas) = 0
                        ArrayRestoPuntos(NumeroRestoLineas) = Puntos
                        ArrayRestoTarjeta(NumeroRestoLineas) = NumeroTarjetaCliente
                        ArrayRestoIdVenta(NumeroRestoLineas) = LectorVentas.Item("Id_Venta")
                        NumeroRestoLineas = NumeroRestoLineas + 1
                    End If
                    DescripcionArticulo = ""
                    ' A missing product leaves the description empty; a failed query is logged and
                    ' the line is still exported.
                    SQLDescripcionArticulo = "SELECT Top 1 Denominacion FROM Farmacos Where Id_Farmaco = " & LectorVentas.Item("Id_Farmaco")
                    Try

                        ConexionArticuloODBC = New OdbcConnection(CadenaUnycopODBC("Farmacos"))
                        ComandoArticulo = New OdbcCommand(SQLDescripcionArticulo, ConexionArticuloODBC)
                        ConexionArticuloODBC.Open()
                        LectorArticulo = ComandoArticulo.ExecuteReader()
                        If LectorArticulo.Read Then
                            DescripcionArticulo = LectorArticulo.Item("Denominacion")
                        End If
                        ConexionArticuloODBC.Close()
                        LectorArticulo.Close()
                        ComandoArticulo.Dispose()
                        ConexionArticuloODBC.Dispose()
                    Catch ext As Exception
                        ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOS UNYCOP ODBC -  DENOMINACION. SQL=" & SQLDescripcionArticulo & ext.ToString, 1)
                    End Try


                    ' CounterExportadas was already incremented for this row, so the entry goes
                    ' into slot CounterExportadas - 1.
                    IdVendedor(CounterExportadas - 1) = LectorVentas.Item("Vendedor")
                    IdVenta(CounterExportadas - 1) = LectorVentas.Item("Id_Venta")
                    Manual(CounterExportadas - 1) = 0
                    Fecha(CounterExportadas - 1) = FechaVenta
                    NumeroTarjeta(CounterExportadas - 1) = NumeroTarjetaCliente
                    IdLinea(CounterExportadas - 1) = Linea
                    IdArticulo(CounterExportadas - 1) = Ajustar6(LectorVentas.Item("Id_Farmaco"))
                    ' Signs are stripped before the 80-character cut.
                    Descripcion(CounterExportadas - 1) = Microsoft.VisualBasic.Left(QuitarSignos(DescripcionArticulo), 80)
                    Cantidad(CounterExportadas - 1) = LectorVentas.Item("Cantidad")
                    ' FormatNumber with -1 decimals uses the regional default and no digit
                    ' grouping, so these values are stored as strings in the Object arrays.
                    Pvp(CounterExportadas - 1) = FormatNumber(LectorVentas.Item("PVP") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ImporteBruto(CounterExportadas - 1) = FormatNumber(LectorVentas.Item("Importe") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    Descuento(CounterExportadas - 1) = FormatNumber(LectorVentas.Item("DescLin") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ImporteNeto(CounterExportadas - 1) = FormatNumber(((LectorVentas.Item("Importe") - LectorVentas.Item("DescLin")) / 100), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ' Points are the rate times the line amount in euros. For example, a rate of
                    ' 1.5 on 10 euros gives 15. CosteLinea scales that value, rounded to four
                    ' decimals, by RelacionPuntosEuros.
                    PuntosLinea(CounterExportadas - 1) = FormatNumber(Puntos * ImporteTotalLineaEuros, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    CosteLinea(CounterExportadas - 1) = variables.RelacionPuntosEuros * FormatNumber(Puntos * ImporteTotalLineaEuros, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    Activa(CounterExportadas - 1) = 1
                Else
                    Dim CodigoAjustado As String
                    Dim CantidadItem As String
                    CodigoAjustado = Ajustar6(LectorVentas.Item("Id_Farmaco"))
                    CantidadItem = LectorVentas.Item("Cantidad")
                    ' CantidadItem is a String, so the -1 test is a text comparison against the
                    ' quantity as read.
                    If variables.CanjeoAutomatico = 1 And variables.CodigoCanjeoAutomatico = CodigoAjustado And CantidadItem = "-1" Then
                        ' A redemption records no line, so it gives its slot back.
                        CounterExportadas = CounterExportadas - 1
                        ' The redeemed value is Cantidad × PVP / 100, negative for a -1 quantity:
                        ' PVP 500 gives -5.
                        GrabarCanjeo(variables.IdFarmacia, LectorVentas.Item("Id_Venta"), FormatNumber((LectorVentas.Item("Cantidad") * LectorVentas.Item("PVP")) / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False), NumeroTarjetaCliente, LectorVentas.Item("Vendedor"))
                    Else
                        IdVendedor(CounterExportadas - 1) = LectorVentas.Item("Vendedor")
                        IdVenta(CounterExportadas - 1) = LectorVentas.Item("Id_Venta")
                        Manual(CounterExportadas - 1) = 0
                        Fecha(CounterExportadas - 1) = FechaVenta
                        NumeroTarjeta(CounterExportadas - 1) = NumeroTarjetaCliente
                        IdLinea(CounterExportadas - 1) = Linea
                        ' Non-point rows share the fixed code PRODUC and a generic description
                        ' instead of the real product.
                        IdArticulo(CounterExportadas - 1) = "PRODUC"
                        Descripcion(CounterExportadas - 1) = "OTROS PRODUCTOS"
                        Cantidad(CounterExportadas - 1) = LectorVentas.Item("Cantidad")
                        Pvp(CounterExportadas - 1) = FormatNumber(LectorVentas.Item("PVP") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        ' Gross and net come from Cantidad × PVP rather than Importe, with no
                        ' discount: Cantidad 2 at PVP 350 gives 7.
                        ImporteBruto(CounterExportadas - 1) = FormatNumber((LectorVentas.Item("Cantidad") * LectorVentas.Item("PVP")) / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Descuento(CounterExportadas - 1) = FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        ImporteNeto(CounterExportadas - 1) = FormatNumber((LectorVentas.Item("Cantidad") * LectorVentas.Item("PVP")) / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        PuntosLinea(CounterExportadas - 1) = FormatNumber(0, -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        CosteLinea(CounterExportadas - 1) = FormatNumber(0, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Activa(CounterExportadas - 1) = 1
                    End If
                End If
                ' Every card row advances the line number, including redemptions, so a redemption
                ' leaves a gap in IdLinea within its sale.
                Linea = Linea + 1
            End If
        End While
        ' Writing starts only after this reader is closed, so a failure in the loop writes nothing
        ' and leaves the marker unmoved.
        ConexionOdbc.Close()
        LectorVentas.Close()
        ComandoOdbc.Dispose()
        ConexionOdbc.Dispose()
        ' When the Top limit ended the read inside a sale that is not the only one read, that
        ' sale's lines are left for the next run, and the marker stays before it.
        If CounterProcesadas = RegistrosExportacionLineaVenta And IdVentaLeida <> PrimeraVenta Then
            ' Drops the buffered lines of the cut sale from the end; rows are in Id_Venta order,
            ' so they are always the last entries.
            Do While CounterExportadas > 0 AndAlso IdVenta(CounterExportadas - 1) = IdVentaLeida : CounterExportadas -= 1 : Loop
            ' Rest-lines entries of the same sale are dropped the same way.
            Do While NumeroRestoLineas > 0 AndAlso ArrayRestoIdVenta(NumeroRestoLineas - 1) = IdVentaLeida : NumeroRestoLineas -= 1 : Loop
            ' The query reads Id_Venta greater than the marker, so storing one less re-reads the
            ' cut sale next time. For example, if the limit stops inside sale 14 after sales 10 to
            ' 13, the marker becomes 13.
            IdVentaLeida = IdVentaLeida - 1
        End If
        ' Only the first CounterExportadas slots are written; slots past that may hold trimmed
        ' data and are ignored.
        For index = 0 To CounterExportadas - 1
            GrabarLineaVenta(IdVendedor(index), "", IdVenta(index), Manual(index), Fecha(index), variables.IdFarmacia, NumeroTarjeta(index), IdLinea(index), IdArticulo(index), Descripcion(index), Cantidad(index), Pvp(index), ImporteBruto(index), Descuento(index), ImporteNeto(index), PuntosLinea(index), CosteLinea(index), Activa(index))
        Next
        ' Runs after all lines are written, one call per queued entry.
        For IndexAux = 0 To NumeroRestoLineas - 1
            MenuTarjeta.GrabarAplicarRestoLineas(ArrayRestoIdVenta(IndexAux), ArrayRestoTotal(IndexAux), ArrayRestoPuntos(IndexAux), ArrayRestoTarjeta(IndexAux))
        Next
        ' The marker moves to the Id_Venta of the last row read (or the one before it when the Top
        ' limit cut that sale), including sales that had no card.
        ' It only moves when at least one row came back, so a run with no new sales leaves it
        ' unchanged.
        If CounterProcesadas > 0 Then
            ' An id of 0 or less is never stored as the marker.
            If IdVentaLeida > 0 Then
                GrabarMarcadorLineaVenta(IdVentaLeida, variables.IdFarmacia, 0)
            End If
        End If

    End Sub

End Class
