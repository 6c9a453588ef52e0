Imports System.IO
Imports System.Net

''' <summary>
''' Helpers for blocking waits and HTTP file downloads. DownLoadFile converts intTimeout from
''' seconds to milliseconds for both the response and read/write timeouts (60 gives 60000). It uses
''' the given proxy or keeps the request's default one, then streams the body into strSavePath. Any
''' exception is logged and returns False, including the WebException that GetResponse raises for a
''' 404.
''' </summary>
Public Class Utility
    Public Shared Sub WaitSeconds(ByVal seconds As Double)
        Threading.Thread.Sleep(TimeSpan.FromSeconds(seconds))
    End Sub

    ''' <summary>
    ''' 下载文件，proxy为Nothing时用默认代理
    ''' </summary>
    ''' <returns>整个文件写入时返回True</returns>
    Public Shared Function DownLoadFile(ByVal strUrl As String, ByVal strSavePath As String, ByVal intTimeout As Integer, ByVal proxy As IWebProxy) As Boolean
        Try
            Dim request As HttpWebRequest = WebRequest.Create(strUrl)
            request.Timeout = intTimeout * 1000
            request.ReadWriteTimeout = intTimeout * 1000
            If proxy IsNot Nothing Then
                request.Proxy = proxy
            End If
            Using response As WebResponse = request.GetResponse(), stream As Stream = response.GetResponseStream(), fs As New FileStream(strSavePath, FileMode.Create)
                stream.CopyTo(fs)
            End Using
            Return True
        Catch ex As Exception
            Common.LogException(ex.ToString(), "Utility.DownLoadFile")
        End Try
        Return False
    End Function
End Class
