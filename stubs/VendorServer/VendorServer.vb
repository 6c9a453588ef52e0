' Stand-in for the maker's download and statistics servers, reached as an http proxy.
' VendorServer.exe PORT FOLDER: a GET is answered with FOLDER/PATH (404 where it is missing);
' each POST's path, query and body is appended to FOLDER/posts.txt and answered 200.
Imports System.IO
Imports System.Net

Module VendorServer
    Sub Main(ByVal args As String())
        Dim strFolder As String = args(1)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim request As HttpListenerRequest = context.Request
            Dim response As HttpListenerResponse = context.Response
            If request.HttpMethod = "POST" Then
                Using reader As New StreamReader(request.InputStream)
                    File.AppendAllText(Path.Combine(strFolder, "posts.txt"), request.Url.PathAndQuery & vbTab & reader.ReadToEnd() & vbLf)
                End Using
            Else
                Dim strFile As String = Path.Combine(strFolder, Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c))
                If File.Exists(strFile) Then
                    Dim data As Byte() = File.ReadAllBytes(strFile)
                    response.ContentLength64 = data.Length
                    response.OutputStream.Write(data, 0, data.Length)
                Else
                    response.StatusCode = 404
                End If
            End If
            response.Close()
        Loop
    End Sub
End Module
