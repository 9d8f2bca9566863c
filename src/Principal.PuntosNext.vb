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
        Dim Cadena, Cadena2 As String

        Dim NumeroVentas As Integer = 0
        Dim idVentaGrupo, idVentaGrupoAnt As Decimal
        Dim idLineaVentaGrupo As Integer = 0
        Dim NumeroLineasVenta As Integer
        Dim contRestoLineas As Integer = 0
        Dim ArrayVentasCnNoValido(RegistrosExportacionLineaVenta) As Object
        Dim ArrayImporteRestoLinea(RegistrosExportacionLineaVenta) As Object
        Dim ArrayTarjetasRestoLinea(RegistrosExportacionLineaVenta) As Object
        Dim ArrayVentasRestoLinea(RegistrosExportacionLineaVenta) As Object

        '----------------------------------------------
        'ALMACENAR VENTAS PARA TODOS LOS GRUPOS *******
        '----------------------------------------------
        Dim JsonApi As String
        JsonApi = WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
        Try
            '+++++++DATOS DEVUELTOS POR EL API+++++++++++++++++++++++++++++++++++++++++ 
            JsonApi = JsonApi & "&IdFarmacia=" & IdFarmacia & ""
            JsonApi = JsonApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
            'COMPROBAR SEGURIDAD
            Dim CadenaSeguridad As String
            ' The security string hashes Servidor, Catalogo, IdFarmacia, IdSuperGrupo and ApiKey
            ' in this exact order. Changing the order or any part changes the hash sent to the
            ' API.
            CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            JsonApi = JsonApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
            JsonApi = JsonApi & "&Unycop=NO"
            'CARGAMOS LA RESPUESTA DEL API
            Dim DevApi As New XmlDocument
            DevApi.Load(JsonApi)
            Dim NodoList As Xml.XmlNodeList
            NodoList = DevApi.SelectNodes("/ApiZalrotor/datos/Resultado")
            If NodoList.Item(0).InnerText = "OK" Then
                NodoList = DevApi.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                IdUltimaVenta = NodoList.Item(0).InnerText
            Else
                '-----------------------------------------
                'NO EXISTE EL APIZALROTOR/IDULTIMAVENTA
                '----------------------------------------- 
                Dim ConsultaUltimaVenta As String = ""
                Try
                    ' When the API does not answer OK, the newest local sale becomes
                    ' IdUltimaVenta, or 0 on an empty table, so the query below only takes sales
                    ' after it. If the API call itself throws, IdUltimaVenta keeps its previous
                    ' value.
                    ConsultaUltimaVenta = "SELECT Top 1 IdVenta FROM Ventas Order by IdVenta Desc;"
                    Using CNX = New SqlConnection(CadenaLocal)
                        CNX.Open()
                        Dim CMDX As New SqlCommand(ConsultaUltimaVenta, CNX)
                        Dim regd As SqlDataReader = CMDX.ExecuteReader()
                        If regd.Read() Then
                            IdUltimaVenta = regd.Item("IdVenta")
                        Else
                            IdUltimaVenta = 0
                        End If
                        regd.Close()
                        CNX.Close()
                    End Using
                    Dim FechaUltimaVenta As DateTime
                    FechaUltimaVenta = Now
                    ' Records one placeholder line carrying IdUltimaVenta and the current time.
                    GrabarLineaVenta(0, "", IdUltimaVenta, 0, FechaUltimaVenta, IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 0, "000000", "", 10, 10, 10, 10, 10, 10, 10, 1)
                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES. GRABANDO PRIMERA VENTA." + ConsultaUltimaVenta + ". Error:" + ex.ToString(), 1)
                End Try
            End If
        Catch ex As Exception
            ' The ApiKey is masked with *** before the link is written to the log.
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA.Ex:" + ex.ToString() + ". EnlaceApi:" + Replace(JsonApi, ApiKey, "***"), 1)
        End Try

        '----------------------------------------------
        'FIN ALMACENAR VENTAS PARA TODOS LOS GRUPOS ***
        '----------------------------------------------
        Dim ArrayIdVendedor(RegistrosExportacionLineaVenta), ArrayIdVenta(RegistrosExportacionLineaVenta), ArrayIdCampana(RegistrosExportacionLineaVenta), ArrayCardDateTime(RegistrosExportacionLineaVenta), ArrayCardNumber(RegistrosExportacionLineaVenta), ArrayIdLineaVenta(RegistrosExportacionLineaVenta) As Object
        Dim ArrayName(RegistrosExportacionLineaVenta), ArrayQuantity(RegistrosExportacionLineaVenta), ArrayRealAmount(RegistrosExportacionLineaVenta), ArrayAccumPoint(RegistrosExportacionLineaVenta) As Object
        Dim ArrayAccumPoint2(RegistrosExportacionLineaVenta), ArrayOItemPrice(RegistrosExportacionLineaVenta), ArrayNetAmount(RegistrosExportacionLineaVenta), ArrayAccumPoint3(RegistrosExportacionLineaVenta) As Object
        Dim ArrayPuntosEuros(RegistrosExportacionLineaVenta), ArrayCalculoPuntosEuros(RegistrosExportacionLineaVenta) As Object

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
            Cadena = Cadena & " WHERE Ventas.IdVenta > @IdUltimaVenta "
            ' Only cards whose code starts with InicioTarjetas are read; the '%' is appended
            ' inside the SQL.
            Cadena = Cadena & " AND ClientesCodigosIdentFidelizacion.Codigo Like @InicioTarjetas + '%'"
            ' Only lines with idTipoOpVenta = 1 are read.
            Cadena = Cadena & " AND LineasVenta.idTipoOpVenta = 1 "
            ' This ordering is needed by the line numbering below, which restarts at 1 whenever
            ' IdVenta changes. It is also needed by the final marker, which takes the IdVenta of
            ' the last row read.
            Cadena = Cadena & " ORDER BY Ventas.IdVenta,LineasVenta.IdLineaVenta"

            'EJECUTAMOS LA SENTENCIA SQL
            Cmd = New SqlCommand(Cadena, CNX)
            Cmd.Parameters.AddWithValue("@IdUltimaVenta", IdUltimaVenta)
            Cmd.Parameters.AddWithValue("@InicioTarjetas", CStr(InicioTarjetas))

            Dim Rs3 As SqlDataReader = Cmd.ExecuteReader()

            '--Bucle para recorrer todas las lineas de venta
            While Rs3.Read()
                Try
                    idVentaGrupo = Rs3.Item("IdVenta")
                    NumeroVentas = NumeroVentas + 1
                    If idVentaGrupoAnt <> idVentaGrupo Then
                        idLineaVentaGrupo = 1
                    Else
                        idLineaVentaGrupo = idLineaVentaGrupo + 1
                    End If
                    idVentaGrupoAnt = idVentaGrupo
                    Cadena2 = LTrim(RTrim(Rs3.Item("Codigo")))
                    '-----------------------------------------------------------------
                    'COMPROBAMOS SI EL CLIENTE EXISTE USANDO EL API
                    '-----------------------------------------------------------------
                    JsonApi = WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
                    JsonApi = JsonApi & "&IdFarmacia=" & IdFarmacia & ""
                    JsonApi = JsonApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
                    JsonApi = JsonApi & "&IdGrupo=" & IdGrupo & ""
                    JsonApi = JsonApi & "&NumeroTarjeta=" & LTrim(RTrim(Rs3.Item("Codigo"))) & ""
                    'COMPROBAR SEGURIDAD
                    Dim CadenaSeguridad As String
                    ' This hash concatenates its parts in a different order from the one for
                    ' IdUltimaVenta: ApiKey comes before IdSuperGrupo, then IdGrupo and the
                    ' trimmed card. The order and the trimming must match the NumeroTarjeta sent
                    ' in the link.
                    CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & ApiKey & IdSuperGrupo & IdGrupo & LTrim(RTrim(Rs3.Item("Codigo"))))
                    JsonApi = JsonApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                    'CARGAMOS LA RESPUESTA DEL API
                    Dim devapi As New XmlDocument
                    devapi.Load(JsonApi)
                    Dim NodoList As Xml.XmlNodeList
                    NodoList = devapi.SelectNodes("/ApiZalrotor/datos/Resultado")
                    If NodoList.Item(0).InnerText = "OK" Then
                        '-----------------------------------------------------
                        'EL CLIENTE EXISTE, SE ACTUALIZA LOS PUNTOS DE LAS LINEAS DE VENTAS
                        '-----------------------------------------------------
                        NodoList = devapi.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                        Dim variables2 As String
                        Dim CardDateTime2 As DateTime
                        variables2 = NodoList.Item(0).InnerText
                        CardDateTime2 = Rs3.Item("Fecha")
                        Dim ArticleCode2 As String = Ajustar6(Rs3.Item("idArticulo"))
                        ' This counts only rows whose card the API accepted. Each accepted row
                        ' takes slot NumeroLineasVenta - 1 in the parallel arrays.
                        NumeroLineasVenta = NumeroLineasVenta + 1
                        If MenuTarjeta.CNNoValido(ArticleCode2) Then
                            Dim puntos As Decimal = MenuTarjeta.PuntosXEuros(ArticleCode2, CardDateTime2, variables2)
                            puntos = MenuTarjeta.PuntosXEurosExtras(puntos, CardDateTime2, Rs3.Item("Cantidad"))
                            Dim ImporteLinea As Decimal = Rs3.Item("Importe")
                            'SE UTILIZAN PARA SACAR PUNTOS EN LA LINEA DE VENTAS RESTO AL APLICAR LOS PUNTOS EXTRAS
                            If SaldoExtraOfertas > 0 Then
                                ' When SaldoExtraOfertas is positive, it replaces the line's
                                ' Importe as the base for points, rounded to 2 decimals.
                                ImporteLinea = FormatNumber(SaldoExtraOfertas, 2, 0, 0, 0)
                            End If
                            If AplicarRestoLineas = 1 And puntos <> 1 Then
                                'ESTO LO USAMOS PARA RESTAR PUNTOS A OPERACIONES ANTIGUAS APLICANDO RESTOS
                                ArrayVentasCnNoValido(contRestoLineas) = 0
                                'PASAMOS LOS PUNTOS NEGATIVOS
                                ArrayImporteRestoLinea(contRestoLineas) = puntos
                                ArrayTarjetasRestoLinea(contRestoLineas) = variables2
                                ArrayVentasRestoLinea(contRestoLineas) = Rs3.Item("IdVenta")
                                contRestoLineas += 1
                            End If

                            'LO USAMOS PARA USAR EN 2017
                            ArrayIdVendedor(NumeroLineasVenta - 1) = Rs3.Item("IdVendedor")
                            ArrayIdVenta(NumeroLineasVenta - 1) = Rs3.Item("IdVenta")
                            ArrayIdCampana(NumeroLineasVenta - 1) = 0
                            ArrayCardDateTime(NumeroLineasVenta - 1) = CardDateTime2
                            ArrayCardNumber(NumeroLineasVenta - 1) = variables2
                            ArrayIdLineaVenta(NumeroLineasVenta - 1) = idLineaVentaGrupo
                            ArrayName(NumeroLineasVenta - 1) = ArticleCode2
                            ' By position, ArrayQuantity holds the description cut to 80
                            ' characters and ArrayRealAmount holds the quantity. This matches the
                            ' argument order of GrabarLineaVenta.
                            ArrayQuantity(NumeroLineasVenta - 1) = Strings.Left(QuitarSignos(Rs3.Item("Denominacion")), 80)
                            ArrayRealAmount(NumeroLineasVenta - 1) = Rs3.Item("Cantidad")
                            ' FormatNumber uses the current culture and no digit grouping, so
                            ' 1234.5 becomes "1234,50" on a comma-decimal system. The Replace then
                            ' turns it into "1234.50". Only PVP gets this change; the other
                            ' amounts keep the culture separator.
                            ArrayAccumPoint(NumeroLineasVenta - 1) = Replace(FormatNumber(Rs3.Item("PVP"), 2, -2, -2, 0), ",", ".")
                            ArrayAccumPoint2(NumeroLineasVenta - 1) = FormatNumber(Rs3.Item("Importe"), 2, -2, -2, 0)
                            ArrayOItemPrice(NumeroLineasVenta - 1) = FormatNumber(Rs3.Item("DescLin"), 2, -2, -2, 0)
                            ArrayNetAmount(NumeroLineasVenta - 1) = FormatNumber(Rs3.Item("Importe") - Rs3.Item("DescLin"), 2, -2, -2, 0)
                            ' Points for the line are the multiplier times the amount, for example
                            ' puntos 2 and ImporteLinea 12.50 give 25.00.
                            ArrayAccumPoint3(NumeroLineasVenta - 1) = FormatNumber(puntos * ImporteLinea, 2, -2, -2, 0)
                            ' The same product is rounded to 4 decimals before RelacionPuntosEuros
                            ' is applied.
                            ArrayPuntosEuros(NumeroLineasVenta - 1) = RelacionPuntosEuros * FormatNumber(puntos * ImporteLinea, 4, -2, -2, 0)
                            ArrayCalculoPuntosEuros(NumeroLineasVenta - 1) = 1
                        Else
                            'PARA COMPROBAR SI ES EL CODIgO DE CANJEO AUTOMATICO
                            If CanjeoAutomatico = 1 And CodigoCanjeoAutomatico = ArticleCode2 And Rs3.Item("Cantidad") = -1 Then
                                ' A redemption records no line, so it gives its slot back.
                                NumeroLineasVenta = NumeroLineasVenta - 1
                                GrabarCanjeo(IdFarmacia, Rs3.Item("IdVenta"), FormatNumber(Rs3.Item("Importe"), 2, -2, -2, 0), variables2, Rs3.Item("IdVendedor"))
                            Else
                                'LO USAMOS PARA USAR EN 2017
                                ArrayIdVendedor(NumeroLineasVenta - 1) = Rs3.Item("IdVendedor")
                                ArrayIdVenta(NumeroLineasVenta - 1) = Rs3.Item("IdVenta")
                                ArrayIdCampana(NumeroLineasVenta - 1) = 0
                                ArrayCardDateTime(NumeroLineasVenta - 1) = CardDateTime2
                                ArrayCardNumber(NumeroLineasVenta - 1) = variables2
                                ArrayIdLineaVenta(NumeroLineasVenta - 1) = idLineaVentaGrupo
                                ' Every other line is grouped under a generic code with zero
                                ' points.
                                ArrayName(NumeroLineasVenta - 1) = "PRODUC"
                                ArrayQuantity(NumeroLineasVenta - 1) = "OTROS PRODUCTOS"
                                ArrayRealAmount(NumeroLineasVenta - 1) = Rs3.Item("Cantidad")
                                ArrayAccumPoint(NumeroLineasVenta - 1) = Replace(FormatNumber(Rs3.Item("PVP"), 2, -2, -2, 0), ",", ".")
                                ' Here the amount is Cantidad times PVP rather than Importe, for
                                ' example 2 × 3.50 = 7.00, and the discount is 0.
                                ArrayAccumPoint2(NumeroLineasVenta - 1) = FormatNumber(Rs3.Item("Cantidad") * Rs3.Item("PVP"), 2, -2, -2, 0)
                                ArrayOItemPrice(NumeroLineasVenta - 1) = FormatNumber(0, 2, -2, -2, 0)
                                ArrayNetAmount(NumeroLineasVenta - 1) = FormatNumber(Rs3.Item("Cantidad") * Rs3.Item("PVP"), 2, -2, -2, 0)
                                ArrayAccumPoint3(NumeroLineasVenta - 1) = FormatNumber(0, 2, -2, -2, 0)
                                ArrayPuntosEuros(NumeroLineasVenta - 1) = FormatNumber(0, 4, -2, -2, 0)
                                ArrayCalculoPuntosEuros(NumeroLineasVenta - 1) = 1
                            End If
                        End If
                    Else
                        'EL CLIENTE NO EXISTE SE IGNORA EN EL PROCESO DE ACTUALIZACIÓN DE PUNTOS.
                    End If
                Catch ex As Exception
                    ' An error on one row is logged and the loop goes on with the next row.
                    ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. " + ex.ToString() + ". ENLACE API:" + Replace(JsonApi, ApiKey, "***"), 1)
                End Try
            End While
            ' Lines are collected in the arrays while the reader is open and are written only
            ' after it is closed.
            Rs3.Close()
            CNX.Close()
            ' When the TOP limit ended the read inside a sale that is not the only one read, that
            ' sale's lines are left for the next run, and the marker stays before it.
            If NumeroVentas = RegistrosExportacionLineaVenta And idLineaVentaGrupo < NumeroVentas Then
                Do While NumeroLineasVenta > 0 AndAlso ArrayIdVenta(NumeroLineasVenta - 1) = idVentaGrupo : NumeroLineasVenta -= 1 : Loop
                Do While contRestoLineas > 0 AndAlso ArrayVentasRestoLinea(contRestoLineas - 1) = idVentaGrupo : contRestoLineas -= 1 : Loop
                idVentaGrupo = idVentaGrupo - 1
            End If

            '***********************************************************************
            'CONSTRUIR INSERT 2017 -- GESTIONPRO e ZALROTOR **************
            '***********************************************************************

            'GRABAR  UNA A UNA LAS LINEAS DE la INSERT *******************
            For i As Integer = 0 To NumeroLineasVenta - 1

                GrabarLineaVenta(ArrayIdVendedor(i), "", ArrayIdVenta(i), ArrayIdCampana(i), ArrayCardDateTime(i), IdFarmacia, ArrayCardNumber(i), ArrayIdLineaVenta(i), ArrayName(i), ArrayQuantity(i), ArrayRealAmount(i), ArrayAccumPoint(i), ArrayAccumPoint2(i), ArrayOItemPrice(i), ArrayNetAmount(i), ArrayAccumPoint3(i), ArrayPuntosEuros(i), ArrayCalculoPuntosEuros(i))

            Next

            'GRABAR EL RESTO DE LAS LINEAS DE VENTAS QUE APLICAN AL RESTO *******************
            For i As Integer = 0 To contRestoLineas - 1
                MenuTarjeta.GrabarAplicarRestoLineas(ArrayVentasRestoLinea(i), ArrayVentasCnNoValido(i), ArrayImporteRestoLinea(i), ArrayTarjetasRestoLinea(i))
            Next
        End Using

        ' No marker is written when the query returned no rows.
        If NumeroVentas > 0 Then
            ' The marker is the IdVenta of the last row read, which the ORDER BY makes the
            ' highest, or the one before it when the TOP limit cut that sale. It is set before the
            ' card check, so sales whose card was rejected or whose row raised an error still move
            ' the marker past them.
            If idVentaGrupo > 0 Then
                GrabarMarcadorLineaVenta(idVentaGrupo, IdFarmacia, 0)
            End If
        End If
    End Sub

#End Region

End Class
