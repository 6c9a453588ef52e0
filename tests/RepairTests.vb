Imports System.Reflection
Imports System.Net
Imports fensaVia
Imports quameVik.CoreFoundation

' DoRepair的统计和下载，ApplicationEntry的成员是Private，通过反射调用
Public Class RepairTests
    Implements IClassFixture(Of VendorServerFixture)

    ''' <summary>
    ''' Drives fensaVia's private record and post steps in-process through reflection, against the
    ''' VendorServer process started by VendorServerFixture and reached through the default web
    ''' proxy. The first test records one action and posts it while the proxy points at a closed
    ''' port, so the row stays cached. It then posts again through the fixture and expects the JSON
    ''' in posts.txt and an empty cache. The second test serves a file from the server folder,
    ''' downloads it with Utility.DownLoadFile and checks the bytes, plus a False result for a
    ''' missing file.
    ''' </summary>
    Private mServer As VendorServerFixture
    Private mEntry As Type = GetType(IniClass).Assembly.GetType("fensaVia.ApplicationEntry")

    Public Sub New(ByVal server As VendorServerFixture)
        mServer = server
    End Sub

    Private Sub CallEntry(ByVal strName As String, ParamArray args As Object())
        ' The target is Nothing because the methods are Shared.
        mEntry.GetMethod(strName, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Sub

    Private Function CachedRows() As DataRowCollection
        Dim table As New DataTable()
        ' Reads the same file ActionCollectDB saves for TroubleShooting, under this process's
        ' XDG_CONFIG_HOME.
        table.ReadXml(Path.Combine(Folder.CacheFolder, "TroubleShooting.xml"))
        Return table.Rows
    End Function

    <Fact>
    Public Sub Records_StayWithoutServer_PostedToServer()
        CallEntry("GetOperateActionInfo", ModelKey.TroubleShooting, ActionDataType.WindowsPatch, FunctionSucceed.成功, "")

        ' 没有服务器时留在缓存中
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & FreePort())
        CallEntry("PostProtobuf")
        WebRequest.DefaultWebProxy = mServer.Proxy
        Assert.Equal(1, CachedRows().Count)
        ' 成功 is the second FunctionSucceed member, so it is stored as "1".
        Assert.Contains("""succeed"":""1""", CachedRows()(0)("json"))

        CallEntry("PostProtobuf")

        Dim strPosts As String = File.ReadAllText(Path.Combine(mServer.ServerFolder, "posts.txt"))
        ' Both values are "0" because TroubleShooting and WindowsPatch are the first members of
        ' their enums.
        Assert.Contains("""model"":""0"",""dataType"":""0"",""operateTime"":""" & Now.Year, strPosts)
        Assert.Contains("""succeed"":""1""", strPosts)
        Assert.Equal(0, CachedRows().Count)
    End Sub

    <Fact>
    Public Sub DownLoadFile_GetsPatchFromServer()
        Dim strName As String = "tb-Windows6.1-KB3097877-x64.msu"
        Dim data As Byte() = Guid.NewGuid().ToByteArray()
        Directory.CreateDirectory(Path.Combine(mServer.ServerFolder, "patch"))
        File.WriteAllBytes(Path.Combine(mServer.ServerFolder, "patch", strName), data)
        Dim strSave As String = Path.Combine(NewTempFolder(), strName & ".tmp")

        Assert.True(Utility.DownLoadFile("http://downloads.vendor.example/patch/" & strName, strSave, 60, Nothing))
        Assert.Equal(data, File.ReadAllBytes(strSave))
        Assert.False(Utility.DownLoadFile("http://downloads.vendor.example/patch/missing.msu", strSave, 60, Nothing))
    End Sub
End Class
