Option Compare Text

''' <summary>
''' The program's settings and state, each value one ¯DBOptions row read and written through
''' ReadParamDB and SaveParamDB. A value missing from the database reads as empty, 0, False or the
''' earliest date.
''' </summary>
Public Class DBOptions
    Public Shared SyncConfig As New SyncConfigValues
    Public Shared SyncParams As New SyncParamsValues
    Public Shared TagsConfig As New TagsConfigValues
    Public Shared DeletedItems As New DeletedItemsList
    Public Shared InBoxViewID As String = ""

    Public Class SyncConfigValues
        Public ENAccountName As String = ""
        Public NBGuid As String = ""
        Public TagGuid As String = ""
        Public Connected As Boolean
        Sub Read()
            ENAccountName = ReadParamDB("ENSyncAccountName")
            NBGuid = ReadParamDB("ENSyncNBGuid")
            TagGuid = ReadParamDB("ENSyncTagGuid")
            Connected = ReadBool("ENSyncConnected")
        End Sub
        Sub Save()
            SaveParamDB("ENSyncAccountName", ENAccountName)
            SaveParamDB("ENSyncNBGuid", NBGuid)
            SaveParamDB("ENSyncTagGuid", TagGuid)
            SaveParamDB("ENSyncConnected", Connected.ToString)
        End Sub
    End Class

    Public Class SyncParamsValues
        Public LastSeq As Long
        Public NewSeq As Long
        Public SyncCount As Long
        Public SyncUpdate As Date
        Sub Read()
            LastSeq = Val(ReadParamDB("ENSyncLastSeq"))
            NewSeq = Val(ReadParamDB("ENSyncNewSeq"))
            SyncCount = Val(ReadParamDB("ENSyncCount"))
            If Not Date.TryParseExact(ReadParamDB("ENSyncUpdate"), DateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, SyncUpdate) Then
                SyncUpdate = Date.MinValue
            End If
        End Sub
        Sub Save()
            SaveParamDB("ENSyncLastSeq", LastSeq.ToString)
            SaveParamDB("ENSyncNewSeq", NewSeq.ToString)
            SaveParamDB("ENSyncCount", SyncCount.ToString)
            SaveParamDB("ENSyncUpdate", SyncUpdate.ToString(DateFormat, Globalization.CultureInfo.InvariantCulture))
        End Sub
    End Class

    Public Class TagsConfigValues
        Public ENToIQ As Boolean
        Public ENToIQCreate As Boolean
        Public IQToEN As Boolean
        Public IQToEnCreate As Boolean
        Public bNewTagAdded As Boolean
        Sub Read()
            ENToIQ = ReadBool("ENSyncTagsENToIQ")
            ENToIQCreate = ReadBool("ENSyncTagsENToIQCreate")
            IQToEN = ReadBool("ENSyncTagsIQToEN")
            IQToEnCreate = ReadBool("ENSyncTagsIQToENCreate")
            bNewTagAdded = ReadBool("ENSyncTagsAdded")
        End Sub
        Sub Save()
            SaveParamDB("ENSyncTagsENToIQ", ENToIQ.ToString)
            SaveParamDB("ENSyncTagsENToIQCreate", ENToIQCreate.ToString)
            SaveParamDB("ENSyncTagsIQToEN", IQToEN.ToString)
            SaveParamDB("ENSyncTagsIQToENCreate", IQToEnCreate.ToString)
            SaveParamDB("ENSyncTagsAdded", bNewTagAdded.ToString)
        End Sub
    End Class

    ''' <summary>
    ''' The guids of notes whose items were deleted in the item database, kept there as one row of
    ''' guids joined by ",".
    ''' </summary>
    Public Class DeletedItemsList
        Public mCol As New GenCollection
        ''' <summary>
        ''' Reads the row; without bAdd the guids held before are dropped first.
        ''' </summary>
        Sub Read(ByVal bAdd As Boolean)
            If Not bAdd Then mCol.Clear()
            mCol.LoadFromList(ReadParamDB("ENSyncDeleted"), ",", "", True, "")
        End Sub
        Function Count() As Long
            Return mCol.Count
        End Function
        Sub Save()
            SaveParamDB("ENSyncDeleted", Join(mCol.mCol.Keys.ToArray(), ","))
        End Sub
    End Class

    Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' True for "True" or a nonzero number, as the item database program may write either.
    ''' </summary>
    Private Shared Function ReadBool(ByVal sParam As String) As Boolean
        Dim s As String = ReadParamDB(sParam)
        Return s = "True" Or Val(s) <> 0
    End Function
End Class
