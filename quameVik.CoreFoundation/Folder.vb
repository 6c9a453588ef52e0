Imports System.IO

' 主程序
Public Enum RunType
    ''' <summary>
    ''' Resolves the program's data paths from the roaming application-data folder plus the name of
    ''' the current AppType. Setting AppType before use therefore switches every path, e.g. from
    ''' ...\quameVik\Log to ...\WELMERO\Log. Paths are recomputed on each read, and only CheckFolder
    ''' touches the disk.
    ''' </summary>
    quameVik
    WELMERO
End Enum

''' <summary>
''' 程序的数据目录和配置文件
''' </summary>
Public Class Folder
    ' 当前服务的主程序
    Public Shared Property AppType As RunType = RunType.quameVik

    ' 数据目录，如 %AppData%\quameVik
    Private Shared ReadOnly Property AppFolder As String
        Get
            ' Under Mono the application-data folder follows XDG_CONFIG_HOME, which the tests set
            ' to redirect all of these paths.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppType.ToString())
        End Get
    End Property

    Public Shared ReadOnly Property ConfigServerIniFile As String
        Get
            Return Path.Combine(AppFolder, "ConfigServer.ini")
        End Get
    End Property

    Public Shared ReadOnly Property DownloadFolder As String
        Get
            Return Path.Combine(AppFolder, "Download")
        End Get
    End Property

    Public Shared ReadOnly Property LogFolder As String
        Get
            Return Path.Combine(AppFolder, "Log")
        End Get
    End Property

    Public Shared ReadOnly Property CacheFolder As String
        Get
            Return Path.Combine(AppFolder, "Cache")
        End Get
    End Property

    ' 目录不存在时创建
    Public Shared Sub CheckFolder(ByVal strPath As String)
        If Not Directory.Exists(strPath) Then
            Directory.CreateDirectory(strPath)
        End If
    End Sub
End Class
