Imports System.Windows.Forms
Imports quameVik.CoreFoundation
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Entry module for a helper process. Main optionally marks the main executable to run elevated,
''' then does the patch repair only when asked to on the command line; all work happens inside Main
''' and the module keeps no state of its own.
''' </summary>
Module ApplicationEntry
    Public Sub Main()
        Try
            '检查程序运行权限，如果需要将程序以管理员权限重新启动运行
            If Folder.AppType <> RunType.WELMERO Then
                ' The elevation step is skipped when AppType is WELMERO; for every other value the
                ' main executable's compatibility flag is written or cleared before any argument
                ' is handled.
                OperateRunAsAdmin()
            End If

            '获取命令行参数
            Dim args As String = If(My.Application.CommandLineArgs.Count > 0, My.Application.CommandLineArgs(0).ToLower(), "")
            ' Only the first argument is checked, and it is lower-cased first, so "/REPAIR" also
            ' matches. Any other argument, or none, ends Main without doing anything more.
            Select Case args
                Case "/repair"
                    '修复程序
                    DoRepairThread()
            End Select
        Catch ex As Exception
            ' Every exception that escapes the steps above is logged, so the process still exits
            ' normally.
            Common.LogException(ex.ToString(), "Helper.Main")
        End Try
    End Sub

    ''' <summary>
    ''' The executable name is built from the enum member's name, so renaming a RunType member
    ''' changes which file gets the registry flag.
    ''' </summary>
    Private ReadOnly Property MainProcessName As String
        Get
            Return Folder.AppType.ToString() & ".exe"
        End Get
    End Property

    ''' <summary>
    ''' Val reads only the leading number of the version string. For example, "6.1.7601" gives 6.1
    ''' and passes the check, while "5.1.2600" gives 5.1 and skips the step. Exceptions are
    ''' swallowed so that a registry or file-system failure never stops Main.
    ''' </summary>
    Private Sub OperateRunAsAdmin()
        Try
            '检查系统如果是windows vista及以上，检查注册表，将程序设置成管理员启动
            '检查目录下的主程序，设置成管理员启动，带/clear参数时则清空
            If Val(My.Computer.Info.OSVersion) >= 6 Then
                Dim strPath As String = My.Application.Info.DirectoryPath.TrimEnd("\"c)
                Dim strFilePath As String
                Dim strFileName As String = MainProcessName

                ' The search pattern is the exact file name with no wildcards, so the loop runs
                ' once if the main executable sits in this directory and not at all otherwise.
                For Each strFilePath In My.Computer.FileSystem.GetFiles(strPath, SearchOption.SearchTopLevelOnly, strFileName)
                    ' Unlike "/repair", "/clear" is matched case-sensitively against every
                    ' argument, not just the first.
                    If Not My.Application.CommandLineArgs.Contains("/clear") Then
                        SetRunAsAdmin(strFilePath)  '设置该程序为管理员模式
                    Else
                        ClearRunAsAdmin(strFilePath) '清空该程序为管理员模式
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetRunAsAdmin(appPath As String)
        If My.Computer.FileSystem.FileExists(appPath) Then
            Try
                ' CreateSubKey opens the per-user compatibility Layers key, or creates it if it is
                ' missing. The value name is the full executable path and its data is the
                ' RUNASADMIN layer, so Windows asks for elevation whenever that path is launched.
                Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers")
                    regKey.SetValue(appPath, "RUNASADMIN")
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub ClearRunAsAdmin(appPath As String)
        Try
            ' If the key does not exist, OpenSubKey returns Nothing, and DeleteValue throws when
            ' the value is absent. In both cases the exception is swallowed, so clearing an unset
            ' flag is a silent no-op.
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", True)
                regKey.DeleteValue(appPath)
            End Using
        Catch ex As Exception

        End Try
    End Sub

#Region "补丁修复操作"

    ''' <summary>
    ''' 修复补丁导致的异常问题
    ''' </summary>
    Private Sub DoRepairThread()
        ' The repair runs on its own thread while Main blocks in the polling loop below. Main
        ' therefore returns only after DoRepair has finished.
        Dim repairThread As New Threading.Thread(Sub() DoRepair())
        ' As a background thread it cannot keep the process alive on its own; the polling loop is
        ' what waits for it.
        repairThread.IsBackground = True
        repairThread.Start()

        '进入等待，直到线程完成
        Do
            '设置100毫秒延迟一次
            Utility.WaitSeconds(0.1)
        Loop While repairThread.ThreadState <> Threading.ThreadState.Stopped AndAlso repairThread.IsAlive
    End Sub

    ''' <summary>
    ''' The repair goes ahead only if the INI switch allows it and IsErrorPC detects the broken
    ''' patch state. Both checks run before the user is shown anything.
    ''' </summary>
    Private Sub DoRepair()
        If (Not IniClass.GetFixRedCross()) Then
            Return
        End If
        If Not IsErrorPC() Then
            Return
        End If

        Try
            Try
                '打开网页告知用户情况
                Common.OpenExplorer("http://news.vendor.example/86668.html")

                '弹出提示询问
                Dim errorMsg As String =
                           "检测到您的助手已经出现异常， " & vbNewLine &
                           "是因为安装了微软补丁KB3097877造成的， " & vbNewLine &
                           "助手将尝试帮您下载最新的补丁进行修复，是否进行修复？"
                ' Only an explicit "No" aborts the repair. If showing the prompt throws, the catch
                ' below logs the error and the download still goes ahead.
                If MessageBox.Show(Nothing, errorMsg, "信息", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.No Then
                    '统计用户取消修复
                    GetOperateActionInfo(ModelKey.TroubleShooting, ActionDataType.WindowsPatch, FunctionSucceed.失败)
                    ' This early return still passes through the outer Finally, so the cancel
                    ' event gets posted.
                    Return
                Else
                    '统计用户进入修复
                    GetOperateActionInfo(ModelKey.TroubleShooting, ActionDataType.WindowsPatch, FunctionSucceed.成功)
                End If
            Catch ex As Exception
                Common.LogException(ex.ToString, "Helper_DoRepairShowError")
            End Try


            Try
                '生成下载的地址
                '下载文件到缓冲目录
                '进行安装补丁
                Dim strFileName As String = MakeDownloadUrlName()
                ' 下载地址
                Dim strUrl As String = String.Format("http://downloads.vendor.example/patch/{0}", strFileName)
                Common.LogException("<<生成的下载地址：" & strUrl)

                ' 根目录
                Dim rootFolder As String = System.IO.Path.Combine(Folder.DownloadFolder, "Patch")
                ' 临时补丁文件路径
                Dim strTempFile As String = System.IO.Path.Combine(rootFolder, strFileName & ".tmp")
                ' 补丁文件路径
                Dim strKBFile As String = System.IO.Path.Combine(rootFolder, strFileName)

                '检查文件们是否已经存在
                Folder.CheckFolder(rootFolder)
                Common.LogException("<<下载的路径：" & strKBFile)
                Common.LogException("<<开始下载：" & strKBFile)
                ' A file already sitting at the final name is reused without downloading it again.
                ' CheckPatchSigned deletes any file that fails verification, which forces a fresh
                ' download next time.
                If Not System.IO.File.Exists(strKBFile) Then
                    ' The download goes to a ".tmp" name and is renamed only after DownLoadFile
                    ' reports success. That way a partial download never appears under the final
                    ' name.
                    If Utility.DownLoadFile(strUrl, strTempFile, 60, Nothing) Then
                        If System.IO.File.Exists(strKBFile) Then
                            Try
                                System.IO.File.Delete(strKBFile)
                            Catch
                            End Try
                        End If
                        System.IO.File.Move(strTempFile, strKBFile)
                    End If
                End If
                ' The installer is launched only if the file exists and its Authenticode signature
                ' verifies. A failed download and a rejected signature both lead to the same
                ' failure event.
                If System.IO.File.Exists(strKBFile) AndAlso CheckPatchSigned(strKBFile) Then
                    GetOperateActionInfo(ModelKey.TroubleShooting, ActionDataType.WindowsPatch_Start, FunctionSucceed.成功)
                    Common.LogException("<<开始安装：" & strKBFile)
                    ' The start event is posted now because WaitForExit below can block for as
                    ' long as the installer runs.
                    PostProtobuf()
                    Dim pro As Process = Process.Start(strKBFile)
                    ' Execution blocks here until the installer process exits. Only then can
                    ' IsErrorPC re-check the package state.
                    pro.WaitForExit()

                    Common.LogException("<<判断补丁KB3097877是否安装：")
                    ' Success is judged by re-running the same detection as at the start, not by
                    ' the installer's exit code.
                    If IsErrorPC() Then
                        Common.LogException("<<判断补丁KB3097877是否安装：无")
                        '提示用户补丁安装失败
                        GetOperateActionInfo(ModelKey.TroubleShooting, ActionDataType.WindowsPatch_End, FunctionSucceed.失败)
                    Else
                        '修复完成，但是需要重启
                        GetOperateActionInfo(ModelKey.TroubleShooting, ActionDataType.WindowsPatch_End, FunctionSucceed.成功)

                        Common.LogException("<<判断补丁KB3097877是否安装：有，提示重启电脑")
                        If MessageBox.Show("补丁已经安装成功，需要重启电脑才能生效，是否立即重启？", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = System.Windows.Forms.DialogResult.Yes Then
                            Common.LogException("<<尝试重启电脑")
                            Dim psiComputerRestart As New ProcessStartInfo
                            psiComputerRestart.FileName = "shutdown.exe"
                            ' This asks for a reboot after a 1-second delay. The restart event
                            ' recorded next is then sent by the Finally block before the process
                            ' ends.
                            psiComputerRestart.Arguments = "-r -t 1"
                            Process.Start(psiComputerRestart)
                            GetOperateActionInfo(ModelKey.TroubleShooting_Restart, ActionDataType.WindowsPatch_ReStart, FunctionSucceed.成功)
                            Return
                        Else
                            GetOperateActionInfo(ModelKey.TroubleShooting_Restart, ActionDataType.WindowsPatch_ReStart, FunctionSucceed.失败)
                            Return
                        End If
                    End If
                Else
                    '补丁下载失败或签名校验未通过，提示用户
                    GetOperateActionInfo(ModelKey.TroubleShooting, ActionDataType.WindowsPatch_Start, FunctionSucceed.失败)
                End If
            Catch ex As Exception
                Common.LogException(ex.ToString, "Helper_DoRepair")
            End Try
        Finally
            ' This runs on every exit path, including the early returns above, so queued events
            ' are always sent and saved.
            PostProtobuf()
        End Try
    End Sub

    Private Sub PostProtobuf()
        Try
            ActionCollectDB.GetInstance(ActionCollectType.TroubleShooting).SendDataToServer(0, True, My.Application.Info.Version.ToString(4))
            ActionCollectDB.GetInstance(ActionCollectType.TroubleShooting).SaveDataTable()
        Catch ex As Exception
            Common.LogException(ex.ToString(), "Helper_OperatePost")
        End Try
    End Sub

    ' 生成补丁下载文件名
    ' 现在生成的文件名称如：
    ' tb-Windows6.1-KB3097877-x64.msu
    ' tb-Windows6.0-KB3097877-ia32.msu
    ' tb-Windows8.1-KB3097877-x64.msu
    ' tb-Windows8-RT-KB3097877-x64.msu
    Private Function MakeDownloadUrlName() As String
        '默认文件名
        Dim strFileName As String = "tb-Windows{0}-KB3097877-{1}.msu"
        Dim strOsName As String = ""
        Dim strOsBit As String = ""
        Common.LogException("<<开始根据操作系统生成下载链接")
        Dim curOsType As OSType = OSHelper.OSType
        Common.LogException("<<生成的操作系统类型：" & curOsType.ToString)
        ' Each supported OSType maps to the version text used in the file name. For example, Win81
        ' with a bitness of "ia32" produces the file name ending in "Windows8.1-…-ia32.msu". Any
        ' other OS leaves strOsName empty.
        If curOsType = OSType.WinVista Then
            strOsName = "6.0"
        ElseIf curOsType = OSType.Win7 Then
            strOsName = "6.1"
        ElseIf curOsType = OSType.Win8 Then
            strOsName = "8-RT"
        ElseIf curOsType = OSType.Win81 Then
            strOsName = "8.1"
        End If
        ' An empty return value means no file name could be built, whether because the OS is
        ' unsupported or because the bitness could not be read.
        If strOsName.Length = 0 Then
            ' 尚不支持的版本
            Return String.Empty
        End If

        '获取系统位数
        strOsBit = GetOSBit()
        Common.LogException("<<生成的操作系统位数：" & strOsBit)
        If strOsBit.Length = 0 Then
            ' 获取位数失败
            Return String.Empty
        End If

        '组装文件名
        strFileName = String.Format(strFileName, strOsName, strOsBit)

        ' 返回文件名
        Return strFileName
    End Function

    ''' <summary>
    ''' The bitness comes from the WMI Win32_ComputerSystem SystemType. If there are several
    ''' instances, the last one that reads without error wins, and an instance that throws keeps the
    ''' previous value.
    ''' </summary>
    Private Function GetOSBit() As String
        ' 默认系统位，无法获取时使用
        Dim strValue As String = "x64"
        Dim wmiSelect As New System.Management.ManagementClass("Win32_ComputerSystem")
        Dim WmiAll As System.Management.ManagementObjectCollection = wmiSelect.GetInstances
        Try
            For Each wmi As System.Management.ManagementObject In WmiAll
                Try
                    Dim strGet As String = wmi("SystemType").ToString
                    ' For example, "x64-based PC" gives "x64", while "X86-based PC" matches
                    ' neither prefix and gives "ia32".
                    If strGet.ToLower.StartsWith("x64") Then
                        strValue = "x64"
                    ElseIf strGet.ToLower.StartsWith("x32") Then
                        strValue = "x32"
                    Else
                        strValue = "ia32"
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            ' A failure while enumerating returns "", and MakeDownloadUrlName then returns an
            ' empty name.
            Common.LogException(ex.ToString, "GetOSBit")
            strValue = ""
        End Try
        WmiAll.Dispose()
        wmiSelect.Dispose()
        Return strValue
    End Function

    ''' <summary>
    ''' The layout mirrors the Win32 WINTRUST_FILE_INFO structure. The Unicode CharSet makes the
    ''' path marshal as a wide-string pointer, so the field order and types must not change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WinTrustFileInfo
        Public cbStruct As Integer
        Public pcwszFilePath As String
        Public hFile As IntPtr
        Public pgKnownSubject As IntPtr
    End Structure

    ''' <summary>
    ''' The layout mirrors WINTRUST_DATA. Fields left at zero use the API defaults, which means no
    ''' revocation check and no state action.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WinTrustData
        Public cbStruct As Integer
        Public pPolicyCallbackData As IntPtr
        Public pSIPClientData As IntPtr
        Public dwUIChoice As Integer
        Public fdwRevocationChecks As Integer
        Public dwUnionChoice As Integer
        Public pFile As IntPtr
        Public dwStateAction As Integer
        Public hWVTStateData As IntPtr
        Public pwszURLReference As IntPtr
        Public dwProvFlags As Integer
        Public dwUIContext As Integer
        Public pSignatureSettings As IntPtr
    End Structure

    ''' <summary>
    ''' A return value of 0 means the file's signature chain is trusted. Any other value is an error
    ''' or trust-failure code.
    ''' </summary>
    Private Declare Function WinVerifyTrust Lib "wintrust.dll" (ByVal hwnd As IntPtr, ByRef pgActionID As Guid, ByRef pWVTData As WinTrustData) As Integer

    ''' <summary>
    ''' 检查补丁文件的数字签名，未通过的文件删除，下次重新下载
    ''' </summary>
    Private Function CheckPatchSigned(ByVal strFile As String) As Boolean
        Dim bSigned As Boolean = False
        Dim fileInfo As New WinTrustFileInfo With {.pcwszFilePath = strFile}
        ' cbStruct has to hold the marshalled size, because WinVerifyTrust uses it to check the
        ' structure version.
        fileInfo.cbStruct = Marshal.SizeOf(fileInfo)
        Dim ptrFile As IntPtr = Marshal.AllocHGlobal(fileInfo.cbStruct)
        ' StructureToPtr copies the path into unmanaged memory as well. DestroyStructure in the
        ' Finally block frees that copy before FreeHGlobal frees the block itself.
        Marshal.StructureToPtr(fileInfo, ptrFile, False)
        Try
            ' 不显示界面(WTD_UI_NONE)，校验文件(WTD_CHOICE_FILE)
            Dim trustData As New WinTrustData With {.dwUIChoice = 2, .dwUnionChoice = 1, .pFile = ptrFile}
            trustData.cbStruct = Marshal.SizeOf(trustData)
            ' WINTRUST_ACTION_GENERIC_VERIFY_V2
            bSigned = (WinVerifyTrust(IntPtr.Zero, New Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE"), trustData) = 0)
            ' A file that fails verification is deleted immediately. If the call itself throws,
            ' bSigned stays False but the file is kept.
            If Not bSigned Then
                System.IO.File.Delete(strFile)
            End If
        Catch ex As Exception
            Common.LogException(ex.ToString(), "CheckPatchSigned")
        Finally
            Marshal.DestroyStructure(ptrFile, GetType(WinTrustFileInfo))
            Marshal.FreeHGlobal(ptrFile)
        End Try
        Return bSigned
    End Function

#End Region

    ''' <summary>
    ''' 检查补丁是否存在
    ''' </summary>
    ''' <param name="strKey"></param>
    ''' <returns></returns>
    Private Function CheckPatchExist(ByVal strKey As String) As Boolean
        Dim bPatchExist As Boolean = False
        Try
            ' This queries the installed updates through WMI Win32_QuickFixEngineering. Leaving
            ' through Exit Try still disposes both the searcher and the collection.
            Using mySearch As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher("Select * from Win32_QuickFixEngineering"), myCollection As System.Management.ManagementObjectCollection = mySearch.Get()
                If mySearch Is Nothing = False Then
                    For Each ob As System.Management.ManagementObject In myCollection
                        If ob Is Nothing = False Then
                            For Each info As System.Management.PropertyData In ob.Properties
                                If info.Name Is Nothing Then
                                ElseIf info.Value Is Nothing = False Then
                                    ' A match needs a property named HotFixID whose value equals
                                    ' strKey, compared case-insensitively. Any query error makes
                                    ' the function return False.
                                    If String.Compare(info.Name, "HotFixID", True) = 0 AndAlso String.Compare(info.Value.ToString(), strKey, True) = 0 Then
                                        bPatchExist = True
                                        Exit Try
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End Using

        Catch ex As Exception
            Common.LogException(ex.ToString(), "CheckPatchExist")
        End Try

        Return bPatchExist
    End Function

    ''' <summary>
    ''' 获取操作信息
    ''' </summary>
    ''' <param name="model">模块类型</param>
    ''' <param name="dataType">操作类型</param>
    ''' <param name="Succeed">是否成功</param>
    ''' <param name="errMsg">错误信息</param>
    ''' <remarks></remarks>
    Private Sub GetOperateActionInfo(model As ModelKey, dataType As ActionDataType, Optional ByVal Succeed As FunctionSucceed = FunctionSucceed.NULL, Optional ByVal errMsg As String = "")
        ' Each call builds one event record with fixed placeholder fields, wraps it in a
        ' one-element JSON array and queues it locally. Nothing is sent until PostProtobuf runs.
        Dim actionInfo As New OperateActionInfo()
        Try
            actionInfo.fromtype = "0"
            actionInfo.deviceid = "0"
            actionInfo.sourceModel = "0"
            actionInfo.model = CType(model, Integer).ToString()
            actionInfo.dataType = CType(dataType, Integer).ToString()
            actionInfo.operateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
            actionInfo.PhoneNumberDes = ""
            actionInfo.SerialNumber = ""
            actionInfo.modelIndex = "0"
            actionInfo.businessId = "0"
            actionInfo.userId = "0"
            actionInfo.searchKey = ""
            actionInfo.devicemodel = ""
            actionInfo.osversion = ""
            actionInfo.succeed = "0"
            ' The default NULL leaves succeed as "0"; 成功 maps to "1" and 失败 maps to "2".
            Select Case Succeed
                Case FunctionSucceed.成功
                    actionInfo.succeed = "1"
                Case FunctionSucceed.失败
                    actionInfo.succeed = "2"
            End Select
            ' A blank or whitespace-only message is stored as a single space, and memo is also set
            ' to a space, so neither field is ever empty.
            If errMsg.Trim().Length = 0 Then
                errMsg = " "
            End If
            actionInfo.errormessage = errMsg
            actionInfo.memo = " "
        Catch ex As Exception
            Common.LogException(ex.ToString(), "Helper_GetOperateActionInfo")
        End Try
        Try
            ' This still runs if filling the fields threw, in which case a partly filled record is
            ' serialized.
            Dim mObject As JsonObject = ActionCollectProtobuf.GetJsonObject(actionInfo)
            Dim mArray As JsonArray = New JsonArray()
            mArray.Add(mObject)
            Dim jsonString As String = ActionCollectProtobuf.GetJsonString(mArray)
            Common.LogTest("Helper:" & jsonString)
            '通过DB将数据存储到缓存目录中
            ActionCollectDB.GetInstance(ActionCollectType.TroubleShooting).AddRow(jsonString)
        Catch ex As Exception
            Common.LogException(ex.ToString(), "Helper_GetOperateActionInfoJson")
        End Try
    End Sub

    ''' <summary>
    ''' 判断是否需要修复
    ''' </summary>
    ''' <returns></returns>
    Private Function IsErrorPC() As Boolean
        Dim bIsErrorPC As Boolean = False

        '检查是否已经安装补丁
        If Not CheckPatchExist("KB3097877") Then
            Return bIsErrorPC
        End If

        ' 检查是否已经有正常的Cat文件
        ' 如C:\Windows\servicing\Packages\
        ' Package_for_KB3097877~31bf3856ad364e35~x64~6.1.1.1.cat
        ' 另：Package_for_KB3097877_RTM~31bf3856ad364e35~x64~~6.1.1.0.cat
        Dim strPath As String = GetWinPackagesPath()
        If strPath.Length = 0 Then
            Return bIsErrorPC
        End If
        Common.LogException("<<CheckIsErrorPC：" & strPath)

        Dim bCat6_1_1_1 As Boolean = False
        Dim bCat6_1_1_2 As Boolean = False

        Try
            If Not System.IO.Directory.Exists(strPath) Then
                Return bIsErrorPC
            End If

            Dim strArray As String() = System.IO.Directory.GetFiles(strPath, "*KB3097877*6.1.1*.cat")
            If strArray Is Nothing OrElse strArray.Length = 0 Then
                Return bIsErrorPC
            End If

            For Each fileName As String In strArray
                ' For example, a folder holding only a "~6.1.1.1.cat" file gives True, while one
                ' that also holds "~6.1.1.2.cat" gives False.
                If fileName.Contains("6.1.1.1") Then
                    bCat6_1_1_1 = True
                End If
                If fileName.Contains("6.1.1.2") Then
                    bCat6_1_1_2 = True
                End If
            Next

            ' 需要安装
            If bCat6_1_1_1 AndAlso bCat6_1_1_2 = False Then
                bIsErrorPC = True
            End If
        Catch ex As Exception
            Common.LogException(ex.ToString(), "Helper_IsErrorPC")
        End Try

        Return bIsErrorPC
    End Function

    Private Function GetWinPackagesPath() As String
        Dim strPath As String = ""

        Try
            ' 获取实际系统目录的位置
            ' 有可能是D:\Windows，所以尽量不要固定C盘
            Dim strSysPath As String = Environment.SystemDirectory
            ' The Windows folder is taken as the parent of the system directory. For example,
            ' "D:\Windows\system32" becomes "D:\Windows\servicing\Packages". If this fails, "" is
            ' returned.
            strPath = System.IO.Path.GetDirectoryName(strSysPath)
            strPath = System.IO.Path.Combine(strPath, "servicing\Packages")
        Catch ex As Exception
            Common.LogException(ex.ToString(), "Helper_GetWinPackagesPath")
        End Try

        Return strPath
    End Function

End Module
