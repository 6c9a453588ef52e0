Imports System.IO

''' <summary>
''' 日志和常用操作
''' </summary>
Public Class Common
    ''' <summary>
    ''' Writes timestamped lines to Log.txt in the log folder and opens URLs through the shell. Log,
    ''' LogTest and LogException all go through WriteLog, which holds mLock, creates the folder if
    ''' it is missing and appends one tab-separated line. LogException puts the function name in
    ''' front of the message.
    ''' </summary>
    Private Shared mLock As New Object

    Public Shared Sub Log(ByVal msg As String)
        WriteLog(msg)
    End Sub

    Public Shared Sub LogException(ByVal msg As String, Optional ByVal funcName As String = "")
        WriteLog(funcName & " " & msg)
    End Sub

    Public Shared Sub LogTest(ByVal msg As String)
        WriteLog(msg)
    End Sub

    ' 用默认浏览器打开网页
    Public Shared Sub OpenExplorer(ByVal url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            LogException(ex.ToString(), "Common.OpenExplorer")
        End Try
    End Sub

    ' 写日志失败时不抛出
    Private Shared Sub WriteLog(ByVal msg As String)
        Try
            SyncLock mLock
                Folder.CheckFolder(Folder.LogFolder)
                File.AppendAllText(Path.Combine(Folder.LogFolder, "Log.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & msg & vbCrLf)
            End SyncLock
        Catch
        End Try
    End Sub
End Class
