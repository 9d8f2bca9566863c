Imports System.Xml
Imports MySql.Data.MySqlClient
Imports System.Data.Odbc

Partial Public Class principal
    Inherits System.Windows.Forms.Form
    Public Sub ActualizarPuntosUnycopODBC()
        Dim NumeroTarjeta() As Object
        Dim IdVenta() As Object
        Dim IdArticulo() As Object
        Dim Cantidad() As Object
        Dim Descripcion() As Object
        Dim PrecioVenta() As Object
        Dim PrecioCompra() As Object
        Dim DescuentoPorcentaje() As Object
        Dim DescuentoEuros() As Object
        Dim Importe() As Object
        Dim Fecha() As Object
        Dim Vendedor() As Object
        Dim PuntosConseguidos() As Object
        Dim ClienteValido() As Object
        Dim LineasValidas() As Object

        Dim SQLOdbcVentas As String
        Dim ConexionOdbc As OdbcConnection
        Dim DataAdapterOdbc As OdbcDataReader
        Dim ComandoOdbc As OdbcCommand

        Dim NumeroTarjetaCliente As String
        Dim Descripcion2() As Object
        Dim UltimaVentaGrabar As Decimal

        Dim DescripcionArticulo As String
        Dim SQLOdbcClientes As String
        Dim ConexionCliente As OdbcConnection
        Dim DataAdapterClientes As OdbcDataReader
        Dim ComandoClientes As OdbcCommand
        Dim FechaVenta As Date = Now
        Dim AnioVenta As Integer = Year(FechaVenta)

        Dim SQLDescripcionArticulo As String
        Dim ConexionArticuloODBC As OdbcConnection
        Dim DataAdapterArticulo As OdbcDataReader
        Dim ComandoArticulo As OdbcCommand
        Dim ArrayRestoUltimoTicket(RegistrosExportacionLineaVenta) As Object
        Dim ArrayRestoUltimoTicketPuntos(RegistrosExportacionLineaVenta) As Object
        Dim ArrayRestoUltimoTicketTarjeta(RegistrosExportacionLineaVenta) As Object
        Dim ArrayRestoUltimoTicketIdDISC(RegistrosExportacionLineaVenta) As Object
        Dim VentasProcesadas As Integer
        Dim PuntosConseguidos2 As Decimal
        Dim FechaVenta2 As Date

        Dim Counter As Integer
        Dim CounterExportadas As Integer
        Dim code As Integer
        Dim IdVenta2 As Decimal
        Dim PrimeraVenta As Decimal
        Dim CounterProcesadas As Integer
        Dim EnlaceSql As String

        EnlaceSql = variables.WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        Try

            EnlaceSql = EnlaceSql & "&IdFarmacia=" & variables.IdFarmacia & ""
            EnlaceSql = EnlaceSql & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            Dim CadenaEncriptar2 As String = ""
            ' The hash covers these fields concatenated in this exact order, so reordering them
            ' changes the CadenaSeguridad that is sent.
            CadenaEncriptar2 = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.IdSuperGrupo & variables.ApiKey)
            EnlaceSql = EnlaceSql & "&CadenaSeguridad=" & CadenaEncriptar2 & ""
            EnlaceSql = EnlaceSql & "&Unycop=SI"
            Dim _HttpWebRequest As XmlDocument = New XmlDocument()
            _HttpWebRequest.Load(EnlaceSql)
            Dim _root As XmlNodeList
            _root = _HttpWebRequest.SelectNodes("/ApiZalrotor/datos/Resultado")
            If _root.Item(0).InnerText = "OK" Then
                _root = _HttpWebRequest.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                variables.IdUltimaVenta = _root.Item(0).InnerText
            Else
                Try
                    ' There is no remote marker, so the run starts from the newest sale by date.
                    ' Earlier sales are never exported, and an empty Ventas table starts from 0.
                    SQLOdbcVentas = "SELECT Top 1 Id_Venta,Fecha FROM Ventas Order by Fecha Desc;"
                    ConexionOdbc = New OdbcConnection(CadenaUnycopODBC("Ventas"))
                    ComandoOdbc = New OdbcCommand(SQLOdbcVentas, ConexionOdbc)
                    ConexionOdbc.Open()
                    DataAdapterOdbc = ComandoOdbc.ExecuteReader()
                    If DataAdapterOdbc.Read() Then
                        variables.IdUltimaVenta = DataAdapterOdbc.Item("Id_Venta")
                    Else
                        variables.IdUltimaVenta = 0
                    End If
                    ConexionOdbc.Close()
                    DataAdapterOdbc.Close()
                    ComandoOdbc.Dispose()
                    ConexionOdbc.Dispose()
                    Dim FechaMarcador As Date = Now
                    ' This records the starting Id_Venta as a marker line with fixed placeholder
                    ' values, the card "ZZZZZZZZZZZZZZZZZZZZZZZZ" and the article "MARCAR".
                    GrabarLineaVenta(0, "", variables.IdUltimaVenta, 0, FechaMarcador, variables.IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 1, "MARCAR", "MARCADOR", 100, 100, 100, 100, 100, 100, 100, 1)

                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES. UNYCOP ODBC GRABANDO PRIMER MARCADOR. EnlaceApi:" & ex.ToString & EnlaceSql, 1)
                End Try
            End If
        Catch ex As Exception
            ' If the web call fails, IdUltimaVenta keeps the value it already had, and the run
            ' still goes on to read sales after it.
            ErrorGeneral("ERROR EXPORTACIONES. UNYCOP ODBC BUSCANDO IDULTIMAVENTA. EnlaceApi:" & EnlaceSql, 1)
        End Try

        UltimaVentaGrabar = 0
        CounterExportadas = 0
        Counter = 0
        NumeroTarjetaCliente = ""
        code = 0
        ReDim NumeroTarjeta(RegistrosExportacionLineaVenta)
        ReDim IdVenta(RegistrosExportacionLineaVenta)
        ReDim Descripcion(RegistrosExportacionLineaVenta)
        ReDim Descripcion2(RegistrosExportacionLineaVenta)
        ReDim Cantidad(RegistrosExportacionLineaVenta)
        ReDim PrecioVenta(RegistrosExportacionLineaVenta)
        ReDim PrecioCompra(RegistrosExportacionLineaVenta)
        ReDim DescuentoPorcentaje(RegistrosExportacionLineaVenta)
        ReDim DescuentoEuros(RegistrosExportacionLineaVenta)
        ReDim Importe(RegistrosExportacionLineaVenta)
        ReDim Fecha(RegistrosExportacionLineaVenta)
        ReDim Vendedor(RegistrosExportacionLineaVenta)
        ReDim PuntosConseguidos(RegistrosExportacionLineaVenta)
        ReDim ClienteValido(RegistrosExportacionLineaVenta)
        ReDim LineasValidas(RegistrosExportacionLineaVenta)
        ReDim IdArticulo(RegistrosExportacionLineaVenta)

        SQLOdbcVentas = "SELECT Top " & RegistrosExportacionLineaVenta & " Ventas.Id_Venta,Id_Farmaco,Vendedor,Cliente,Fecha,Cantidad,PVP,Lineas_Venta.Importe,Lineas_Venta.DescLin "
        SQLOdbcVentas = SQLOdbcVentas & " FROM Ventas INNER JOIN Lineas_Venta "
        SQLOdbcVentas = SQLOdbcVentas & " ON Ventas.Id_Venta = Lineas_Venta.Id_Venta "
        SQLOdbcVentas = SQLOdbcVentas & " where (Tipo = 1 OR Tipo = 2 OR Tipo = 3) "
        ' Only sales from the current calendar year are read, from 1 January up to and including 1
        ' January of the following year, with the year taken when the run starts.
        SQLOdbcVentas = SQLOdbcVentas & " And  Ventas.Id_Venta > ? And Fecha >=#01/01/" & AnioVenta & "#" & " And Fecha <=#01/01/" & AnioVenta + 1 & "# "
        SQLOdbcVentas = SQLOdbcVentas & " AND Cliente > 0 "
        ' Ordering by Id_Venta keeps all lines of one sale together. The loop depends on this,
        ' because it looks up the card only when Id_Venta changes from the previous row.
        SQLOdbcVentas = SQLOdbcVentas & " Order by Ventas.Id_Venta, Lineas_Venta.ID_Farmaco, Lineas_Venta.Cantidad Desc"
        'Conexion con Unycop Ventas
        ConexionOdbc = New OdbcConnection(CadenaUnycopODBC("Ventas"))
        ComandoOdbc = New OdbcCommand(SQLOdbcVentas, ConexionOdbc)
        ' The ? placeholder is bound by position, so the parameter name has no effect.
        ' InvariantCulture parses the stored id the same way on any regional setting.
        ComandoOdbc.Parameters.Add("@IdUltimaVenta", OdbcType.Decimal).Value = Convert.ToDecimal(variables.IdUltimaVenta, System.Globalization.CultureInfo.InvariantCulture)
        ConexionOdbc.Open()
        DataAdapterOdbc = ComandoOdbc.ExecuteReader()
        While DataAdapterOdbc.Read()
            IdVenta2 = DataAdapterOdbc.Item("Id_Venta")
            ' This counts every row read, whether or not the sale had a card.
            CounterProcesadas = CounterProcesadas + 1
            If CounterProcesadas = 1 Then PrimeraVenta = IdVenta2
            ' UltimaVentaGrabar starts at 0 and holds the current sale, so the client and card
            ' lookup runs once per sale rather than once per line.
            If Not (UltimaVentaGrabar = DataAdapterOdbc.Item("Id_Venta")) Then
                UltimaVentaGrabar = DataAdapterOdbc.Item("Id_Venta")
                ' These are reset so that one sale's card never carries over to the next sale.
                code = 0
                NumeroTarjetaCliente = ""


                'comprobar si el cliente tiene tarjeta
                'Buscar Si el Cliente es de la Tarjeta 
                SQLOdbcClientes = "SELECT Top 1 " & variables.CampoTarjetaUnycoop & "," & variables.CampoTarjetaUnycoop2 & "," & variables.CampoTarjetaUnycoop3 & "," & variables.CampoTarjetaUnycoop4 & " FROM Clientes Where (" & variables.CampoTarjetaUnycoop & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop2 & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop3 & " Like '" & variables.InicioTarjetas & "%' OR  " & variables.CampoTarjetaUnycoop4 & " Like '" & variables.InicioTarjetas & "%')And Id_Cliente = " & DataAdapterOdbc.Item("Cliente")
                Try
                    ConexionCliente = New OdbcConnection(CadenaUnycopODBC("Clientes"))
                    ComandoClientes = New OdbcCommand(SQLOdbcClientes, ConexionCliente)
                    ConexionCliente.Open()
                    DataAdapterClientes = ComandoClientes.ExecuteReader()
                    If (DataAdapterClientes.Read()) Then
                        If Len(DataAdapterClientes.Item(variables.CampoTarjetaUnycoop) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(DataAdapterClientes.Item(variables.CampoTarjetaUnycoop), Len(variables.InicioTarjetas)) Then
                            NumeroTarjetaCliente = DataAdapterClientes.Item(variables.CampoTarjetaUnycoop)
                        ElseIf Len(DataAdapterClientes.Item(variables.CampoTarjetaUnycoop2) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(DataAdapterClientes.Item(variables.CampoTarjetaUnycoop2), Len(variables.InicioTarjetas)) Then
                            NumeroTarjetaCliente = DataAdapterClientes.Item(variables.CampoTarjetaUnycoop2)
                        ElseIf Len(DataAdapterClientes.Item(variables.CampoTarjetaUnycoop3) & "") = variables.LongitudTarjeta AndAlso variables.InicioTarjetas = Strings.Left(DataAdapterClientes.Item(variables.CampoTarjetaUnycoop3), Len(variables.InicioTarjetas)) Then
                            NumeroTarjetaCliente = DataAdapterClientes.Item(variables.CampoTarjetaUnycoop3)
                        Else
                            NumeroTarjetaCliente = DataAdapterClientes.Item(variables.CampoTarjetaUnycoop4)
                        End If
                        Try
                            EnlaceSql = variables.WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & variables.ServidorTarjeta & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
                            EnlaceSql = EnlaceSql & "&IdFarmacia=" & variables.IdFarmacia & ""
                            EnlaceSql = EnlaceSql & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
                            EnlaceSql = EnlaceSql & "&IdGrupo=" & variables.IdGrupo & ""
                            EnlaceSql = EnlaceSql & "&NumeroTarjeta=" & NumeroTarjetaCliente & ""
                            Dim CadenaEncriptar As String = ""
                            ' This hash uses a different field order from the one in the
                            ' IdUltimaVenta call, and it also includes IdGrupo and the card
                            ' number.
                            CadenaEncriptar = getSHA1Hash(variables.ServidorTarjeta & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & variables.IdGrupo & NumeroTarjetaCliente)
                            EnlaceSql = EnlaceSql & "&CadenaSeguridad=" & CadenaEncriptar & ""
                            Dim _HttpWebRequest3 As XmlDocument = New XmlDocument()
                            _HttpWebRequest3.Load(EnlaceSql)
                            Dim _root3 As XmlNodeList
                            _root3 = _HttpWebRequest3.SelectNodes("/ApiZalrotor/datos/Resultado")
                            ' code becomes 1 only when the service answers OK, and the card number
                            ' is then replaced by the one the service returns.
                            If _root3.Item(0).InnerText = "OK" Then
                                _root3 = _HttpWebRequest3.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                                code = 1
                                NumeroTarjetaCliente = _root3.Item(0).InnerText
                            Else
                                code = 0
                            End If
                        Catch ex As Exception
                            ' On an exception code stays at 0 from the reset above, so no lines of
                            ' this sale are exported as card lines.
                            ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. ENLACE API:" & EnlaceSql, 1)
                        End Try
                    End If
                    ConexionCliente.Close()
                    DataAdapterClientes.Close()
                    ComandoClientes.Dispose()
                    ConexionCliente.Dispose()
                Catch ExC As Exception
                    ErrorGeneral("FALLA ACTUALIZAR PUNTOS UNYCOP ODBC -  BUSCANDO CLIENTE EN UNYCOP. SQL=" & SQLOdbcClientes & ExC.ToString, 1)
                End Try
                'codigo=0 - No es cliente, No tiene tarjeta
                'codigo=1 - Si Es cliente, si tiene tarjeta 
                Counter = 1
            End If
            ' The length and prefix are checked again because the service's number, or the
            ' unchecked fourth field, may not match them.
            If code = 1 And Len(NumeroTarjetaCliente) = variables.LongitudTarjeta And variables.InicioTarjetas = Strings.Left(NumeroTarjetaCliente, Len(variables.InicioTarjetas)) Then
                'Es tarjeta de fidelizacion, Actualizar puntos del cliente
                CounterExportadas = CounterExportadas + 1
                ' A line keeps the default rate of 1 unless CNNoValido is true, in which case
                ' PuntosXEuros and then PuntosXEurosExtras set the rate.
                PuntosConseguidos2 = 1
                FechaVenta2 = DataAdapterOdbc.Item("Fecha")
                If MenuTarjeta.CNNoValido(Ajustar6(DataAdapterOdbc.Item("Id_Farmaco"))) Then
                    PuntosConseguidos2 = MenuTarjeta.PuntosXEuros(Ajustar6(DataAdapterOdbc.Item("Id_Farmaco")), FechaVenta2, NumeroTarjetaCliente)
                    PuntosConseguidos2 = MenuTarjeta.PuntosXEurosExtras(PuntosConseguidos2, FechaVenta2, DataAdapterOdbc.Item("Cantidad"))
                    Dim ImporteTotalLineaEuros As Decimal
                    ' The database stores amounts in cents. For example, Importe 1250 and DescLin
                    ' 250 give (1250 - 250) / 100 = 10 euros for the line.
                    ImporteTotalLineaEuros = ((DataAdapterOdbc.Item("Importe") - DataAdapterOdbc.Item("DescLin")) / 100)
                    ' A positive SaldoExtraOfertas replaces the line amount completely, so every
                    ' point-earning line in the run uses that one value.
                    If variables.SaldoExtraOfertas > 0 Then
                        ImporteTotalLineaEuros = FormatNumber(variables.SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                    End If
                    ' Lines whose rate differs from the default 1 are queued and are only passed
                    ' to GrabarAplicarRestoLineas after all sales have been read.
                    If variables.AplicarRestoLineas = 1 And PuntosConseguidos2 <> 1 Then
                        ArrayRestoUltimoTicket(VentasProcesadas) = 0
                        ArrayRestoUltimoTicketPuntos(VentasProcesadas) = PuntosConseguidos2
                        ArrayRestoUltimoTicketTarjeta(VentasProcesadas) = NumeroTarjetaCliente
                        ArrayRestoUltimoTicketIdDISC(VentasProcesadas) = DataAdapterOdbc.Item("Id_Venta")
                        VentasProcesadas = VentasProcesadas + 1
                    End If
                    DescripcionArticulo = ""
                    SQLDescripcionArticulo = "SELECT Top 1 Denominacion FROM Farmacos Where Id_Farmaco = " & DataAdapterOdbc.Item("Id_Farmaco")
                    Try

                        ConexionArticuloODBC = New OdbcConnection(CadenaUnycopODBC("Farmacos"))
                        ComandoArticulo = New OdbcCommand(SQLDescripcionArticulo, ConexionArticuloODBC)
                        ConexionArticuloODBC.Open()
                        DataAdapterArticulo = ComandoArticulo.ExecuteReader()
                        If DataAdapterArticulo.Read Then
                            DescripcionArticulo = DataAdapterArticulo.Item("Denominacion")
                        End If
                        ConexionArticuloODBC.Close()
                        DataAdapterArticulo.Close()
                        ComandoArticulo.Dispose()
                        ConexionArticuloODBC.Dispose()
                    Catch ext As Exception
                        ErrorGeneral("FALLA EXPORTACIONES ACTUALIZAR PUNTOS UNYCOP ODBC -  DENOMINACION. SQL=" & SQLDescripcionArticulo & ext.ToString, 1)
                    End Try


                    ' The arrays are passed to GrabarLineaVenta by position, so their names do not
                    ' describe their contents. NumeroTarjeta holds the seller, Vendedor holds the
                    ' line number within the sale, PrecioVenta holds the description, PrecioCompra
                    ' holds the PVP, DescuentoPorcentaje holds the Importe and DescuentoEuros
                    ' holds DescLin.
                    NumeroTarjeta(CounterExportadas - 1) = DataAdapterOdbc.Item("Vendedor")
                    IdVenta(CounterExportadas - 1) = DataAdapterOdbc.Item("Id_Venta")
                    Descripcion(CounterExportadas - 1) = 0
                    Fecha(CounterExportadas - 1) = FechaVenta2
                    Descripcion2(CounterExportadas - 1) = NumeroTarjetaCliente
                    Vendedor(CounterExportadas - 1) = Counter
                    IdArticulo(CounterExportadas - 1) = Ajustar6(DataAdapterOdbc.Item("Id_Farmaco"))
                    ' The description is cut to 80 characters after QuitarSignos.
                    PrecioVenta(CounterExportadas - 1) = Microsoft.VisualBasic.Left(QuitarSignos(DescripcionArticulo), 80)
                    Cantidad(CounterExportadas - 1) = DataAdapterOdbc.Item("Cantidad")
                    ' GroupDigits is off, so the strings carry no thousands separators when they
                    ' are converted back later.
                    PrecioCompra(CounterExportadas - 1) = FormatNumber(DataAdapterOdbc.Item("PVP") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    DescuentoPorcentaje(CounterExportadas - 1) = FormatNumber(DataAdapterOdbc.Item("Importe") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    DescuentoEuros(CounterExportadas - 1) = FormatNumber(DataAdapterOdbc.Item("DescLin") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    Importe(CounterExportadas - 1) = FormatNumber(((DataAdapterOdbc.Item("Importe") - DataAdapterOdbc.Item("DescLin")) / 100), -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ' Points are the rate times the line amount in euros. For example, a rate of
                    ' 1.5 on 10 euros gives 15. ClienteValido scales that value, rounded to four
                    ' decimals, by RelacionPuntosEuros.
                    PuntosConseguidos(CounterExportadas - 1) = FormatNumber(PuntosConseguidos2 * ImporteTotalLineaEuros, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    ClienteValido(CounterExportadas - 1) = variables.RelacionPuntosEuros * FormatNumber(PuntosConseguidos2 * ImporteTotalLineaEuros, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                    LineasValidas(CounterExportadas - 1) = 1
                Else
                    Dim CodigoAjustado As String
                    Dim CantidadItem As String
                    Dim VendedorItem As String
                    CodigoAjustado = Ajustar6(DataAdapterOdbc.Item("Id_Farmaco"))
                    CantidadItem = DataAdapterOdbc.Item("Cantidad")
                    VendedorItem = DataAdapterOdbc.Item("Id_Venta")
                    ' When automatic redemption is on, a line with the configured code and
                    ' quantity -1 is saved as a redemption and not as a sale line. The amount is
                    ' Cantidad × PVP / 100, so -1 × 500 gives -5.
                    If variables.CanjeoAutomatico = 1 And variables.CodigoCanjeoAutomatico = CodigoAjustado And CantidadItem = "-1" Then
                        ' A redemption records no line, so it gives its slot back.
                        CounterExportadas = CounterExportadas - 1
                        GrabarCanjeo(variables.IdFarmacia, DataAdapterOdbc.Item("Id_Venta"), FormatNumber((DataAdapterOdbc.Item("Cantidad") * DataAdapterOdbc.Item("PVP")) / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False), NumeroTarjetaCliente, DataAdapterOdbc.Item("Vendedor"))
                    Else
                        NumeroTarjeta(CounterExportadas - 1) = DataAdapterOdbc.Item("Vendedor")
                        IdVenta(CounterExportadas - 1) = DataAdapterOdbc.Item("Id_Venta")
                        Descripcion(CounterExportadas - 1) = 0
                        Fecha(CounterExportadas - 1) = FechaVenta2
                        Descripcion2(CounterExportadas - 1) = NumeroTarjetaCliente
                        Vendedor(CounterExportadas - 1) = Counter
                        ' Lines that earn no points are stored under the generic code PRODUC with
                        ' zero points and no discount. The amount is Cantidad × PVP / 100, so 2 ×
                        ' 350 gives 7.
                        IdArticulo(CounterExportadas - 1) = "PRODUC"
                        PrecioVenta(CounterExportadas - 1) = "OTROS PRODUCTOS"
                        Cantidad(CounterExportadas - 1) = DataAdapterOdbc.Item("Cantidad")
                        PrecioCompra(CounterExportadas - 1) = FormatNumber(DataAdapterOdbc.Item("PVP") / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        DescuentoPorcentaje(CounterExportadas - 1) = FormatNumber((DataAdapterOdbc.Item("Cantidad") * DataAdapterOdbc.Item("PVP")) / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        DescuentoEuros(CounterExportadas - 1) = FormatNumber(0, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        Importe(CounterExportadas - 1) = FormatNumber((DataAdapterOdbc.Item("Cantidad") * DataAdapterOdbc.Item("PVP")) / 100, -1, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        PuntosConseguidos(CounterExportadas - 1) = FormatNumber(0, -1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                        ClienteValido(CounterExportadas - 1) = FormatNumber(0, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        LineasValidas(CounterExportadas - 1) = 1
                    End If
                End If
                Counter = Counter + 1
            End If
        End While
        ConexionOdbc.Close()
        DataAdapterOdbc.Close()
        ComandoOdbc.Dispose()
        ConexionOdbc.Dispose()
        ' When the Top limit ended the read inside a sale that is not the only one read, that
        ' sale's lines are left for the next run, and the marker stays before it.
        If CounterProcesadas = RegistrosExportacionLineaVenta And IdVenta2 <> PrimeraVenta Then
            Do While CounterExportadas > 0 AndAlso IdVenta(CounterExportadas - 1) = IdVenta2 : CounterExportadas -= 1 : Loop
            Do While VentasProcesadas > 0 AndAlso ArrayRestoUltimoTicketIdDISC(VentasProcesadas - 1) = IdVenta2 : VentasProcesadas -= 1 : Loop
            IdVenta2 = IdVenta2 - 1
        End If
        ' All lines are saved after the ODBC reader is closed, in the same order they were read.
        For index = 0 To CounterExportadas - 1
            GrabarLineaVenta(NumeroTarjeta(index), "", IdVenta(index), Descripcion(index), Fecha(index), variables.IdFarmacia, Descripcion2(index), Vendedor(index), IdArticulo(index), PrecioVenta(index), Cantidad(index), PrecioCompra(index), DescuentoPorcentaje(index), DescuentoEuros(index), Importe(index), PuntosConseguidos(index), ClienteValido(index), LineasValidas(index))
        Next
        For IndexAux = 0 To VentasProcesadas - 1
            MenuTarjeta.GrabarAplicarRestoLineas(ArrayRestoUltimoTicketIdDISC(IndexAux), ArrayRestoUltimoTicket(IndexAux), ArrayRestoUltimoTicketPuntos(IndexAux), ArrayRestoUltimoTicketTarjeta(IndexAux))
        Next
        ' The marker moves to the Id_Venta of the last row read (or the one before it when the Top
        ' limit cut that sale), including sales that had no card.
        ' It only moves when at least one row came back, so a run with no new sales leaves it
        ' unchanged.
        If CounterProcesadas > 0 Then
            If IdVenta2 > 0 Then
                GrabarMarcadorLineaVenta(IdVenta2, variables.IdFarmacia, 0)
            End If
        End If

    End Sub

End Class
