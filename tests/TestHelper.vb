Imports System.Net
Imports System.Net.Sockets

' 测试用的目录、进程和服务器替身
Module TestHelper
    ''' <summary>
    ''' Sets up isolated folders and processes for the tests. NewAppFolder copies fensaVia.exe and
    ''' its libraries into a fresh temp folder beside an empty quameVik.exe and a home folder.
    ''' RunFensaVia runs it there under Mono with HOME and XDG_CONFIG_HOME pointed inside that
    ''' folder, so each run gets its own registry, log and config. VendorServerFixture starts
    ''' VendorServer.exe on a free port, waits until it accepts connections and makes it the default
    ''' web proxy for the test process.
    ''' </summary>
    Public ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function NewTempFolder() As String
        ' The "N" format gives 32 hex digits without hyphens, so each call yields a new folder
        ' name.
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "fensaVia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ' fensaVia.exe和主程序quameVik.exe放在同一目录，HOME为该次运行自己的目录
    Public Function NewAppFolder() As String
        Dim strPath As String = NewTempFolder()
        For Each strName As String In {"fensaVia.exe", "quameVik.CoreFoundation.dll", "libkernel32.so"}
            File.Copy(Path.Combine(BinFolder, strName), Path.Combine(strPath, strName))
        Next
        ' The file only has to exist so its full path can be registered; its content is never read
        ' here.
        File.WriteAllText(Path.Combine(strPath, "quameVik.exe"), "")
        Directory.CreateDirectory(Path.Combine(strPath, "home"))
        Return strPath
    End Function

    Public Function RunFensaVia(ByVal strAppFolder As String, ByVal strArgs As String) As Integer
        ' fensaVia.exe is named relative to WorkingDirectory, and UseShellExecute must be False
        ' for EnvironmentVariables to apply.
        Dim psi As New ProcessStartInfo("mono", "fensaVia.exe " & strArgs)
        psi.WorkingDirectory = strAppFolder
        psi.UseShellExecute = False
        psi.EnvironmentVariables("HOME") = Path.Combine(strAppFolder, "home")
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(strAppFolder, "home", ".config")
        Using pro As Process = Process.Start(psi)
            pro.WaitForExit()
            Return pro.ExitCode
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 makes the system pick a free port, which is released again so the caller can bind
        ' it.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function
End Module

' 服务器替身，测试进程的默认代理指向它
Public Class VendorServerFixture
    Implements IDisposable

    Public ReadOnly ServerFolder As String = NewTempFolder()
    Public ReadOnly Proxy As WebProxy
    Private mServer As Process

    Public Sub New()
        ' 测试进程的数据目录
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", NewTempFolder())
        Dim intPort As Integer = FreePort()
        mServer = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(BinFolder, "VendorServer.exe") & """ " & intPort & " """ & ServerFolder & """") With {.UseShellExecute = False})
        Proxy = New WebProxy("http://127.0.0.1:" & intPort)
        ' Polls up to 100 times at 100 ms intervals, about 10 seconds, and carries on silently if
        ' the server never answers.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", intPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        WebRequest.DefaultWebProxy = Proxy
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill ends the server process, since it loops forever and never exits on its own.
        mServer.Kill()
    End Sub
End Class
