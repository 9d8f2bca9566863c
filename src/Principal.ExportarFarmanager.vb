' Sends articles and recent sale lines from the local MySQL database to a remote web API, making
' one HTTP GET per record. ExportarFarmanager first pages through articles past the cursor held in
' variables.UltimoCN and passes each to ActualizarArticu. It then asks the API for the last sale
' id it holds with DevolverUltimoIdVenta, and sends every later sale line through
' ActualizarIdLineaVenta. Each API call builds its query string from shared settings in variables,
' appends a CadenaSeguridad value from getSHA1Hash, loads the reply as XML and checks
' /ApiZalrotor/datos/Resultado for "OK". The cursor is saved at the end of a run by
' GrabarTablaExportaciones.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Xml
Imports System.Security.Cryptography
Partial Public Class principal
    Inherits Form

    ''' <summary>
    ''' Runs in two phases that share one outer handler: the article batch, then the sale-line
    ''' batch. An exception from DevolverUltimoIdVenta lands in the outer Catch, so
    ''' GrabarTablaExportaciones is skipped for that run. A failure inside the sale-line query is
    ''' caught locally, and the cursor is still saved.
    ''' </summary>
    Public Sub ExportarFarmanager()
        Try

            Dim UltimoId As Decimal
            Dim sSql As String
            Dim CodigoArti As String

            Dim Eans As String
            Dim PVP As Decimal

            Dim objReaderLocal As MySqlDataReader
            Dim objCommandLocal As MySqlCommand
            Dim objConnectionLocal As MySqlConnection

            ' The cursor text is read back as a number, so a reset value of "000000" becomes 0 and
            ' the next query restarts from the first article id above 0.
            UltimoId = CLng(variables.UltimoCN)
            variables.RegistrosExportados = 0

            objConnectionLocal = New MySqlConnection(variables.CadenaLocal)

            Try

                objConnectionLocal.Open()
                ' The joins keep only articles with at least one barcode row in ges103 and a stock
                ' row in ges106. An article with several barcodes therefore comes back once per
                ' barcode, each row carrying the same idarticulo.
                sSql = "SELECT ges101.idarticulo,ges106.ccodigo,cnombre,bpvp1,bpvp2,bpvp3,bpvp4,bpmf,istock FROM ges101 INNER JOIN ges103 ON ges101.idarticulo = ges103.idarticulo "
                sSql = sSql & " INNER JOIN ges106 ON ges101.idarticulo = ges106.idarticulo Where ges101.idarticulo > @UltimoCN "
                sSql = sSql & " ORDER BY ges101.idarticulo LIMIT " & RegistrosExportacionLineaVenta & ""

                objCommandLocal = New MySqlCommand(sSql, objConnectionLocal)
                ' Only the id is passed as a parameter. The row limit is concatenated into the
                ' text, because MySQL LIMIT here takes a literal.
                objCommandLocal.Parameters.AddWithValue("@UltimoCN", UltimoId)

                objReaderLocal = objCommandLocal.ExecuteReader


                Do While objReaderLocal.Read

                    variables.RegistrosExportados += 1

                    ' UltimoId follows the last row read, so after the loop it holds the highest
                    ' idarticulo in this batch and becomes the next starting point.
                    UltimoId = CLng(objReaderLocal.Item("idarticulo"))
                    ' Uses the first nonzero of the four price columns. For example, bpvp1 = 0 and
                    ' bpvp2 = 3.50 gives PVP = 3.50. If all four are 0, PVP stays 0.
                    PVP = objReaderLocal.Item("bpvp1")
                    If PVP = 0 Then
                        PVP = objReaderLocal.Item("bpvp2")
                        If PVP = 0 Then
                            PVP = objReaderLocal.Item("bpvp3")
                            If PVP = 0 Then
                                PVP = objReaderLocal.Item("bpvp4")
                            End If
                        End If
                    End If

                    ' The article code sent to the API is six characters. For a barcode starting
                    ' with 847000, it takes the seventh-to-last through second-to-last characters.
                    ' For example, "8470001234567" gives Right 7 = "1234567", then Left 6 =
                    ' "123456". Any other barcode is sent as "000000".
                    CodigoArti = "000000"
                    If Strings.Left(objReaderLocal.Item("ccodigo"), 6) = "847000" Then
                        CodigoArti = Strings.Right(objReaderLocal.Item("ccodigo"), 7)
                        CodigoArti = Strings.Left(CodigoArti, 6)
                    End If

                    Eans = "EAN" & objReaderLocal.Item("ccodigo")
                    ' UltimoCN temporarily holds the current article code so it can be passed to
                    ' ActualizarArticu. It is overwritten with the numeric cursor after the loop.
                    variables.UltimoCN = CodigoArti


                    ' Extra barcodes are looked up only when the row's own code is 13 characters
                    ' long. The lookup uses a second connection because the main reader still
                    ' holds the first one open.
                    If Len(objReaderLocal.Item("ccodigo")) = 13 Then
                        Dim objConnectionEans As New MySqlConnection(variables.CadenaLocal)
                        Try
                            objConnectionEans.Open()
                            Dim sQueryEans As String
                            Dim objCommandEans As MySqlCommand
                            Dim objReaderEans As MySqlDataReader
                            ' Returns at most 35 codes. Only the 13-character codes that differ
                            ' from the row's own code are appended, so a main code of
                            ' "8470001234567" plus one other EAN yields
                            ' "EAN8470001234567EAN8412345678905".
                            sQueryEans = "SELECT ccodigo FROM ges103 WHERE idarticulo = @idarticulo LIMIT 35 "
                            objCommandEans = New MySqlCommand(sQueryEans, objConnectionEans)
                            objCommandEans.Parameters.AddWithValue("@idarticulo", UltimoId)
                            objReaderEans = objCommandEans.ExecuteReader
                            Do While objReaderEans.Read
                                If Len(objReaderEans.Item("ccodigo")) = 13 Then
                                    If CStr(objReaderLocal.Item("ccodigo")) <> CStr(objReaderEans.Item("ccodigo")) Then
                                        Eans = Eans & "EAN" & objReaderEans.Item("ccodigo")
                                    End If
                                End If
                            Loop
                            objReaderEans.Close()
                            objConnectionEans.Close()
                        Finally
                            If Not objConnectionEans Is Nothing Then objConnectionEans.Dispose()
                        End Try
                    End If

                    ' bpmf is passed as PUC. Minimum and maximum stock are always sent as 0.
                    ActualizarArticu(
                        variables.UltimoCN,
                        Strings.Left(QuitarSignos(objReaderLocal.Item("cnombre")), 200),
                        Eans,
                        PVP,
                        objReaderLocal.Item("bpmf"),
                        objReaderLocal.Item("istock"),
                        0, 0
                    )

                Loop

                objReaderLocal.Close()
                objConnectionLocal.Close()

            Finally
                If Not objConnectionLocal Is Nothing Then objConnectionLocal.Dispose()
            End Try



            ' Replaces the per-row article code with the last article id read, passed through
            ' Ajustar6. This is the value GrabarTablaExportaciones stores as the resume point.
            variables.UltimoCN = Ajustar6(UltimoId)

            ' The API's last stored sale id is the lower bound for this batch, so sales the API
            ' already holds are never re-read.
            Dim UltimoIdVenta As Decimal = DevolverUltimoIdVenta()
            Dim UltimoIdVentaLineaExportado As Decimal = 0
            Dim sqlLineaVenta As String = ""
            Try
                Dim objConnectionLineaVenta As New MySqlConnection(variables.CadenaLocal)
                Try
                    objConnectionLineaVenta.Open()
                    sqlLineaVenta = "SELECT ges301.idoperacion,tfechahora,idempleado,ges301.bimporte as TotalVenta,idarticulo,carticulo,cnombre,iunidades,bpvp,bdtolinea,ges302.bimporte as TotalLinea FROM ges301 "
                    sqlLineaVenta = sqlLineaVenta & " INNER JOIN ges302 ON ges301.idoperacion = ges302.idoperacion "
                    sqlLineaVenta = sqlLineaVenta & " where ges301.idoperacion > @UltimoIdVenta "


                    ' The day bound is built as text: the year, then Ajustar2 of the month and of
                    ' the day, then " 0:00:00". Sales older than DiasAtrasExportacionLineasVenta
                    ' days are excluded even when their id is above the cursor.
                    Dim FechaAtras As Date = Now.AddDays(DiasAtrasExportacionLineasVenta * (-1))

                    sqlLineaVenta = sqlLineaVenta & " And tfechahora >= '" & Year(FechaAtras) & Ajustar2(Month(FechaAtras)) & Ajustar2(FechaAtras.Day.ToString) & " 0:00:00' "
                    ' The LIMIT counts sales, not lines, so each sale's lines are read whole.
                    sqlLineaVenta = sqlLineaVenta & " And ges301.idoperacion IN (SELECT idoperacion FROM (SELECT idoperacion FROM ges301 WHERE idoperacion > @UltimoIdVenta ORDER BY idoperacion LIMIT 300) AS Ventas) "
                    sqlLineaVenta = sqlLineaVenta & " Order by ges301.idoperacion "


                    Dim commandLineaVenta As MySqlCommand
                    commandLineaVenta = New MySqlCommand(sqlLineaVenta, objConnectionLineaVenta)
                    commandLineaVenta.Parameters.AddWithValue("@UltimoIdVenta", UltimoIdVenta)
                    Dim readerLineaVenta As MySqlDataReader = commandLineaVenta.ExecuteReader

                    Dim contadorVenta As Integer = 0
                    ' The counter limit is RegistrosExportacion + 2. With RegistrosExportacion = 3
                    ' the limit is 5: sales 1 to 4 are sent, and the first row of sale 5 raises
                    ' the counter to 5, so that row is skipped and the loop ends.
                    Dim RegistrosExportarLineaVenta As Integer = variables.RegistrosExportacion + 2

                    Dim IdLinea As Integer = 0

                    ' Rows arrive ordered by idoperacion, so all lines of one sale are contiguous.
                    ' That lets a change of idoperacion mark the start of a new sale.
                    Do While readerLineaVenta.Read And contadorVenta < RegistrosExportarLineaVenta
                        Dim TotalVenta As Decimal = 0
                        ' TotalVenta is filled only on the first line of each sale. Later lines of
                        ' the same sale send 0, and IdLinea restarts so that numbering begins at 1
                        ' for each sale.
                        If UltimoIdVentaLineaExportado <> readerLineaVenta.Item("idoperacion") Then
                            TotalVenta = readerLineaVenta.Item("TotalVenta")
                            contadorVenta += 1
                            IdLinea = 0
                        End If


                        If contadorVenta < RegistrosExportarLineaVenta Then
                            IdLinea = IdLinea + 1
                            ' Remembering the sale id here is what lets the next row detect
                            ' whether it belongs to the same sale.
                            UltimoIdVentaLineaExportado = readerLineaVenta.Item("idoperacion")

                            Dim EansArticulo As String = ""
                            Try
                                Dim objConnectionEansArticulos As New MySqlConnection(variables.CadenaLocal)
                                Try
                                    objConnectionEansArticulos.Open()
                                    ' Only the first barcode row found is used, giving "EAN"
                                    ' followed by one code. If the article has no barcode, or the
                                    ' lookup fails, the line is still sent with an empty Eans.
                                    Dim sqlEans As String = "SELECT ccodigo FROM ges103 WHERE idarticulo = @idarticulo"
                                    Dim commandEans As New MySqlCommand(sqlEans, objConnectionEansArticulos)
                                    commandEans.Parameters.AddWithValue("@idarticulo", readerLineaVenta.Item("idarticulo"))
                                    Dim readerEans As MySqlDataReader = commandEans.ExecuteReader
                                    If readerEans.Read Then
                                        EansArticulo = EansArticulo & "EAN" & readerEans.Item("ccodigo")
                                    End If
                                    readerEans.Close()
                                    objConnectionEansArticulos.Close()
                                Finally
                                    If Not objConnectionEansArticulos Is Nothing Then objConnectionEansArticulos.Dispose()
                                End Try

                            Catch ex As Exception
                                ' Logging and continuing means a barcode lookup failure does not
                                ' stop the remaining lines of the batch.
                                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR FARMANAGER: CODIGO DE BARRAS. " & ex.ToString, 0)
                            End Try

                            ' Same six-character extraction as in the article phase, here applied
                            ' to the code stored on the sale line.
                            Dim CodigoArticulo As String = "000000"
                            If Strings.Left(readerLineaVenta.Item("carticulo"), 6) = "847000" Then
                                CodigoArticulo = Strings.Right(readerLineaVenta.Item("carticulo"), 7)
                                CodigoArticulo = Strings.Left(CodigoArticulo, 6)
                            End If

                            Dim DescripcionArticulo As String = ""
                            Dim StockArticulo As Decimal = 0
                            Try

                                Dim objConnectionVerArticulo As New MySqlConnection(variables.CadenaLocal)
                                Try
                                    objConnectionVerArticulo.Open()
                                    ' Reads the current name and stock of the article, not values
                                    ' stored on the sale. If no row matches, the line is sent with
                                    ' an empty description and a stock of 0.
                                    Dim sqlVerArticulo As String = "SELECT cnombre,istock FROM ges101 INNER JOIN ges106 ON ges101.idarticulo = ges106.idarticulo WHERE ges101.idarticulo = @idarticulo"
                                    Dim commandVerArticulo As New MySqlCommand(sqlVerArticulo, objConnectionVerArticulo)
                                    commandVerArticulo.Parameters.AddWithValue("@idarticulo", readerLineaVenta.Item("idarticulo"))
                                    Dim readerVerArticulo As MySqlDataReader = commandVerArticulo.ExecuteReader
                                    If readerVerArticulo.Read Then
                                        DescripcionArticulo = readerVerArticulo.Item("cnombre")
                                        StockArticulo = readerVerArticulo.Item("istock")
                                    End If
                                    readerVerArticulo.Close()
                                    objConnectionVerArticulo.Close()

                                Finally
                                    If Not objConnectionVerArticulo Is Nothing Then objConnectionVerArticulo.Dispose()
                                End Try

                            Catch ex As Exception
                                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR FARMANAGER: NOMBRE Y STOCK. " & ex.ToString, 0)
                            End Try

                            Dim PvpNeto As Decimal = 0
                            Dim PvpBruto As Decimal = 0
                            ' The net unit price spreads the line discount over the units. For
                            ' example, 3 units at 10 with a discount of 3 gives (30 - 3) / 3 = 9.
                            ' A zero-unit line avoids division by zero and sends both prices as 0.
                            If readerLineaVenta.Item("iunidades") <> 0 Then
                                PvpNeto = ((readerLineaVenta.Item("iunidades") * readerLineaVenta.Item("bpvp")) - readerLineaVenta.Item("bdtolinea"))
                                PvpNeto = (PvpNeto / readerLineaVenta.Item("iunidades"))
                                PvpBruto = readerLineaVenta.Item("bpvp")
                            Else
                                PvpNeto = 0
                            End If

                            ' TotalLinea goes in as ImporteNetoLinea. Maquina is always empty, and
                            ' the 0 or 1 result is ignored.
                            ActualizarIdLineaVenta(readerLineaVenta.Item("idoperacion"), readerLineaVenta.Item("tfechahora"), readerLineaVenta.Item("idempleado"), "", TotalVenta, IdLinea, CodigoArticulo, StockArticulo, DescripcionArticulo, EansArticulo, readerLineaVenta.Item("iunidades"), PvpNeto, readerLineaVenta.Item("TotalLinea"), PvpBruto)

                        End If

                    Loop

                    readerLineaVenta.Close()
                    objConnectionLineaVenta.Close()

                Finally
                    If Not objConnectionLineaVenta Is Nothing Then objConnectionLineaVenta.Dispose()
                End Try
            Catch ex As Exception
                ErrorGeneral("ERROR PRINCIPAL - EXPORTAR LINEA DE VENTA FARMANAGER" & ex.ToString, 0)
            End Try
            ' A short article batch means the end of the table was reached. Resetting to "000000"
            ' makes the next run start the article scan again from the lowest id.
            If variables.RegistrosExportados < variables.RegistrosExportacion Then variables.UltimoCN = "000000"
            GrabarTablaExportaciones()


        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - EXPORTAR EXPORTAR FARMANAGER." & ex.ToString, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes one article to the API. Codes that are not exactly six characters long are dropped
    ''' silently. A reply other than "OK", a missing Resultado node, or a network error is only
    ''' logged, and the caller carries on with the next article.
    ''' </summary>
    Public Sub ActualizarArticu(ByVal CnArticulo As String, ByVal DescripcionArticulo As String, ByVal EanArticulo As String, ByVal PVP As Decimal, ByVal PUC As Decimal, ByVal StockActual As Integer, ByVal StockMaximo As Integer, ByVal StockMinimo As Integer)
        Dim EnlaceApi As String = ""
        If Len(CnArticulo) = 6 Then

            Try
                Dim CadenaSeguridad As String
                Dim UrlApi As String
                Dim xmlDoc As XmlDocument
                Dim xmlNode As XmlNodeList

                UrlApi = variables.WebApiZalrotorVentas & "ActualizarArticu.asp?Servidor=" & variables.ServidorGestion & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
                UrlApi = UrlApi & "&IdFarmacia=" & variables.IdFarmacia & ""
                UrlApi = UrlApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
                UrlApi = UrlApi & "&IdArticu=" & CnArticulo & ""
                UrlApi = UrlApi & "&Descripcion=" & QuitarSignos(DescripcionArticulo) & ""
                UrlApi = UrlApi & "&HorarioFarmacia=" & variables.HorarioFarmacia & ""
                ' Numbers are turned into text using the current culture and any comma is swapped
                ' for a dot, so 12,50 is sent as 12.50. This gives the same decimal form under
                ' both comma and dot cultures.
                UrlApi = UrlApi & "&pvp=" & Replace(PVP, ",", ".") & ""
                UrlApi = UrlApi & "&puc=" & Replace(PUC, ",", ".") & ""
                UrlApi = UrlApi & "&StockActual=" & Replace(StockActual, ",", ".") & ""
                UrlApi = UrlApi & "&StockMinimo=" & Replace(StockMinimo, ",", ".") & ""
                UrlApi = UrlApi & "&StockMaximo=" & Replace(StockMaximo, ",", ".") & ""
                ' The joined EAN string is cut to 500 characters before it goes into the URL.
                UrlApi = UrlApi & "&Ean=" & Strings.Left(EanArticulo, 500) & ""

                ' The hash input is the concatenation of server, catalogue, pharmacy id, API key,
                ' super-group and article code, in that order. Reordering the parts or changing
                ' any one of them changes the CadenaSeguridad sent.
                CadenaSeguridad = getSHA1Hash(variables.ServidorGestion & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & CnArticulo)
                UrlApi = UrlApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                ' EnlaceApi is set only once the URL is complete, so a failure while building the
                ' URL logs an empty link.
                EnlaceApi = UrlApi
                xmlDoc = New XmlDocument()
                Using lectorXml As XmlReader = XmlReader.Create(UrlApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                    xmlDoc.Load(lectorXml)
                End Using
                xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
                If xmlNode.Item(0).InnerText <> "OK" Then
                    ' The API key is masked with "***" before the URL is logged.
                    ErrorGeneral("ERROR PRINCIPAL. ACTUALIZAR ARTICU. EnlaceApi:" & Replace(UrlApi, variables.ApiKey, "***") & "", 0)
                    Exit Sub
                End If


            Catch ex As Exception
                ErrorGeneral("ERROR PRINCIPAL. ACTUALIZAR ARTICU. GENERANDO ENLACE DE API. EnlaceApi:" & Replace(EnlaceApi, variables.ApiKey, "***"), 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when Resultado is not "OK". There is no Try here, so a network failure, a
    ''' malformed reply or a missing node raises an exception to the caller.
    ''' </summary>
    Public Function DevolverUltimoIdVenta() As Decimal
        Dim UltimoIdVenta As Decimal = 0
        Dim CadenaSeguridad As String
        Dim UrlApi As String
        Dim xmlDoc As XmlDocument
        Dim xmlNode As XmlNodeList

        UrlApi = variables.WebApiZalrotorVentas & "UltimoIdVenta.asp?Servidor=" & variables.ServidorGestion & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        UrlApi = UrlApi & "&IdFarmacia=" & variables.IdFarmacia & ""
        UrlApi = UrlApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
        ' Unlike the per-record calls, no record id is part of this hash input.
        CadenaSeguridad = getSHA1Hash(variables.ServidorGestion & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo)
        UrlApi = UrlApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

        xmlDoc = New XmlDocument()
        Using lectorXml As XmlReader = XmlReader.Create(UrlApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
            xmlDoc.Load(lectorXml)
        End Using
        xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
        If xmlNode.Item(0).InnerText = "OK" Then
            xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/IdUltimaVenta")
            ' IdUltimaVenta is converted with CLng, so a reply value that is not an integer raises
            ' an exception instead of returning 0.
            UltimoIdVenta = CLng(xmlNode.Item(0).InnerText)
        End If

        Return UltimoIdVenta

    End Function

    ''' <summary>
    ''' Same request pattern as DevolverUltimoIdVenta, but against the Unycop endpoint. It returns
    ''' the IdUltimaVentaUnycop text without converting it to a number, and "0" when Resultado is
    ''' not "OK".
    ''' </summary>
    Public Function DevolverUltimoIdVentaUnicop() As String
        Dim UltimoIdVenta As String = 0
        Dim CadenaSeguridad As String
        Dim UrlApi As String
        Dim xmlDoc As XmlDocument
        Dim xmlNode As XmlNodeList

        UrlApi = variables.WebApiZalrotorVentas & "UltimoIdVentaUnycop.asp?Servidor=" & variables.ServidorGestion & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
        UrlApi = UrlApi & "&IdFarmacia=" & variables.IdFarmacia & ""
        UrlApi = UrlApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
        CadenaSeguridad = getSHA1Hash(variables.ServidorGestion & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo)
        UrlApi = UrlApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

        xmlDoc = New XmlDocument()
        Using lectorXml As XmlReader = XmlReader.Create(UrlApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
            xmlDoc.Load(lectorXml)
        End Using
        xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
        If xmlNode.Item(0).InnerText = "OK" Then
            xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/IdUltimaVentaUnycop")
            UltimoIdVenta = xmlNode.Item(0).InnerText
        End If

        Return UltimoIdVenta

    End Function

    ''' <summary>
    ''' Sends one sale line and returns 1 only when the API answers "OK". It returns 0 on any other
    ''' reply or on any exception, and failures are logged.
    ''' </summary>
    Public Function ActualizarIdLineaVenta(ByVal IdVenta As String, ByVal FechaHora As Date, ByVal IdVendedor As String, ByVal Maquina As String, ByVal TotalVenta As Decimal, ByVal IdLinea As String, ByVal IdArticu As String, ByVal StockActual As Integer, ByVal DescripcionArticulo As String, ByVal EansArticulo As String, ByVal Cantidad As Integer, ByVal PVP As Decimal, ByVal ImporteNetoLinea As Decimal, ByVal PvpBruto As Decimal) As Integer
        ActualizarIdLineaVenta = 0
        Dim EnlaceApi As String = ""
        Dim UrlApi As String = ""
        Dim CadenaSeguridad As String
        Dim xmlDoc As XmlDocument
        Dim xmlNode As XmlNodeList

        Try
            UrlApi = variables.WebApiZalrotorVentas & "ActualizarIdLineaVenta.asp?Servidor=" & variables.ServidorGestion & "&Catalogo=" & variables.CatalogoGestionPro & "&ApiKey=" & variables.ApiKey & ""
            UrlApi = UrlApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            UrlApi = UrlApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            UrlApi = UrlApi & "&IdVenta=" & IdVenta & ""
            ' The date is concatenated as text, so its format follows the current culture
            ' settings.
            UrlApi = UrlApi & "&FechaHora=" & FechaHora & ""
            UrlApi = UrlApi & "&IdVendedor=" & IdVendedor & ""
            UrlApi = UrlApi & "&Maquina=" & Maquina & ""
            UrlApi = UrlApi & "&TotalVenta=" & Replace(TotalVenta, ",", ".") & ""
            UrlApi = UrlApi & "&IdLinea=" & IdLinea & ""
            UrlApi = UrlApi & "&IdArticu=" & IdArticu & ""
            UrlApi = UrlApi & "&StockActual=" & StockActual & ""
            UrlApi = UrlApi & "&Eans=" & EansArticulo & ""
            UrlApi = UrlApi & "&Cantidad=" & Cantidad & ""
            UrlApi = UrlApi & "&pvp=" & Replace(PVP, ",", ".") & ""
            UrlApi = UrlApi & "&pvpbruto=" & Replace(PvpBruto, ",", ".") & ""
            UrlApi = UrlApi & "&ImporteNetoLinea=" & Replace(ImporteNetoLinea, ",", ".") & ""

            ' The hash covers the sale id, the line number and the article code, in addition to
            ' the shared settings.
            CadenaSeguridad = getSHA1Hash(variables.ServidorGestion & variables.CatalogoGestionPro & variables.IdFarmacia & variables.ApiKey & variables.IdSuperGrupo & IdVenta & IdLinea & IdArticu)
            UrlApi = UrlApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

            ' The description is appended after the hash and is not part of the hash input.
            UrlApi = UrlApi & "&Descripcion=" & QuitarSignos(DescripcionArticulo) & ""
            EnlaceApi = UrlApi

            xmlDoc = New XmlDocument()
            Using lectorXml As XmlReader = XmlReader.Create(UrlApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                xmlDoc.Load(lectorXml)
            End Using
            xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
            If xmlNode.Item(0).InnerText <> "OK" Then
                ErrorGeneral("ERROR PRINCIPAL. ACTUALIZAR IDLINEAVENTA. EnlaceApi:" & Replace(UrlApi, variables.ApiKey, "***") & "", 0)
                Exit Function
            Else
                ActualizarIdLineaVenta = 1
            End If

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL. ACTUALIZAR IDLINEAVENTA. GENERANDO ENLACE DE API. EnlaceApi:" & Replace(EnlaceApi, variables.ApiKey, "***"), 0)
        End Try

    End Function

    ''' <summary>
    ''' Asks the API for RegistrosExportacion article entries and returns the SqlArticulos text from
    ''' the reply. It returns an empty string when Resultado is not "OK" or when any exception
    ''' occurs.
    ''' </summary>
    Public Function DevolverArticulosMenosActualizados() As String
        DevolverArticulosMenosActualizados = ""

        Try
            Dim CadenaSeguridad As String
            Dim UrlApi As String
            Dim xmlDoc As XmlDocument
            Dim xmlNode As XmlNodeList

            UrlApi = variables.WebApiZalrotor & "articulos/ArticulosMenosActualizados.asp?ApiKey=" & variables.ApiKey & ""
            UrlApi = UrlApi & "&Servidor=" & variables.ServidorGestion & ""
            UrlApi = UrlApi & "&Catalogo=" & variables.CatalogoGestionPro & ""
            UrlApi = UrlApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            UrlApi = UrlApi & "&ArticulosDevolver=" & variables.RegistrosExportacion & ""
            UrlApi = UrlApi & "&IdSuperGrupo=" & variables.IdSuperGrupo & ""
            ' The order of the hash parts differs from the other calls: here the record count
            ' comes before the super-group and the API key comes last.
            CadenaSeguridad = getSHA1Hash(variables.ServidorGestion & variables.CatalogoGestionPro & variables.IdFarmacia & variables.RegistrosExportacion & variables.IdSuperGrupo & variables.ApiKey)
            UrlApi = UrlApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

            xmlDoc = New XmlDocument()
            Using lectorXml As XmlReader = XmlReader.Create(UrlApi, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                xmlDoc.Load(lectorXml)
            End Using
            xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/Resultado")
            If xmlNode.Item(0).InnerText = "OK" Then

                xmlNode = xmlDoc.SelectNodes("/ApiZalrotor/datos/SqlArticulos")
                DevolverArticulosMenosActualizados = xmlNode.Item(0).InnerText
            End If
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL - BUSCAR TARJETA DE USUARIO. " & ex.ToString & ".", 0)
            DevolverArticulosMenosActualizados = ""
        End Try

    End Function


End Class
