Imports EvernoteSDK
Imports Evernote.EDAM.Type

''' <summary>
''' The program's modes, each run as the item database program starts it, against a fresh database
''' and an empty stand-in account.
''' </summary>
Public Class SyncJobTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own database and account
    ''' folder; SyncEnv sets EVERNOTE_STUB_DIR for the whole process, which is why the assembly
    ''' turns off parallel tests.
    ''' </summary>
    Private ReadOnly E As New SyncEnv

    Private Function NewNote(ByVal sTitle As String, ByVal sBody As String, Optional ByVal sNotebook As String = Nothing, Optional ByVal sTags() As String = Nothing) As Note
        Dim n As New Note With {.Title = sTitle, .Content = SyncEnv.Enml(sBody), .NotebookGuid = sNotebook}
        If sTags IsNot Nothing Then n.TagNames = sTags.ToList()
        ' E.Store() answers Nothing unless an earlier /LastSeq=-1 run recorded a sign-in in the
        ' account file, so every test calls E.Sync(-1) before NewNote.
        Return E.Store().CreateNote(n)
    End Function

    <Fact>
    Sub SignInStoresTheAccount()
        ' Mode -1 signs in and exits with -10; the process reports it as 246, which Run maps back
        ' to 246 - 256 = -10.
        Assert.Equal(-10, E.Sync(-1))
        Assert.Equal("Connected", E.Param("ENSyncState"))
        Assert.Equal(Environment.UserName, E.Param("ENSyncAccountName"))
        ' Signing in leaves a notebook and a tag both named IQENSync in the account, and their
        ' guids are stored as options.
        Assert.Equal(E.Store().ListNotebooks().Single(Function(b) b.Name = "IQENSync").Guid, E.Param("ENSyncNBGuid"))
        Assert.Equal(E.Store().ListTags().Single(Function(t) t.Name = "IQENSync").Guid, E.Param("ENSyncTagGuid"))
        Dim NBs As New IQNotebooks
        NBs.DeSerialize(E.Param("IQENNbs"))
        Assert.True(NBs.Exist("IQENSync"))
    End Sub

    <Fact>
    Sub SignOutAnswersMinus11()
        E.Sync(-1)
        Assert.Equal(-11, E.Sync(-2))
        ' After mode -2 the account file no longer records a sign-in, so Startup leaves the
        ' session signed out and PrimaryNoteStore is Nothing.
        Assert.Null(E.Store())
        ' ENSyncOutput holds the mode, the state and the exit code, separated by tabs.
        Assert.Equal("-2" & vbTab & "Logged out" & vbTab & "Output=-11", E.Param("ENSyncOutput"))
        ' The next run signs in again.
        Assert.Equal(0, E.Sync(0))
        Assert.NotNull(E.Store())
    End Sub

    <Fact>
    Sub PushMakesNotesAndTrashesTrashedItems()
        E.Sync(-1)
        Dim a As Long = E.AddItem("First", "<p>one</p>", Now.AddMinutes(-2))
        Dim b As Long = E.AddItem("Second", "<p>two</p>", Now.AddMinutes(-2))
        Assert.Equal(0, E.Sync(0))
        Dim na As Note = E.Store().GetNote(E.Text(148, a), True, False, False, False)
        Assert.Equal("First", na.Title)
        Assert.Contains("<p>one</p>", na.Content)
        Assert.Equal(E.Param("ENSyncNBGuid"), na.NotebookGuid)
        Assert.Equal("Second", E.Store().GetNote(E.Text(148, b), False, False, False, False).Title)
        ' ENSyncOutputIQEN lists the pushed item IDs separated by commas in no fixed order, so
        ' they are sorted before comparing.
        Assert.Equal({a.ToString, b.ToString}, E.Param("ENSyncOutputIQEN").Split(","c).OrderBy(Function(s) CLng(s)))
        ' ENSyncNewSeq is the service's update count after the push, so it must be above the
        ' LastSeq the run started from.
        Assert.Equal(E.Store().GetSyncState().UpdateCount.ToString, E.Param("ENSyncNewSeq"))
        Assert.True(CLng(E.Param("ENSyncLastSeq")) < CLng(E.Param("ENSyncNewSeq")))
        ' ENSyncCount counts the runs after sign-in: 1 here, then 2 after the next run.
        Assert.Equal("1", E.Param("ENSyncCount"))
        Assert.DoesNotContain("error", E.Param("ENSyncOutput"))
        Assert.True(CDate(E.Param("ENSyncUpdate")) >= Now.AddMinutes(-3))

        ' A second run pushes nothing again.
        Assert.Equal(0, E.Sync(0))
        Assert.Equal("", E.Param("ENSyncOutputIQEN"))
        Assert.Equal("2", E.Param("ENSyncCount"))

        ' A trashed item's (field 146) note goes to the trash.
        Dim sLater As String = SyncEnv.DateText(Now.AddMinutes(1))
        E.Exec("INSERT INTO ¯fYesNo (ItemID, FieldID, Value, Modified) VALUES (@p0, 146, 1, @p1)", b, sLater)
        ' Both the flag's Modified and the item's ModifiedValue are set a minute ahead, making the
        ' item newer than the last push.
        E.Exec("UPDATE ¯Items SET ModifiedValue=@p1 WHERE ID=@p0", b, sLater)
        Assert.Equal(0, E.Sync(0))
        Assert.False(E.Store().GetNote(E.Text(148, b), False, False, False, False).Active)
        Assert.True(E.Store().GetNote(E.Text(148, a), False, False, False, False).Active)

        ' An item whose upload fails (a note needs a title) is tried again on the next run, though
        ' a newer item went up after it.
        Dim c As Long = E.AddItem("", "<p>three</p>", Now.AddMinutes(2))
        Dim d As Long = E.AddItem("Fourth", "<p>four</p>", Now.AddMinutes(3))
        Assert.Equal(0, E.Sync(0))
        ' A failed item shows in the output as ", <ID>:X".
        Assert.Contains(", " & c & ":X", E.Param("ENSyncOutput"))
        Assert.NotEqual("", E.Text(148, d))
        ' Only the name's Value changes; neither its Modified nor the item's ModifiedValue moves,
        ' so the retry comes from the recorded failure and not from a newer date.
        E.Exec("UPDATE ¯fText SET Value='Third' WHERE FieldID=1 AND ItemID=@p0", c)
        Assert.Equal(0, E.Sync(0))
        Assert.Equal("Third", E.Store().GetNote(E.Text(148, c), False, False, False, False).Title)
        ' Both are in step now, so the next run has nothing to try again.
        Assert.Equal(0, E.Sync(0))
        Assert.DoesNotContain(":X", E.Param("ENSyncOutput"))
    End Sub

    <Fact>
    Sub PullMakesAndUpdatesItemsAndStrikesTrashedOnes()
        E.Sync(-1)
        Dim n1 As Note = NewNote("In notebook", "<p>alpha &amp; beta</p>", E.Param("ENSyncNBGuid"))
        Dim n2 As New Note With {.Title = "Tagged", .Content = SyncEnv.Enml("<div>gamma</div>"), .TagNames = New List(Of String) From {"IQENSync"}}
        n2.Attributes = New NoteAttributes With {.SourceURL = "http://example.com/g"}
        n2 = E.Store().CreateNote(n2)
        ' This note is in neither the sync notebook nor the IQENSync tag, so it is not pulled; the
        ' count of 2 items below confirms it.
        NewNote("Elsewhere", "<p>not synced</p>")
        Assert.Equal(0, E.Sync(0))
        Dim i1 As Long = E.ItemByGuid(n1.Guid), i2 As Long = E.ItemByGuid(n2.Guid)
        Assert.Equal("In notebook", E.Text(1, i1))
        ' The doc field (10) keeps the markup with its entity, while field 21 holds the decoded
        ' plain text.
        Assert.Equal("<p>alpha &amp; beta</p>", E.Text(10, i1))
        Assert.Equal("alpha & beta", E.Text(21, i1))
        Assert.DoesNotContain("error", E.Param("ENSyncOutput"))
        Assert.Equal("Tagged", E.Text(1, i2))
        Assert.Equal("http://example.com/g", E.Text(15, i2))
        Assert.Equal(2L, E.Exec("SELECT COUNT(*) FROM ¯Items"))
        Assert.Equal({i1.ToString, i2.ToString}, E.Param("ENSyncOutputENIQ").Split(","c).OrderBy(Function(s) CLng(s)))

        ' A changed note updates its item.
        n1 = E.Store().GetNote(n1.Guid, True, False, False, False)
        n1.Title = "Renamed"
        ' Updated is moved a minute ahead so that the pull sees the note as changed since its item
        ' was written.
        n1.Updated = Now.AddMinutes(1).ToEdamTimestamp
        E.Store().UpdateNote(n1)
        Assert.Equal(0, E.Sync(0))
        Assert.Equal("Renamed", E.Text(1, i1))

        ' A trashed note strikes its item through and flags it trashed.
        E.Store().DeleteNote(n2.Guid)
        Assert.Equal(0, E.Sync(0))
        ' The trashed note's item gets the strike mark "|S|" with no other format, the same text
        ' SetStrikeThru writes.
        Assert.Equal("|S|", E.Text(6, i2))
        Assert.True(E.YesNo(146, i2))
        Assert.Equal(i2.ToString, E.Param("ENSyncOutputENIQ"))
    End Sub

    <Fact>
    Sub DeletedItemsRowTrashesTheirNotes()
        E.Sync(-1)
        Dim a As Long = E.AddItem("Gone", "<p>x</p>", Now.AddMinutes(-2))
        E.Sync(0)
        Dim sGuid As String = E.Text(148, a)
        For Each sTable As String In {"¯fText", "¯fYesNo"}
            E.Exec("DELETE FROM " & sTable & " WHERE ItemID=@p0", a)
        Next
        ' Every row of the item is removed, so only the guid in ENSyncDeleted tells the run which
        ' note to trash; the run then clears it.
        E.Exec("DELETE FROM ¯Items WHERE ID=@p0", a)
        E.SetParam("ENSyncDeleted", sGuid)
        Assert.Equal(0, E.Sync(0))
        Assert.False(E.Store().GetNote(sGuid, False, False, False, False).Active)
        Assert.Equal("", E.Param("ENSyncDeleted"))
    End Sub

    <Fact>
    Sub TagsGoBothWaysWithTheSwitchesOn()
        E.Sync(-1)
        For Each sParam As String In {"ENSyncTagsENToIQ", "ENSyncTagsENToIQCreate", "ENSyncTagsIQToEN", "ENSyncTagsIQToENCreate"}
            E.SetParam(sParam, "True")
        Next
        ' An item tagged "beta": a tag item (fields 46, 47 and its name) linked in ¯Tags.
        Dim a As Long = E.AddItem("Tagged item", "<p>x</p>", Now.AddMinutes(-2))
        Dim t As Long = E.AddItem("beta", "", Now.AddMinutes(-2), False)
        ' A tag item is flagged in field 46 and numbered in field 47, and ¯Tags links that number,
        ' 7, to the tagged item.
        E.Exec("INSERT INTO ¯fYesNo (ItemID, FieldID, Value) VALUES (@p0, 46, 1)", t)
        E.Exec("INSERT INTO ¯fNumber (ItemID, FieldID, Value) VALUES (@p0, 47, 7)", t)
        E.Exec("INSERT INTO ¯Tags (TagID, ItemID) VALUES (7, @p0)", a)
        Dim n As Note = NewNote("Tagged note", "<p>y</p>", E.Param("ENSyncNBGuid"), {"alpha"})
        Assert.Equal(0, E.Sync(0))

        Dim i As Long = E.ItemByGuid(n.Guid)
        Dim tAlpha As Long = CLng(E.Exec("SELECT ItemID FROM ¯fText WHERE FieldID=1 AND Value='alpha'"))
        Assert.True(E.YesNo(46, tAlpha))
        ' The new tag "alpha" is expected to get number 8, the one after the existing 7, and the
        ' pulled item is linked to it.
        Assert.Equal(8.0, E.Exec("SELECT Value FROM ¯fNumber WHERE FieldID=47 AND ItemID=@p0", tAlpha))
        Assert.Equal(1L, E.Exec("SELECT COUNT(*) FROM ¯Tags WHERE TagID=8 AND ItemID=@p0", i))
        ' The pushed note is expected to carry only "beta", not the IQENSync tag.
        Assert.Equal({"beta"}, E.Store().GetNoteTagNames(E.Text(148, a)))
    End Sub

    <Fact>
    Sub ModesPullOnlyPastCountPushOnlyAndRedoAll()
        E.Sync(-1)
        Dim n As Note = NewNote("Waiting", "<p>w</p>", E.Param("ENSyncNBGuid"))
        ' At the service's count nothing is pulled.
        Assert.Equal(0, E.Sync(E.Store().GetSyncState().UpdateCount))
        Assert.Contains("EN>IQ: 0", E.Param("ENSyncOutput"))
        Assert.Equal(0L, E.ItemByGuid(n.Guid))

        ' Push only: the item goes up, a new note stays out.
        Dim a As Long = E.AddItem("Pushed", "<p>p</p>", Now.AddMinutes(-2))
        Dim n2 As Note = NewNote("New", "<p>n</p>", E.Param("ENSyncNBGuid"))
        ' Mode -5 pushes only; the pull part is reported as "Off".
        Assert.Equal(0, E.Sync(-5))
        Assert.Contains("EN>IQ: Off", E.Param("ENSyncOutput"))
        Assert.NotEqual("", E.Text(148, a))
        Assert.Equal(0L, E.ItemByGuid(n2.Guid))

        ' Redo all pulls every note again, those that earlier runs passed over among them.
        Assert.Equal(0, E.Sync(-3))
        ' The 3 counts the notes in the sync notebook: Waiting, New and the note made for Pushed.
        Assert.Contains("EN>IQ: 3/0", E.Param("ENSyncOutput"))
        Assert.NotEqual(0L, E.ItemByGuid(n.Guid))
        Assert.NotEqual(0L, E.ItemByGuid(n2.Guid))
    End Sub

    <Fact>
    Sub CountAnswersNotesChangedSinceLastSync()
        E.Sync(-1)
        E.Sync(0)
        NewNote("One", "<p>1</p>", E.Param("ENSyncNBGuid"))
        NewNote("Two", "<p>2</p>", Nothing, {"IQENSync"})
        ' Mode -30 answers the number of notes changed since the last sync: one found through the
        ' notebook and one through the IQENSync tag.
        Assert.Equal(2, E.Sync(-30))
    End Sub

    <Fact>
    Sub NoUsableConnectionAnswersMinus6()
        Assert.Equal(-6, E.Run("/LastSeq=0"))
        ' A run with no /Conn, or one naming a database file that does not exist, exits with -6.
        Assert.Equal(-6, E.Run("/LastSeq=0 ""/Conn=Data Source=" & E.DbPath & ".missing"""))
    End Sub
End Class
