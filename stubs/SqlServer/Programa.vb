' Starts the SQL Server stand-in: SqlServer.exe PORT MARIADB_PORT.
Module Programa
    Sub Main(args As String())
        Dim Servidor As New ServidorTds("Server=127.0.0.1;Port=" & args(1))
        Servidor.Iniciar(CInt(args(0)))
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
