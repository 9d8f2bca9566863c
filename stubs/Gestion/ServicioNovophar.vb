' Stand-in for the pharmacy's local ODBC web service that Novophar's data is read through:
' ServidorWebLocal?NombreODBC=…&Sql=… runs the FoxPro SQL it is given on MariaDB (tables historico,
' clientes and articulos) and answers <TablaXml><Resultado>OK</Resultado><TotalCampos>n</TotalCampos>
' <Campo1><field>…</field>…</Campo1>…</TablaXml>, field names in lower case. It rewrites only the
' FoxPro forms the program uses: tables named like historico.dbf, top n and DATETIME(y,m,d,h,mi,s).
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient

Public Class ServicioNovophar
    Private ReadOnly CadenaMariaDb As String
    Private Escucha As HttpListener

    Public Sub New(CadenaMariaDb As String)
        Me.CadenaMariaDb = CadenaMariaDb
    End Sub

    Public Sub Iniciar(Puerto As Integer)
        Escucha = New HttpListener
        Escucha.Prefixes.Add("http://127.0.0.1:" & Puerto & "/")
        Escucha.Start()
        Dim Hilo As New Threading.Thread(Sub()
                                             Do While Escucha.IsListening
                                                 Try
                                                     Responder(Escucha.GetContext())
                                                 Catch ex As HttpListenerException
                                                     Exit Do
                                                 Catch ex As ObjectDisposedException
                                                     Exit Do
                                                 End Try
                                             Loop
                                         End Sub) With {.IsBackground = True}
        Hilo.Start()
    End Sub

    Public Sub Parar()
        Escucha.Close()
    End Sub

    ''' <summary>FoxPro SQL to MariaDB: only the forms the program's statements use.</summary>
    Public Shared Function Reescribir(Sql As String) As String
        Sql = Regex.Replace(Sql, "\b(\w+)\.dbf\b", "$1", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "DATETIME\(\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*\)", "'$1-$2-$3 $4:$5:$6'", RegexOptions.IgnoreCase)
        Return Traduccion.TopALimit(Sql)
    End Function

    Private Sub Responder(Contexto As HttpListenerContext)
        Dim Xml As New StringBuilder("<TablaXml>")
        Try
            ' The query arrives as the program writes it: the SQL is everything after "Sql=".
            Dim Consulta = Contexto.Request.RawUrl
            Dim Sql = Uri.UnescapeDataString(Consulta.Substring(Consulta.IndexOf("Sql=") + 4))
            Using Conexion As New MySqlConnection(CadenaMariaDb)
                Conexion.Open()
                Using Comando As New MySqlCommand(Reescribir(Sql), Conexion), Lector = Comando.ExecuteReader()
                    Dim Filas As New StringBuilder
                    Dim N = 0
                    Do While Lector.Read()
                        N += 1
                        Filas.Append("<Campo" & N & ">")
                        For i = 0 To Lector.FieldCount - 1
                            Dim Nombre = Lector.GetName(i).ToLowerInvariant()
                            Dim Valor = Lector.GetValue(i)
                            Dim Texto = If(TypeOf Valor Is Date, CDate(Valor).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(Valor, CultureInfo.InvariantCulture))
                            Filas.Append("<" & Nombre & ">" & System.Security.SecurityElement.Escape(Texto) & "</" & Nombre & ">")
                        Next
                        Filas.Append("</Campo" & N & ">")
                    Loop
                    Xml.Append("<Resultado>OK</Resultado><TotalCampos>" & N & "</TotalCampos>").Append(Filas)
                End Using
            End Using
        Catch ex As Exception
            Xml.Append("<Resultado>KO</Resultado><TotalCampos>0</TotalCampos>")
        End Try
        Dim Bytes = Encoding.UTF8.GetBytes(Xml.Append("</TablaXml>").ToString())
        Contexto.Response.ContentType = "text/xml; charset=utf-8"
        Contexto.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Contexto.Response.Close()
    End Sub
End Class
