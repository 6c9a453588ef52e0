Option Strict Off
Option Explicit On


''' <summary>
''' Holds the INI path in shared state and wraps the ANSI Win32 profile-string calls, so every
''' member is Shared and no instance is needed.
''' </summary>
Public Class IniClass
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpAllKeyName As String, ByVal lpFileName As String) As Integer

    ' 配置文件路径
    Private Shared mConfigPath As String = ""

    ''' <summary>
    ''' Runs once before any shared member is first used, so GetFixRedCross always reads from the
    ''' path set here.
    ''' </summary>
    Shared Sub New()
        mConfigPath = quameVik.CoreFoundation.Folder.ConfigServerIniFile
    End Sub

    Public Shared Function GetIniSectionKey(ByVal sSection As String, ByVal sKey As String, ByVal sIniFileName As String) As String
        Dim l As Integer 'lpReturnedString的长度
        Dim sTmp As New String(Chr(0), 255)
        Dim sRes As String
        Dim sDefault As String = ""
        ' The API copies at most 254 characters plus a terminating null into the 255-character
        ' buffer and returns the count copied, so longer values come back truncated; a missing key
        ' or file yields the empty default and a count of 0.
        l = GetPrivateProfileString(sSection, sKey, sDefault, sTmp, Len(sTmp), sIniFileName)
        ' Cuts the buffer to the returned count and strips any remaining nulls, so a count of 0
        ' gives "".
        sRes = Left(sTmp, l).Replace(Chr(0), "")
        GetIniSectionKey = sRes
    End Function

    ''' <summary>
    ''' 写入INI的值
    ''' </summary>
    ''' <param name="sSection"></param>
    ''' <param name="sKey"></param>
    ''' <param name="sValue"></param>
    ''' <param name="sIniFileName"></param>
    ''' <returns>返回布尔类型，表示写入是否成功</returns>
    ''' <remarks></remarks>
    Public Shared Function SetIniSectionKey(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sIniFileName As String) As Boolean
        ' 如果返回非0表示成功，否则失败（不存在所在文件所在目录等）
        Dim rc As Integer = WritePrivateProfileString(sSection, sKey, sValue, sIniFileName)
        ' The API returns nonzero on success, so a return of 0 maps to False.
        SetIniSectionKey = CBool(IIf(rc = 0, False, True))
    End Function

    ''' <summary>
    ''' Defaults to True, and only a case-insensitive "false" turns it off: "False" gives False,
    ''' while "0", "no" or a missing key all give True.
    ''' </summary>
    Public Shared Function GetFixRedCross() As Boolean
        GetFixRedCross = True

        ' Appending "" turns a Nothing result into an empty string before ToLower is called.
        Dim fixRedCross As String = GetIniSectionKey("Setting", "FixRedCross", mConfigPath) & ""
        If fixRedCross.ToLower = "false" Then
            GetFixRedCross = False
        End If

        ' Logs on every call, with the path appended directly after the key name and no separator.
        quameVik.CoreFoundation.Common.Log("FixRedCross" & mConfigPath)
    End Function
End Class
