' Stand-in for the pharmacy's SQL Server (Farmatic, Next and the Consejo database), which can't be had
' here. A small TDS server on 127.0.0.1 that System.Data.SqlClient logs into: each statement it
' receives (a SQL batch, or sp_executesql with its parameters) runs on MariaDB, in the database the
' login's initial catalog names and with the login's user, and the rows go back with their types.
' It rewrites only the T-SQL forms these files use that MariaDB reads otherwise: Top n and Top (@p),
' @p + '%' and 'yyyymmdd h:mm:ss' date literals.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

''' <summary>
''' Answers SQL Server clients over TDS by replaying each request on MariaDB. Atender reads each
''' message with LeerMensaje, answers prelogin and login, and passes each batch or sp_executesql
''' call to Ejecutar. Ejecutar runs the statement as Reescribir turns it and writes the rows through
''' Respuesta, and Enviar splits the reply into packets. The MariaDB connection opened at login
''' serves every later request from that client.
''' </summary>
Public Class ServidorTds
    Inherits ServidorTcp
    Private ReadOnly CadenaMariaDb As String
    Private Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(CadenaMariaDb As String)
        Me.CadenaMariaDb = CadenaMariaDb
    End Sub

    ''' <summary>T-SQL to MariaDB: only the forms the program's statements use.</summary>
    Public Shared Function Reescribir(Sql As String) As String
        Sql = Regex.Replace(Sql, "(@\w+)\s*\+\s*'%'", "CONCAT($1, '%')")
        Sql = Regex.Replace(Sql, "'(\d{4})(\d{2})(\d{2}) (\d{1,2}:\d{2}:\d{2})'", "'$1-$2-$3 $4'")
        Return Traduccion.TopALimit(Sql)
    End Function

    Protected Overrides Sub Atender(Cliente As TcpClient)
        Dim Flujo = Cliente.GetStream()
        Dim MariaDb As MySqlConnection = Nothing
        Try
            Do
                Dim Tipo As Byte
                Dim Datos = LeerMensaje(Flujo, Tipo)
                If Datos Is Nothing Then Exit Do
                Select Case Tipo
                    Case &H12 ' PRELOGIN: no encryption
                        Dim R As New MemoryStream
                        Dim Opciones = {({&H0, 6}), ({&H1, 1}), ({&H2, 1}), ({&H3, 4}), ({&H4, 1})}
                        Dim Posicion = Opciones.Length * 5 + 1
                        For Each O In Opciones
                            R.WriteByte(CByte(O(0))) : R.WriteByte(CByte(Posicion >> 8)) : R.WriteByte(CByte(Posicion And 255)) : R.WriteByte(0) : R.WriteByte(CByte(O(1)))
                            Posicion += O(1)
                        Next
                        R.WriteByte(&HFF)
                        R.Write({15, 0, 7, 208, 0, 0}, 0, 6) : R.WriteByte(2) : R.WriteByte(0) : R.Write({0, 0, 0, 0}, 0, 4) : R.WriteByte(0)
                        Enviar(Flujo, R.ToArray())
                    Case &H10 ' LOGIN7
                        Dim Usuario = CadenaLogin(Datos, 40, False), Clave = CadenaLogin(Datos, 44, True), Catalogo = CadenaLogin(Datos, 68, False)
                        Dim R As New Respuesta
                        Try
                            MariaDb = New MySqlConnection(CadenaMariaDb & ";Database=" & Catalogo & ";Uid=" & Usuario & ";Pwd=" & Clave & ";AllowUserVariables=true")
                            MariaDb.Open()
                        Catch ex As Exception
                            ' Any failure to open the MariaDB connection, not only bad
                            ' credentials, comes back as error 18456 with MariaDB's message
                            ' appended, and the client is then dropped.
                            R.ErrorSql(18456, "Login failed for user '" & Usuario & "'. " & ex.Message)
                            Enviar(Flujo, R.ToArray())
                            Exit Do
                        End Try
                        R.CambioEntorno(1, Catalogo, "master")
                        R.CambioEntorno(4, "4096", "4096")
                        R.Token(&HE3) : R.U16(8) : R.B(7) : R.B(5) : R.Write(Intercalacion, 0, 5) : R.B(0)
                        Dim Programa = "SQL Server stand-in"
                        R.Token(&HAD) : R.U16(1 + 4 + 1 + Programa.Length * 2 + 4) : R.B(1) : R.Write({&H74, 0, 0, 4}, 0, 4) : R.BVarchar(Programa) : R.Write({15, 0, 7, 208}, 0, 4)
                        R.Fin(0, 0, 0)
                        Enviar(Flujo, R.ToArray())
                    Case &H1 ' SQL batch
                        Dim Cabeceras = BitConverter.ToInt32(Datos, 0)
                        Ejecutar(Flujo, MariaDb, Encoding.Unicode.GetString(Datos, Cabeceras, Datos.Length - Cabeceras), New Dictionary(Of String, Object))
                    Case &H3 ' RPC: sp_executesql
                        Dim L As New Lector(Datos, BitConverter.ToInt32(Datos, 0))
                        Dim Nombre = L.U16()
                        If Nombre = &HFFFF Then L.U16() Else L.Saltar(Nombre * 2)
                        L.U16()
                        Dim Valores As New List(Of KeyValuePair(Of String, Object))
                        Do While L.Quedan
                            Dim Parametro = L.BVarchar()
                            L.B()
                            Valores.Add(New KeyValuePair(Of String, Object)(Parametro, L.Valor()))
                        Loop
                        Dim Parametros As New Dictionary(Of String, Object)
                        ' The first two RPC parameters are the statement and its declaration list.
                        ' The declaration is ignored, unlike in SQL Server, so each parameter
                        ' reaches MariaDB with the type its TDS value carries.
                        For Each V In Valores.Skip(2)
                            Parametros(V.Key) = V.Value
                        Next
                        Ejecutar(Flujo, MariaDb, CStr(Valores(0).Value), Parametros)
                    ' Statements run to the end before the next message is read, so an attention
                    ' only gets its acknowledgement and nothing is cancelled, unlike in SQL
                    ' Server.
                    Case &H6 ' Attention
                        Dim R As New Respuesta
                        R.Fin(&H20, 0, 0)
                        Enviar(Flujo, R.ToArray())
                End Select
            Loop
        Catch ex As IOException
        Finally
            If MariaDb IsNot Nothing Then MariaDb.Dispose()
            Cliente.Close()
        End Try
    End Sub

    Private Sub Ejecutar(Flujo As Stream, MariaDb As MySqlConnection, Sql As String, Parametros As Dictionary(Of String, Object))
        Dim R As New Respuesta
        Try
            Using Comando As New MySqlCommand(Reescribir(Sql), MariaDb)
                For Each P In Parametros
                    Comando.Parameters.AddWithValue(P.Key, P.Value)
                Next
                Using Lector = Comando.ExecuteReader()
                    ' Only the reader's first result set goes back, where SQL Server would return
                    ' every result set of a batch.
                    If Lector.FieldCount = 0 Then
                        R.Fin(&H10, &HC1, Math.Max(Lector.RecordsAffected, 0))
                    Else
                        Dim Esquema = Lector.GetSchemaTable()
                        Dim Tipos = Enumerable.Range(0, Lector.FieldCount).Select(Function(i) Lector.GetFieldType(i)).ToArray()
                        Dim Escalas = Enumerable.Range(0, Lector.FieldCount).Select(Function(i) If(IsDBNull(Esquema.Rows(i)("NumericScale")), 0, CInt(Esquema.Rows(i)("NumericScale")))).ToArray()
                        R.Token(&H81) : R.U16(Lector.FieldCount)
                        For i = 0 To Lector.FieldCount - 1
                            R.I32(0) : R.U16(1)
                            R.TipoColumna(Tipos(i), Escalas(i))
                            R.BVarchar(Lector.GetName(i))
                        Next
                        Dim Filas = 0
                        Do While Lector.Read()
                            Filas += 1
                            R.Token(&HD1)
                            For i = 0 To Lector.FieldCount - 1
                                R.ValorColumna(Tipos(i), Escalas(i), Lector.GetValue(i))
                            Next
                        Loop
                        R.Fin(&H10, &HC1, Filas)
                    End If
                End Using
            End Using
        Catch ex As MySqlException
            R = New Respuesta
            ' Every MariaDB error reaches the client as error 50000 at severity 16 with MariaDB's
            ' text, not with SQL Server's own error number.
            R.ErrorSql(50000, ex.Message)
        End Try
        Enviar(Flujo, R.ToArray())
    End Sub

    Private Shared Function CadenaLogin(Datos As Byte(), Posicion As Integer, EsClave As Boolean) As String
        Dim Inicio = BitConverter.ToUInt16(Datos, Posicion), Largo = BitConverter.ToUInt16(Datos, Posicion + 2) * 2
        Dim Bytes = Datos.Skip(Inicio).Take(Largo).ToArray()
        If EsClave Then Bytes = Bytes.Select(Function(b) CByte(((b Xor &HA5) << 4 And &HF0) Or ((b Xor &HA5) >> 4))).ToArray()
        Return Encoding.Unicode.GetString(Bytes)
    End Function

    ''' <summary>Reads one message, which may span several packets; Nothing when the client has gone.</summary>
    Private Shared Function LeerMensaje(Flujo As Stream, ByRef Tipo As Byte) As Byte()
        Dim Mensaje As New MemoryStream
        Do
            Dim Cabecera = LeerExacto(Flujo, 8)
            If Cabecera Is Nothing Then Return Nothing
            Tipo = Cabecera(0)
            Dim Largo = (CInt(Cabecera(2)) << 8) Or Cabecera(3)
            Dim Cuerpo = LeerExacto(Flujo, Largo - 8)
            If Cuerpo Is Nothing Then Return Nothing
            Mensaje.Write(Cuerpo, 0, Cuerpo.Length)
            If (Cabecera(1) And 1) = 1 Then Return Mensaje.ToArray()
        Loop
    End Function

    Private Shared Sub Enviar(Flujo As Stream, Datos As Byte())
        Dim Posicion = 0, Paquete As Byte = 1
        Do
            Dim Trozo = Math.Min(4088, Datos.Length - Posicion)
            Dim Ultimo = Posicion + Trozo >= Datos.Length
            Dim Largo = Trozo + 8
            Flujo.Write({4, CByte(If(Ultimo, 1, 0)), CByte(Largo >> 8), CByte(Largo And 255), 0, 0, Paquete, 0}, 0, 8)
            Flujo.Write(Datos, Posicion, Trozo)
            Posicion += Trozo : Paquete = CByte((Paquete + 1) And 255)
            If Ultimo Then Exit Do
        Loop
        Flujo.Flush()
    End Sub

    ''' <summary>Reads the parameters of an RPC request.</summary>
    Private Class Lector
        Private ReadOnly Datos As Byte()
        Private Posicion As Integer

        Public Sub New(Datos As Byte(), Posicion As Integer)
            Me.Datos = Datos
            Me.Posicion = Posicion
        End Sub

        Public ReadOnly Property Quedan As Boolean
            Get
                Return Posicion < Datos.Length
            End Get
        End Property

        Public Function B() As Byte
            Posicion += 1
            Return Datos(Posicion - 1)
        End Function

        Public Function U16() As Integer
            Posicion += 2
            Return BitConverter.ToUInt16(Datos, Posicion - 2)
        End Function

        Public Sub Saltar(N As Integer)
            Posicion += N
        End Sub

        Public Function Bytes(N As Integer) As Byte()
            Posicion += N
            Return Datos.Skip(Posicion - N).Take(N).ToArray()
        End Function

        Public Function BVarchar() As String
            Return Encoding.Unicode.GetString(Bytes(B() * 2))
        End Function

        ''' <summary>A parameter's TYPE_INFO and value, as SqlClient sends them.</summary>
        Public Function Valor() As Object
            Dim Tipo = B()
            Select Case Tipo
                Case &H26, &H68, &H6D, &H6F, &H6E ' INTN, BITN, FLTN, DATETIMN, MONEYN
                    B()
                    Dim Largo = B()
                    If Largo = 0 Then Return DBNull.Value
                    Dim V = Bytes(Largo)
                    Select Case Tipo
                        Case &H68 : Return V(0) <> 0
                        Case &H6D : Return If(Largo = 4, CDbl(BitConverter.ToSingle(V, 0)), BitConverter.ToDouble(V, 0))
                        Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(V, 0)).AddMilliseconds(BitConverter.ToUInt32(V, 4) * 10 / 3)
                        Case &H6E : Return CDec((CLng(BitConverter.ToInt32(V, 0)) << 32) Or BitConverter.ToUInt32(V, 4)) / 10000D
                        Case Else
                            Select Case Largo
                                Case 1 : Return CInt(V(0))
                                Case 2 : Return CInt(BitConverter.ToInt16(V, 0))
                                Case 4 : Return BitConverter.ToInt32(V, 0)
                                Case Else : Return BitConverter.ToInt64(V, 0)
                            End Select
                    End Select
                Case &H6A, &H6C ' DECIMALN, NUMERICN
                    B()
                    B()
                    Dim Escala = B()
                    Dim Largo = B()
                    If Largo = 0 Then Return DBNull.Value
                    Dim Signo = B()
                    Dim M = Bytes(Largo - 1).Concat(New Byte(15) {}).ToArray()
                    Dim D = New Decimal(BitConverter.ToInt32(M, 0), BitConverter.ToInt32(M, 4), BitConverter.ToInt32(M, 8), Signo = 0, Escala)
                    Return D
                Case &HE7, &HA7, &HEF, &HAF ' NVARCHAR, VARCHAR, NCHAR, CHAR
                    Dim Maximo = U16()
                    Saltar(5)
                    Dim Texto As Byte()
                    If Maximo = &HFFFF Then
                        Dim Total = BitConverter.ToUInt64(Bytes(8), 0)
                        If Total = UInt64.MaxValue Then Return DBNull.Value
                        Dim Todo As New MemoryStream
                        Do
                            Dim Trozo = BitConverter.ToInt32(Bytes(4), 0)
                            If Trozo = 0 Then Exit Do
                            Todo.Write(Bytes(Trozo), 0, Trozo)
                        Loop
                        Texto = Todo.ToArray()
                    Else
                        Dim Largo = U16()
                        If Largo = &HFFFF Then Return DBNull.Value
                        Texto = Bytes(Largo)
                    End If
                    Return If(Tipo = &HE7 Or Tipo = &HEF, Encoding.Unicode.GetString(Texto), Encoding.GetEncoding(1252).GetString(Texto))
                Case Else
                    Throw New NotSupportedException("TDS type " & Tipo)
            End Select
        End Function
    End Class

    ''' <summary>Builds the tokens of a reply.</summary>
    Private Class Respuesta
        Inherits MemoryStream

        Public Sub B(V As Integer)
            WriteByte(CByte(V And 255))
        End Sub

        Public Sub Token(V As Integer)
            B(V)
        End Sub

        Public Sub U16(V As Integer)
            B(V) : B(V >> 8)
        End Sub

        Public Sub I32(V As Integer)
            Write(BitConverter.GetBytes(V), 0, 4)
        End Sub

        Public Sub BVarchar(Texto As String)
            B(Texto.Length)
            Write(Encoding.Unicode.GetBytes(Texto), 0, Texto.Length * 2)
        End Sub

        Public Sub CambioEntorno(Tipo As Integer, Nuevo As String, Anterior As String)
            Token(&HE3) : U16(3 + (Nuevo.Length + Anterior.Length) * 2) : B(Tipo) : BVarchar(Nuevo) : BVarchar(Anterior)
        End Sub

        Public Sub Fin(Estado As Integer, Orden As Integer, Filas As Long)
            Token(&HFD) : U16(Estado) : U16(Orden) : Write(BitConverter.GetBytes(Filas), 0, 8)
        End Sub

        Public Sub ErrorSql(Numero As Integer, Mensaje As String)
            Dim Servidor = "stand-in"
            Token(&HAA) : U16(4 + 1 + 1 + 2 + Mensaje.Length * 2 + 1 + Servidor.Length * 2 + 1 + 4)
            I32(Numero) : B(1) : B(16)
            U16(Mensaje.Length) : Write(Encoding.Unicode.GetBytes(Mensaje), 0, Mensaje.Length * 2)
            BVarchar(Servidor) : B(0) : I32(1)
            Fin(2, 0, 0)
        End Sub

        Public Sub TipoColumna(Tipo As Type, Escala As Integer)
            Select Case Type.GetTypeCode(Tipo)
                Case TypeCode.Boolean : B(&H68) : B(1)
                ' Narrower integer columns go out as 4-byte int, and unsigned 32-bit columns as
                ' 8-byte bigint, so the client sees wider types than MariaDB holds.
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : B(&H26) : B(4)
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : B(&H26) : B(8)
                Case TypeCode.Decimal : B(&H6A) : B(17) : B(38) : B(Escala)
                Case TypeCode.Single, TypeCode.Double : B(&H6D) : B(8)
                Case TypeCode.DateTime : B(&H6F) : B(8)
                ' Every other type, text included, is described as nvarchar of 8000 bytes with the
                ' one fixed collation.
                Case Else : B(&HE7) : U16(8000) : Write(Intercalacion, 0, 5)
            End Select
        End Sub

        Public Sub ValorColumna(Tipo As Type, Escala As Integer, Valor As Object)
            Dim Nulo = IsDBNull(Valor)
            Select Case Type.GetTypeCode(Tipo)
                Case TypeCode.Boolean
                    If Nulo Then B(0) Else B(1) : B(If(CBool(Valor), 1, 0))
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    If Nulo Then B(0) Else B(4) : I32(CInt(Valor))
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    If Nulo Then B(0) Else B(8) : Write(BitConverter.GetBytes(CLng(Valor)), 0, 8)
                Case TypeCode.Decimal
                    If Nulo Then
                        B(0)
                    Else
                        Dim Partes = Decimal.GetBits(Decimal.Round(CDec(Valor) * CDec(Math.Pow(10, Escala)), 0))
                        B(17) : B(If(Partes(3) < 0, 0, 1))
                        I32(Partes(0)) : I32(Partes(1)) : I32(Partes(2)) : I32(0)
                    End If
                Case TypeCode.Single, TypeCode.Double
                    If Nulo Then B(0) Else B(8) : Write(BitConverter.GetBytes(CDbl(Valor)), 0, 8)
                Case TypeCode.DateTime
                    If Nulo Then
                        B(0)
                    Else
                        Dim F = CDate(Valor)
                        B(8) : I32(CInt((F.Date - New Date(1900, 1, 1)).TotalDays)) : I32(CInt(Math.Round(F.TimeOfDay.TotalMilliseconds * 3 / 10)))
                    End If
                Case Else
                    If Nulo Then
                        U16(&HFFFF)
                    Else
                        Dim Texto = Encoding.Unicode.GetBytes(Convert.ToString(Valor, Globalization.CultureInfo.InvariantCulture))
                        U16(Texto.Length) : Write(Texto, 0, Texto.Length)
                    End If
            End Select
        End Sub
    End Class
End Class
