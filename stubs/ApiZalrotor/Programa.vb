' Starts the loyalty-card API stand-in: ApiZalrotor.exe PORT DATA_FILE PROGRAM_EXE.
' The hash word is the one the program itself holds (variables.PalabraSha), read from PROGRAM_EXE.
Module Programa
    Sub Main(args As String())
        Dim Programa = Reflection.Assembly.LoadFrom(args(2))
        Dim PalabraSha As String = Programa.GetType("TarjetaFidelizacion.variables").GetField("PalabraSha").GetValue(Nothing)
        Dim Servidor As New ServidorApi(args(1), PalabraSha)
        Servidor.Iniciar(CInt(args(0)))
        Console.WriteLine("ApiZalrotor stand-in on " & Servidor.Base)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
