Module ApiUnycop
    Dim IdProducto As String = "73"
    ''' <summary>
    ''' Returns the extracted file's JSON text, or an empty string on any failure or when the
    ''' response code is not "01".
    ''' </summary>
    Public Function GenerarJson(idllamada As String, filtros As String) As String
        Dim Json As String = ""
        Try
            ' Rewritten before every call so the extractor reads the current UW value; write
            ' errors are ignored, leaving any earlier file in place.
            ModificarFicheroXml()
            Dim jsonInput As String
            Dim jsonOutput As String
            Dim extractor As UnycopDataExtractor.UDataExtractor = New UnycopDataExtractor.UDataExtractor

            'Lectura de parámetros de entrada

            Dim RestValuesParamEntrada As UnycopDataExtractor.ParamEntrada = New UnycopDataExtractor.ParamEntrada With {
                .IdProducto = IdProducto,
                .IdLlamada = idllamada,
                .Filtros = filtros
            }

            ' Paso a formato JSON los parámetros de entrada

            jsonInput = Newtonsoft.Json.JsonConvert.SerializeObject(RestValuesParamEntrada, New Newtonsoft.Json.JsonSerializerSettings With {
                .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore,
                .Formatting = Newtonsoft.Json.Formatting.Indented
            })

            'Llamada a la librería para la extracción de datos

            jsonOutput = extractor.ExtractData(jsonInput)

            'Deserialización de la respuesta

            Dim Output As UnycopDataExtractor.RespuestaSalida = Newtonsoft.Json.JsonConvert.DeserializeObject(Of UnycopDataExtractor.RespuestaSalida)(jsonOutput,
                New Newtonsoft.Json.JsonSerializerSettings With {
                .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
            })

            ' Only the first entry of Ficheros is read; any other files listed are ignored.
            If Output.CodResp.Equals("01") Then
                Dim NombreFichero As String = Output.Ficheros(0).Nombre
                Dim RutaZip As String = Output.Ficheros(0).RutaZip
                Dim rutaFichero As String = "C:\UnycopWin\Datos\Ficheros\Zalrotor"
                Dim ruta As String = rutaFichero & "\" & NombreFichero

                'Descomprimimos el fichero y leemos datos
                If (IO.File.Exists(ruta)) Then
                    ' Deleted first so a leftover file from an earlier call is never returned.
                    IO.File.Delete(ruta)
                End If

                Using z As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(RutaZip)
                    z.Password = PasswordLocal
                    ' Other files left by an earlier call are overwritten instead of stopping the extraction.
                    z.ExtractAll(rutaFichero, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                End Using
                ' Assumes the archive holds NombreFichero at its root; otherwise reading throws
                ' and Json stays empty.
                Json = My.Computer.FileSystem.ReadAllText(ruta, Text.Encoding.UTF8)
            End If
        Catch ex As Exception
        End Try
        Return Json
    End Function
    ''' <summary>
    ''' Modificador de Fichero Config que leera la API antes del correspondiente consumo
    ''' </summary>
    Private Sub ModificarFicheroXml()
        Dim contenido As String = "<?xml version=""1.0"" encoding=""utf-8""?><conf><UW>" & UnycopWinNext & "</UW><lat></lat><ab></ab></conf>"
        Try
            ' False overwrites the whole file instead of appending.
            Dim sw As New IO.StreamWriter("C:\UnycopWin\Programa\UnycopDataExtractor_config.xml", False)
            sw.WriteLine(contenido)
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub
End Module
