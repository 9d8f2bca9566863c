' Stand-in for the Windows Scripting runtime (there is no COM here): CreateObject("Scripting.FileSystemObject")
' finds this class by its ProgId when the DLL lies beside the program. Only the members the program calls,
' doing real file work.

<ComVisible(True), ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    Public Function FileExists(ByVal FileSpec As String) As Boolean
        Return File.Exists(FileSpec)
    End Function

    ''' <summary>Opens the file for reading (IOMode 1, the only mode the program uses).</summary>
    Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Integer = 1) As TextStream
        Return New TextStream(New StreamReader(FileName))
    End Function

    Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True) As TextStream
        If Not Overwrite AndAlso File.Exists(FileName) Then Throw New IOException("File already exists: " & FileName)
        Return New TextStream(New StreamWriter(FileName, False))
    End Function

End Class

<ComVisible(True)>
Public Class TextStream
    Private ReadOnly Lector As StreamReader
    Private ReadOnly Escritor As StreamWriter

    Friend Sub New(ByVal Lector As StreamReader)
        Me.Lector = Lector
    End Sub

    Friend Sub New(ByVal Escritor As StreamWriter)
        Me.Escritor = Escritor
    End Sub

    ''' <summary>Reads up to Characters characters from the current position.</summary>
    Public Function Read(ByVal Characters As Integer) As String
        Dim Buffer(Characters - 1) As Char
        Dim Leidos As Integer = Lector.ReadBlock(Buffer, 0, Characters)
        Return New String(Buffer, 0, Leidos)
    End Function

    Public Sub WriteLine(Optional ByVal Text As String = "")
        Escritor.WriteLine(Text)
    End Sub

    Public Sub Close()
        If Lector IsNot Nothing Then Lector.Close()
        If Escritor IsNot Nothing Then Escritor.Close()
    End Sub
End Class
