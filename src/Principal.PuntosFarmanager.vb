Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Partial Public Class principal
    Inherits Form

    Sub ActualizarPuntosFarmanager()

        'Sólo lo ejecutarán las farmacias marcadas con Unycop=SI en el CSV para exportación. Preparada para puntos Farmanager, pero deshabilitado desde el programa de exportación

        'Variables API
        Dim EnlaceApi As String
        Dim XmlResultado As Xml.XmlDocument    'Lector de codigo XML
        Dim xmlNodoResultado, xmlnodosResultados As Xml.XmlNodeList


        'Variables programa
        Dim TarjetaAnterior, Tarjeta, PrefijoArticulo, CadenaSeguridad As String
        Dim ArticuloFarmanager, CodigoProducto As String
        Dim IdOperacion As Decimal
        Dim fechahora As DateTime
        Dim Importe As Decimal
        Dim Puntos As Decimal
        Dim NumeroProductos As Integer = 0

        IdOperacion = 0

        fechahora = Now()

        'Operaciones array retorno
        Dim Cont As Integer = 0
        ' Each array starts with entries 0 to RegistrosExportacionLineaVenta and grows when full.
        Dim TotalResto(RegistrosExportacionLineaVenta), PuntosResto(RegistrosExportacionLineaVenta), TarjetaResto(RegistrosExportacionLineaVenta)
        Dim IdOperacionResto(RegistrosExportacionLineaVenta)

        'Buscamos el ultimo IDVENTA exportado
        EnlaceApi = WebApiZalrotor & "articulos/IdUltimaVenta.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""

        Try
            EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
            EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
            ' The hash joins these values in this exact order, and the membership check below uses
            ' a different order. Changing either order changes the hash that is sent.
            CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey)
            EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

            'Se añade la variable Unycop=NO para que no elimine los movimientos por el borrado de ZalrotorTemp
            EnlaceApi = EnlaceApi & "&Unycop=NO"

            'Nos preparamos para leer codigo XML
            XmlResultado = New Xml.XmlDocument
            XmlResultado.Load(EnlaceApi)

            xmlNodoResultado = XmlResultado.SelectNodes("/ApiZalrotor/datos/Resultado")

            ' Any result other than OK falls back to the highest local idoperacion. If the request
            ' itself throws, the Catch logs it and IdUltimaVenta keeps whatever value it already
            ' held.
            If xmlNodoResultado.Item(0).InnerText = "OK" Then
                xmlNodoResultado = XmlResultado.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
                IdUltimaVenta = xmlNodoResultado.Item(0).InnerText
            Else
                'No se encuentra ZalroTor. Carga el último IdOperacion de Farmanager
                Using ConFar As New MySqlConnection(CadenaLocal)

                    ConFar.Open()

                    Dim SqlLec As String
                    Dim cmd As MySqlCommand
                    Dim drLecturaFar As MySqlDataReader

                    SqlLec = "SELECT idoperacion FROM Ges301 Order by idoperacion DESC LIMIT 1;"

                    cmd = New MySqlCommand(SqlLec, ConFar)

                    drLecturaFar = cmd.ExecuteReader
                    If drLecturaFar.Read() Then
                        IdUltimaVenta = drLecturaFar("idoperacion")
                    Else
                        'No hay grabado ningun IdUltimaVenta
                        IdUltimaVenta = 0
                    End If

                    drLecturaFar.Close()
                    ConFar.Close()

                End Using

                'Grabamos marcador IdEmpleado IdOperacion
                Dim FechaMarcador As DateTime = Now()
                ' A marker line carrying the id read locally is written only on this fallback
                ' path.
                GrabarLineaVenta(0, "", IdUltimaVenta, 0, FechaMarcador, IdFarmacia, "ZZZZZZZZZZZZZZZZZZZZZZZZ", 0, "000000", "", 10, 10, 10, 10, 10, 10, 10, 1)
            End If
        Catch ex As Exception
            ' The API key is masked before logging. The export still runs after this error.
            ErrorGeneral("ERROR EXPORTACIONES. BUSCANDO IDULTIMAVENTA. EnlaceApi:" + Replace(EnlaceApi, ApiKey, "***"), 1)
        End Try

        'Concectamos a Farmanager
        Using Con As New MySqlConnection(CadenaLocal)

            Con.Open()

            Dim I As Integer = 0
            TarjetaAnterior = ""
            Dim drLectura As MySqlDataReader
            Dim SqlLectura As String
            Dim Cmd As MySqlCommand

            ' The card column name comes from configuration and is concatenated because column
            ' names cannot be parameters. The filter values are passed as parameters.
            SqlLectura = "SELECT ges301.idoperacion," & CampoTarjetaFarmanager & ",tfechahora,idempleado,carticulo,cnombre,iunidades,bpvp,bdtolinea,ges302.bimporte FROM ges301 INNER JOIN ges051 ON ges301.idcliente = ges051.idcliente "
            SqlLectura = SqlLectura & " INNER JOIN ges302 ON ges301.idoperacion = ges302.idoperacion "
            SqlLectura = SqlLectura & " where ges301.idoperacion > @IdUltimaVenta AND " & CampoTarjetaFarmanager & " Like @InicioTarjetas"
            ' Ordering by idoperacion makes the last IdOperacion read the highest one, which
            ' becomes the marker at the end.
            SqlLectura = SqlLectura & " Order by ges301.idoperacion;"

            Cmd = New MySqlCommand(SqlLectura, Con)
            Cmd.Parameters.AddWithValue("@IdUltimaVenta", IdUltimaVenta)
            Cmd.Parameters.AddWithValue("@InicioTarjetas", InicioTarjetas & "%")

            drLectura = Cmd.ExecuteReader

            Do While drLectura.Read()

                If Not drLectura(CampoTarjetaFarmanager) = TarjetaAnterior Then
                    I = 0
                End If
                I += 1

                TarjetaAnterior = drLectura(CampoTarjetaFarmanager)

                Try


                    ' This is set before the web call, so non-member rows advance the final marker;
                    ' a row that fails sets it back before its sale.
                    IdOperacion = drLectura("idoperacion")
                    ' Every row read is counted, whether or not it belongs to a member.
                    NumeroProductos += 1

                    'Vemos si la tarjeta pertenece a un cliente. 
                    'Se trata de obtener las siglas de la empresa a la que pertenece la tarjeta
                    EnlaceApi = WebApiZalrotor & "cliente/EsCliente.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
                    EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                    EnlaceApi = EnlaceApi & "&IdSuperGrupo=" & IdSuperGrupo & ""
                    EnlaceApi = EnlaceApi & "&IdGrupo=" & IdGrupo & ""
                    EnlaceApi = EnlaceApi & "&NumeroTarjeta=" & drLectura(CampoTarjetaFarmanager) & ""
                    CadenaSeguridad = getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & ApiKey & IdSuperGrupo & IdGrupo & drLectura(CampoTarjetaFarmanager))
                    EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                    'Nos preparamos para leer codigo XML
                    XmlResultado = New Xml.XmlDocument
                    XmlResultado.Load(EnlaceApi)

                    xmlnodosResultados = XmlResultado.SelectNodes("/ApiZalrotor/datos/Resultado")

                    'Si ha devuelto Ok es un cliente
                    If xmlnodosResultados.Item(0).InnerText = "OK" Then
                        'Es un cliente grabamos las ventas
                        xmlnodosResultados = XmlResultado.SelectNodes("/ApiZalrotor/datos/NumeroTarjeta")
                        Tarjeta = xmlnodosResultados.Item(0).InnerText


                        CodigoProducto = ""
                        ArticuloFarmanager = drLectura("carticulo")
                        ' Only article codes starting with these six digits keep a product code.
                        ' For example, 8470001234567 gives Right 7 = 1234567, then Left 6 =
                        ' 123456.
                        PrefijoArticulo = Strings.Left(ArticuloFarmanager, 6)
                        If PrefijoArticulo = "847000" Then
                            CodigoProducto = Strings.Right(ArticuloFarmanager, 7)
                            CodigoProducto = Strings.Left(CodigoProducto, 6)
                        Else
                            'Si la tarjeta no es de zalrotor
                            CodigoProducto = "000000"
                        End If

                        fechahora = drLectura("tfechahora")
                        'Comprobamos que no sea un tipo de cuenta bloqueado

                        If MenuTarjeta.CNNoValido(CodigoProducto) Then
                            Puntos = MenuTarjeta.PuntosXEuros(CodigoProducto, fechahora, Tarjeta)

                            Puntos = MenuTarjeta.PuntosXEurosExtras(Puntos, fechahora, drLectura("iunidades"))

                            Importe = drLectura("bimporte")
                            'Saldo extra de ofertas

                            If SaldoExtraOfertas > 0 Then
                                ' A positive SaldoExtraOfertas replaces the amount used for
                                ' points, while the line's own bimporte is still written
                                ' unchanged.
                                Importe = FormatNumber(SaldoExtraOfertas, 2, TriState.False, TriState.False, TriState.False)
                            End If

                            'Sólo aplicamos puntos de resto de línea si no es una linea cero
                            If (AplicarRestoLineas = 1 And Not Puntos = 1) Then
                                If Cont > UBound(TotalResto) Then
                                    ReDim Preserve TotalResto(2 * Cont), PuntosResto(2 * Cont), TarjetaResto(2 * Cont), IdOperacionResto(2 * Cont)
                                End If
                                TotalResto(Cont) = 0
                                PuntosResto(Cont) = Puntos
                                TarjetaResto(Cont) = Tarjeta
                                IdOperacionResto(Cont) = drLectura("idoperacion")
                                Cont += 1
                            End If
                            ' Points are Puntos * Importe rounded to 2 decimals, e.g. 0.05 * 12.40
                            ' = 0.62. The last value is RelacionPuntosEuros times the same product
                            ' taken to 4 decimals. Only bpvp has its decimal comma replaced by a
                            ' dot.
                            GrabarLineaVenta(drLectura("idempleado"), "", drLectura("idoperacion"), 0, fechahora, IdFarmacia, Tarjeta, I, CodigoProducto, Strings.Left(QuitarSignos(drLectura("cnombre")), 80), drLectura("iunidades"), Replace(FormatNumber(drLectura("bpvp"), 2), ",", "."), FormatNumber(drLectura("iunidades") * drLectura("bpvp"), 2), FormatNumber(drLectura("bdtolinea"), 2), FormatNumber(drLectura("bimporte"), 2), FormatNumber(Puntos * Importe, 2), RelacionPuntosEuros * FormatNumber(Puntos * Importe, 4), 1)
                        Else
                            ' Only a single returned unit (-1) of the configured redemption code
                            ' is a redemption. Other blocked codes are written as PRODUC with zero
                            ' points.
                            If CanjeoAutomatico = 1 And CodigoCanjeoAutomatico = CodigoProducto And drLectura("iunidades") = -1 Then
                                GrabarCanjeo(IdFarmacia, drLectura("idoperacion"), FormatNumber(drLectura("bimporte"), 2), Tarjeta, drLectura("idempleado"))
                            Else
                                GrabarLineaVenta(drLectura("idempleado"), "", drLectura("idoperacion"), 0, fechahora, IdFarmacia, Tarjeta, I, "PRODUC", "OTROS PRODUCTOS", drLectura("iunidades"), Replace(FormatNumber(drLectura("bpvp"), 2), ",", "."), FormatNumber(drLectura("iunidades") * drLectura("bpvp"), 2), FormatNumber(drLectura("bdtolinea"), 2), FormatNumber(drLectura("bimporte"), 2), FormatNumber(0, 2), FormatNumber(0, 4), 1)

                            End If
                        End If

                    Else
                        'NO ES UN CLIENTE
                        '29072014 Antes de 23/12/2013 sólo captara ventas de clientes. Consulta clientes 27012014 No los grabamos
                    End If

                Catch ex As Exception
                    ErrorGeneral("ERROR EXPORTACIONES - ACTUALIZAR PUNTOS. CLIENTE EXISTE. ENLACE API:" + Replace(EnlaceApi, ApiKey, "***"), 1)
                    ' Reading stops and the marker stays before the failed sale, so the next run reads it again.
                    IdOperacion = drLectura("idoperacion") - 1
                    Exit Do
                End Try

            Loop

            drLectura.Close()
            Con.Close()

            ' Rest lines are written only after every sale line has been read and the reader
            ' closed.
            Dim H As Integer
            For H = 0 To Cont - 1
                'Marcamos líneas de restos

                Call MenuTarjeta.GrabarAplicarRestoLineas(IdOperacionResto(H), TotalResto(H), PuntosResto(H), TarjetaResto(H))
            Next

        End Using
        
        'Marcador IdUltimaVeta
        If NumeroProductos > 0 Then
            ' With no rows read, or no positive id, the stored marker is left unchanged.
            If IdOperacion > 0 Then
                GrabarMarcadorLineaVenta(IdOperacion, IdFarmacia, 0)
            End If
        End If


    End Sub


End Class
