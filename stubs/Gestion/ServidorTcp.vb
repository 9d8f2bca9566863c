' Part of the management-program stand-ins (see Programa.vb).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>What the SQL Server stand-in and the Unycop proxy share: a TCP server on 127.0.0.1, one thread a client.</summary>
Public MustInherit Class ServidorTcp
    Private Escucha As TcpListener

    Public Sub Iniciar(Puerto As Integer)
        Escucha = New TcpListener(IPAddress.Loopback, Puerto)
        Escucha.Start()
        Dim Hilo As New Threading.Thread(Sub()
                                             Try
                                                 Do
                                                     Dim Cliente = Escucha.AcceptTcpClient()
                                                     Dim Sesion As New Threading.Thread(Sub() Atender(Cliente)) With {.IsBackground = True}
                                                     Sesion.Start()
                                                 Loop
                                             Catch ex As SocketException
                                             End Try
                                         End Sub) With {.IsBackground = True}
        Hilo.Start()
    End Sub

    Public Sub Parar()
        Escucha.Stop()
    End Sub

    Protected MustOverride Sub Atender(Cliente As TcpClient)

    ''' <summary>Reads exactly Cuantos bytes; Nothing when the other side has gone.</summary>
    Protected Shared Function LeerExacto(Flujo As Stream, Cuantos As Integer) As Byte()
        Dim Buffer(Cuantos - 1) As Byte
        Dim Leidos = 0
        Do While Leidos < Cuantos
            Dim N = Flujo.Read(Buffer, Leidos, Cuantos - Leidos)
            If N = 0 Then Return Nothing
            Leidos += N
        Loop
        Return Buffer
    End Function
End Class
