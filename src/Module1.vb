Option Compare Text

Imports System.Threading
Imports ADODB
Imports System.Runtime.InteropServices

Imports EvernoteSDK
Imports EvernoteSDK.Advanced
Imports Evernote.EDAM.Error
Imports Evernote.EDAM.Type
Imports Evernote.EDAM.NoteStore
Imports System.Drawing
Imports System.Reflection


Module Module1
    ''' <summary>
    ''' The one ADO connection used by ReadParamDB and SaveParamDB; OpenDBConn replaces it, so
    ''' parameter reads and writes only succeed after OpenDB has run, and Main closes it at the end
    ''' of a full run.
    ''' </summary>
    Public db2 As New ADODB.Connection
    ''' <summary>
    ''' Used as an HTML engine rather than a visible window: IQDocToEN and HTMLText write a document
    ''' into it, and IQColorToEN, FixAnchor, IQHiddenToEN and CleanUpForEN edit whatever document it
    ''' currently holds, so those helpers act on the right content only when called after such a
    ''' Write.
    ''' </summary>
    Public wb As New WebBrowser()
    ''' <summary>
    ''' Note store of the shared session, assigned in Main only when the session is authenticated;
    ''' every server helper below calls through it.
    ''' </summary>
    Public store As ENNoteStoreClient
    Public sTitle As String
    Public sAccountName As String
    Public sConn As String
    ''' <summary>
    ''' Mode taken from /LastSeq=n: -1 (the default) only checks the connection, -2 signs out, -3
    ''' resyncs from sequence 0, -5 skips the server-to-item pull, -30 returns a note count, 0
    ''' continues from the NewSeq saved last time, and a positive value is used as the starting
    ''' sequence number.
    ''' </summary>
    Public iLastSeq As Long
    Public DBOptions As DBOptions
    Public AllItems As IQItems
    Public AllTags As Tags

    Public ENCvt As ENHTMLtoENMLConverter

    Public ENServer As String
    Public MyKey As String
    Public MySecret As String

    Public bDBConnOK As Boolean
    Public bDBError As Boolean

    ''' <summary>
    ''' Last server exceptions caught by any helper. Nothing in this module resets them, so once one
    ''' is set every later QuitENError call reports it again.
    ''' </summary>
    Public ENSysEx As EDAMSystemException
    Public ENUserEx As EDAMUserException

    Public ENSyncFID As Long
    Public ENTrashFID As Long
    Public ENGuidFID As Long
    Public IQENNBGuid As String
    Public IQENTagGuid As String
    Public IQENTagName As String
    ''' <summary>
    ''' ENStartSeqN is the account's update count read before this run changes anything; ENCurSeqN
    ''' starts equal to it and follows the sequence numbers returned by DeleteNoteEN and UpdateNote,
    ''' so at the end it reflects this run's own writes.
    ''' </summary>
    Public ENCurSeqN As Long
    Public ENStartSeqN As Long
    ''' <summary>
    ''' Tag list fetched once by GetTag on its first name lookup and reused for the whole run; tags
    ''' made by CreateENTag are not added to it.
    ''' </summary>
    Public ENTagList As List(Of Tag)
    Public WinUserName As String
    ''' <summary>
    ''' Text accumulated through the run and written by WriteLog to the ENSyncOutput and ENSyncError
    ''' parameters; each exit path appends its Output code before writing.
    ''' </summary>
    Public sENLog As String
    Public sENError As String

    Public NextLastDate As Date

    ''' <summary>
    ''' wb wraps an ActiveX browser control, which needs a single-threaded apartment, so the entry
    ''' point is marked STA.
    ''' </summary>
    <STAThread>
    Function Main() As Integer
        Dim sParam As String
        Dim ss As String
        Dim iPos As Long
        Dim bReadNBAgain As Boolean = False
        Dim it As IQItem
        Dim ENItem As Long
        Dim ENItemGuid As String
        Dim ENItemObj As Long
        Dim bDeleteItem As Boolean
        ' Oldest ItemLastMod among uploads that failed; MaxValue means none failed, and the
        ' cut-off check after the upload loop compares against it.
        Dim dFailed As Date = Date.MaxValue
        Dim sw As New Stopwatch
        Dim bDoit As Boolean = False

        ' Field numbers handed to the item queries: ENSyncFID to GetItemsbyYNField and ENGuidFID
        ' to GetItemsbyTextField.
        ENSyncFID = 145
        ENTrashFID = 146
        ENGuidFID = 148

        Dim bDebug As Boolean = True
        ' Host given to SetSharedSessionConsumerKey in Connect; LogOut registers the session with
        ' its own fixed host instead.
        ENServer = "www.evernote.com" 'www.evernote.com, www.yinxiang.com or app.yinxiang.com
        MyKey = "YOUR_CONSUMER_KEY"
        MySecret = "YOUR_CONSUMER_SECRET"

        AllItems = New IQItems
        AllTags = New Tags
        NextLastDate = Now

        Try

            WinUserName = Environment.UserName
            Dim mParams() As String = Environment.GetCommandLineArgs()

            sw.Start()
            sTitle = "InfoQube <-> Evernote Sync..."
            sAccountName = ""
            sParam = ""
            sConn = ""
            Try
                ' Element 0 of GetCommandLineArgs is the program path, so the mode is argument 1
                ' and the connection string argument 2; when either is missing the index error is
                ' swallowed and the value stays empty.
                sParam = mParams(1)
                sConn = mParams(2)
            Catch
            End Try

            '-2 always connect and logout for debuging
            '-3 always do all items
            iLastSeq = -1
            ' Matching ignores case, so "/lastseq=120" works too: InStr finds the first "=", Mid
            ' keeps "120" and CLng sets iLastSeq to 120. Without /LastSeq the mode stays -1; a
            ' value CLng cannot convert raises an exception that the outer Catch swallows, so Main
            ' returns 0 without writing a log.
            If InStr(sParam, "/LastSeq", CompareMethod.Text) > 0 Then
                iPos = InStr(sParam, "=", CompareMethod.Text)
                If iPos > 0 Then
                    ss = Mid(sParam, iPos + 1)
                    iLastSeq = CLng(ss)
                End If
            End If


            ' The log line starts with the mode and a tab; later stages append their counts and
            ' item IDs to it.
            sENLog &= iLastSeq.ToString + vbTab
            ' Mode -2 only signs out; the database is opened afterwards solely so WriteLog has a
            ' connection to store the result in.
            If iLastSeq = -2 Then
                LogOut()
                sENLog &= "Logged out"
                sENLog &= vbTab + "Output=-11"
                OpenDB()
                WriteLog()
                Main = -11
                Exit Function
            End If

            ' Mode -2 has already returned, so the argument is True and Connect attempts
            ' interactive authentication when no session is active; a False result ends the run
            ' with -11.
            If Connect(iLastSeq <> -2) Then
            Else
                sENLog &= "Connect failed"
                sENLog &= vbTab + "Output=-11"
                WriteLog()
                Main = -11
                Exit Function
            End If

            ' OpenDB reads sConn and loads DBOptions; an empty or unusable connection string
            ' leaves bDBConnOK False and the run returns -6 before any sync work.
            OpenDB()
            If bDBConnOK = False Then
                sENLog &= "Database connect error"
                sENLog &= vbTab + "Output=-6"
                WriteLog()
                Main = -6
                Exit Function
            End If

            Dim aIQ As Collection
            Dim aENN As Collection
            Dim aENI As Collection
            Dim ENNI As Collection
            Dim IQI As Collection
            Dim colDelete As Collection

            Dim ENSynced As Collection
            Dim IQSynced As Collection

            Dim dENN As Date, dIQ As Date
            Dim ENENMeta As NoteMetadata

            ' Records the session state in the parameter table. Mode -1 stops here with -10 in
            ' both branches; when authenticated it first finds or creates the sync notebook and
            ' tag, saves their guids and the account name into SyncConfig, and stores the
            ' account's notebook list.
            If ENSessionAdvanced.SharedSession.IsAuthenticated = False Then
                SaveParamDB("ENSyncState", "Not Connected")
                If iLastSeq = -1 Then
                    sENLog &= "EN Connect failed"
                    sENLog &= vbTab + "Output=-10"
                    WriteLog()
                    Main = -10
                    Exit Function
                End If
            Else
                ' All later server calls go through store, so this assignment has to precede the
                ' first of them.
                store = ENSessionAdvanced.SharedSession.PrimaryNoteStore
                SaveParamDB("ENSyncState", "Connected")
                If iLastSeq = -1 Then
                    IQENNBGuid = GetIQENNBGuid()
                    GetIQENTag()
                    With DBOptions.SyncConfig
                        .ENAccountName = ENSessionAdvanced.SharedSession.UserDisplayName
                        .NBGuid = IQENNBGuid
                        .TagGuid = IQENTagGuid
                        .Connected = True
                        .Save()
                    End With
                    Dim NBs As IQNotebooks = LoadNotebooks()
                    NBs.SaveNBsDB(NBs)

                    sENLog &= "EN Connect success"
                    sENLog &= vbTab + "Output=-10"
                    WriteLog()
                    Main = -10
                    Exit Function
                End If
            End If

            ' bDoit gates the pull of server metadata; the branches below clear it when the mode
            ' disables the pull or nothing changed on the server.
            bDoit = True
            bReadNBAgain = False

            Try
                ' UpdateCount is the account's update count. With iLastSeq = 500, a count of 500
                ' logs "EN>IQ: 0" and skips the pull, while 512 lets it proceed; negative modes
                ' skip this comparison, and among them only -5 turns the pull off.
                ENStartSeqN = store.GetSyncState().UpdateCount

                If iLastSeq < 0 Then
                    If iLastSeq = -5 Then
                        sENLog &= "EN>IQ: Off "
                        bDoit = False
                    ElseIf iLastSeq >= 11 And iLastSeq <= 13 Then
                        bReadNBAgain = True
                    End If
                Else
                    If ENStartSeqN > iLastSeq Then
                    Else
                        sENLog &= "EN>IQ: 0 "
                        bDoit = False
                    End If
                End If
            Catch ex As EDAMSystemException
                ' A system error is recorded and, when QuitENError returns nonzero, ends the run
                ' with -5 after the error text is stored.
                ENSysEx = ex
                If QuitENError() Then
                    sENError &= "Output=-5"
                    WriteLog()
                    Main = -5
                    Exit Function
                End If

            Catch ex1 As EDAMUserException
                ' An expired token leads to LogOut and a fresh interactive Connect; other user
                ' errors are only recorded in ENUserEx and the run continues.
                ENUserEx = ex1
                If ex1.ErrorCode = EDAMErrorCode.AUTH_EXPIRED Then
                    LogOut()
                    Connect(True)
                End If
            End Try

            ' aENN gets metadata from the inactive-note query, aIQ active-note metadata, aENI
            ' active notes with no matching item, ENNI the IDs of items changed from the server,
            ' IQI the IDs uploaded, and colDelete the guids handled from the deletion queue.
            aIQ = New Collection
            aENN = New Collection
            aENI = New Collection
            ENNI = New Collection
            IQI = New Collection
            colDelete = New Collection

            '-----------------------------------------
            wb.Navigate("about:blank") 'initiate for proper load

            '-----------------------------------------
            Dim SyncUpdate As Date

            ' Cut-off date: only items returned by GetUpdatedItems for the stored SyncUpdate are
            ' considered for upload, and the value saved at the end is raised to the newest
            ' successfully handled item.
            SyncUpdate = DBOptions.SyncParams.SyncUpdate

            ENCurSeqN = ENStartSeqN
            '----------------------------------------
            'delete deleted items
            '----------------------------------------

            Try
                ' Queued deletions are handled before anything else. A guid whose item no longer
                ' exists, or whose item is flagged ENTrash, is deleted on the server; any other
                ' guid is just dropped from the queue. The first False from DeleteNoteEN stops the
                ' loop, so with [g1, g2, g3] and a rate limit on g2 only g1 is removed, and g2 and
                ' g3 wait for the next run in the same order.
                With DBOptions.DeletedItems 'delete in increasing sequence 
                    .Read(False)
                    Dim it1 As IQItem
                    Dim bDelFromIQ As Boolean
                    Dim sGuid As String
                    Dim n2, n1 As Long
                    n1 = .Count()
                    If n1 > 0 Then

                        For n2 = 0 To n1 - 1 'go in increasing sequence, quit if error
                            bDelFromIQ = False
                            sGuid = .mCol.item(n2)
                            it1 = AllItems.GetItembyGuid(sGuid)
                            If it1.ID = 0 Then
                                bDelFromIQ = True

                            Else
                                it1.Read(False)
                                If it1.ENTrash Then
                                    bDelFromIQ = True
                                End If
                            End If
                            If bDelFromIQ Then
                                ' DeleteNoteEN returns False only for a rate-limit error, so other
                                ' server errors still count as handled here and drop the guid.
                                If DeleteNoteEN(sGuid) = True Then
                                    colDelete.Add(sGuid)
                                Else
                                    Exit For
                                End If
                            Else
                                colDelete.Add(sGuid)
                            End If

                        Next n2
                        If colDelete.Count > 0 Then
                            n1 = colDelete.Count
                            ' colDelete is a Visual Basic Collection, which counts from 1, unlike
                            ' the queue read from index 0 above.
                            For n2 = 1 To n1
                                sGuid = colDelete.Item(n2)
                                .mCol.mCol.Remove(sGuid)
                            Next n2
                            .Save()
                        End If
                        ' Any error recorded while deleting ends the run with -5 after the
                        ' shortened queue has been saved.
                        If QuitENError() Then
                            sENError &= "Error while deleting from EN server, Output=-5"
                            WriteLog()
                            Main = -5
                            Exit Function
                        End If
                    End If
                End With

            Catch ex As EDAMSystemException
                ENSysEx = ex
                If QuitENError() Then
                    sENError &= "Error while deleting from EN server, Output=-5"
                    WriteLog()
                    Main = -5
                    Exit Function
                End If
            Catch ex1 As EDAMUserException
                ENUserEx = ex1
                If ex1.ErrorCode = EDAMErrorCode.AUTH_EXPIRED Then
                    LogOut()
                    Connect(True)
                End If
            Catch ex As Exception

            End Try

            ' The notebook and tag are resolved again on every run, so one missing on the server
            ' is created anew, and SyncConfig always holds the guids this run uses.
            IQENNBGuid = GetIQENNBGuid()
            GetIQENTag()

            With DBOptions.SyncConfig
                .ENAccountName = ENSessionAdvanced.SharedSession.UserDisplayName
                ' The display name can come back as the text "false"; a generic label is stored
                ' instead.
                If .ENAccountName = "false" Then .ENAccountName = "Evernote Account"
                .NBGuid = IQENNBGuid
                .TagGuid = IQENTagGuid
                .Connected = True
                .Save()
            End With

            '---------------------------------------------------------
            'get ENSync values
            If iLastSeq > 0 Then
                ' Chooses the sequence number notes must exceed to be pulled: a positive argument
                ' wins, 0 adopts the NewSeq saved by the previous run (e.g. 742), -3 uses 0 so
                ' every note counts as new, and other negative modes keep the stored LastSeq.
                DBOptions.SyncParams.LastSeq = iLastSeq
            Else
                If iLastSeq = 0 Then ' 0:increment lastseq to newseq, 
                    DBOptions.SyncParams.LastSeq = DBOptions.SyncParams.NewSeq
                ElseIf iLastSeq = -3 Then '-3:redo all
                    DBOptions.SyncParams.LastSeq = 0
                End If
            End If

            '-------------------------------------------------
            ' Load items
            '-------------------------------------------------
            ENSynced = AllItems.GetItemsbyYNField(ENSyncFID)
            ' IQSynced is read with the stored cut-off date, before any server changes are
            ' applied; the upload loop further down walks it.
            IQSynced = AllItems.GetUpdatedItems(DBOptions.SyncParams.SyncUpdate)

            Dim colNoteGuid As Collection
            colNoteGuid = AllItems.GetItemsbyTextField(ENGuidFID)

            If bDoit Then
                'get all updated metadata from Evernote, including deleted notes
                sENLog &= "EN>IQ: "
                ' First pass fills aENN from the inactive-note query; a server error stored by
                ' AddNotes is caught by the QuitENError check right after.
                AddNotes(IQENNBGuid, IQENTagGuid, DBOptions.SyncParams.LastSeq, aENN, True)
            End If
            If QuitENError() Then
                sENError &= "Error EN server, Output=-5"
                WriteLog()
                Main = -5
                Exit Function
            End If
            ' Mode -30 returns the number of active notes newer than LastSeq as the exit code
            ' instead of syncing.
            If iLastSeq = -30 Then
                AddNotes(IQENNBGuid, IQENTagGuid, DBOptions.SyncParams.LastSeq, aIQ, False)
                sENLog &= vbTab & "Notes count, Output=" & aIQ.Count.ToString
                WriteLog()
                Main = aIQ.Count
                Exit Function
            End If
            ' For each inactive note tied to an item in ENSynced, the later of its Deleted and
            ' Updated times is compared with the item's Updated time. Deleted 10:05 and updated
            ' 10:00 against an item updated at 10:02 gives 10:05 > 10:02, so the item takes the
            ' note's title and times, is flagged ENTrash, DeletedFromEN runs, and its ID goes into
            ' ENNI.
            For Each ENENMeta In aENN

                ENItemGuid = ENENMeta.Guid
                it = AllItems.GetItembyGuid(ENItemGuid)
                bDeleteItem = False

                If it.ID <> 0 Then
                    ' ENSynced, ENNI and IQI are all keyed "ID" followed by the item ID, which is
                    ' what these Contains calls look up.
                    If ENSynced.Contains("ID" & it.ID) Then
                        it.Read(False)
                        dIQ = it.Updated()
                        dENN = TimeConversions_EvernoteSDK.ToDateTime(ENENMeta.Deleted)
                        If TimeConversions_EvernoteSDK.ToDateTime(ENENMeta.Updated) > dENN Then
                            dENN = TimeConversions_EvernoteSDK.ToDateTime(ENENMeta.Updated)
                        End If
                        If dENN > dIQ Then
                            it.Item = ENENMeta.Title
                            it.ItemLastMod = dENN
                            it.ItemDate = dENN
                            it.DocDate = TimeConversions_EvernoteSDK.ToDateTime(ENENMeta.Updated)
                            it.ENTrash = True
                            it.DeletedFromEN()
                            ENNI.Add(it.ID, "ID" & it.ID)
                        End If
                    End If
                End If

            Next
            If bDoit Then
                AddNotes(IQENNBGuid, IQENTagGuid, DBOptions.SyncParams.LastSeq, aIQ, False)
                sENLog &= aIQ.Count.ToString & "/" & aENN.Count.ToString & vbTab
            End If
            If QuitENError() Then
                sENError &= "Error EN server, Output=-5"
                WriteLog()
                Main = -5
                Exit Function
            End If
            ' Active notes: an unknown guid is queued in aENI for a new item; a known synced item
            ' is overwritten only when the note's Updated time is later than the item's, and its
            ' ID is then recorded in ENNI.
            For Each ENENMeta In aIQ
                ENItemGuid = ENENMeta.Guid
                it = AllItems.GetItembyGuid(ENItemGuid)
                If it.ID = 0 Then
                    aENI.Add(ENENMeta, ENENMeta.Guid) 'add from EN to IQ,
                Else
                    If ENSynced.Contains("ID" & it.ID) Then
                        dENN = TimeConversions_EvernoteSDK.ToDateTime(ENENMeta.Updated)
                        If dENN > it.Updated() Then
                            CopyENMetaToItem(ENENMeta, it)
                            it.Save()
                            ENNI.Add(it.ID, "ID" & it.ID)
                        End If
                    End If
                End If
            Next
            ' Each queued note becomes a new item; ID is set to 0 before Save, and the ID the item
            ' holds after Save is the one recorded in ENNI.
            For Each ENENMeta In aENI
                it = New IQItem
                CopyENMetaToItem(ENENMeta, it)
                it.ID = 0
                it.Save()
                ENNI.Add(it.ID, "ID" & it.ID) 'add from EN to IQ
            Next
            '----------------------------------------------------
            'compare with changes from last notes sync
            '---------------------------------------------------

            ENItem = IQSynced.Count
            sENLog &= "IQ>EN: " + ENItem.ToString()

            If ENItem > 0 Then
                ' Walks IQSynced from its last entry down to 1.
                For ENItemObj = ENItem To 1 Step -1

                    it = IQSynced.Item(ENItemObj)
                    ' ENItemGuid holds the item ID here, so the ENNI lookup uses the same "ID" key
                    ' the download loops added and the log lists item IDs.
                    ENItemGuid = it.ID
                    bDeleteItem = False

                    ' Items just written from the server are not sent back; they count as handled,
                    ' so SyncUpdate moves past them.
                    If ENNI.Contains("ID" & ENItemGuid) Then
                        bDeleteItem = True
                    Else
                        it.Read(True)
                        If it.ENTrash = False Then
                            ' UpdateNote returns "" when the upload fails; such items are logged with
                            ' ":X" and keep SyncUpdate below them.
                            If UpdateNote(it, IQENNBGuid) <> "" Then
                                bDeleteItem = True
                            End If
                        Else
                            ' A trashed item is deleted on the server instead of uploaded.
                            If DeleteNoteEN(it.Guid) Then
                                bDeleteItem = True
                            End If
                        End If
                    End If
                    If bDeleteItem Then
                        sENLog &= ", " & ENItemGuid.ToString
                        ' SyncUpdate rises to the newest Updated time among handled items:
                        ' starting from 09:00, successes at 09:30 and 09:45 leave 09:45.
                        SyncUpdate = MaxDate(SyncUpdate, it.Updated)
                        IQI.Add(it.ID, "ID" & it.ID)
                    Else
                        sENLog &= ", " & ENItemGuid.ToString & ":X, "
                        ' Failures are tracked by ItemLastMod, and the oldest one lowers dFailed
                        ' for the cut-off check that follows the loop.
                        If it.ItemLastMod < dFailed Then dFailed = it.ItemLastMod
                    End If

                Next ENItemObj
            End If
            ' The cut-off stays below the oldest item that failed, so the next run selects it again.
            If SyncUpdate >= dFailed Then SyncUpdate = dFailed.AddSeconds(-1)

            '--------------------------------------------------------
            With DBOptions.SyncParams
                ' LastSeq keeps the count read before this run wrote anything, NewSeq the sequence
                ' number of this run's last write. Starting at 900 and creating two notes gives
                ' LastSeq 900 and NewSeq 902, so a mode 0 run next time starts from 902 and does
                ' not pull those two notes back.
                .LastSeq = ENStartSeqN
                .NewSeq = ENCurSeqN
                .SyncCount = DBOptions.SyncParams.SyncCount + 1
                .SyncUpdate = SyncUpdate
                .Save()
            End With

            With DBOptions.SyncConfig
                .ENAccountName = ENSessionAdvanced.SharedSession.UserDisplayName
                .NBGuid = IQENNBGuid
                .TagGuid = IQENTagGuid
                .Connected = True
                .Save()
            End With

            ' bNewTagAdded was reset to False in OpenDB, so it records whether AllTags flagged a
            ' new tag during this run.
            With DBOptions.TagsConfig
                .bNewTagAdded = AllTags.bNewTagAdded
                If .bNewTagAdded Then sENLog &= " Tags added"
                .Save()
            End With

            ' Item IDs are stored comma-separated, e.g. "12,40", in one parameter for
            ' server-to-item changes and one for uploads.
            ss = SaveColAsList(ENNI, ",")
            SaveParamDB("ENSyncOutputENIQ", ss)

            ss = SaveColAsList(IQI, ",")
            SaveParamDB("ENSyncOutputIQEN", ss)
            WriteLog()
            ' A completed run falls through with Main's default result 0; the outer Catch also
            ' yields 0, without writing the log.
            db2.Close()
            sw.Stop()

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Stores both accumulated strings, overwriting the previous run's values; like every
    ''' SaveParamDB call it needs db2 open, and any failure is swallowed.
    ''' </summary>
    Public Sub WriteLog()
        SaveParamDB("ENSyncOutput", sENLog)
        SaveParamDB("ENSyncError", sENError)
    End Sub
    ''' <summary>
    ''' Fills an item from note metadata plus two extra server calls: GetENDoc for the ENML body,
    ''' converted by ENToIQ, and GetENTags for tag names. Tags are copied only when
    ''' TagsConfig.ENToIQ is set and the metadata carries a TagGuids list; an empty list clears the
    ''' item's tags, a missing one leaves them as they were.
    ''' </summary>
    Public Sub CopyENMetaToItem(ENMeta As Evernote.EDAM.NoteStore.NoteMetadata, tmpIt As IQItem)

        Dim sURL As String
        Dim sDoc As String

        tmpIt.Item = ENMeta.Title

        sURL = ENMeta.Attributes.SourceURL
        ' An absent or empty SourceURL compares equal to "" in Visual Basic, so the item keeps its
        ' existing URL.
        If sURL <> "" Then
            tmpIt.URL = sURL
        End If

        tmpIt.Guid = ENMeta.Guid
        sDoc = GetENDoc(ENMeta.Guid)
        sDoc = ENToIQ(sDoc)
        tmpIt.Doc = sDoc

        tmpIt.ItemDate = TimeConversions_EvernoteSDK.ToDateTime(ENMeta.Updated)

        tmpIt.DocDate = tmpIt.ItemDate
        tmpIt.ENTrash = False

        If DBOptions.TagsConfig.ENToIQ Then
            If ENMeta.TagGuids IsNot Nothing Then
                If ENMeta.TagGuids.Count > 0 Then
                    tmpIt.listTags = GetENTags(ENMeta.Guid)
                Else
                    tmpIt.listTags = New List(Of String)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Registers key, secret and host, starts the shared session and, only when it is not
    ''' authenticated and bReconnect is True, runs the interactive sign-in; the result is whatever
    ''' IsAuthenticated reports afterwards.
    ''' </summary>
    Public Function Connect(bReconnect As Boolean) As Boolean

        ENSessionAdvanced.SetSharedSessionConsumerKey(MyKey, MySecret, ENServer)
        ENSessionAdvanced.SharedSession.Startup()
        If ENSessionAdvanced.SharedSession.IsAuthenticated = False Then
            If bReconnect Then
                ENSessionAdvanced.SharedSession.AuthenticateToEvernote()
            End If
        End If
        Connect = ENSessionAdvanced.SharedSession.IsAuthenticated

    End Function
    ''' <summary>
    ''' Re-registers the shared session with a fixed host and runs Startup and
    ''' AuthenticateToEvernote; every exception is discarded, so Main always continues to its -11
    ''' result.
    ''' </summary>
    Sub LogOut()
        Try
            ENSessionAdvanced.SetSharedSessionConsumerKey(MyKey, MySecret, "www2.evernote.com")
            ENSessionAdvanced.SharedSession.Startup()
            ENSessionAdvanced.SharedSession.AuthenticateToEvernote()
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Strips a /Conn= prefix at the first "=", so "/Conn=Provider=X;Data Source=Y" becomes
    ''' "Provider=X;Data Source=Y"; a string without /Conn is used as given. On a good connection
    ''' DBOptions is rebuilt from the database, with Connected forced True and bNewTagAdded reset
    ''' for this run.
    ''' </summary>
    Public Sub OpenDB()
        Dim iPos As Long

        If InStr(sConn, "/Conn", CompareMethod.Text) > 0 Then
            iPos = InStr(sConn, "=", CompareMethod.Text)
            If iPos > 0 Then
                sConn = Trim(Mid(sConn, iPos + 1))
            End If
        End If

        If sConn <> "" Then
            bDBConnOK = OpenDBConn(sConn)
            If bDBConnOK Then
                DBOptions = New DBOptions
                DBOptions.SyncConfig.Read()
                DBOptions.SyncConfig.Connected = True
                DBOptions.SyncParams.Read()
                DBOptions.InBoxViewID = ReadParamDB("InBoxViewID")

                DBOptions.TagsConfig.Read()
                DBOptions.TagsConfig.bNewTagAdded = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns the code of the recorded system exception, else of the user exception, else 0;
    ''' callers use it as a Boolean, so any nonzero code ends the run. The error text goes to
    ''' ENSyncError at once and is also appended to sENError.
    ''' </summary>
    Function QuitENError() As Long

        Dim am As Integer, atm As Double, tt As Date
        Dim es As String = ""

        QuitENError = 0

        Try
            If ENSysEx IsNot Nothing Then
                tt = Now()
                ' For system errors the third field is the retry time as a minute count: Now plus
                ' RateLimitDuration seconds, as an OLE date in days, times 1440. An OLE date of
                ' 45000.5 gives 64,800,720, well inside Integer range.
                tt = tt.AddSeconds(ENSysEx.RateLimitDuration)
                atm = tt.ToOADate
                atm = atm * 24 * 60
                am = CInt(atm)
                es = "EN Error|" & CInt(ENSysEx.ErrorCode) & "|" & am & "|" & ENSysEx.ToString
                SaveParamDB("ENSyncError", es)
                QuitENError = CInt(ENSysEx.ErrorCode)

            ElseIf ENUserEx IsNot Nothing Then
                ' User errors carry no wait, so the minute field is 0.
                am = 0
                es = "EN Error|" & CInt(ENUserEx.ErrorCode) & "|" & am & "|" & ENUserEx.ToString
                SaveParamDB("ENSyncError", es)
                QuitENError = CInt(ENUserEx.ErrorCode)
            Else
                QuitENError = 0
            End If
            If es <> "" Then
                sENError &= es
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns True for an empty guid without a call, and after a successful delete, advancing
    ''' ENCurSeqN to the returned sequence number when positive. Only a rate-limit error returns
    ''' False; other system errors are recorded in ENSysEx and other exceptions are ignored, both
    ''' still returning True.
    ''' </summary>
    Public Function DeleteNoteEN(ByVal sGuid As String) As Boolean
        Dim lq As Long
        DeleteNoteEN = True
        If sGuid <> "" Then
            Try
                lq = store.DeleteNote(sGuid)
                If lq > 0 Then ENCurSeqN = lq

            Catch ex As EDAMSystemException
                If ex.ErrorCode = EDAMErrorCode.RATE_LIMIT_REACHED Then
                    DeleteNoteEN = False
                End If
                ENSysEx = ex
            Catch ex As Exception

            End Try
        End If
    End Function
    ''' <summary>
    ''' Returns the note guid when the note was created or updated or is already at least as new as
    ''' the item, and "" when a call fails.
    ''' </summary>
    Function UpdateNote(it As IQItem, ENNBGuid As String) As String

        Dim ENNote As Note = Nothing
        Dim bNewNote As Boolean
        Dim ENDate As Date
        Dim bUpdate As Boolean

        ' Trashed items are deleted rather than uploaded; when the delete reports False the result
        ' stays Nothing, which compares equal to "" for the caller.
        If it.ENTrash Then
            If DeleteNoteEN(it.Guid) Then
                UpdateNote = it.Guid
            End If
        Else
            UpdateNote = ""
            Try

                If it.Guid <> "" Then
                    Try
                        ' If the note is not found the item is treated as new: a note is created in
                        ' ENNBGuid and, when its guid differs, it replaces the item's guid and is
                        ' saved with SaveGuid. Other errors end this item's upload.
                        ENNote = store.GetNote(it.Guid, False, False, False, False)
                    Catch ex As EDAMNotFoundException
                        sENError &= " UpdateNote GetNote error "
                    End Try
                End If
                If ENNote Is Nothing Then
                    bNewNote = True
                    ENNote = New Evernote.EDAM.Type.Note
                Else
                    ENDate = TimeConversions_EvernoteSDK.ToDateTime(ENNote.Updated)
                End If
                If bNewNote Then
                    bUpdate = True
                Else
                    ' Upload happens only when the item is newer than the note; equal or older
                    ' leaves the note untouched and returns its guid as success.
                    If it.Updated() > ENDate Then
                        bUpdate = True
                    End If
                End If

                If bUpdate Then
                    With ENNote
                        .Title = it.Item
                        Dim ss As String
                        ss = it.Doc
                        ss = IQDocToEN(ss)
                        .Content = ss
                        ' The note is sent as active with no deletion time, whatever state GetNote
                        ' returned.
                        .Deleted = Nothing
                        .Active = True

                        'update or create the tag 
                        If DBOptions.TagsConfig.IQToEN Then
                            ' Each item tag is added to the note unless the note already carries
                            ' it or AllTags.FindMatchingTag matches it. Otherwise GetTag searches
                            ' the cached tag list, including the underscore-to-space variant, and
                            ' when nothing is found and IQToEnCreate is set, CreateENTag makes it.
                            ' Example: item tag "to_do" with a server tag "to do" is found by the
                            ' variant, and "to_do" is added to TagNames.
                            If it.listTags.Count > 0 Then
                                If ENNote.TagNames Is Nothing Then
                                    .TagNames = New List(Of String)
                                End If
                                For Each s As String In it.listTags
                                    Dim bOK As Boolean = True
                                    If ENNote.TagNames.Contains(s) Then
                                        bOK = False
                                    Else
                                        If AllTags.FindMatchingTag(ENNote.TagNames, s) <> "" Then
                                            bOK = False
                                        Else
                                            Dim tg As Tag
                                            bOK = False
                                            tg = GetTag("", s)
                                            If tg Is Nothing Then
                                                If DBOptions.TagsConfig.IQToEnCreate Then
                                                    tg = CreateENTag(s)

                                                End If
                                                If tg IsNot Nothing Then bOK = True
                                            Else
                                                bOK = True
                                            End If
                                        End If
                                    End If
                                    If bOK Then
                                        ENNote.TagNames.Add(s)
                                    End If
                                Next
                            End If
                        End If

                        ' The note takes the item's Updated time, so the next run's comparison
                        ' sees them equal until the item changes again.
                        .Updated = TimeConversions_EvernoteSDK.ToEdamTimestamp(it.Updated)
                        If it.URL <> "" Then
                            If .Attributes Is Nothing Then
                                .Attributes = New NoteAttributes
                            End If
                            .Attributes.SourceURL = it.URL
                        End If
                        Dim retNote As Note
                        ' New notes go into ENNBGuid; when the created guid differs from the
                        ' item's stored one, the item takes it, gets the note's creation time as
                        ' ItemDate, and is saved with SaveGuid.
                        If bNewNote Then
                            .NotebookGuid = ENNBGuid
                            retNote = store.CreateNote(ENNote)
                            If it.Guid <> retNote.Guid Then
                                it.Guid = retNote.Guid
                                it.ItemDate = TimeConversions_EvernoteSDK.ToDateTime(retNote.Created)
                                it.SaveGuid()
                            End If
                        Else
                            retNote = store.UpdateNote(ENNote)
                        End If
                        UpdateNote = retNote.Guid
                        ' ENCurSeqN follows this write so the end of Main can save it as NewSeq.
                        ENCurSeqN = retNote.UpdateSequenceNum
                    End With
                Else
                    UpdateNote = ENNote.Guid
                End If
            Catch ex As EDAMSystemException
                ' A system error leaves the result at "", so Main marks the item with ":X"; a user
                ' error is only recorded.
                ENSysEx = ex
                sENError &= "UpdateNote System error " & ex.Message
            Catch ex As EDAMUserException
                ENUserEx = ex
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Converts an item's HTML into ENML. The body is extracted, written into wb, and reshaped by
    ''' the DOM helpers its content needs: spans go through IQColorToEN, anchors through FixAnchor,
    ''' hidden styles through IQHiddenToEN, and every document through CleanUpForEN. The body HTML
    ''' is then read back, tables are filtered by FixTableTag, and string replacements prepare the
    ''' text for ENMLFromHTMLContent. A failure in either block is swallowed and the text reached so
    ''' far is passed on.
    ''' </summary>
    Public Function IQDocToEN(sDocIn As String) As String

        Dim sDoc As String = sDocIn

        Dim bReturnList As Boolean
        Dim bColor As Boolean
        Dim bHidden As Boolean
        Dim bAnchor As Boolean
        Dim s As String

        If InStr(sDoc, "<body", CompareMethod.Text) > 0 Then
            ' FindKey returns the text between the end of the opening body tag and "</body>":
            ' "<html><body class=x><p>A</p></body></html>" gives "<p>A</p>"; an empty result keeps
            ' the whole input.
            s = FindKey(sDoc, "body", 1, "<", ">")
            If s <> "" Then
                sDoc = s
            End If
        End If

        Try


            ' These checks run on the string before it is loaded, so each DOM pass runs only when
            ' its markup appears; the text comparison also matches lowercase spellings such as
            ' "display: none".
            If InStr(1, sDoc, "<span", CompareMethod.Text) > 0 Then
                bColor = True
            End If

            If InStr(1, sDoc, "</a>", CompareMethod.Text) > 0 Then
                bAnchor = True
            End If

            If InStr(1, sDoc, "DISPLAY: none", CompareMethod.Text) > 0 Then
                bHidden = True
            End If

            wb.Document.OpenNew(True)
            wb.Document.Write(sDoc)

            If bColor Then
                IQColorToEN()
            End If
            If bAnchor Then
                FixAnchor()
            End If

            If bHidden Then
                bReturnList = IQHiddenToEN()
            End If

            CleanUpForEN()
            sDoc = wb.Document.Body.InnerHtml

            ' Collapses doubled quotes in the HTML read back from wb into single ones.
            sDoc = Replace(sDoc, """""", """")

            If bReturnList Then
                ' The " […]" markers are dropped only when IQHiddenToEN removed a display:none
                ' style.
                sDoc = Replace(sDoc, " […]", "")
                sDoc = Replace(sDoc, "[…]", "")
            End If

            If InStr(1, sDoc, "<table", CompareMethod.Text) > 0 Then
                sDoc = FixTableTag(sDoc)
            End If
        Catch
            sENLog &= " IQDocToEN error "
        End Try

        Try
            ' These run before the &nbsp; replacement, which would otherwise turn them into "<div>
            ' </div>" and "<p> </p>" so they no longer match.
            sDoc = Replace(sDoc, "<div>&nbsp;</div>", "<div><br /></div>")
            sDoc = Replace(sDoc, "<p>&nbsp;</p>", "<p><br /></p>")
            sDoc = Replace(sDoc, "&nbsp;", " ")
            sDoc = Replace(sDoc, "<input type=checkbox>", "<en-todo></en-todo>")
            sDoc = Replace(sDoc, "<input CHECKED type=checkbox>", "<en-todo checked=""true""></en-todo>")
            ' The converter is created on first use and reused for every later note.
            If ENCvt Is Nothing Then
                ENCvt = New ENHTMLtoENMLConverter
            End If
            sDoc = ENCvt.ENMLFromHTMLContent(sDoc)


        Catch
        End Try

        IQDocToEN = sDoc

    End Function
    ''' <summary>
    ''' Walks every element under body with an inline style, splits the style into name and value
    ''' pairs, and drops DISPLAY when its value is none in any case, so hidden content shows in the
    ''' note. The style is rewritten from the pairs for every styled element, changed or not, and
    ''' the result tells IQDocToEN whether any hidden style was removed.
    ''' </summary>
    Public Function IQHiddenToEN() As Boolean
        Dim i As Integer
        Dim sTag As String
        Dim ss As String
        Dim s As String

        Dim el As HtmlElementCollection = wb.Document.Body.All
        Dim mEl As HtmlElement
        Dim n1 As Long
        n1 = el.Count
        sTag = "DISPLAY"
        Dim CheckCol As GenCollection
        Dim bReturnList As Boolean = False
        If n1 > 0 Then
            CheckCol = New GenCollection
            Try
                For i = 0 To n1 - 1
                    mEl = el.Item(i)
                    ss = Trim(mEl.Style & "")
                    If ss <> "" Then
                        CheckCol.LoadFromList(ss, ";", "", True, ":")
                        If CheckCol.Exists(sTag) Then
                            s = CheckCol.mCol.Item(sTag)
                            s = s.Trim
                            If s = "none" Then
                                CheckCol.mCol.Remove(sTag)
                                bReturnList = True

                            End If
                        End If
                        ss = CheckCol.SaveAsList("; ", ": ")
                        mEl.Style = ss
                    End If
                    ' Clearing after each element keeps one element's pairs from leaking into the
                    ' next.
                    CheckCol.Clear()
                Next i
            Catch
            End Try
        End If
        IQHiddenToEN = bReturnList

    End Function
    ''' <summary>
    ''' Removes title and rev attributes from every element under body. Names are collected first
    ''' and removed afterwards, so the attribute collection is not changed while it is being
    ''' enumerated; a failure on one element only skips that element.
    ''' </summary>
    Public Function CleanUpForEN() As Boolean
        Dim el As HtmlElementCollection = wb.Document.Body.All
        Dim mEl As HtmlElement
        Dim n1 As Long
        Dim i As Integer
        Dim s As String
        Dim CheckCol As GenCollection

        'remove the title and rev attributes

        n1 = el.Count
        If n1 > 0 Then
            Try
                For i = 0 To n1 - 1
                    mEl = el.Item(i)
                    Try
                        Dim bOK As Boolean = True
                        CheckCol = New GenCollection
                        For Each att As Object In mEl.DomElement.attributes
                            s = att.name
                            Select Case s
                                ' Select Case follows Option Compare Text, so "TITLE" matches as
                                ' well.
                                Case "title", "rev"
                                    CheckCol.mCol.Add(s, s)
                            End Select
                        Next
                        Dim n2, n3 As Long
                        n2 = CheckCol.Count
                        For n3 = 0 To n2 - 1
                            s = CheckCol.item(n3)
                            Try
                                mEl.DomElement.removeAttribute(s)
                            Catch
                            End Try
                        Next

                    Catch

                    End Try
                Next

            Catch
            End Try
        End If

    End Function
    ''' <summary>
    ''' For each span with an inline style: when BACKGROUND-COLOR is present, any old --en-highlight
    ''' is replaced by the name GetENColor picks, or left out when that name is empty; without a
    ''' background, a stale --en-highlight is removed. A #FFFF00 background, for example, gets
    ''' --en-highlight set to yellow.
    ''' </summary>
    Public Sub IQColorToEN()
        Dim i As Integer
        Dim s As String
        Dim ss As String
        Dim sTag, s1 As String
        Dim mEl As HtmlElement
        Dim el As HtmlElementCollection
        Dim CheckCol As New GenCollection
        Dim n1 As Long

        sTag = "--en-highlight"
        s1 = "BACKGROUND-COLOR"

        el = wb.Document.GetElementsByTagName("span")
        n1 = el.Count
        If n1 > 0 Then
            Try
                For i = 0 To n1 - 1
                    mEl = el.Item(i)
                    s = Trim(mEl.Style)
                    If s <> "" Then
                        CheckCol.LoadFromList(s, ";", "", True, ":")
                        If CheckCol.Exists(s1) Then
                            If CheckCol.Exists(sTag) Then
                                CheckCol.mCol.Remove(sTag)
                            End If
                            ss = GetENColor(CheckCol.mCol.Item(s1))

                            If ss <> "" Then
                                CheckCol.mCol.Add(sTag, ss)
                            End If
                        Else
                            If CheckCol.Exists(sTag) Then
                                CheckCol.mCol.Remove(sTag)
                            End If
                        End If

                        s = CheckCol.SaveAsList("; ", ": ")
                        mEl.Style = s
                    End If
                    CheckCol.Clear()
                Next i
            Catch
                sENLog &= " IQColorToEN error "
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds each anchor with only its href and inner HTML, so &lt;a class=x href=h
    ''' target=t&gt;text&lt;/a&gt; becomes &lt;a href=h&gt;text&lt;/a&gt;. The element count is
    ''' taken before the loop, and the first error ends the pass with a log entry.
    ''' </summary>
    Public Sub FixAnchor()
        Dim i As Integer
        Dim mEl As HtmlElement
        Dim el As HtmlElementCollection
        Dim s2, s3 As String
        Dim n1 As Long

        el = wb.Document.GetElementsByTagName("a")
        n1 = el.Count
        If n1 > 0 Then
            Try
                For i = 0 To n1 - 1
                    mEl = el.Item(i)
                    s2 = mEl.GetAttribute("href")
                    s3 = mEl.InnerHtml
                    mEl.OuterHtml = "<a href=" & s2 & ">" & s3 & "</a>"
                    mEl.InnerHtml = s3
                Next i
            Catch
                sENLog &= " FixAnchor error "
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Keeps only whitelisted attributes on each &lt;table&gt; opening tag. Spaces after colons are
    ''' removed first so a style such as "WIDTH: 100%" stays one space-separated token, and they are
    ''' restored after rebuilding: &lt;table class=grid border=1 style="WIDTH: 100%"&gt; loses class
    ''' and keeps border and style.
    ''' </summary>
    Public Function FixTableTag(ByVal sDoc As String) As String
        Dim i As Long, i1 As Integer, i2 As Integer
        Dim s As String
        Dim cTableAtt As GenCollection

        Dim TableGenString As New GenCollection
        ' Whitelist of table attributes that survive.
        TableGenString.LoadFromList("style,summary,width,border,cellspacing,cellpadding,bgcolor", ",", "", True, "")

        Dim KVP As KeyValuePair(Of String, String)
        Dim ColRemoves As Dictionary(Of String, String)

        Try
            i = 1
            Do
                ' The search resumes at the end of the tag name just rewritten and stops when
                ' InStr returns 0.
                i1 = InStr(i, sDoc, "<table", CompareMethod.Text)
                If i1 >= i Then
                    i1 = i1 + 6
                    i2 = InStr(i1, sDoc, ">", CompareMethod.Text)
                    s = Trim(Mid(sDoc, i1, i2 - i1))
                    s = Replace(s, "  ", " ", , , CompareMethod.Text)
                    s = Replace(s, ": ", ":", , , CompareMethod.Text)
                    cTableAtt = New GenCollection
                    ColRemoves = New Dictionary(Of String, String)
                    cTableAtt.LoadFromList(s, " ", "", True, "=")
                    For Each KVP In cTableAtt.mCol
                        If TableGenString.Exists(KVP.Key) = False Then
                            ColRemoves.Add(KVP.Key, KVP.Value)

                        End If
                    Next

                    For Each KVP In ColRemoves
                        cTableAtt.mCol.Remove(KVP.Key)
                    Next

                    s = cTableAtt.SaveAsList(" ", "=")
                    s = Replace(s, ":", ": ", , , CompareMethod.Text)
                    ' The leading space separates the attributes from "<table"; when none remain,
                    ' RTrim leaves just "<table>".
                    sDoc = Left(sDoc, i1 - 1) & RTrim(" " & s) & Mid(sDoc, i2)
                    i = i1
                End If
            Loop While i1 > 0
        Catch ex As Exception
            sENLog &= " FixTableTag error "
        End Try
        FixTableTag = sDoc
    End Function

    ''' <summary>
    ''' Maps a CSS colour to an Evernote highlight name. Near-white (every channel above 250) gets
    ''' "", meaning no highlight. The colour is scaled so its largest channel becomes 255, then the
    ''' name with the smallest summed channel difference from six reference colours and four pure
    ''' hues wins. Navy (0,0,128) scales to (0,0,255), where the pure-blue test scores 0, giving
    ''' blue; pure black cannot be scaled and gets yellow.
    ''' </summary>
    Public Function GetENColor(sColor As String) As String
        Dim s As String
        Dim sb As New SolidBrush(ColorTranslator.FromHtml(sColor))
        Dim c As Color = sb.Color
        sb.Dispose()
        Dim i, j As Integer
        Dim r, g, b As Integer
        Dim cm As Single
        r = c.R
        g = c.G
        b = c.B

        If r > 250 And g > 250 And b > 250 Then Return ""

        Dim cmax As Byte = r
        If g > cmax Then
            cmax = g
        End If
        If b > cmax Then
            cmax = b
        End If
        cm = cmax / 255
        If cm > 0 Then
            ' Division by the Single gives a fraction that is rounded back to Integer on
            ' assignment.
            r = r / cm
            g = g / cm
            b = b / cm

            'pick the nearest highlight color

            j = Math.Abs(254 - r) + Math.Abs(193 - g) + Math.Abs(208 - b)
            i = j
            s = "red"
            j = Math.Abs(183 - r) + Math.Abs(247 - g) + Math.Abs(209 - b)
            If j < i Then
                i = j
                s = "green"
            End If

            j = Math.Abs(173 - r) + Math.Abs(236 - g) + Math.Abs(244 - b)
            If j < i Then
                i = j
                s = "blue"
            End If

            j = Math.Abs(255 - r) + Math.Abs(239 - g) + Math.Abs(158 - b)
            If j < i Then
                i = j
                s = "yellow"
            End If


            j = Math.Abs(162 - r) + Math.Abs(188 - g) + Math.Abs(243 - b)
            If j < i Then
                i = j
                s = "purple"
            End If

            j = Math.Abs(255 - r) + Math.Abs(209 - g) + Math.Abs(176 - b)
            If j < i Then
                i = j
                s = "orange"
            End If

            ' These last four tests score the distance from pure yellow, red, green and blue;
            ' after scaling no channel exceeds 255, so every term is non-negative.
            j = (255 - r) + (255 - g) + (b)
            If j < i Then
                i = j
                s = "yellow"
            End If

            j = (255 - r) + (g) + (b)
            If j < i Then
                i = j
                s = "red"
            End If

            j = (r) + (255 - g) + (b)
            If j < i Then
                i = j
                s = "green"
            End If

            j = (r) + (g) + (255 - b)
            If j < i Then
                i = j
                s = "blue"
            End If

        Else ' if no color, then yellow
            s = "yellow"
        End If
        GetENColor = s

    End Function

    ''' <summary>
    ''' Fetches the ENML of a note; on any failure returns "" and logs the guid in sENError.
    ''' </summary>
    Public Function GetENDoc(ByVal sGuid As String) As String
        Dim sDoc As String
        sDoc = ""
        Try
            sDoc = store.GetNoteContent(sGuid)
        Catch
            sENError &= " GetENDoc error " & sGuid
        End Try

        GetENDoc = sDoc
    End Function
    ''' <summary>
    ''' Tag names of a note, normalised by AllTags.ValidTagName; names that normalise to the same
    ''' value appear once. Any failure gives an empty list.
    ''' </summary>
    Public Function GetENTags(ByVal sGuid As String) As List(Of String)
        Dim ss As String
        Try
            GetENTags = New List(Of String)
            For Each ss In store.GetNoteTagNames(sGuid)
                ss = AllTags.ValidTagName(ss)
                If GetENTags.Contains(ss) = False Then
                    GetENTags.Add(ss)
                End If
            Next
            'clean up tag names and check for dups
        Catch
            GetENTags = New List(Of String)
            sENError &= " GetENTags error "
        End Try
    End Function

    Public Function ENToIQ(ByVal sDoc As String) As String
        Dim pstCheckbox As String
        Dim pstCheckboxCHECKED As String

        pstCheckbox = "<input type=checkbox>"
        pstCheckboxCHECKED = "<input CHECKED type=checkbox>"
        Try
            sDoc = FindKey(sDoc, "en-note", 1, "<", ">")
            sDoc = Replace(sDoc, "<br clear=""none""/>", "<br>", , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo/>", pstCheckbox, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo />", pstCheckbox, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo></en-todo>", pstCheckbox, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo checked=""false""/>", pstCheckbox, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo checked=""false"" />", pstCheckbox, , , CompareMethod.Text)

            sDoc = Replace(sDoc, "<en-todo checked=""True""/>", pstCheckboxCHECKED, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo checked=""True"" />", pstCheckboxCHECKED, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<en-todo checked=""True""></en-todo>", pstCheckboxCHECKED, , , CompareMethod.Text)
            sDoc = Replace(sDoc, "<br />", "<br>", , , CompareMethod.Text)
            ' Drops an empty div that ends a table cell.
            sDoc = Replace(sDoc, "<div><br></div></td>", "</td>", , , CompareMethod.Text)

        Catch
            sENLog &= " ENToIQ error "
        End Try

        Return sDoc

    End Function

    ''' <summary>
    ''' Plain text of an HTML document via wb; when the browser step fails, the body HTML (or the
    ''' whole input) is returned instead.
    ''' </summary>
    Function HTMLText(ByVal sDoc As String) As String
        Dim s As String
        s = sDoc
        If InStr(sDoc, "<body", CompareMethod.Text) > 0 Then
            s = FindKey(sDoc, "body", 1, "<", ">")
            If s <> "" Then
                sDoc = s
            End If
        End If
        Try
            wb.Document.OpenNew(True)
            wb.Document.Write(sDoc)
            s = wb.Document.Body.InnerText
        Catch
            sENLog &= " HTMLText error "
        End Try
        HTMLText = s

    End Function
    ''' <summary>
    ''' Collects metadata of notes newer than LastSeq into NotesCol, keyed by guid, in up to two
    ''' passes: notes in ENNBGuid, then notes in any notebook tagged ENTagGuid. A note found by both
    ''' passes is added once. bDoDeleted switches the filter to inactive notes, and two empty guids
    ''' mean nothing is read.
    ''' </summary>
    Public Sub AddNotes(ByVal ENNBGuid As String, ByVal ENTagGuid As String, ByVal LastSeq As Long, NotesCol As Collection, ByVal bDoDeleted As Boolean)
        'get existing items
        Dim NewNotesMetaList As NotesMetadataList = Nothing
        If NotesCol Is Nothing Then
            NotesCol = New Collection
        End If
        If ENNBGuid = "" And ENTagGuid = "" Then
            Exit Sub
        End If

        Dim NoteFilt As New NoteFilter
        Dim ResultSpec As New NotesMetadataResultSpec
        ' Results come sorted by sequence number, highest first, so the first note at or below
        ' LastSeq ends the pass: with LastSeq 500 and a page of 530, 512, 498, the first two are
        ' added and reading stops.
        NoteFilt.Order = NoteSortOrder.UPDATE_SEQUENCE_NUMBER
        NoteFilt.Ascending = False
        ResultSpec.IncludeUpdateSequenceNum = True
        ResultSpec.IncludeUpdated = True
        ResultSpec.IncludeDeleted = True
        ResultSpec.IncludeTitle = True
        ResultSpec.IncludeAttributes = True
        ResultSpec.IncludeTagGuids = True

        Dim ENNMeta As NoteMetadata
        Dim loopstep As Long
        Dim NumGot As Long
        Dim i As Long
        Dim n1 As Long
        ' Page size: ten notes per request.
        Dim maxitemlen As Long = 10
        Dim bOK As Boolean

        If bDoDeleted Then NoteFilt.Inactive = True

        For loopstep = 1 To 2
            bOK = False
            If loopstep = 1 And ENNBGuid <> "" Then
                NoteFilt.NotebookGuid = ENNBGuid
                bOK = True
            ElseIf loopstep = 2 And ENTagGuid <> "" Then
                ' The tag pass drops the notebook restriction so the tag alone selects the notes.
                NoteFilt.NotebookGuid = Nothing
                NoteFilt.TagGuids = New List(Of String)
                NoteFilt.TagGuids.Add(ENTagGuid)
                bOK = True
            End If

            If bOK Then
                i = 0
                'read list until all notes are read
                Do
                    Try
                        NewNotesMetaList = store.FindNotesMetadata(NoteFilt, i, maxitemlen, ResultSpec)

                        NumGot = NewNotesMetaList.Notes.Count
                        For n1 = 0 To NumGot - 1
                            ENNMeta = NewNotesMetaList.Notes.Item(n1)
                            'only add notes newer than the last sequence number
                            If ENNMeta.UpdateSequenceNum <= LastSeq Then
                                Exit Do
                            Else
                                If NotesCol.Contains(ENNMeta.Guid) Then
                                Else
                                    NotesCol.Add(ENNMeta, ENNMeta.Guid)
                                End If
                            End If
                        Next n1

                        i = i + NumGot

                    Catch ex As EDAMSystemException
                        ' A system error, such as the rate limit, is stored for QuitENError and
                        ' ends only the current pass; a not-found error ends the pass without
                        ' being stored.
                        ENSysEx = ex
                        Exit Do
                    Catch ex1 As EDAMNotFoundException
                        Exit Do

                    End Try
                    ' More pages remain while TotalNotes exceeds the offset; each further page
                    ' waits 10 seconds, so 25 notes take three requests and two pauses.
                    If NewNotesMetaList.TotalNotes > i Then
                        Sleep(10000)
                    Else
                        Exit Do
                    End If
                Loop Until NewNotesMetaList.TotalNotes <= i
            End If
        Next loopstep
    End Sub
    Public Sub Sleep(ByVal iMSec As Long)
        Thread.Sleep(iMSec)
    End Sub

    ''' <summary>
    ''' Replaces db2 with a new connection each time; a failed open shows a message and returns
    ''' False.
    ''' </summary>
    Public Function OpenDBConn(ByVal sConn As String) As Boolean
        OpenDBConn = False
        Try
            db2 = New ADODB.Connection
            db2.ConnectionString = sConn
            db2.Open()
            OpenDBConn = True
        Catch ex As Exception
            ' MsgBox waits for the user, so a failed open blocks the run until the dialog is
            ' closed. Where no dialog can be shown (Mono without a display) it throws, and the run
            ' goes on to its -6 all the same.
            Try
                MsgBox("failed to open db" & sConn)
            Catch
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Guid of the sync notebook, or "" when none could be found or created.
    ''' </summary>
    Public Function GetIQENNBGuid() As String
        Dim NB As Notebook
        GetIQENNBGuid = ""
        NB = GetIQENNB()
        If NB IsNot Nothing Then
            GetIQENNBGuid = NB.Guid
        End If
    End Function
    ''' <summary>
    ''' Looks up the notebook by the guid saved in SyncConfig, then by the name IQENSync, and
    ''' creates it when both fail.
    ''' </summary>
    Public Function GetIQENNB() As Notebook
        Dim bNew As Boolean
        Dim sGuid As String
        Try
            sGuid = DBOptions.SyncConfig.NBGuid

            GetIQENNB = GetNotebook(sGuid, "IQENSync")
            If GetIQENNB Is Nothing Then
                bNew = True
            End If
            If bNew Then
                GetIQENNB = CreateNotebook("IQENSync")
            End If

        Catch ex As EDAMSystemException
            ENSysEx = ex
        End Try
    End Function
    ''' <summary>
    ''' Tries the guid first; a rate-limit error ends the lookup with Nothing, and other failures
    ''' fall back to scanning ListNotebooks for the name, compared case-insensitively under Option
    ''' Compare Text.
    ''' </summary>
    Public Function GetNotebook(ByVal sGuid As String, ByVal sName As String) As Notebook
        Dim ENTotList As List(Of Notebook)
        Dim ENNB As Notebook = Nothing
        GetNotebook = Nothing
        Try
            If sGuid <> "" Then
                ENNB = store.GetNotebook(sGuid)
            End If

        Catch ex As EDAMSystemException
            If ex.ErrorCode = EDAMErrorCode.RATE_LIMIT_REACHED Then
                ENSysEx = ex
                Exit Function
            End If
        Catch
        End Try
        If ENNB Is Nothing Then
            Try
                ENTotList = store.ListNotebooks()
                For Each nb1 As Notebook In ENTotList
                    If nb1.Name = sName Then
                        ENNB = nb1
                        Exit For
                    End If
                Next

            Catch ex As EDAMSystemException
                ENSysEx = ex
            End Try

        End If
        GetNotebook = ENNB
    End Function
    ''' <summary>
    ''' Creates a notebook with the given name and returns the server's copy; on failure the
    ''' exception is recorded and the local object that was never sent is returned.
    ''' </summary>
    Public Function CreateNotebook(ByVal sName As String)
        Dim nb As New Notebook
        nb.Name = sName
        Try
            nb = store.CreateNotebook(nb)
        Catch ex As EDAMSystemException
            ENSysEx = ex
        Catch ex As EDAMUserException
            ENUserEx = ex
        Catch

        End Try
        Return nb
    End Function
    ''' <summary>
    ''' Like GetIQENNB, for the tag named IQENSync; a found or created tag also sets IQENTagGuid and
    ''' IQENTagName.
    ''' </summary>
    Public Function GetIQENTag() As Tag
        Dim ENTag As Tag = Nothing
        Dim sGuid As String
        Dim bNew As Boolean

        Try
            sGuid = DBOptions.SyncConfig.TagGuid
            ENTag = GetTag(sGuid, "IQENSync")
            If ENTag Is Nothing Then
                bNew = True
            End If
            If bNew Then
                ENTag = CreateENTag("IQENSync")
            End If
        Catch ex As EDAMSystemException
            ENSysEx = ex
        End Try
        If ENTag IsNot Nothing Then
            IQENTagGuid = ENTag.Guid
            IQENTagName = ENTag.Name
        End If
        GetIQENTag = ENTag
    End Function
    ''' <summary>
    ''' Guid lookup first; a rate-limit error returns Nothing. Otherwise it searches the cached
    ''' ENTagList by name, case-insensitively, and, when the name contains underscores and no exact
    ''' match exists, again with underscores replaced by spaces, so "to_do" can match "to do". A
    ''' system error while listing returns Nothing.
    ''' </summary>
    Public Function GetTag(ByVal sGuid As String, ByVal sName As String) As Tag
        Dim ENTAG As Tag
        Dim ENTAGS As Tag = Nothing
        Dim bFound As Boolean
        Dim sTagName As String
        GetTag = Nothing

        Try
            If sGuid <> "" Then
                ENTAGS = store.GetTag(sGuid)

            End If
        Catch ex As EDAMSystemException
            If ex.ErrorCode = EDAMErrorCode.RATE_LIMIT_REACHED Then
                ENSysEx = ex
                Exit Function
            End If
        Catch
        End Try

        If ENTAGS Is Nothing Then
            Try
                If ENTagList Is Nothing Then
                    ENTagList = store.ListTags()
                End If
                bFound = False
                sTagName = sName
                For Each ENTAG In ENTagList
                    If ENTAG.Name = sTagName Then
                        ENTAGS = ENTAG
                        bFound = True
                        Exit For
                    End If
                Next
                sTagName = Replace(sName, "_", " ", , , CompareMethod.Text)
                If sTagName = sName Then
                    bFound = True
                End If

                If bFound = False Then
                    For Each ENTAG In ENTagList
                        If ENTAG.Name = sTagName Then
                            ENTAGS = ENTAG
                            bFound = True
                            Exit For
                        End If
                    Next
                End If
            Catch ex As EDAMSystemException
                ENSysEx = ex
                GetTag = Nothing
                Exit Function
            End Try
        End If

        Return ENTAGS

    End Function
    ''' <summary>
    ''' Creates a tag on the server and returns it; a failure is logged, and the local tag that was
    ''' never sent is returned.
    ''' </summary>
    Public Function CreateENTag(ByVal sName As String)
        Dim stag As New Tag
        stag.Name = sName
        Try
            stag = store.CreateTag(stag)
        Catch
            sENError &= " CreateENTag error:" & sName & " "

        End Try
        Return stag

    End Function
    ''' <summary>
    ''' Reads one value from the parameter table; single quotes in the name are doubled for the SQL
    ''' literal, e.g. O'x becomes 'O''x'. A missing row or any error gives "".
    ''' </summary>
    Public Function ReadParamDB(ByVal sParam) As String
        Dim rs2 As New ADODB.Recordset
        Dim ss As String
        ReadParamDB = ""
        ss = "Select ¯DBOptions.Value FROM ¯DBOptions WHERE ((¯DBOptions.Param) ='" & Replace(sParam, "'", "''") & "');"
        Try
            rs2.Open(ss, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not rs2.EOF Then
                rs2.MoveFirst()
                ReadParamDB = rs2.Fields(0).Value & ""
            End If
            rs2.Close()
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Inserts or updates one parameter row. Field 0 is Value and field 1 is Param, following the
    ''' SELECT order, so a new row gets its name before the shared value assignment; returns False
    ''' on any failure.
    ''' </summary>
    Public Function SaveParamDB(ByVal sParam As String, ByVal sValue As String) As Boolean
        Dim rs2 As New ADODB.Recordset
        Dim ss As String

        SaveParamDB = False
        ss = "SELECT ¯DBOptions.Value,¯DBOptions.Param FROM ¯DBOptions WHERE ((¯DBOptions.Param)='" & Replace(sParam, "'", "''") & "');"

        Try
            rs2.Open(ss, db2, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs2.EOF Then
                rs2.AddNew()
                rs2.Fields(1).Value = sParam
            Else
                rs2.MoveFirst()
            End If
            rs2.Fields(0).Value = sValue
            rs2.Update()
            rs2.Close()
            SaveParamDB = True
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Joins a 1-based Collection with the delimiter, e.g. items 12 and 40 give "12,40"; an empty
    ''' collection gives "".
    ''' </summary>
    Function SaveColAsList(ByVal col As Collection, Optional ByVal sDel As String = ",") As String
        Dim l, i As Long
        Dim s, scell As String
        s = ""

        Try
            l = col.Count
            For i = 1 To l
                scell = col(i)
                s &= scell
                If i < l Then s &= sDel
            Next i
        Catch ex As Exception

        End Try
        SaveColAsList = s

    End Function
    ''' <summary>
    ''' Returns the text between the instance-th opening tag named XMLName and the next matching
    ''' closing tag. Each opening tag found moves the start just past its first closing delimiter,
    ''' so for instance 2 in "&lt;b&gt;x&lt;/b&gt;&lt;b&gt;y&lt;/b&gt;" the result is "y". Matching
    ''' ignores case; a missing opening or closing tag gives "".
    ''' </summary>
    Public Function FindKey(ByVal XMLSource As String, _
                        ByVal XMLName As String, _
                        Optional ByVal instance As Integer = 1, _
                        Optional ByVal stDel As String = "<", _
                        Optional ByVal EndDel As String = ">") As String

        'XML finds the value of XMLName in XMLsource
        'counts occurances toget to instance

        Const csub As String = "XML_FindKey"
        FindKey = ""
        Dim stNameTag, endNameTag As String

        Dim i, n1, iLenSource, StartDel, EndName As Long
        Dim ss1, ss2 As String
        If stDel = "" Then
            ss1 = "<"
        Else
            ss1 = stDel
        End If
        If EndDel = "" Then
            ss2 = "<"
        Else
            ss2 = EndDel
        End If

        Dim EndTag As String = ss1 + "/"
        iLenSource = Len(XMLSource)
        stNameTag = ss1 & XMLName
        endNameTag = EndTag & XMLName & ss2

        StartDel = 1
        For i = 1 To instance
            n1 = InStr(StartDel, XMLSource, stNameTag, CompareMethod.Text)
            If n1 >= StartDel Then
                n1 = InStr(n1 + 1, XMLSource, ss2, CompareMethod.Text) + 1
                StartDel = n1
            Else
                Exit Function
            End If
        Next

        EndName = InStr(StartDel, XMLSource, endNameTag, CompareMethod.Text)

        If EndName > 0 Then FindKey = Mid(XMLSource, StartDel, EndName - StartDel)

    End Function

    ''' <summary>
    ''' Lists the account's notebooks into IQNotebooks, storing a missing stack name as ""; a server
    ''' failure returns whatever was collected, possibly nothing.
    ''' </summary>
    Public Function LoadNotebooks() As IQNotebooks
        Dim NB As IQNotebook
        Dim NotebookResults As New IQNotebooks
        Try
            Dim ENTotList As List(Of Notebook) = store.ListNotebooks()
            For Each ENNotebook As Notebook In ENTotList
                NB = New IQNotebook
                NB.Name = ENNotebook.Name
                NB.GUID = ENNotebook.Guid
                NB.StackName = ENNotebook.Stack
                If NB.StackName Is Nothing Then
                    NB.StackName = ""
                End If
                NB.isDefault = ENNotebook.DefaultNotebook
                NB.SeqNb = ENNotebook.UpdateSequenceNum
                NB.Updated = TimeConversions_EvernoteSDK.ToDateTime(ENNotebook.ServiceUpdated)
                NotebookResults.add(NB)
            Next
        Catch
        End Try
        Return NotebookResults
    End Function

    ''' <summary>
    ''' Later of two dates; a tie returns d1.
    ''' </summary>
    Function MaxDate(ByVal d1 As Date, ByVal d2 As Date) As Date
        MaxDate = d1
        If d2 > d1 Then
            MaxDate = d2
        End If
    End Function

End Module
