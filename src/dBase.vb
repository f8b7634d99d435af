' Stores and reads per-item field values, tags and item rows in an ADODB database through the
' shared connection db2, with text, number and yes/no values each kept in their own table as one
' row per FieldID and ItemID. The three field classes share one save pattern: a non-empty,
' non-zero or True value is written over the existing row or added as a new one, and any other
' value deletes the row. IQItem ties them together: Save writes the ¯Items row first so that ID is
' known, then writes each field and hands its tag names to Tags. Tags keeps a lazily loaded
' name-to-ID cache, creates missing tags as items of their own, and links items to tag IDs in
' ¯Tags. Most methods swallow exceptions and report failure only through a False return, a default
' value or text added to sENLog.
Option Compare Text

Imports ADODB

Public Class TextFields
    ''' <summary>
    ''' Returns "" when no row matches or the query throws, and sets ValDate only when a row is
    ''' found, so the caller's date stays unchanged otherwise.
    ''' </summary>
    Function ReadValue(ByVal FID As Long, ByVal ItemID As Long, ByRef ValDate As DateTime) As String
        Dim rs As New ADODB.Recordset
        Dim sValue As String = ""
        Dim sSQL As String
        sSQL = "SELECT Value, Modified FROM ¯fText WHERE ((ItemID=" & ItemID & ") AND (FieldID=" & FID & "));"
        Try
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.EOF = False Then
                rs.MoveFirst()
                ' Appending "" turns a database Null into an empty string rather than failing the
                ' assignment.
                sValue = rs.Fields(0).Value & ""
                ValDate = rs.Fields(1).Value
            End If
            rs.Close()
        Catch ex As Exception
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Upserts or deletes one text field. A non-empty value either updates the single row for this
    ''' FieldID and ItemID or adds one, while "" removes the row, so a missing row and an empty
    ''' value mean the same thing. Returns False only when something throws.
    ''' </summary>
    Function SaveValue(ByVal FID As Long, ByVal ItemID As Long, ByVal sValue As String, ByVal dDate As DateTime) As Boolean

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        SaveValue = True
        Try
            ' The SQL tail is shared, so the same WHERE clause selects the row to update and the
            ' row to delete.
            sSQL = " * FROM ¯fText WHERE (([FieldID]=" & FID & ") AND ([ItemID]=" & ItemID & "));"
            If sValue <> "" Then

                sSQL = "SELECT" & sSQL
                rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    If rs.EOF Then
                        rs.AddNew()
                    End If
                    ' A default DateTime or DateTime.FromOADate(0) gives 0 here, so callers can
                    ' pass such a date to leave Modified as it is; SetStrikeThru relies on this.
                    If dDate.ToOADate > 0 Then
                        rs.Fields("Modified").Value = dDate
                    End If
                    rs.Fields("ItemID").Value = ItemID
                    rs.Fields("FieldID").Value = FID
                    rs.Fields("Value").Value = sValue
                    rs.Update()
                    rs.Close()
                End If
            Else
                sSQL = "DELETE" & sSQL
                db2.Execute(sSQL)
            End If
        Catch ex As Exception
            SaveValue = False
        End Try

    End Function
End Class
Public Class NumberFields
    ''' <summary>
    ''' Returns 0 for a missing row or an error. Because SaveValue never stores 0, a returned 0
    ''' always means no row.
    ''' </summary>
    Function ReadValue(ByVal FID As Long, ByVal ItemID As Long, ByRef ValDate As DateTime) As Double

        Dim rs As New ADODB.Recordset
        Dim dValue As Double = 0
        Dim sSQL As String
        sSQL = "SELECT Value, Modified FROM ¯fNumber WHERE ((ItemID=" & ItemID & ") AND (FieldID=" & FID & "));"
        Try
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.EOF = False Then
                rs.MoveFirst()
                dValue = rs.Fields(0).Value
                ValDate = rs.Fields(1).Value
            End If
            rs.Close()
        Catch ex As Exception
        End Try

        Return dValue
    End Function
    ''' <summary>
    ''' Same upsert and delete pattern as the text fields, with 0 as the value that deletes the row
    ''' instead of storing it.
    ''' </summary>
    Function SaveValue(ByVal FID As Long, ByVal ItemID As Long, ByVal iValue As Double, ByVal dDate As DateTime) As Boolean

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        SaveValue = True
        Try
            sSQL = " * FROM ¯fNumber WHERE (([FieldID]=" & FID & ") AND ([ItemID]=" & ItemID & "));"
            If iValue <> 0 Then

                sSQL = "SELECT" & sSQL
                rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    If rs.EOF Then
                        rs.AddNew()
                    End If
                    If dDate.ToOADate > 0 Then
                        rs.Fields("Modified").Value = dDate
                    End If
                    rs.Fields("ItemID").Value = ItemID
                    rs.Fields("FieldID").Value = FID
                    rs.Fields("Value").Value = iValue
                    rs.Update()
                    rs.Close()
                End If
            Else
                sSQL = "DELETE" & sSQL
                db2.Execute(sSQL)
            End If
        Catch ex As Exception
            SaveValue = False
        End Try

    End Function

    ''' <summary>
    ''' Largest stored value of one field across all items, or 0 when the field has no rows or the
    ''' query fails. CreateTag adds 1 to this to get the next tag ID.
    ''' </summary>
    Function MaxValue(ByVal FID As Long) As Double
        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        MaxValue = 0
        sSQL = "SELECT TOP 1 [Value] FROM ¯fNumber WHERE (FieldID=" & FID & ") ORDER BY [Value] DESC;"
        Try
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.EOF Then
                MaxValue = 0
            Else
                rs.MoveFirst()
                MaxValue = rs.Fields("Value").Value
            End If
            rs.Close()
        Catch ex As Exception
        End Try

    End Function
End Class
Public Class YNFields
    ''' <summary>
    ''' Only True is ever written to Value, so a row's presence is the stored flag, and a missing
    ''' row reads as False.
    ''' </summary>
    Function SaveValue(ByVal FID As Long, ByVal ItemID As Long, ByVal bValue As Boolean, ByVal dDate As DateTime) As Boolean

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        SaveValue = True
        Try
            sSQL = " * FROM ¯fYesNo WHERE (([FieldID]=" & FID & ") AND ([ItemID]=" & ItemID & "));"
            ' False deletes the row, as "" and 0 do for text and number fields.
            If bValue Then

                sSQL = "SELECT" & sSQL
                rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                    If rs.EOF Then
                        rs.AddNew()
                    End If
                    If dDate.ToOADate > 0 Then
                        rs.Fields("Modified").Value = dDate
                    End If
                    rs.Fields("ItemID").Value = ItemID
                    rs.Fields("FieldID").Value = FID
                    rs.Fields("Value").Value = bValue
                    rs.Update()
                    rs.Close()
                End If
            Else
                sSQL = "DELETE" & sSQL
                db2.Execute(sSQL)
            End If
        Catch ex As Exception
            SaveValue = False
        End Try

    End Function
End Class
Public Class Tags
    ''' <summary>
    ''' Starts as Nothing and is filled from the database by ReadDB on the first SaveTags call that
    ''' has tags, then kept up to date as tags are created.
    ''' </summary>
    Public TagIDByTagName As GenCollection
    ''' <summary>
    ''' Set by CreateTag whenever a tag is created; nothing in this class clears it again.
    ''' </summary>
    Public bNewTagAdded As Boolean
    ''' <summary>
    ''' The order of this list is also the order in which FindMatchingTag tries each character in
    ''' place of "_".
    ''' </summary>
    Public IQTagsInvalidChr As New List(Of String)
    Sub New()

        With Me.IQTagsInvalidChr
            .Add(",")
            .Add(";")
            .Add("#")
            .Add("[")
            .Add("]")
            .Add("?")
            .Add("*")
            .Add("%")
            .Add(" ")
        End With
    End Sub
    ''' <summary>
    ''' Links the item to each named tag, creating unknown tags only when
    ''' DBOptions.TagsConfig.ENToIQCreate allows it. Names equal to IQENTagName are skipped, and an
    ''' empty list skips even the cache load.
    ''' </summary>
    Sub SaveTags(ByVal listTags As List(Of String), ByVal ItemID As Long, ByVal dDate As DateTime)

        Dim Cnt As Long = listTags.Count
        If Cnt > 0 Then

            If Me.TagIDByTagName Is Nothing Then
                Me.TagIDByTagName = New GenCollection()
                ReadDB()
            End If

            Dim NewTagID As Long

            For Each sTag As String In listTags
                If sTag <> IQENTagName Then

                    Dim bTagLoaded As Boolean = False
                    ' Exists is checked first so a cached tag is never created a second time.
                    If Me.TagIDByTagName.Exists(sTag) = True Then
                        bTagLoaded = True
                    Else
                        If DBOptions.TagsConfig.ENToIQCreate = True Then
                            NewTagID = CreateTag(sTag)
                            ' CreateTag returns 0 when the tag item could not be added, and such a
                            ' name is left out of the cache so a later call can try again.
                            If NewTagID <> 0 Then
                                Me.TagIDByTagName.mCol.Add(sTag, NewTagID)
                                bTagLoaded = True
                            End If
                        End If
                    End If

                    If bTagLoaded = True Then
                        NewTagID = 0
                        ' NewTagID is reset first, so a failed lookup cannot reuse the ID from the
                        ' previous name in the loop.
                        NewTagID = Me.TagIDByTagName.mCol.Item(sTag)
                        If NewTagID <> 0 Then
                            ' Tags.SaveValue inserts only when the link is missing, so a name
                            ' repeated in listTags links the item once.
                            SaveValue(NewTagID, ItemID, dDate)
                        End If
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Creates a tag as an item of its own: a yes/no on field 46, the name in text field 1, and a
    ''' new tag ID in number field 47. The tag ID is the current largest field-47 value plus one,
    ''' e.g. 12 gives 13, and is read before the new row is written so the new item does not count
    ''' itself.
    ''' </summary>
    Function CreateTag(ByVal sTag As String) As Long

        Dim tFields As New TextFields
        Dim ynFields As New YNFields
        Dim nFields As New NumberFields
        Dim IQT As IQItem
        Dim MaxTagID As Long

        CreateTag = 0
        IQT = New IQItem
        IQT.AddDB()
        If IQT.ID <> 0 Then

            ynFields.SaveValue(46, IQT.ID, True, Now())
            tFields.SaveValue(1, IQT.ID, sTag, Now())
            MaxTagID = nFields.MaxValue(47)
            MaxTagID += 1
            nFields.SaveValue(47, IQT.ID, MaxTagID, Now())
            CreateTag = MaxTagID
            bNewTagAdded = True
        End If
    End Function
    ''' <summary>
    ''' Replaces each character in IQTagsInvalidChr with "¯", collapses runs of "¯", then turns each
    ''' "¯" into "_". For example "a, b#c" becomes "a¯¯b¯c", then "a¯b¯c", then "a_b_c". A "¯"
    ''' already present in the name also ends up as "_".
    ''' </summary>
    Function ValidTagName(ByVal sTag As String) As String
        ValidTagName = sTag
        Dim sChr As String
        Try
            For Each sChr In Me.IQTagsInvalidChr
                '* after two trials it seems that it works to replace the invalid chr with _
                '* in the iQuotes search function this _ works like a wildcard
                ValidTagName = Replace(ValidTagName, sChr, "¯", , , CompareMethod.Text)
            Next

            'avoid double ¯
            Do While InStr(ValidTagName, "¯¯", CompareMethod.Text) > 0
                ValidTagName = Replace(ValidTagName, "¯¯", "¯", , , CompareMethod.Text)
            Loop
            ValidTagName = Replace(ValidTagName, "¯", "_", , , CompareMethod.Text)
        Catch ex As Exception
            sENLog += " ValidTagName error "
        End Try
    End Function
    ''' <summary>
    ''' Reverses ValidTagName by trying each invalid character in place of every "_" at once, and
    ''' returns the first candidate found in lTags, or "" when none matches. For example "a_b" finds
    ''' "a,b" before "a;b". A name that mixed different characters, such as "a, b", cannot be
    ''' matched this way.
    ''' </summary>
    Function FindMatchingTag(ByVal lTags As List(Of String), ByVal sTag As String) As String
        FindMatchingTag = ""
        Dim sChr As String
        Dim sTstTag As String
        If InStr(sTag, "_", CompareMethod.Text) > 0 Then
            Try
                For Each sChr In Me.IQTagsInvalidChr
                    sTstTag = Replace(sTag, "_", sChr, , , CompareMethod.Text)
                    If lTags.Contains(sTstTag) Then
                        'tag found
                        FindMatchingTag = sTstTag
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
    End Function
    ''' <summary>
    ''' Loads name-to-ID pairs for every item that has field 46 and a text field 1. When two rows
    ''' share a name, the first one read is kept. Returns False and logs to sENLog on an exception.
    ''' </summary>
    Function ReadDB() As Boolean
        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        ReadDB = True
        Try
            sSQL = "SELECT ¯fNumber.Value AS TagID, ¯fText.Value AS sTag "
            sSQL += "FROM(¯fYesNo INNER JOIN ¯fNumber ON ¯fYesNo.ItemID = ¯fNumber.ItemID) INNER JOIN ¯fText On ¯fYesNo.ItemID = ¯fText.ItemID "
            sSQL += "WHERE (((¯fYesNo.FieldID)=46) AND ((¯fText.FieldID)=1));"

            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rs.EOF = False Then
                    rs.MoveFirst()
                    Dim TagID As Long
                    Dim sTag As String
                    Do Until rs.EOF = True
                        TagID = rs.Fields("TagID").Value
                        sTag = rs.Fields("sTag").Value
                        ' Exists guards the Add, which would otherwise throw on a duplicate key
                        ' and end the whole load in the Catch.
                        If TagIDByTagName.Exists(sTag) = False Then
                            TagIDByTagName.mCol.Add(sTag, TagID)
                        End If
                        rs.MoveNext()
                    Loop
                End If
            End If
            rs.Close()

        Catch ex As Exception
            ReadDB = False
            sENLog += " Tags ReadDB error "
        End Try

    End Function
    ''' <summary>
    ''' Adds the link row only when none exists yet. An existing link is left untouched, including
    ''' its Modified date.
    ''' </summary>
    Function SaveValue(ByVal TID As Long, ByVal ItemID As Long, ByVal dDate As DateTime) As Boolean

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        SaveValue = True
        Try
            sSQL = " * FROM ¯Tags WHERE (([TagID]=" & TID & ") AND ([ItemID]=" & ItemID & "));"
            sSQL = "SELECT" & sSQL
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rs.EOF Then
                    rs.AddNew()
                    rs.Fields("TagID").Value = TID
                    rs.Fields("ItemID").Value = ItemID
                    rs.Fields("Modified").Value = dDate
                    rs.Update()
                End If
            End If
            rs.Close()
        Catch ex As Exception
            sENLog += " Tags SaveValue error "
            SaveValue = False

        End Try

    End Function
