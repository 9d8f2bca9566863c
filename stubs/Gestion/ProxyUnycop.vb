' Stand-in for Unycop's Access files read through ODBC (there is no Access engine here). The DSNs
' Ventas, Clientes, Farmacos and Tablas go through the MariaDB ODBC driver to this proxy, which speaks
' the MariaDB protocol: it logs into MariaDB with its own account (the driver sends the operating-system
' user when uid is empty), then passes every packet on, rewriting in each statement only the Access
' forms the program uses (Top n and #mm/dd/yyyy# dates).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Public Class ProxyUnycop
    Inherits ServidorTcp
    Private ReadOnly PuertoMariaDb As Integer, Usuario As String, Clave As String

    Public Sub New(PuertoMariaDb As Integer, Usuario As String, Clave As String)
        Me.PuertoMariaDb = PuertoMariaDb
        Me.Usuario = Usuario
        Me.Clave = Clave
    End Sub

    ''' <summary>Access SQL to MariaDB: only the forms the program's statements use.</summary>
    Public Shared Function Reescribir(Sql As String) As String
        Sql = Regex.Replace(Sql, "#(\d{1,2})/(\d{1,2})/(\d{1,4})#", "'$3-$1-$2'")
        Return Traduccion.TopALimit(Sql)
    End Function

    Protected Overrides Sub Atender(Cliente As TcpClient)
        Dim Servidor As New TcpClient()
        Try
            Servidor.Connect(IPAddress.Loopback, PuertoMariaDb)
            Dim AlCliente = Cliente.GetStream(), AlServidor = Servidor.GetStream()
            Dim Secuencia As Byte
            ' Greeting: the server's, with SSL taken out so the client goes on in plain text.
            Dim Saludo = LeerPaquete(AlServidor, Secuencia)
            Dim Fin = Array.IndexOf(Saludo, CByte(0), 1)
            Dim Reto = Saludo.Skip(Fin + 5).Take(8).Concat(Saludo.Skip(Fin + 32).Take(12)).ToArray()
            Saludo(Fin + 15) = CByte(Saludo(Fin + 15) And Not &H8)
            EscribirPaquete(AlCliente, Saludo, 0)
            ' The client's login is answered by MariaDB's reply to the proxy's own.
            Dim Respuesta = LeerPaquete(AlCliente, Secuencia)
            Dim Capacidades = BitConverter.ToUInt32(Respuesta, 0)
            Dim Posicion = Array.IndexOf(Respuesta, CByte(0), 32) + 1
            If (Capacidades And &H200000UI) <> 0 OrElse (Capacidades And &H8000UI) <> 0 Then
                Posicion += 1 + Respuesta(Posicion)
            Else
                Posicion = Array.IndexOf(Respuesta, CByte(0), Posicion) + 1
            End If
            Dim Base = ""
            If (Capacidades And &H8UI) <> 0 Then
                Dim FinBase = Array.IndexOf(Respuesta, CByte(0), Posicion)
                Base = Encoding.UTF8.GetString(Respuesta, Posicion, FinBase - Posicion)
            End If
            Dim Login As New MemoryStream
            Login.Write(BitConverter.GetBytes((Capacidades And Not &H100800UI) Or &H88000UI), 0, 4)
            Login.Write(Respuesta, 4, 28)
            Dim Cadena = Function(Texto As String) Encoding.UTF8.GetBytes(Texto & ChrW(0))
            Login.Write(Cadena(Usuario), 0, Usuario.Length + 1)
            Dim Firma = ClaveNativa(Reto)
            Login.WriteByte(20) : Login.Write(Firma, 0, 20)
            If (Capacidades And &H8UI) <> 0 Then Login.Write(Cadena(Base), 0, Encoding.UTF8.GetByteCount(Base) + 1)
            Login.Write(Cadena("mysql_native_password"), 0, 22)
            EscribirPaquete(AlServidor, Login.ToArray(), 1)
            EscribirPaquete(AlCliente, LeerPaquete(AlServidor, Secuencia), 2)
            ' From here on, replies pass through as they are and statements are rewritten.
            Dim Respuestas As New Threading.Thread(Sub()
                                                       Try
                                                           AlServidor.CopyTo(AlCliente)
                                                       Catch ex As Exception
                                                       End Try
                                                       Cliente.Close()
                                                   End Sub) With {.IsBackground = True}
            Respuestas.Start()
            Do
                Dim Paquete = LeerPaquete(AlCliente, Secuencia)
                If Paquete Is Nothing Then Exit Do
                If Paquete.Length > 0 AndAlso (Paquete(0) = &H3 OrElse Paquete(0) = &H16) Then
                    Dim Texto = Reescribir(Encoding.UTF8.GetString(Paquete, 1, Paquete.Length - 1))
                    Paquete = {Paquete(0)}.Concat(Encoding.UTF8.GetBytes(Texto)).ToArray()
                End If
                EscribirPaquete(AlServidor, Paquete, Secuencia)
            Loop
        Catch ex As IOException
        Finally
            Servidor.Close()
            Cliente.Close()
        End Try
    End Sub

    ''' <summary>mysql_native_password: SHA1(clave) XOR SHA1(reto + SHA1(SHA1(clave))).</summary>
    Private Function ClaveNativa(Reto As Byte()) As Byte()
        Using Sha As SHA1 = SHA1.Create()
            Dim Uno = Sha.ComputeHash(Encoding.UTF8.GetBytes(Clave))
            Dim Dos = Sha.ComputeHash(Reto.Concat(Sha.ComputeHash(Uno)).ToArray())
            Return Uno.Select(Function(b, i) CByte(b Xor Dos(i))).ToArray()
        End Using
    End Function

    Private Shared Function LeerPaquete(Flujo As Stream, ByRef Secuencia As Byte) As Byte()
        Dim Cabecera = LeerExacto(Flujo, 4)
        If Cabecera Is Nothing Then Return Nothing
        Secuencia = Cabecera(3)
        Return LeerExacto(Flujo, Cabecera(0) Or (CInt(Cabecera(1)) << 8) Or (CInt(Cabecera(2)) << 16))
    End Function

    Private Shared Sub EscribirPaquete(Flujo As Stream, Datos As Byte(), Secuencia As Byte)
        Flujo.Write({CByte(Datos.Length And 255), CByte((Datos.Length >> 8) And 255), CByte(Datos.Length >> 16), Secuencia}, 0, 4)
        Flujo.Write(Datos, 0, Datos.Length)
        Flujo.Flush()
    End Sub
End Class
