''' <summary>
''' The rules that the sync runs rest on, through the program's own code.
''' </summary>
Public Class RuleTests

    <Fact>
    Sub GetENColorPicksTheNearestHighlight()
        ' A near-white colour is expected to give "", no highlight at all, while black and the
        ' dark olive below are both expected to come out as yellow.
        Assert.Equal("", GetENColor("#fcfcfc"))
        Assert.Equal("yellow", GetENColor("#000000"))
        Assert.Equal("green", GetENColor("#b7f7d1"))
        Assert.Equal("yellow", GetENColor("#808000"))
        Assert.Equal("blue", GetENColor("#0000ff"))
    End Sub

    <Fact>
    Sub TagNamesAreMadeValidAndMatchedBack()
        Dim T As New Tags
        Assert.Equal("a_b", T.ValidTagName("a, b"))
        ' The first invalid character in list order that gives a known tag wins.
        Assert.Equal("a#b", T.FindMatchingTag(New List(Of String) From {"a b", "a#b"}, "a_b"))
        Assert.Equal("", T.FindMatchingTag(New List(Of String) From {"a b"}, "ab"))
    End Sub

    <Fact>
    Sub SetStrikeThruAddsAndRemovesTheMarkKeepingTheDate()
        Dim E As New SyncEnv
        ' The shared db2 connection is pointed at this test's fresh database before any IQItem
        ' call and is closed at the end of the test.
        db2 = New ADODB.Connection
        db2.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & E.DbPath
        db2.Open()
        ' bSync is False, so this item gets no ENSync flag row; only its name and the seeded
        ' format text exist.
        Dim it As New IQItem With {.ID = E.AddItem("x", "", Now, False)}
        ' The format text starts as '|B|' with a fixed Modified time, so the check at the end can
        ' show that adding and removing the mark left that time alone.
        E.Exec("INSERT INTO ¯fText (ItemID, FieldID, Value, Modified) VALUES (@p0, 6, '|B|', '2020-01-02 03:04:05')", it.ID)
        it.SetStrikeThru(True)
        Assert.Equal("|B|S|", E.Text(6, it.ID))
        ' An item already struck through keeps its format text.
        it.SetStrikeThru(True)
        Assert.Equal("|B|S|", E.Text(6, it.ID))
        it.SetStrikeThru(False)
        Assert.Equal("|B|", E.Text(6, it.ID))
        ' The query has no ItemID filter, and ExecuteScalar answers the first row; this holds
        ' because this item's field-6 row is the only one.
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5), E.Exec("SELECT Modified FROM ¯fText WHERE FieldID=6"))
        db2.Close()
    End Sub

    <Fact>
    Sub FindKeyReadsTheValueInsideATag()
        Assert.Equal("Hi", FindKey("<html><body class=x>Hi</body></html>", "body"))
        ' With no closing tag the value is expected to be "", and the attribute inside the opening
        ' tag in the first case is skipped.
        Assert.Equal("", FindKey("<body>Hi", "body"))
    End Sub

    <Fact>
    Sub ENToIQKeepsTheNoteBodyAndTurnsToDosIntoCheckboxes()
        Dim s As String = SyncEnv.Enml("<div>a<br /></div><en-todo checked=""true""/><en-todo/>")
        Assert.Equal("<div>a<br></div><input CHECKED type=checkbox><input type=checkbox>", ENToIQ(s))
        ' Appending "" makes the check pass whether ENToIQ answers Nothing or "" for text without
        ' an en-note.
        Assert.Equal("", ENToIQ("<p>no note</p>") & "")
    End Sub

    <Fact>
    Sub IQDocToENMakesENMLOfHighlightsLinksHiddenTextTablesAndToDos()
        ' In the WebBrowser stub, Document is Nothing until Navigate is called, so this gives the
        ' shared wb an empty document first.
        wb.Navigate("about:blank")
        Dim s As String = IQDocToEN("<html><body><p><span style=""background-color: #ffff00"">hi</span> " &
            "<a href=http://x.y/z target=_blank title=t>link</a> <span style=""DISPLAY: none"">hidden</span></p>" &
            "<table border=1 id=t1><tr><td>c</td></tr></table><input CHECKED type=checkbox><input type=checkbox></body></html>")
        Assert.StartsWith("<?xml", s)
        Assert.Contains("--en-highlight: yellow", s)
        Assert.Contains("<a href=""http://x.y/z"">link</a>", s)
        Assert.Contains("hidden", s)
        ' The "DISPLAY: none" style must be gone while its text stays (see the check above), so
        ' hidden text comes through visible.
        Assert.DoesNotContain("none", s)
        Assert.DoesNotContain("title", s)
        ' The table keeps border, now quoted, and loses its id; the link above likewise keeps only
        ' href, losing target and title.
        Assert.Contains("<table border=""1""><tr><td>c</td></tr></table>", s)
        Assert.Contains("<en-todo checked=""true""", s)
        Assert.Contains("<en-todo></en-todo>", s)
        ' sENLog may be Nothing; appending "" makes it a string for DoesNotContain.
        Assert.DoesNotContain(" IQDocToEN error ", sENLog & "")
    End Sub

    <Fact>
    Sub FixTableTagKeepsTheListedAttributesAndWhatFollows()
        ' Only the opening table tag changes: id is dropped, border is kept, and the "<tr>" after
        ' it is left as it was.
        Assert.Equal("<table border=1><tr>", FixTableTag("<table border=1 id=x><tr>"))
        Assert.Equal("<table><tr><td>a</td></tr></table>", FixTableTag("<table><tr><td>a</td></tr></table>"))
    End Sub

    <Fact>
    Sub IQNotebooksSerializeAndReadBack()
        ' The 123 milliseconds check that Updated survives the round trip through a millisecond
        ' EDAM timestamp.
        Dim d As New Date(2024, 5, 6, 7, 8, 9, 123)
        Dim NBs As New IQNotebooks
        NBs.add(New IQNotebook With {.Name = "A", .GUID = "g1", .StackName = "S", .isDefault = True, .SeqNb = 12, .Updated = d})
        NBs.add(New IQNotebook With {.Name = "B", .GUID = "g2", .StackName = "", .Updated = d})
        Dim Back As New IQNotebooks
        Back.DeSerialize(NBs.Serialize())
        Assert.Equal(NBs.Serialize(), Back.Serialize())

        ' A later notebook of the same name replaces the earlier one and moves to the end.
        NBs.add(New IQNotebook With {.Name = "A", .GUID = "g3", .StackName = "", .Updated = d})
        Assert.StartsWith("B" & vbTab & "g2", NBs.Serialize())
        Assert.Contains(vbNewLine & "A" & vbTab & "g3", NBs.Serialize())

        Dim NB As New IQNotebook
        ' The record is tab-separated in this order: name, guid, stack, default flag ("-1" is
        ' expected to read as True), sequence number and Updated as an EDAM timestamp.
        NB.DeSerialize("A" & vbTab & "g1" & vbTab & "S" & vbTab & "-1" & vbTab & "12" & vbTab & EvernoteSDK.TimeConversions_EvernoteSDK.ToEdamTimestamp(d))
        Assert.True(NB.isDefault)
        Assert.Equal(12, NB.SeqNb)
        Assert.Equal(d, NB.Updated)
        ' Fields after an unreadable one keep their defaults.
        NB = New IQNotebook
        ' "x" in the default flag's place can't be read, so the guid before it is kept, but the
        ' "12" after it is ignored and SeqNb stays 0.
        NB.DeSerialize("C" & vbTab & "g4" & vbTab & "S" & vbTab & "x" & vbTab & "12")
        Assert.Equal("g4", NB.GUID)
        Assert.Equal(0, NB.SeqNb)
    End Sub
End Class
