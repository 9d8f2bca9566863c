' Stand-in for the loyalty-card web API (the maker's server, which can't be had here).
' It serves on 127.0.0.1 the addresses the program calls, checks each CadenaSeguridad the way the
' calling code builds it, and keeps what it is sent in memory. Pharmacies, card customers,
' not-valid product codes and the version reply come from its data file (datos.xml).
Imports System.Globalization
Imports System.Net
Imports System.Text

Public Class ServidorApi
    Private ReadOnly Datos As New XmlDocument
    Private ReadOnly PalabraSha As String
    Private Escucha As HttpListener
    Public Base As String

    ' What the program has sent, one dictionary of query values per call.
    Public ReadOnly Lineas As New List(Of Dictionary(Of String, String))
    Public ReadOnly Canjeos As New List(Of Dictionary(Of String, String))
    Public ReadOnly Marcadores As New List(Of Dictionary(Of String, String))
    Public ReadOnly RestoLineas As New List(Of Dictionary(Of String, String))
    Public ReadOnly Errores As New List(Of Dictionary(Of String, String))
    Public ReadOnly SmsGrabados As New List(Of Dictionary(Of String, String))
    Public ReadOnly SmsEnviados As New List(Of Dictionary(Of String, String))
    Public ReadOnly Articulos As New List(Of Dictionary(Of String, String))
    Public ReadOnly LineasVentaExportadas As New List(Of Dictionary(Of String, String))
    Public ReadOnly Consejo As New Dictionary(Of String, List(Of Dictionary(Of String, String)))
    Public ReadOnly Exportaciones As New Dictionary(Of String, Dictionary(Of String, String))

    ' The fields each address hashes, in the order the calling code joins them.
    Private Shared ReadOnly Firmas As New Dictionary(Of String, String()) From {
        {"ConfiguracionInicialFarmacia.asp", {"IdFarmacia"}},
        {"UltimoCN.asp", {"IdFarmacia"}},
        {"CodigosNoValidos.asp", {"IdFarmacia"}},
        {"FarmaciasAmigas.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo", "SegundoAhora", "Exportacion"}},
        {"ErrorGeneral.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"sms/GrabarEnvioSMS.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"GrabarTablaExportaciones.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"ExportarLabor.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"ExportarEspePara.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"ExportarPrincipiosActivos.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"ExportarGrupoHomogeneo.asp", {"IdFarmacia", "ApiKey", "NombreEquipo"}},
        {"sms/EnvioSMS.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey", "LongitudTarjeta", "Telefono"}},
        {"PuntosDisponibles.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey", "NumeroTarjetaCliente"}},
        {"articulos/IdUltimaVenta.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey"}},
        {"articulos/IdUltimaVentaPeriodoAnterior.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey"}},
        {"GrabarLineaVenta.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey"}},
        {"GrabarMarcadorLineaVenta.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey"}},
        {"GrabarAplicarRestoLineas.asp", {"Servidor", "Catalogo", "IdFarmacia", "IdSuperGrupo", "ApiKey"}},
        {"cliente/EsCliente.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo", "IdGrupo", "NumeroTarjeta"}},
        {"cliente/FichaCliente.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo", "IdGrupo", "NumeroTarjeta"}},
        {"GrabarCanjeo.asp", {"IdFarmacia", "IdSuperGrupo", "IdVenta", "NumeroTarjeta", "DiasValidezPuntos", "ApiKey"}},
        {"articulos/ArticulosMenosActualizados.asp", {"Servidor", "Catalogo", "IdFarmacia", "ArticulosDevolver", "IdSuperGrupo", "ApiKey"}},
        {"ventas/ActualizarArticu.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo", "IdArticu"}},
        {"ventas/UltimoIdVenta.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo"}},
        {"ventas/UltimoIdVentaUnycop.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo"}},
        {"ventas/ActualizarIdLineaVenta.asp", {"Servidor", "Catalogo", "IdFarmacia", "ApiKey", "IdSuperGrupo", "IdVenta", "IdLinea", "IdArticu"}}}

    Public Sub New(ArchivoDatos As String, PalabraSha As String)
        Datos.Load(ArchivoDatos)
        Me.PalabraSha = PalabraSha
    End Sub

    Public Sub Iniciar(Puerto As Integer)
        Base = "http://127.0.0.1:" & Puerto
        Escucha = New HttpListener
        Escucha.Prefixes.Add(Base & "/")
        Escucha.Start()
        Dim Hilo As New Threading.Thread(AddressOf Atender) With {.IsBackground = True}
        Hilo.Start()
    End Sub

    Public Sub Parar()
        Escucha.Close()
    End Sub

    Private Sub Atender()
        Do While Escucha.IsListening
            Dim Contexto As HttpListenerContext
            Try
                Contexto = Escucha.GetContext()
            Catch
                Exit Do
            End Try
            Dim Texto As String
            Try
                Dim Partes = Contexto.Request.RawUrl.Split({"?"c}, 2)
                SyncLock Me
                    Texto = Responder(Partes(0), LeerConsulta(If(Partes.Length > 1, Partes(1), "")))
                End SyncLock
            Catch ex As Exception
                Texto = Respuesta("KO")
            End Try
            Dim Bytes = Encoding.UTF8.GetBytes(Texto)
            Contexto.Response.ContentType = "text/xml; charset=utf-8"
            Contexto.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Contexto.Response.Close()
        Loop
    End Sub

    ''' <summary>Reads the raw query as the program sends it: values may hold spaces, commas, accents.</summary>
    Private Shared Function LeerConsulta(Consulta As String) As Dictionary(Of String, String)
        Dim Valores As New Dictionary(Of String, String)
        For Each Par In Consulta.Split("&"c)
            Dim Igual = Par.IndexOf("="c)
            If Igual > 0 Then Valores(Par.Substring(0, Igual)) = Uri.UnescapeDataString(Par.Substring(Igual + 1))
        Next
        Return Valores
    End Function

    Public Function Sha(Texto As String) As String
        Using Sha1 As New System.Security.Cryptography.SHA1Managed
            Return String.Concat(Sha1.ComputeHash(Encoding.ASCII.GetBytes(Texto & PalabraSha)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Private Shared Function Respuesta(Resultado As String, ParamArray Campos As String()) As String
        Dim Xml As New StringBuilder("<ApiZalrotor><datos><Resultado>" & Resultado & "</Resultado>")
        For i = 0 To Campos.Length - 1 Step 2
            Xml.Append("<" & Campos(i) & ">" & System.Security.SecurityElement.Escape(Campos(i + 1)) & "</" & Campos(i) & ">")
        Next
        Return Xml.Append("</datos></ApiZalrotor>").ToString()
    End Function

    Public Function Farmacia(IdFarmacia As String) As XmlElement
        For Each F As XmlElement In Datos.SelectNodes("/Api/Farmacia")
            If F("IdFarmacia").InnerText = IdFarmacia Then Return F
        Next
        Return Nothing
    End Function

    Private Shared Function Numero(Texto As String) As Decimal
        Dim Valor As Decimal
        Decimal.TryParse(Replace(Texto & "", ",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, Valor)
        Return Valor
    End Function

    Private Shared Function Fecha(Texto As String) As Date
        Dim Valor As Date
        If Not Date.TryParse(Texto, CultureInfo.InvariantCulture, DateTimeStyles.None, Valor) Then Date.TryParse(Texto, New CultureInfo("es-ES"), DateTimeStyles.None, Valor)
        Return Valor
    End Function

    Private Function DeFarmacia(Lista As List(Of Dictionary(Of String, String)), IdFarmacia As String) As IEnumerable(Of Dictionary(Of String, String))
        Return Lista.Where(Function(r) r("IdFarmacia") = IdFarmacia)
    End Function

    Private Function Responder(Ruta As String, Q As Dictionary(Of String, String)) As String
        Dim V = Function(Nombre As String) If(Q.ContainsKey(Nombre), Q(Nombre), "")
        Dim Segmentos = Ruta.Trim("/"c).Split({"/"c}, 2)
        Dim Direccion As String
        If Segmentos(0) = "ComprobarVersion.asp" Then
            Dim Hoy = Date.Now
            If V("CadenaSeguridad") <> Sha(V("CadenaAhora") & Hoy.Day & Hoy.Month & Hoy.Year) And V("CadenaSeguridad") <> Sha(V("CadenaAhora") & Hoy.AddDays(-1).Day & Hoy.AddDays(-1).Month & Hoy.AddDays(-1).Year) Then Return Respuesta("KO")
            Dim Version = Datos.SelectSingleNode("/Api/Version")
            Return Respuesta("OK", "VersionApi", Version("VersionApi").InnerText, "ArchivoNuevaVersionApi", Version("ArchivoNuevaVersionApi").InnerText,
                             "ArchivoNuevaVersion86Api", Version("ArchivoNuevaVersion86Api").InnerText, "ApiUrl", Base & "/" & Version("ApiUrl").InnerText)
        ElseIf Segmentos.Length = 2 AndAlso Text.RegularExpressions.Regex.IsMatch(Segmentos(0), "^api\d*ventas$") Then
            Direccion = "ventas/" & Segmentos(1)
        ElseIf Segmentos.Length = 2 AndAlso Text.RegularExpressions.Regex.IsMatch(Segmentos(0), "^api\d*$") Then
            Direccion = Segmentos(1)
        Else
            Return Respuesta("KO")
        End If
        If Not Firmas.ContainsKey(Direccion) Then Return Respuesta("KO")
        If V("CadenaSeguridad") <> Sha(String.Concat(Firmas(Direccion).Select(V))) Then Return Respuesta("KO")
        Dim Id = V("IdFarmacia")
        Dim F = Farmacia(Id)
        If F Is Nothing Then Return Respuesta("KO")
        If Q.ContainsKey("ApiKey") AndAlso V("ApiKey") <> F("ApiKey").InnerText Then Return Respuesta("KO")

        Select Case Direccion
            Case "ConfiguracionInicialFarmacia.asp"
                Dim Campos As New List(Of String)
                For Each Campo As XmlElement In F.ChildNodes.OfType(Of XmlElement)()
                    If Campo.Name <> "CodigosNoValidosFarmacia" Then Campos.AddRange({Campo.Name, Campo.InnerText})
                Next
                Return Respuesta("OK", Campos.ToArray())
            Case "UltimoCN.asp"
                Dim E As Dictionary(Of String, String) = Nothing
                If Not Exportaciones.TryGetValue(Id, E) Then E = New Dictionary(Of String, String) From {{"UltimoCN", "000000"}, {"UltimoCodigoLabor", "AAAAA"}, {"UltimoCodigoEspepara", "000000"}, {"UltimoCodigoActi", "0"}, {"UltimoCodigoGrupo", "A"}}
                Return Respuesta("OK", "UltimoCN", E("UltimoCN"), "UltimoCodigoLabor", E("UltimoCodigoLabor"), "UltimoCodigoEspepara", E("UltimoCodigoEspepara"),
                                 "UltimoCodigoActi", E("UltimoCodigoActi"), "UltimoCodigoGrupoHomogeneo", E("UltimoCodigoGrupo"))
            Case "CodigosNoValidos.asp"
                Return Respuesta("OK", "CodigosNoValidosGenerales", Datos.SelectSingleNode("/Api/CodigosNoValidosGenerales").InnerText, "CodigosNoValidosFarmacia", F("CodigosNoValidosFarmacia").InnerText)
            Case "FarmaciasAmigas.asp"
                Dim Amigas = Datos.SelectNodes("/Api/Farmacia").OfType(Of XmlElement)().Count(Function(o) o("IdGrupo").InnerText = F("IdGrupo").InnerText And o("IdFarmacia").InnerText <> Id)
                Return Respuesta("OK", "CantidadFarmaciasAmigas", Amigas.ToString())
            Case "ErrorGeneral.asp"
                Errores.Add(Q)
            Case "sms/GrabarEnvioSMS.asp"
                SmsGrabados.Add(Q)
            Case "sms/EnvioSMS.asp"
                If Not Text.RegularExpressions.Regex.IsMatch(V("Telefono"), "^\d{9}$") Then Return Respuesta("KO")
                SmsEnviados.Add(Q)
            Case "PuntosDisponibles.asp"
                Dim Desde = Date.Now.AddDays(-Numero(V("DiasValidezPuntos")))
                Dim Tarjeta = V("NumeroTarjetaCliente")
                Dim Total = Lineas.Where(Function(l) l("NumeroTarjeta") = Tarjeta And l("Activa") = "1" And Fecha(l("Fecha")) >= Desde).Sum(Function(l) Numero(l("PuntosLinea"))) -
                            Canjeos.Where(Function(c) c("NumeroTarjeta") = Tarjeta).Sum(Function(c) Math.Abs(Numero(c("ImporteNeto"))))
                Return Respuesta("OK", "TotalPuntos", Total.ToString(CultureInfo.CurrentCulture))
            Case "articulos/IdUltimaVenta.asp", "articulos/IdUltimaVentaPeriodoAnterior.asp"
                Dim Ventas = DeFarmacia(Lineas, Id).Select(Function(l) New With {.Id = Numero(l("IdVenta")), .Fecha = Fecha(l("Fecha"))}).Concat(
                             DeFarmacia(Marcadores, Id).Select(Function(m) New With {.Id = Numero(m("IdVenta")), .Fecha = Fecha(m("FechaUltimaVenta"))})).ToList()
                If Ventas.Count = 0 Then Return Respuesta("KO")
                Return Respuesta("OK", "IdUltimaVenta", Ventas.Max(Function(x) x.Id).ToString(CultureInfo.InvariantCulture), "FechaUltimaVenta", Ventas.Max(Function(x) x.Fecha).ToString("yyyy-MM-dd HH:mm:ss"))
            Case "cliente/EsCliente.asp", "cliente/FichaCliente.asp"
                Dim Tarjeta = Trim(V("NumeroTarjeta"))
                For Each C As XmlElement In Datos.SelectNodes("/Api/Cliente")
                    If C("NumeroTarjeta").InnerText = Tarjeta And C("IdGrupo").InnerText = F("IdGrupo").InnerText Then Return Respuesta("OK", "NumeroTarjeta", Tarjeta)
                Next
                Return Respuesta("KO")
            Case "GrabarLineaVenta.asp"
                Lineas.Add(Q)
            Case "GrabarCanjeo.asp"
                Canjeos.Add(Q)
            Case "GrabarMarcadorLineaVenta.asp"
                Marcadores.Add(Q)
            Case "GrabarAplicarRestoLineas.asp"
                RestoLineas.Add(Q)
            Case "GrabarTablaExportaciones.asp"
                Exportaciones(Id) = Q
                Return Respuesta("OK", "UltimoCN", V("UltimoCN"))
            Case "ExportarLabor.asp", "ExportarEspePara.asp", "ExportarPrincipiosActivos.asp", "ExportarGrupoHomogeneo.asp"
                If Not Consejo.ContainsKey(Direccion) Then Consejo(Direccion) = New List(Of Dictionary(Of String, String))
                Consejo(Direccion).Add(Q)
            Case "articulos/ArticulosMenosActualizados.asp"
                Dim Menos = DeFarmacia(Articulos, Id).Select(Function(a, i) New With {.Cn = a("IdArticu"), .Orden = i}).GroupBy(Function(a) a.Cn).
                            OrderBy(Function(g) g.Max(Function(a) a.Orden)).Take(CInt(Numero(V("ArticulosDevolver")))).Select(Function(g) " OR IdArticu='" & g.Key & "'").ToList()
                If Menos.Count = 0 Then Return Respuesta("KO")
                Return Respuesta("OK", "SqlArticulos", String.Concat(Menos))
            Case "ventas/ActualizarArticu.asp"
                Articulos.Add(Q)
            Case "ventas/UltimoIdVenta.asp", "ventas/UltimoIdVentaUnycop.asp"
                Dim Ultimo = DeFarmacia(LineasVentaExportadas, Id).Select(Function(l) Numero(l("IdVenta"))).DefaultIfEmpty(0).Max()
                If Direccion.EndsWith("Unycop.asp") Then
                    ' Unycop's sale ids are the year and six digits; with none exported yet, this year's start.
                    Return Respuesta("OK", "IdUltimaVentaUnycop", If(Ultimo = 0, Date.Now.Year & "000000", Ultimo.ToString(CultureInfo.InvariantCulture)))
                End If
                Return Respuesta("OK", "IdUltimaVenta", Ultimo.ToString(CultureInfo.InvariantCulture))
            Case "ventas/ActualizarIdLineaVenta.asp"
                LineasVentaExportadas.Add(Q)
        End Select
        Return Respuesta("OK")
    End Function
End Class
