' Copies rows from the local SQL Server tables LABOR, Espepara, Acti and GRUPOS to a remote web
' API, and reports export progress to that API. Each Exportar method reads the next batch of rows
' after a cursor field (UltimoCodigoLabor, UltimoCodigoEspepara, UltimoCodigoActi,
' UltimoCodigoGrupoHomogeneo), sends each row as a query string, and reads Resultado from the XML
' reply. GrabarTablaExportaciones sends all those cursors plus UltimoCN to the API and stores the
' UltimoCN value the server returns. The cursor fields persist between calls, so repeated calls
' page through a table; an empty batch resets its cursor. Failures go to ErrorGeneral, and the
' links passed through EnlaceParaRegistro first so the key and hash are left out of the log.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Xml


Partial Public Class principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a timestamp as Periodo-MM-DD H:MM:SS. Month, day, minute and second are zero-padded
    ''' by Ajustar2, while the hour is written as given. For example, month 3, day 7, hour 9, minute
    ''' 5 and second 0 give "-03-07 9:05:00" after the year.
    ''' </summary>
    Public Function FechaApiSql(Periodo, Mes, Dia, Hora, Minuto, Segundo) As String
        Return Periodo & "-" & Ajustar2(Mes) & "-" & Ajustar2(Dia) & " " & Hora & ":" & Ajustar2(Minuto) & ":" & Ajustar2(Segundo)
    End Function

    Sub GrabarTablaExportaciones()
        Try
            Dim EnlaceApi As String
            Dim FechaUltimaExportacion As String, CadenaSeguridad As String
            Dim ApiRespuesta As XmlDocument, Elemento As XmlNodeList, Intentos As Integer, ErroresApi As Integer
            Intentos = 0 : ErroresApi = 0 : EnlaceApi = ""

            Do While Intentos <= 3
                ' Rebuilt on every attempt, so each retry sends the time of that attempt rather
                ' than the time of the first one.
                FechaUltimaExportacion = Me.FechaApiSql(Year(Now), Month(Now), Now.Day.ToString, Hour(Now), Minute(Now), Second(Now))

                ' The query string carries every export cursor, so the server sees how far each
                ' table has been sent. Values are concatenated without encoding.
                EnlaceApi = WebApiZalrotor & "GrabarTablaExportaciones.asp?ApiKey=" & ApiKey & ""
                EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                EnlaceApi = EnlaceApi & "&NombreEquipo=" & NombreEquipo & ""
                EnlaceApi = EnlaceApi & "&UltimoCN=" & UltimoCN & ""
                EnlaceApi = EnlaceApi & "&FechaUltimaExportacion=" & FechaUltimaExportacion
                EnlaceApi = EnlaceApi & "&Version=" & Version & ""
                EnlaceApi = EnlaceApi & "&UltimoIdFamilia=" & UltimoIdFamilia & ""
                EnlaceApi = EnlaceApi & "&UltimoCodigoLabor=" & UltimoCodigoLabor & ""
                EnlaceApi = EnlaceApi & "&UltimoCodigoEspepara=" & UltimoCodigoEspepara & ""
                EnlaceApi = EnlaceApi & "&UltimoCodigoActi=" & UltimoCodigoActi & ""
                EnlaceApi = EnlaceApi & "&UltimoCodigoGrupo=" & UltimoCodigoGrupoHomogeneo & ""
                EnlaceApi = EnlaceApi & "&Equipo=TARJETA FIDELIZACION - " & NombreEquipo & ""

                ' The signature depends only on IdFarmacia, ApiKey and NombreEquipo, so it is the
                ' same for every call and every retry in this file.
                CadenaSeguridad = getSHA1Hash(IdFarmacia & ApiKey & NombreEquipo)
                EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                ' Load fetches and parses the reply from the link. A network or XML failure
                ' throws, skips the remaining attempts and is logged by the Catch.
                ApiRespuesta = New XmlDocument : ApiRespuesta.Load(EnlaceApi)

                Elemento = ApiRespuesta.SelectNodes("/ApiZalrotor/datos/Resultado")
                ' If the reply has no Resultado node, Item(0) is Nothing and reading InnerText
                ' throws, which ends the method through the Catch. Any text other than OK counts
                ' as a failed attempt, up to four attempts in all.
                If Elemento.Item(0).InnerText <> "OK" Then
                    Intentos += 1 : ErroresApi += 1
                Else
                    Intentos = 4
                    ' On OK the local UltimoCN is overwritten with the server's value, so later CN
                    ' exports continue from where the server says they stopped.
                    Elemento = ApiRespuesta.SelectNodes("/ApiZalrotor/datos/UltimoCN")
                    UltimoCN = Elemento.Item(0).InnerText
                End If
            Loop

            ' Logged once if any attempt failed, even if a later attempt returned OK. Only the
            ' last link built is recorded.
            If ErroresApi > 0 Then Me.ErrorGeneral("ERROR EXPORTACIONES - GRABAR TABLA EXPORTACIONES. EnlaceApi:" & EnlaceParaRegistro(EnlaceApi) & ".", 0)
        Catch ex As Exception
            Me.ErrorGeneral("ERROR EXPORTACIONES - GRABAR TABLA EXPORTACIONES. " & ex.ToString & ".", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sends up to LaborExportar LABOR rows whose Codigo sorts after UltimoCodigoLabor, one API
    ''' call per row with up to four attempts each, and advances the cursor as it goes.
    ''' </summary>
    Sub ExportarLabor(LaborExportar As Integer)

        Try
            Dim Conta As Integer, Completo As Integer

            Conta = 0 : Completo = 0
            Using SqlConnect As New SqlConnection(CadenaDatosConsejo)
                SqlConnect.Open()
                Dim SqlCommand As SqlCommand, SqlDatos As SqlDataReader
                Dim Sql As String

                ' The batch size is placed in the SQL text. A size of 0 returns no rows, which
                ' triggers the cursor reset below.
                Sql = "SELECT Top " & LaborExportar & " * FROM LABOR "
                Sql = Sql & " Where Codigo > @Codigo "
                Sql = Sql & " Order by Codigo "
                SqlCommand = New SqlClient.SqlCommand(Sql, SqlConnect)
                ' A Nothing cursor is sent as an empty string, so the query starts from the lowest
                ' Codigo values.
                SqlCommand.Parameters.AddWithValue("@Codigo", If(UltimoCodigoLabor, ""))
                SqlDatos = SqlCommand.ExecuteReader()

                Do While SqlDatos.Read()
                    Conta = Conta + 1
                    Dim RespuestaApi As XmlDocument, Elemento As XmlNodeList, Intentos As Integer, ErroresApi As Integer, EnlaceApi As String
                    ' The cursor moves to this row before it is sent. A row that fails all
                    ' attempts is therefore not read again by the next batch.
                    UltimoCodigoLabor = SqlDatos("Codigo")
                    ' Completo becomes 1 only on the row that fills the batch. With LaborExportar
                    ' = 50, the 50th row sends ActualizarExportaciones=1; if only 49 rows remain,
                    ' no row sends it.
                    If Conta = LaborExportar Then Completo = 1

                    'Spooler por si hay incidencias de conexion 
                    Dim NombreLabor As String, DireccionLabor As String, CiudadLabor As String, ProvinciaLabor As String, CpLabor As String, TelefonoLabor As String
                    ' Null columns are sent as empty values, and non-null text passes through
                    ' QuitarSignos before it goes into the link.
                    NombreLabor = "" : DireccionLabor = "" : CiudadLabor = "" : ProvinciaLabor = "" : CpLabor = "" : TelefonoLabor = ""
                    If IsDBNull(SqlDatos("Nombre")) = False Then NombreLabor = QuitarSignos(SqlDatos("Nombre"))
                    If IsDBNull(SqlDatos("Direccion")) = False Then DireccionLabor = QuitarSignos(SqlDatos("Direccion"))
                    If IsDBNull(SqlDatos("Ciudad")) = False Then CiudadLabor = QuitarSignos(SqlDatos("Ciudad"))
                    If IsDBNull(SqlDatos("Provincia")) = False Then ProvinciaLabor = QuitarSignos(SqlDatos("Provincia"))
                    If IsDBNull(SqlDatos("CodigoPostal")) = False Then CpLabor = QuitarSignos(SqlDatos("CodigoPostal"))
                    If IsDBNull(SqlDatos("Telefono")) = False Then TelefonoLabor = QuitarSignos(SqlDatos("Telefono"))
                    ' The counters restart for each row, so each row gets its own four attempts
                    ' and its own error log.
                    ErroresApi = 0 : Intentos = 0 : EnlaceApi = ""
                    ' Up to four attempts, with Intentos running from 0 to 3. Setting it to 4 on
                    ' "OK" ends the loop. A reply without a Resultado node raises, and the Catch
                    ' then ends the whole batch.
                    Do While Intentos <= 3
                        EnlaceApi = WebApiZalrotor & "ExportarLabor.asp?ApiKey=" & ApiKey & ""
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                        EnlaceApi = EnlaceApi & "&NombreEquipo=" & NombreEquipo & ""
                        EnlaceApi = EnlaceApi & "&Codigo=" & UltimoCodigoLabor & ""
                        EnlaceApi = EnlaceApi & "&NombreLabor=" & NombreLabor & ""
                        EnlaceApi = EnlaceApi & "&DireccionLabor=" & DireccionLabor
                        EnlaceApi = EnlaceApi & "&CiudadLabor=" & CiudadLabor
                        EnlaceApi = EnlaceApi & "&ProvinciaLabor=" & ProvinciaLabor
                        EnlaceApi = EnlaceApi & "&CpLabor=" & CpLabor
                        EnlaceApi = EnlaceApi & "&TelefonoLabor=" & TelefonoLabor
                        EnlaceApi = EnlaceApi & "&ActualizarExportaciones=" & Completo
                        Dim CadenaSeguridad As String
                        CadenaSeguridad = getSHA1Hash(IdFarmacia & ApiKey & NombreEquipo)
                        EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""
                        RespuestaApi = New XmlDocument : RespuestaApi.Load(EnlaceApi)
                        Elemento = RespuestaApi.SelectNodes("/ApiZalrotor/datos/Resultado")
                        If Elemento.Item(0).InnerText <> "OK" Then
                            Intentos = Intentos + 1 : ErroresApi = ErroresApi + 1
                        Else
                            Intentos = 4
                        End If
                    Loop
                    ' Logs the final link for this row, with the key and hash removed, when any
                    ' attempt failed.
                    If ErroresApi > 0 Then ErrorGeneral("ERROR PRINCIPAL. EXPORTAR LABOR. Enlace Api: " & EnlaceParaRegistro(EnlaceApi) & ". ", 0)
                Loop
                SqlDatos.Close()
                SqlConnect.Close()
            End Using

            ' No rows after the cursor means the table has been fully read. The cursor is set to
            ' "AAAAA", and the next call queries from that value.
            If Conta = 0 Then UltimoCodigoLabor = "AAAAA"

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL. EXPORTAR LABOR. " & ex.ToString, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Same batch, cursor and retry scheme as ExportarLabor, applied to Espepara with
    ''' UltimoCodigoEspepara as the cursor.
    ''' </summary>
    Sub ExportarEspepara(EspeparaExportar As Integer)
        Try
            Dim Conta As Integer, Completo As Integer

            Conta = 0 : Completo = 0

            Using SqlConnect As New SqlConnection(CadenaDatosConsejo)
                Dim SqlDatos As SqlDataReader, Sql As String
                Dim SqlCommand As SqlCommand

                SqlConnect.Open()
                Sql = "SELECT Top " & EspeparaExportar & " * FROM Espepara "
                Sql = Sql & " Where Codigo > @Codigo "
                Sql = Sql & " Order by Codigo "
                SqlCommand = New SqlCommand(Sql, SqlConnect)
                ' A Nothing cursor is sent as an empty string.
                SqlCommand.Parameters.AddWithValue("@Codigo", If(UltimoCodigoEspepara, ""))
                SqlDatos = SqlCommand.ExecuteReader()

                Do While SqlDatos.Read()
                    Conta = Conta + 1
                    Dim RespuestaApi As XmlDocument, Elemento As XmlNodeList, Intentos As Integer, ErroresApi As Integer
                    UltimoCodigoEspepara = SqlDatos("Codigo")
                    If Conta = EspeparaExportar Then Completo = 1

                    'Spooler por si hay incidencias de conexion 
                    Dim Nombre As String, Presentacion As String, Laboratorio As String, GrupoTerapeutico As String, Aportacion As String
                    Dim Pactivos As String, Cantidades As String, EFG As String
                    Nombre = "" : Presentacion = "" : Laboratorio = "" : GrupoTerapeutico = "" : Aportacion = "" : Pactivos = "" : Cantidades = "" : EFG = ""
                    If IsDBNull(SqlDatos("Nombre")) = False Then Nombre = QuitarSignos(SqlDatos("Nombre"))
                    If IsDBNull(SqlDatos("Presentacion")) = False Then Presentacion = QuitarSignos(SqlDatos("Presentacion"))
                    If IsDBNull(SqlDatos("Laboratorio")) = False Then Laboratorio = QuitarSignos(SqlDatos("Laboratorio"))
                    If IsDBNull(SqlDatos("GrupoTerapeutico")) = False Then GrupoTerapeutico = QuitarSignos(SqlDatos("GrupoTerapeutico"))
                    If IsDBNull(SqlDatos("Aportacion")) = False Then Aportacion = QuitarSignos(SqlDatos("Aportacion"))
                    If IsDBNull(SqlDatos("Pactivos")) = False Then Pactivos = QuitarSignos(SqlDatos("Pactivos"))
                    If IsDBNull(SqlDatos("Cantidades")) = False Then Cantidades = QuitarSignos(SqlDatos("Cantidades"))
                    ' EFG is read inside its own Try. If the reader cannot supply that column, EFG
                    ' stays empty and the row is still sent instead of the whole batch ending in
                    ' the outer Catch.
                    Try
                        If IsDBNull(SqlDatos("EFG")) = False Then EFG = QuitarSignos(SqlDatos("EFG"))
                    Catch ex As Exception

                    End Try

                    Dim EnlaceApi As String
                    Dim CadenaSeguridad As String

                    ' Each row starts with zero attempts and zero errors, and gets at most four
                    ' calls, one for each Intentos value from 0 to 3.
                    ErroresApi = 0 : Intentos = 0 : EnlaceApi = ""
                    Do While Intentos <= 3
                        EnlaceApi = WebApiZalrotor & "ExportarEspePara.asp?ApiKey=" & ApiKey & ""
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                        EnlaceApi = EnlaceApi & "&NombreEquipo=" & NombreEquipo & ""
                        EnlaceApi = EnlaceApi & "&Codigo=" & UltimoCodigoEspepara & ""
                        EnlaceApi = EnlaceApi & "&Nombre=" & Nombre & ""
                        EnlaceApi = EnlaceApi & "&Presentacion=" & Presentacion
                        EnlaceApi = EnlaceApi & "&Laboratorio=" & Laboratorio
                        EnlaceApi = EnlaceApi & "&GrupoTerapeutico=" & GrupoTerapeutico
                        EnlaceApi = EnlaceApi & "&Aportacion=" & Aportacion
                        EnlaceApi = EnlaceApi & "&Pactivos=" & Pactivos
                        EnlaceApi = EnlaceApi & "&Cantidades=" & Cantidades
                        EnlaceApi = EnlaceApi & "&EFG=" & EFG

                        EnlaceApi = EnlaceApi & "&ActualizarExportaciones=" & Completo

                        CadenaSeguridad = getSHA1Hash(IdFarmacia & ApiKey & NombreEquipo)
                        EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                        RespuestaApi = New XmlDocument : RespuestaApi.Load(EnlaceApi)
                        Elemento = RespuestaApi.SelectNodes("/ApiZalrotor/datos/Resultado")
                        If Elemento.Item(0).InnerText <> "OK" Then
                            Intentos = Intentos + 1 : ErroresApi = ErroresApi + 1
                        Else
                            Intentos = 4
                        End If
                    Loop
                    If ErroresApi > 0 Then ErrorGeneral("ERROR PRINCIPAL. EXPORTAR ESPEPARA. Enlace Api: " & EnlaceParaRegistro(EnlaceApi) & ". ", 0)
                Loop

                SqlDatos.Close() : SqlConnect.Close()
            End Using

            ' An empty batch resets this cursor to "000000".
            If Conta = 0 Then UltimoCodigoEspepara = "000000"
        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL. EXPORTAR ESPEPARA. " & ex.ToString, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Same batch, cursor and retry scheme for the Acti table, sent to ExportarPrincipiosActivos.
    ''' Peso and Terato are numeric, not text.
    ''' </summary>
    Sub ExportarActi(ActiExportar As Integer)
        Try
            Dim Conta As Integer, Completo As Integer

            Conta = 0 : Completo = 0
            Using SqlConnect As New SqlConnection(CadenaDatosConsejo)
                SqlConnect.Open()
                Dim SqlDatos As SqlDataReader, Sql As String
                Dim SqlCommand As SqlCommand

                Sql = "SELECT Top " & ActiExportar & " * FROM Acti Where Codigo > @Codigo Order by Codigo "
                SqlCommand = New SqlCommand(Sql, SqlConnect)
                ' Unlike the other cursors, UltimoCodigoActi is passed without replacing Nothing.
                SqlCommand.Parameters.AddWithValue("@Codigo", UltimoCodigoActi)
                SqlDatos = SqlCommand.ExecuteReader()

                Do While SqlDatos.Read()
                    Conta = Conta + 1
                    UltimoCodigoActi = SqlDatos("Codigo")
                    Dim RespuestaApi As XmlDocument, Elemento As XmlNodeList, Intentos As Integer, ErroresApi As Integer, EnlaceApi As String
                    If Conta = ActiExportar Then Completo = 1

                    'Spooler por si hay incidencias de conexion
                    Dim Nombre As String, Formula As String, Peso As Decimal, Terato As Integer
                    Nombre = "" : Formula = "" : Peso = 0 : Terato = 0
                    If IsDBNull(SqlDatos("Nombre")) = False Then Nombre = QuitarSignos(SqlDatos("Nombre"))
                    If IsDBNull(SqlDatos("Formula")) = False Then Formula = QuitarSignos(SqlDatos("Formula"))
                    ' Numeric columns skip QuitarSignos, and a null value leaves them at 0.
                    If IsDBNull(SqlDatos("Peso")) = False Then Peso = SqlDatos("Peso")
                    If IsDBNull(SqlDatos("Terato")) = False Then Terato = SqlDatos("Terato")

                    ErroresApi = 0 : Intentos = 0 : EnlaceApi = ""
                    Do While Intentos <= 3
                        EnlaceApi = WebApiZalrotor & "ExportarPrincipiosActivos.asp?ApiKey=" & ApiKey & ""
                        EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                        EnlaceApi = EnlaceApi & "&NombreEquipo=" & NombreEquipo & ""
                        EnlaceApi = EnlaceApi & "&Codigo=" & UltimoCodigoActi & ""
                        EnlaceApi = EnlaceApi & "&Nombre=" & Nombre & ""
                        EnlaceApi = EnlaceApi & "&Formula=" & Formula
                        ' Peso is converted to text in the current culture, then any decimal comma
                        ' becomes a dot. For example, 12,5 is sent as 12.5.
                        EnlaceApi = EnlaceApi & "&Peso=" & Replace(Peso, ",", ".")
                        EnlaceApi = EnlaceApi & "&Terato=" & Terato
                        EnlaceApi = EnlaceApi & "&ActualizarExportaciones=" & Completo

                        Dim CadenaSeguridad As String
                        CadenaSeguridad = getSHA1Hash(IdFarmacia & ApiKey & NombreEquipo)
                        EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                        RespuestaApi = New XmlDocument : RespuestaApi.Load(EnlaceApi)
                        Elemento = RespuestaApi.SelectNodes("/ApiZalrotor/datos/Resultado")
                        If Elemento.Item(0).InnerText <> "OK" Then
                            Intentos = Intentos + 1 : ErroresApi = ErroresApi + 1
                        Else
                            Intentos = 4
                        End If
                    Loop
                    If ErroresApi > 0 Then ErrorGeneral("ERROR PRINCIPAL. EXPORTAR ACTI. Enlace Api: " & EnlaceParaRegistro(EnlaceApi) & ". ", 0)
                Loop

                SqlDatos.Close()
                SqlConnect.Close()
            End Using

            ' An empty batch resets the cursor to 0.
            If Conta = 0 Then UltimoCodigoActi = 0

        Catch ex As Exception
            ErrorGeneral("ERROR PRINCIPAL. EXPORTAR ACTI. " & ex.ToString, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sends GRUPOS rows after UltimoCodigoGrupoHomogeneo, in batches of GrupoExportar rows. The
    ''' batch size arrives as text, and each row gets a single API call with no retry.
    ''' </summary>
    Sub ExportarGrupo(GrupoExportar As String)
        Dim Sql As String = "", Conta As Integer = 0, Completo As Integer = 0, EnlaceApi As String = "", Elemento As XmlNodeList

        Try
            Conta = 0 : Completo = 0
            Using SqlConnect As New SqlConnection(CadenaDatosConsejo)
                SqlConnect.Open()
                Dim SqlDatos As SqlDataReader
                Dim SqlCommand As SqlCommand

                ' TOP takes a parameter here, which SQL Server accepts only inside parentheses. If
                ' GrupoExportar is not numeric, CLng throws before the query runs, and the Catch
                ' logs the error.
                Sql = "SELECT Top (@Top) * FROM GRUPOS "
                Sql = Sql & " Where CODIGOGRUPO > @Codigo "
                Sql = Sql & " Order by CODIGOGRUPO "
                SqlCommand = New SqlCommand(Sql, SqlConnect)
                SqlCommand.Parameters.AddWithValue("@Top", CLng(GrupoExportar))
                SqlCommand.Parameters.AddWithValue("@Codigo", If(UltimoCodigoGrupoHomogeneo, ""))
                SqlDatos = SqlCommand.ExecuteReader()

                Do While SqlDatos.Read()
                    Conta = Conta + 1 : UltimoCodigoGrupoHomogeneo = SqlDatos("CodigoGrupo")
                    ' The Integer counter is compared with the String size through implicit
                    ' conversion, so a size of "20" marks the 20th row as Completo.
                    If Conta = GrupoExportar Then Completo = 1
                    Dim Tipo As String, Descripcion As String
                    Dim CadenaSeguridad As String, ApiRespuesta As XmlDocument
                    Tipo = "" : Descripcion = ""

                    ' Tipo has no DBNull check. A null Tipo throws, ending the batch in the Catch
                    ' after the cursor has already moved to that row.
                    Tipo = SqlDatos("Tipo")
                    If IsDBNull(SqlDatos("Descripcion")) = False Then Descripcion = QuitarSignos(SqlDatos("Descripcion"))

                    EnlaceApi = WebApiZalrotor & "ExportarGrupoHomogeneo.asp?ApiKey=" & ApiKey & ""
                    EnlaceApi = EnlaceApi & "&IdFarmacia=" & IdFarmacia & ""
                    EnlaceApi = EnlaceApi & "&NombreEquipo=" & NombreEquipo & ""
                    EnlaceApi = EnlaceApi & "&TipoGrupo=" & Tipo & ""
                    EnlaceApi = EnlaceApi & "&DescripcionGrupo=" & Descripcion & ""
                    EnlaceApi = EnlaceApi & "&CodigoGrupo=" & UltimoCodigoGrupoHomogeneo
                    EnlaceApi = EnlaceApi & "&ActualizarExportaciones=" & Completo

                    CadenaSeguridad = getSHA1Hash(IdFarmacia & ApiKey & NombreEquipo)
                    EnlaceApi = EnlaceApi & "&CadenaSeguridad=" & CadenaSeguridad & ""

                    ' There is one attempt per row. A reply other than OK is logged, and the loop
                    ' moves on to the next row.
                    ApiRespuesta = New XmlDocument : ApiRespuesta.Load(EnlaceApi) : Elemento = ApiRespuesta.SelectNodes("/ApiZalrotor/datos/Resultado")
                    If Elemento.Item(0).InnerText <> "OK" Then ErrorGeneral("ERROR PRINCIPAL. EXPORTAR GRUPO. Enlace Api: " & EnlaceParaRegistro(EnlaceApi) & ". ", 0)
                Loop
                SqlDatos.Close()
                SqlConnect.Close()
            End Using
            If Conta = 0 Then UltimoCodigoGrupoHomogeneo = "A"
        Catch ex As Exception
            ' The log includes the SQL text and the last link built, so a failure can be tied to a
            ' query or to a specific row.
            Me.ErrorGeneral("ERROR PRINCIPAL. EXPORTAR GRUPO. Sql: " & Sql & ". EnlaceApi:" & EnlaceParaRegistro(EnlaceApi) & "." & ex.ToString, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Left-pads with zeros to at least six characters and never shortens. For example, "123"
    ''' becomes "000123", and a seven-character text comes back unchanged because the loop starts
    ''' below 1 and never runs.
    ''' </summary>
    Function Ajustar6(Texto As String) As String
        Dim A As Integer, SalidaCadena As String = ""
        Try
            SalidaCadena = Texto
            For A = 6 - Len(SalidaCadena) To 1 Step -1
                SalidaCadena = "0" & SalidaCadena
            Next
        Catch ex As Exception
            Me.ErrorGeneral("ERROR Nº136 - ERROR AL AJUSTAR A 6 CIFRAS EL CN." & ex.ToString, 1)
        End Try
        Return SalidaCadena
    End Function

    ''' <summary>
    ''' Keeps the first two characters, then left-pads with zeros to two. For example, "7" becomes
    ''' "07" and "123" becomes "12".
    ''' </summary>
    Function Ajustar2(Texto As String) As String
        Dim A As Integer, SalidaCadena As String = ""

        Try
            SalidaCadena = Strings.Left(Texto, 2)

            For A = 2 - Len(SalidaCadena) To 1 Step -1
                SalidaCadena = "0" & SalidaCadena
            Next
        Catch ex As Exception
            Me.ErrorGeneral("ERROR - ERROR AL AJUSTAR A 2." & ex.ToString, 1)
        End Try
        Return SalidaCadena
    End Function

    ''' <summary>
    ''' Keeps the first three characters, then left-pads with zeros to three. For example, "5"
    ''' becomes "005" and "1234" becomes "123".
    ''' </summary>
    Function Ajustar3(Texto As String) As String
        Dim A As Integer, SalidaCadena As String = ""
        Try
            SalidaCadena = Strings.Left(Texto, 3)

            For A = 3 - Len(SalidaCadena) To 1 Step -1
                SalidaCadena = "0" & SalidaCadena
            Next
        Catch ex As Exception
            Me.ErrorGeneral("ERROR - ERROR AL AJUSTAR A 3." & ex.ToString, 1)
        End Try
        Return SalidaCadena
    End Function

    ''' <summary>
    ''' When the code starts with 847000, returns the six characters just before the last one. For
    ''' example, "8470001234567" gives "1234567" and then "123456". Any other prefix returns
    ''' "000000".
    ''' </summary>
    Function Ean13CN(texto As String)
        Dim PrefijoLocal As String
        PrefijoLocal = Strings.Left(texto, 6)
        If PrefijoLocal = "847000" Then
            texto = Strings.Right(texto, 7)
            texto = Strings.Left(texto, 6)
        Else
            texto = "000000"
        End If
        Return texto
    End Function

    ''' <summary>
    ''' Removes every single quote, double quote and percent sign, then only leading spaces.
    ''' Trailing spaces are kept.
    ''' </summary>
    Function QuitarEspacios(Texto)
        Dim CadenaSalida As String = Replace(Texto, "'", "")
        CadenaSalida = Replace(CadenaSalida, Chr(34), "")
        CadenaSalida = Replace(CadenaSalida, "%", "")
        CadenaSalida = LTrim(CadenaSalida)
        Return CadenaSalida
    End Function

    ''' <summary>
    ''' Removes leading spaces only.
    ''' </summary>
    Function QuitarEspaciosInicio(Texto)
        Return LTrim(Texto)
    End Function

    ''' <summary>
    ''' Prepares a link for the error log. Everything from &amp;CadenaSeguridad= on is cut, which
    ''' removes only the signature because every builder in this file appends it last. The ApiKey
    ''' value that follows ApiKey= and precedes &amp; is then replaced by ***.
    ''' </summary>
    Private Function EnlaceParaRegistro(Enlace As String) As String
        Dim Salida As String = Enlace
        Dim Posicion As Integer = InStr(Salida, "&CadenaSeguridad=")
        If Posicion > 0 Then Salida = Strings.Left(Salida, Posicion - 1)
        Return Replace(Salida, "ApiKey=" & ApiKey & "&", "ApiKey=***&")
    End Function

End Class
