''' <summary>
''' Decides how many loyalty points a sale line earns and reports a sale's remaining lines to the
''' web API. CNNoValido filters product codes against the semicolon list in CadenaCodigosNoValidos,
''' and PuntosXEuros turns the date-range offer settings into a multiplier. GrabarAplicarRestoLineas
''' sends the sale id, total, points and card in a link signed with getSHA1Hash and checks the XML
''' reply for OK.
''' </summary>
Public Class MenuTarjeta

    Private Sub MenuTarjeta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = TextoFormulario & TextoFormularioMenuTarjeta
        Me.BackColor = ColorFondo
    End Sub

    ''' <summary>
    ''' True cuando el producto suma puntos: no está vacío ni en CadenaCodigosNoValidos.
    ''' </summary>
    Public Function CNNoValido(ByVal Codigo) As Boolean
        ' Appending an empty string turns Nothing into text, so a missing code is treated like a
        ' blank one and earns no points.
        Dim CodigoTexto As String = Trim(Codigo & "")
        If CodigoTexto = "" Then Return False
        ' Each listed entry is trimmed before the comparison: with the list "A1; B2" the code "B2"
        ' matches and the result is False.
        For Each CodigoNoValido As String In Split(variables.CadenaCodigosNoValidos & "", ";")
            If Trim(CodigoNoValido) = CodigoTexto Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Factor de puntos por euro de la línea: 1, o el de la oferta entre fechas mientras dura.
    ''' </summary>
    Public Function PuntosXEuros(ByVal Codigo, ByVal Fecha, ByVal NumeroTarjeta) As Decimal
        ' Only the day counts: Fecha and both range bounds lose their time part, so the first and
        ' last offer days are both inside the range.
        Dim Dia As Date = CDate(Fecha).Date
        If variables.OfertaEntreFechas = 1 And Dia >= variables.OfertaEntreFechasDesde.Date And Dia <= variables.OfertaEntreFechasHasta.Date Then
            ' The factor is the offer rate over the normal RelacionPuntosEuros: an offer rate of 2
            ' against a normal rate of 1 gives 2, which doubles the line's points.
            Return variables.OfertaEntreFechasRelacionPuntosEuros / variables.RelacionPuntosEuros
        End If
        Return 1
    End Function

    Public Function PuntosXEurosExtras(ByVal Puntos, ByVal Fecha, ByVal Cantidad) As Decimal
        variables.SaldoExtraOfertas = 0
        Return Puntos
    End Function

    Public Sub GrabarAplicarRestoLineas(ByVal IdVenta, ByVal Total, ByVal Puntos, ByVal NumeroTarjeta)
        Dim Enlace As String = ""
        Try
            Enlace = WebApiZalrotor & "GrabarAplicarRestoLineas.asp?Servidor=" & ServidorTarjeta & "&Catalogo=" & CatalogoGestionPro & "&ApiKey=" & ApiKey & ""
            Enlace = Enlace & "&IdFarmacia=" & IdFarmacia & ""
            Enlace = Enlace & "&IdSuperGrupo=" & IdSuperGrupo & ""
            Enlace = Enlace & "&IdVenta=" & IdVenta & ""
            Enlace = Enlace & "&Total=" & Total & ""
            Enlace = Enlace & "&Puntos=" & Puntos & ""
            Enlace = Enlace & "&NumeroTarjeta=" & NumeroTarjeta & ""
            ' The hash covers server, catalogue, farmacia, super-group and key in this order, so
            ' any change to the query fields must keep this string in step.
            Enlace = Enlace & "&CadenaSeguridad=" & principal.getSHA1Hash(ServidorTarjeta & CatalogoGestionPro & IdFarmacia & IdSuperGrupo & ApiKey) & ""
            Dim oXML As New Xml.XmlDocument
            oXML.Load(Enlace)
            ' A reply without a Resultado node leaves Item(0) as Nothing and throws into the
            ' catch; both log calls replace the key in the link with ***.
            If oXML.SelectNodes("/ApiZalrotor/datos/Resultado").Item(0).InnerText <> "OK" Then
                principal.ErrorGeneral("FALLA EXPORTACIONES GRABAR APLICAR RESTO LINEAS. ENLACE API=" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "", 1)
            End If
        Catch ex As Exception
            principal.ErrorGeneral("FALLA EXPORTACIONES GRABAR APLICAR RESTO LINEAS(2). ENLACE API=" & Replace(Enlace, "&ApiKey=" & ApiKey, "&ApiKey=***") & "." & ex.ToString, 1)
        End Try
    End Sub

End Class
