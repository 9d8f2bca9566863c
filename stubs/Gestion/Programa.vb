' Starts the stand-ins of the management programs' servers in front of the private MariaDB:
' Gestion.exe MARIADB_PORT. SQL Server on 127.0.0.1,14330, the Unycop ODBC proxy on 13307 and the
' Novophar ODBC web service on 18081, the addresses the API stand-in's pharmacies name.
Module Programa
    Sub Main(args As String())
        Dim MariaDb = "Server=127.0.0.1;Port=" & args(0)
        Call New ServidorTds(MariaDb).Iniciar(14330)
        Call New ProxyUnycop(CInt(args(0)), "unycop", "clave").Iniciar(13307)
        Call New ServicioNovophar(MariaDb & ";Database=novophar;Uid=novophar;Pwd=clave").Iniciar(18081)
        Console.WriteLine("Management-program stand-ins on 127.0.0.1: SQL Server 14330, Unycop ODBC 13307, Novophar 18081")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
