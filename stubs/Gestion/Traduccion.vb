' Part of the management-program stand-ins (see Programa.vb).
Imports System.Text.RegularExpressions

''' <summary>What the three stand-ins share: T-SQL, Access and FoxPro all write the row limit as a Top.</summary>
Public Module Traduccion
    ''' <summary>"SELECT Top n …" or "SELECT Top (@p) …" becomes "SELECT … LIMIT n" for MariaDB.</summary>
    Public Function TopALimit(Sql As String) As String
        Sql = Sql.Trim().TrimEnd(";"c).Trim()
        Dim Top = Regex.Match(Sql, "^SELECT\s+TOP\s*(?:\(\s*(@\w+)\s*\)|(\d+))\s+", RegexOptions.IgnoreCase)
        If Not Top.Success Then Return Sql
        Return "SELECT " & Sql.Substring(Top.Length) & " LIMIT " & If(Top.Groups(1).Success, Top.Groups(1).Value, Top.Groups(2).Value)
    End Function
End Module
