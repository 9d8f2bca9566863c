Imports System.Net

Namespace Global.WebFileDownload

    ''' <summary>
    ''' Descarga un archivo en segundo plano y avisa al terminar, bien o mal.
    ''' </summary>
    Public Class WebFileDownloader
        Public Event FileDownloadComplete()
        Public Event FileDownloadFailed(ByVal ex As Exception)

        ''' <summary>
        ''' One client serves every call, and a WebClient runs only one asynchronous operation at a
        ''' time, so starting a download while another is running throws and is reported through
        ''' FileDownloadFailed.
        ''' </summary>
        Private WithEvents Cliente As New WebClient

        Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
            Try
                ' Only errors raised while the download is starting, such as a malformed URL,
                ' reach the Catch; failures during the transfer arrive in the completion handler
                ' instead.
                Cliente.DownloadFileAsync(New Uri(URL), Location)
            Catch ex As Exception
                RaiseEvent FileDownloadFailed(ex)
            End Try
        End Sub

        Private Sub Cliente_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles Cliente.DownloadFileCompleted
            If e.Error Is Nothing Then
                RaiseEvent FileDownloadComplete()
            Else
                RaiseEvent FileDownloadFailed(e.Error)
            End If
        End Sub
    End Class

End Namespace
