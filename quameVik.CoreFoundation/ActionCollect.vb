Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

''' <summary>
''' Records user actions as JSON and keeps them in an on-disk queue until a statistics server
''' accepts them. GetJsonObject turns an OperateActionInfo into a JsonObject by reflection, and
''' GetJsonString serializes a JsonArray of such objects. ActionCollectDB keeps one shared instance
''' per ActionCollectType, each backed by a one-column DataTable that is reloaded from
''' &lt;type&gt;.xml in the cache folder when the instance is built. AddRow queues a JSON string,
''' SaveDataTable writes the table back to disk, and SendDataToServer posts queued rows as one JSON
''' array, dropping them only after the upload returns without an exception.
''' </summary>
Public Enum ModelKey
    TroubleShooting
    TroubleShooting_Restart
End Enum

Public Enum ActionDataType
    WindowsPatch
    WindowsPatch_Start
    WindowsPatch_End
    WindowsPatch_ReStart
End Enum

Public Enum FunctionSucceed
    ''' <summary>
    ''' NULL takes value 0, so 成功 is 1 and 失败 is 2 wherever the enum is stored as a number.
    ''' </summary>
    NULL
    成功
    失败
End Enum

Public Enum ActionCollectType
    TroubleShooting
End Enum

''' <summary>
''' 一条操作统计
''' </summary>
Public Class OperateActionInfo
    ''' <summary>
    ''' Every member is a public String field, so the reflected JSON holds each value as a string or
    ''' as null when unset.
    ''' </summary>
    Public fromtype As String
    Public deviceid As String
    Public sourceModel As String
    Public model As String
    Public dataType As String
    Public operateTime As String
    Public PhoneNumberDes As String
    Public SerialNumber As String
    Public modelIndex As String
    Public businessId As String
    Public userId As String
    Public searchKey As String
    Public devicemodel As String
    Public osversion As String
    Public succeed As String
    Public errormessage As String
    Public memo As String
End Class

Public Class JsonObject
    Inherits Dictionary(Of String, Object)
End Class

Public Class JsonArray
    Inherits List(Of Object)
End Class

Public Class ActionCollectProtobuf
    ' 每个成员一项，以成员名为键
    Public Shared Function GetJsonObject(ByVal info As OperateActionInfo) As JsonObject
        Dim mObject As New JsonObject()
        ' Only public fields are picked up, so a member declared as a property would not appear in
        ' the JSON.
        For Each field As Reflection.FieldInfo In GetType(OperateActionInfo).GetFields()
            mObject(field.Name) = field.GetValue(info)
        Next
        Return mObject
    End Function

    Public Shared Function GetJsonString(ByVal mArray As JsonArray) As String
        Return New JavaScriptSerializer().Serialize(mArray)
    End Function
End Class

''' <summary>
''' 统计数据的缓存表，保存在缓存目录，发送成功后移除
''' </summary>
Public Class ActionCollectDB
    ''' <summary>
    ''' Instances are created lazily under SyncLock and then shared, so every caller asking for the
    ''' same type works on one table.
    ''' </summary>
    Private Shared mInstances As New Dictionary(Of ActionCollectType, ActionCollectDB)

    Private mFilePath As String
    Private mTable As New DataTable("ActionCollect")

    Private Sub New(ByVal type As ActionCollectType)
        ' For example, TroubleShooting maps to Cache\TroubleShooting.xml under the data folder.
        mFilePath = Path.Combine(Folder.CacheFolder, type.ToString() & ".xml")
        ' The json column is defined before ReadXml so that rows from the saved file load into it.
        mTable.Columns.Add("json", GetType(String))
        If File.Exists(mFilePath) Then
            mTable.ReadXml(mFilePath)
        End If
    End Sub

    Public Shared Function GetInstance(ByVal type As ActionCollectType) As ActionCollectDB
        SyncLock mInstances
            If Not mInstances.ContainsKey(type) Then
                mInstances(type) = New ActionCollectDB(type)
            End If
            Return mInstances(type)
        End SyncLock
    End Function

    Public Sub AddRow(ByVal strJson As String)
        ' The row lives only in memory until SaveDataTable writes the file.
        mTable.Rows.Add(strJson)
    End Sub

    Public Sub SaveDataTable()
        Folder.CheckFolder(Folder.CacheFolder)
        ' WriteSchema stores the column definition with the rows, so the file can be read back
        ' into an empty DataTable.
        mTable.WriteXml(mFilePath, XmlWriteMode.WriteSchema)
    End Sub

    ' 发送从intStart开始的数据，失败时留到下次
    Public Sub SendDataToServer(ByVal intStart As Integer, ByVal blnRemoveSent As Boolean, ByVal strVersion As String)
        Try
            Dim rows As New List(Of String)
            ' If intStart is at or beyond the row count, the list stays empty and the method
            ' returns without any request.
            For i As Integer = intStart To mTable.Rows.Count - 1
                rows.Add(mTable.Rows(i)("json"))
            Next
            If rows.Count = 0 Then
                Return
            End If

            Using client As New WebClient()
                client.Encoding = Text.Encoding.UTF8
                client.Headers(HttpRequestHeader.ContentType) = "application/json"
                ' Each row already holds one JSON object, so joining them with commas inside
                ' brackets forms a JSON array, e.g. [{...},{...}].
                client.UploadString("http://stat.vendor.example/collect?version=" & Uri.EscapeDataString(strVersion), "[" & String.Join(",", rows) & "]")
            End Using

            If blnRemoveSent Then
                ' Each RemoveAt shifts the next sent row down into intStart; with start 2 and 3
                ' rows sent, three removals at 2 drop original rows 2, 3 and 4. The removal is in
                ' memory only until SaveDataTable runs.
                For i As Integer = 1 To rows.Count
                    mTable.Rows.RemoveAt(intStart)
                Next
            End If
        Catch ex As Exception
            ' An upload error lands here before the removal step, so the rows stay queued for a
            ' later call.
            Common.LogException(ex.ToString(), "ActionCollectDB.SendDataToServer")
        End Try
    End Sub
End Class