End Class

Public Class IQItem

    ''' <summary>
    ''' 0 means the item has no ¯Items row yet; Save and AddDB replace it with the ID read back from
    ''' the new row.
    ''' </summary>
    Public ID As Long = 0
    Public ItemLastMod As DateTime
    Public Guid As String = ""
    Public Item As String = ""
    Public ItemDate As DateTime
    Public Doc As String = ""
    Public DocDate As DateTime
    Public URL As String
    Public ENTrash As Boolean = False
    Public sAction As String = ""
    ''' <summary>
    ''' Set by Read even when reading fails, so Updated never calls Read a second time.
    ''' </summary>
    Public bRead As Boolean = False
    Public listTags As List(Of String)

    ''' <summary>
    ''' Querying ID=0 opens an empty recordset only so AddNew can add a row. The new row's ID is
    ''' read back after Update; if anything throws, ID stays 0, which CreateTag checks.
    ''' </summary>
    Sub AddDB()
        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        sSQL = "SELECT ID, Created, ModifiedValue, IDUser FROM ¯Items WHERE ID=0"
        Try
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                rs.AddNew()
                rs.Fields("Created").Value = Now()
                rs.Fields("ModifiedValue").Value = Now
                rs.Fields("IDUser").Value = "ENSync"
                rs.Update()
                ID = rs.Fields("ID").Value
                rs.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes the ¯Items row first, adding one when no row has this ID, so that ID is valid before
    ''' any field row refers to it. Returns True only when that row could be opened; failures in
    ''' field and tag saves do not change the result.
    ''' </summary>
    Function Save() As Boolean

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        Dim tFields As New TextFields
        Dim ynFields As New YNFields
        Dim sNewDoc As String
        Save = False

        sSQL = "SELECT ID, Created, ModifiedValue, IDUser, HomeViewID FROM ¯Items WHERE ID=" & ID
        Try
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then
                If rs.EOF Then
                    rs.AddNew()
                    rs.Fields("Created").Value = ItemDate
                    rs.Fields("ModifiedValue").Value = ItemDate
                    rs.Fields("IDUser").Value = "ENSync"
                    rs.Fields("HomeViewID").Value = DBOptions.InBoxViewID
                    rs.Update()
                    ID = rs.Fields("ID").Value
                Else
                    ' For an existing item only ModifiedValue is refreshed; Created, IDUser and
                    ' HomeViewID are kept.
                    rs.Fields("ModifiedValue").Value = ItemDate
                    rs.Update()
                End If
                rs.Close()

                ' Empty Item or Doc strings delete these rows instead of saving blanks, through
                ' the TextFields delete rule.
                tFields.SaveValue(1, ID, Item, ItemDate)
                tFields.SaveValue(10, ID, Doc, DocDate)

                sNewDoc = HTMLText(Doc)
                tFields.SaveValue(21, ID, sNewDoc, DocDate)
                tFields.SaveValue(ENGuidFID, ID, Guid, ItemDate)
                ynFields.SaveValue(ENSyncFID, ID, True, ItemDate)

                ' A False ENTrash deletes the yes/no row, which reads back as False.
                ynFields.SaveValue(ENTrashFID, ID, ENTrash, ItemDate)
                ' A blank URL skips the save, so an existing URL is kept rather than deleted.
                If URL <> "" Then
                    tFields.SaveValue(15, ID, URL, ItemDate)
                End If

                ' Runs after the trash flag is saved so text field 6 follows the current ENTrash
                ' value.
                SetStrikeThru(Me.ENTrash)

                If DBOptions.TagsConfig.ENToIQ Then
                    ' Errors from tag saving are caught here so they cannot stop Save from
                    ' returning True.
                    Try
                        If Not (listTags Is Nothing) Then
                            If listTags.Count > 0 Then
                                Call AllTags.SaveTags(listTags, Me.ID, ItemDate)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
                Save = True
            End If
        Catch ex As Exception
        End Try
    End Function
    Function SaveGuid() As Boolean

        Dim tFields As New TextFields
        SaveGuid = tFields.SaveValue(ENGuidFID, Me.ID, Me.Guid, Me.ItemDate)

    End Function
    ''' <summary>
    ''' Renames the item only when Item is non-empty, then marks it trashed with ItemLastMod as the
    ''' date. The strike-through is added only if both saves report success.
    ''' </summary>
    Function DeletedFromEN() As Boolean
        Dim tFields As New TextFields
        Dim ynFields As New YNFields
        DeletedFromEN = True
        If Item <> "" Then
            DeletedFromEN = DeletedFromEN And tFields.SaveValue(1, Me.ID, Me.Item, Me.ItemDate)
        End If
        DeletedFromEN = DeletedFromEN And ynFields.SaveValue(ENTrashFID, Me.ID, True, Me.ItemLastMod)

        If DeletedFromEN Then
            SetStrikeThru(True)
        End If

    End Function
    ''' <summary>
    ''' Adds or removes the "|S|" marker in text field 6. Removing "|S|" from "|B|S|" gives "|B||"
    ''' and then "|B|"; adding to "|B|" gives "|B||S|" and then "|B|S|". An empty value becomes
    ''' "|S|".
    ''' </summary>
    Sub SetStrikeThru(ByVal bTrue As Boolean)

        '* read the actual value
        Dim tFields As New TextFields
        Dim sValue As String
        Dim sNewValue As String = ""
        Dim ValDate As DateTime
        sValue = tFields.ReadValue(6, Me.ID, ValDate)
        sNewValue = sValue

        '* set the value
        If bTrue = False Then
            '* remove strikethru
            sNewValue = Replace(sValue, "|S|", "||", , , CompareMethod.Text)
            sNewValue = Replace(sNewValue, "||", "|", , , CompareMethod.Text)
        Else
            '* add strikethru
            If InStr(sValue, "|S|", CompareMethod.Text) = 0 Then
                sNewValue = sValue & "|S|"
                sNewValue = Replace(sNewValue, "||", "|", , , CompareMethod.Text)
            End If
        End If

        '* save changes
        If sNewValue <> sValue Then
            ' An OADate of 0 makes TextFields.SaveValue skip Modified, so this display change
            ' keeps the field's existing date.
            ValDate = DateTime.FromOADate(0)
            tFields.SaveValue(6, Me.ID, sNewValue, ValDate)
        End If

    End Sub
    ''' <summary>
    ''' Fills the item's fields from AllItems using the shared ByRef ValDate. Returns True only when
    ''' no exception occurs, and tags are read only when bReadTags and DBOptions.TagsConfig.IQToEN
    ''' are both set.
    ''' </summary>
    Function Read(ByVal bReadTags As Boolean) As Boolean

        Dim ynFields As New YNFields
        Dim ValDate As DateTime
        Try
            Me.Item = AllItems.ReadText(1, Me.ID, ValDate) & ""
            Me.ItemDate = ValDate
            Me.Doc = AllItems.ReadText(10, Me.ID, ValDate) & ""
            Me.DocDate = ValDate
            Me.Guid = AllItems.ReadText(ENGuidFID, Me.ID, ValDate) & ""
            Me.URL = Trim(AllItems.ReadText(15, Me.ID, ValDate) & "")

            ' At this point ValDate holds the date from the URL read, not from the Guid or Doc
            ' reads.
            ItemDate = MaxDate(Me.ItemDate, ValDate)
            Me.ENTrash = AllItems.ReadYesNo(ENTrashFID, Me.ID, ValDate)
            ReadItemLastMod()

            ' ItemLastMod is read first by ReadItemLastMod and then combined into ItemDate with
            ' MaxDate.
            ItemDate = MaxDate(Me.ItemDate, Me.ItemLastMod)
            If bReadTags Then
                If DBOptions.TagsConfig.IQToEN Then
                    Call ReadItemTags()
                End If
            End If
            Read = True
        Catch ex As Exception
        End Try
        bRead = True
    End Function
    ''' <summary>
    ''' Leaves ItemLastMod unchanged when no ¯Items row has this ID. Errors are logged to sENLog.
    ''' </summary>
    Sub ReadItemLastMod()

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        sSQL = "SELECT ¯Items.ModifiedValue FROM ¯Items WHERE ¯Items.ID = " & ID
        Try
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not (rs.State = ADODB.ObjectStateEnum.adStateClosed) Then
                If rs.EOF = False Then
                    rs.MoveFirst()
                    Me.ItemLastMod = rs.Fields("ModifiedValue").Value
                End If
            End If
            rs.Close()
        Catch ex As Exception
            sENLog += " ReadItemLastMod error "
        End Try
    End Sub
    ''' <summary>
    ''' Finds this item's tag links in ¯Tags, maps each TagID to the tag item that holds it in
    ''' number field 47, and takes that item's text as the name. Names are deduplicated through a
    ''' Collection keyed by the name itself.
    ''' </summary>
    Sub ReadItemTags()

        Dim colItemTags As New Collection
        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        sSQL = "SELECT ¯Tags.TagID, ¯fText.Value AS TagName "
        sSQL += "FROM (¯Tags INNER JOIN ¯fNumber ON ¯Tags.TagID = ¯fNumber.Value) INNER JOIN ¯fText On ¯fNumber.ItemID = ¯fText.ItemID "
        sSQL += "WHERE (((¯Tags.ItemID) = " & _
            Me.ID.ToString & _
            ") And ((¯fNumber.FieldID)=47));"
        Try
            ' listTags is replaced before the query, so a failed read leaves it empty rather than
            ' holding earlier tags.
            Me.listTags = New List(Of String)
            rs.Open(sSQL, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not (rs.State = ADODB.ObjectStateEnum.adStateClosed) Then
                If rs.EOF = False Then
                    rs.MoveFirst()
                    Dim sTagName As String
                    Do Until rs.EOF = True
                        sTagName = rs.Fields("TagName").Value
                        If Not colItemTags.Contains(sTagName) Then
                            colItemTags.Add(sTagName, sTagName)
                        End If
                        rs.MoveNext()
                    Loop
                    ' The names are copied into listTags in the order they were first seen.
                    For Each sTagName In colItemTags
                        Me.listTags.Add(sTagName)
                    Next
                End If
            End If
            rs.Close()

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Reads the item once without tags if it has not been read, then returns the latest of
    ''' ItemLastMod, ItemDate and DocDate. For example, with DocDate later than both of the others,
    ''' DocDate is returned.
    ''' </summary>
    Function Updated() As DateTime

        If bRead = False Then
            Read(False)
        End If

        Updated = Me.ItemLastMod
        If ItemDate > Updated Then
            Updated = ItemDate
        End If
        If Me.DocDate > Updated Then
            Updated = DocDate
        End If
    End Function

End Class
