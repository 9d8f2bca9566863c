' Helper routines on the main form: text cleanup, zero padding, month length, salted SHA-1 and
' SHA-256 hex digests, a scaled distance between two coordinate pairs, and error reporting.
' ErrorGeneral sends each failure to the web API in a query string signed through getSHA1Hash. It
' then clears EnviarErrores and starts TimerEnviarErrores, whose tick sets EnviarErrores back to
' 1. With Cerrar = 1 it also stops start-up and opens PantallaError inside Inicio. In web mode
' only the message box appears.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Sockets
Imports System.Xml
Imports System.Data.Odbc
Imports System.Math

Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Trims the text, deletes quote, markup and symbol characters, and turns acute-accented vowels
    ''' into plain ones; anything else, such as ñ, passes through. Example: "  Ángel's #1 " becomes
    ''' "Angels 1".
    ''' </summary>
    Public Function QuitarSignos(ByVal Texto)
        Dim Cadena As String
        Cadena = Texto
        Cadena = Trim(Cadena)
        Cadena = Replace(Cadena, "&", "")
        Cadena = Replace(Cadena, "'", "")
        Cadena = Replace(Cadena, Chr(34), "")
        Cadena = Replace(Cadena, "`", "")
        Cadena = Replace(Cadena, "´", "")
        Cadena = Replace(Cadena, "$", "")
        Cadena = Replace(Cadena, "ş", "")
        Cadena = Replace(Cadena, "Á", "A")
        Cadena = Replace(Cadena, "É", "E")
        Cadena = Replace(Cadena, "Í", "I")
        Cadena = Replace(Cadena, "Ó", "O")
        Cadena = Replace(Cadena, "Ú", "U")
        Cadena = Replace(Cadena, "á", "a")
        Cadena = Replace(Cadena, "é", "e")
        Cadena = Replace(Cadena, "í", "i")
        Cadena = Replace(Cadena, "ó", "o")
        Cadena = Replace(Cadena, "ú", "u")
        Cadena = Replace(Cadena, "<", "")
        Cadena = Replace(Cadena, ">", "")
        Cadena = Replace(Cadena, "#", "")
        Cadena = Replace(Cadena, "ˇ", "")
        Cadena = Replace(Cadena, "%", "")
        Cadena = Replace(Cadena, "º", "")
        Cadena = Replace(Cadena, "ª", "")
        Return Cadena
    End Function

    ''' <summary>
    ''' No Trim is needed because spaces are removed too; digits, letters and "+" are kept. Example:
    ''' "91-555 12.34" becomes "915551234".
    ''' </summary>
    Public Function QuitarSignosTelefonos(ByVal Texto)
        Dim Cadena As String
        Cadena = Texto
        Cadena = Replace(Cadena, ".", "")
        Cadena = Replace(Cadena, "-", "")
        Cadena = Replace(Cadena, "'", "")
        Cadena = Replace(Cadena, "/", "")
        Cadena = Replace(Cadena, ",", "")
        Cadena = Replace(Cadena, " ", "")
        Cadena = Replace(Cadena, "-", "")
        Return Cadena
    End Function

    ''' <summary>
    ''' When Cifra already has Longitud characters or more, the loop runs zero times and the value
    ''' comes back unchanged, never shortened. Example: ("42", 5) gives "00042".
    ''' </summary>
    Public Function AjustarCerosIzquierda(ByVal Cifra As String, ByVal Longitud As Integer) As String
        Dim Cadena As String
        Dim x As Integer
        Cadena = Cifra
        For x = 1 To (Longitud - Len(Cifra))
            Cadena = "0" & Cadena
        Next x
        Return Cadena
    End Function

    ''' <summary>
    ''' Day 0 of the next month is the last day of this one, and month 13 rolls into January, so any
    ''' December date gives 31 and a leap-year February gives 29.
    ''' </summary>
    Public Function UltimoDiaMes(ByVal Fecha As Date) As Integer
        Return DateSerial(Year(Fecha), Month(Fecha) + 1, 0).Day
    End Function

    Public Sub ErrorGeneral(ByVal Texto As String, ByVal Cerrar As Integer)
        Dim Cadena As String
        Dim CadenaApi As String

        variables.RegistrosExportados = RegistrosExportacionLineaVenta

        ' Web mode returns here, so no report is sent and EnviarErrores and the timer stay as they
        ' were.
        If variables.UsoVersionWeb = 1 Then
            If Cerrar = 1 Then
                MsgBox(Texto, MsgBoxStyle.Information)
            End If

            Exit Sub
        End If

        Try
            CadenaApi = WebApiZalrotor & "ErrorGeneral.asp?ApiKey=" & ApiKey & ""
            CadenaApi = CadenaApi & "&IdFarmacia=" & variables.IdFarmacia & ""
            CadenaApi = CadenaApi & "&NombreEquipo=" & NombreEquipo & ""
            CadenaApi = CadenaApi & "&Version=" & variables.Version & ""
            CadenaApi = CadenaApi & "&HorarioFarmacia=" & HorarioFarmacia & ""
            ' getSHA1Hash also appends PalabraSha, so CadenaSeguridad changes if IdFarmacia,
            ' ApiKey, NombreEquipo or PalabraSha changes.
            Cadena = getSHA1Hash(IdFarmacia & ApiKey & NombreEquipo)
            CadenaApi = CadenaApi & "&CadenaSeguridad=" & Cadena & ""
            CadenaApi = CadenaApi & "&TextoError=" & Replace(Replace(Replace(Texto, "&", ""), "'", ""), ",", "")

            Dim objXML As New XmlDocument()
            ' Load performs the GET request and the returned document is discarded; any network or
            ' parse failure is swallowed, so reporting never throws.
            objXML.Load(CadenaApi)
        Catch ex As Exception
        End Try

        ' EnviarErrores stays 0 until the next TimerEnviarErrores tick, when
        ' ButtonEnvioErrores_Click sets it back to 1.
        EnviarErrores = 0
        TimerEnviarErrores.Enabled = True
        If Cerrar = 1 Then
            Try
                TimerInicio.Enabled = False
                Visible = True
                variables.NombreCliente = ""
                variables.ApellidosCliente = ""
                Colocar()
                variables.ErrorConexion = 1
                variables.BasesChequeadas = 0
                PantallaError.TextoErrorFormularioError = Texto
                ' Set before Show so the screen opens inside Inicio and closes alone.
                PantallaError.MdiParent = Inicio
                PantallaError.Show()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Disabling the timer first makes the tick fire only once per ErrorGeneral call.
    ''' </summary>
    Private Sub ButtonEnvioErrores_Click(sender As Object, e As EventArgs) Handles ButtonEnvioErrores.Click, TimerEnviarErrores.Tick
        TimerEnviarErrores.Enabled = False
        EnviarErrores = 1
    End Sub

    Private Sub CancelarBusquedaTarjeta()
        Call LoginDespues()
        Inicio.LabelTituloAplicacion.Text = TextoFormulario
    End Sub

    ''' <summary>
    ''' ASCII encoding turns any non-ASCII character into "?" before hashing, and "x2" gives 40
    ''' lowercase hex characters.
    ''' </summary>
    Function getSHA1Hash(ByVal strToHash As String) As String
        Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesToHash() As Byte
        bytesToHash = System.Text.Encoding.ASCII.GetBytes(strToHash & variables.PalabraSha)
        bytesToHash = sha1Obj.ComputeHash(bytesToHash)
        Dim Cadena = ""
        For Each b As Byte In bytesToHash
            Cadena += b.ToString("x2")
        Next
        Return Cadena
    End Function

    Function getSHA256Hash(ByVal strToHash As String) As String

        Dim sha256Obj As New System.Security.Cryptography.SHA256Managed()
        Dim byteHash As Byte()
        Dim byteConverter As New System.Text.ASCIIEncoding()
        Dim Sal As String
        Sal = strToHash & variables.PalabraSha
        byteHash = sha256Obj.ComputeHash(byteConverter.GetBytes(Sal))
        Dim sHash As New StringBuilder(byteHash.Length * 2)

        'sobre cada byte en el resultado, se formatea como hexagecimal
        For i = 0 To byteHash.Length - 1
            ' Hex omits a leading zero, so "0" is prefixed and the last two characters are kept:
            ' byte 10 gives "A", then "0A", which becomes "0a" on return.
            sHash.Append(Strings.Right("0" & Hex(byteHash(i)), 2))
        Next
        Return LCase(sHash.ToString)
    End Function

    ''' <summary>
    ''' Returns sqrt((dx·1e8)² + (dy·1e8)²) / 1060, or 999999 when the first point is not numeric or
    ''' when converting the second point throws into the Catch. Example: dx 0.00001 and dy 0 give
    ''' 1000 / 1060, about 0.9434.
    ''' </summary>
    Public Function DistanciaGps(ByVal GpsX1 As String, ByVal GpsY1 As String, ByVal GpsX2 As String, ByVal GpsY2 As String) As String
        Dim Distancia As New Decimal(999999)
        Dim Escala As New Decimal(100000000)
        Dim Divisor As New Decimal(1060)
        Try
            Dim DiferenciaX As New Decimal(0)
            Dim DiferenciaY As New Decimal(0)
            If IsNumeric(GpsX1) And IsNumeric(GpsY1) Then
                ' Dots become commas because CDbl parses with the current culture's decimal
                ' separator.
                DiferenciaX = CDbl(FormatNumber(Replace(GpsX1, ".", ","), 8)) - CDbl(FormatNumber(Replace(GpsX2, ".", ","), 8))
                DiferenciaX = DiferenciaX * Escala
                DiferenciaX = DiferenciaX * DiferenciaX
                DiferenciaY = CDbl(FormatNumber(Replace(GpsY1, ".", ","), 8)) - CDbl(FormatNumber(Replace(GpsY2, ".", ","), 8))
                DiferenciaY = DiferenciaY * Escala
                DiferenciaY = DiferenciaY * DiferenciaY
                Distancia = DiferenciaX + DiferenciaY
                Distancia = Math.Sqrt(Distancia)
                Distancia = Distancia / Divisor
            End If
        Catch ex As Exception
        End Try
        Return Distancia
    End Function

End Class
