' Stands in for the Evernote Cloud SDK note store client (EvernoteSDK.Advanced.ENNoteStoreClient).
' The service behind it is the local account file (see ENSessionAdvanced.vb): read at each call,
' written after each change. Every change takes the next update sequence number (USN).
Imports Evernote.EDAM.Type
Imports Evernote.EDAM.NoteStore
Imports Evernote.EDAM.Error

Namespace EvernoteSDK.Advanced
    Public Class ENNoteStoreClient
        Private ReadOnly file As String

        Friend Sub New(file As String)
            Me.file = file
        End Sub

        Private Function Load() As LocalAccount
            Return LocalStore.Load(file)
        End Function

        Private Sub Save(a As LocalAccount)
            LocalStore.Save(file, a)
        End Sub

        Private Shared Function Now() As Long
            Return DateTime.Now.ToEdamTimestamp()
        End Function

        Public Function GetSyncState() As SyncState
            Return New SyncState With {.UpdateCount = Load().UpdateCount}
        End Function

        ' --- Notes ---

        Public Function FindNotesMetadata(filter As NoteFilter, offset As Integer, maxNotes As Integer, spec As NotesMetadataResultSpec) As NotesMetadataList
            ' The filter's Words search text is not applied here, so every note passing the
            ' active, notebook and tag tests is returned, whereas the Evernote service narrows the
            ' result by that search.
            Dim a = Load()
            If filter Is Nothing Then filter = New NoteFilter
            If spec Is Nothing Then spec = New NotesMetadataResultSpec
            Dim q = a.Notes.Where(Function(n) n.Active <> filter.Inactive)
            If Not String.IsNullOrEmpty(filter.NotebookGuid) Then
                FindNotebook(a, filter.NotebookGuid)
                q = q.Where(Function(n) n.NotebookGuid = filter.NotebookGuid)
            End If
            If filter.TagGuids IsNot Nothing Then
                For Each g In filter.TagGuids
                    FindTag(a, g)
                Next
                q = q.Where(Function(n) filter.TagGuids.All(Function(g) n.TagGuids.Contains(g)))
            End If
            ' Any Order is served as UPDATE_SEQUENCE_NUMBER.
            Dim found = If(filter.Ascending, q.OrderBy(Function(n) n.UpdateSequenceNum),
                                             q.OrderByDescending(Function(n) n.UpdateSequenceNum)).ToList()
            Return New NotesMetadataList With {
                .TotalNotes = found.Count,
                .Notes = found.Skip(Math.Max(offset, 0)).Take(Math.Max(maxNotes, 0)).Select(Function(n) Meta(n, spec)).ToList()}
        End Function

        Private Shared Function Meta(n As Note, s As NotesMetadataResultSpec) As NoteMetadata
            Dim m As New NoteMetadata With {.Guid = n.Guid}
            If s.IncludeTitle Then m.Title = n.Title
            If s.IncludeUpdated Then m.Updated = n.Updated
            If s.IncludeDeleted Then m.Deleted = n.Deleted
            If s.IncludeUpdateSequenceNum Then m.UpdateSequenceNum = n.UpdateSequenceNum
            ' Only SourceURL of the note attributes is stored, copied and returned here; the other
            ' NoteAttributes fields are dropped, while the service keeps them all.
            If s.IncludeAttributes Then m.Attributes = New NoteAttributes With {.SourceURL = n.Attributes?.SourceURL}
            If s.IncludeTagGuids Then m.TagGuids = New List(Of String)(n.TagGuids)
            Return m
        End Function

        Public Function GetNote(guid As String, withContent As Boolean, withResourcesData As Boolean,
                                withResourcesRecognition As Boolean, withResourcesAlternateData As Boolean) As Note
            ' The three resource flags are ignored, and notes here carry no resources at all,
            ' unlike the service, which returns a note's resources and their data on request.
            Return Copy(FindNote(Load(), guid), withContent)
        End Function

        Public Function GetNoteContent(guid As String) As String
            Return FindNote(Load(), guid).Content
        End Function

        Public Function GetNoteTagNames(guid As String) As List(Of String)
            Dim a = Load()
            Return FindNote(a, guid).TagGuids.Select(Function(g) a.Tags.FirstOrDefault(Function(t) t.Guid = g)) _
                .Where(Function(t) t IsNot Nothing).Select(Function(t) t.Name).ToList()
        End Function

        ' New guid; the given notebook or the default one; the note's own Created/Updated if non-zero.
        Public Function CreateNote(n As Note) As Note
            Dim a = Load()
            CheckNote(n, True)
            Dim nbGuid = n.NotebookGuid
            If String.IsNullOrEmpty(nbGuid) Then nbGuid = a.DefaultNotebookGuid() Else FindNotebook(a, nbGuid)
            Dim s As New Note With {.Guid = LocalStore.NewGuid(), .Title = n.Title, .Content = n.Content,
                .Created = If(n.Created <> 0, n.Created, Now()), .Updated = If(n.Updated <> 0, n.Updated, Now()),
                .Active = True, .NotebookGuid = nbGuid, .TagGuids = New List(Of String),
                .Attributes = New NoteAttributes With {.SourceURL = n.Attributes?.SourceURL}}
            SetTags(a, s, n)
            s.UpdateSequenceNum = a.NextUsn()
            a.Notes.Add(s)
            Save(a)
            Return Copy(s, False)
        End Function

        ' Writes title, content (when given), updated, active/deleted, attributes and tags.
        Public Function UpdateNote(n As Note) As Note
            Dim a = Load()
            Dim s = FindNote(a, n.Guid)
            CheckNote(n, False)
            s.Title = n.Title
            If n.Content IsNot Nothing Then s.Content = n.Content
            s.Updated = If(n.Updated <> 0, n.Updated, Now())
            s.Active = n.Active
            s.Deleted = If(n.Active, 0, If(n.Deleted <> 0, n.Deleted, Now()))
            If n.Attributes IsNot Nothing Then s.Attributes = New NoteAttributes With {.SourceURL = n.Attributes.SourceURL}
            SetTags(a, s, n)
            s.UpdateSequenceNum = a.NextUsn()
            Save(a)
            Return Copy(s, False)
        End Function

        ' Moves the note to the trash; returns the new USN.
        Public Function DeleteNote(guid As String) As Integer
            Dim a = Load()
            Dim s = FindNote(a, guid)
            s.Active = False
            s.Deleted = Now()
            s.UpdateSequenceNum = a.NextUsn()
            Save(a)
            Return s.UpdateSequenceNum
        End Function

        Private Shared Function FindNote(a As LocalAccount, guid As String) As Note
            Dim n = a.Notes.FirstOrDefault(Function(x) x.Guid = guid)
            If n Is Nothing Then Throw New EDAMNotFoundException("Note.guid", guid)
            Return n
        End Function

        Private Shared Function Copy(n As Note, withContent As Boolean) As Note
            Return New Note With {.Guid = n.Guid, .Title = n.Title, .Content = If(withContent, n.Content, Nothing),
                .Created = n.Created, .Updated = n.Updated, .Deleted = n.Deleted, .Active = n.Active,
                .UpdateSequenceNum = n.UpdateSequenceNum, .NotebookGuid = n.NotebookGuid,
                .TagGuids = New List(Of String)(n.TagGuids),
                .Attributes = New NoteAttributes With {.SourceURL = n.Attributes?.SourceURL}}
        End Function

        ' TagGuids given replace the note's tags; TagNames given are added to them.
        Private Shared Sub SetTags(a As LocalAccount, s As Note, n As Note)
            If n.TagGuids IsNot Nothing Then
                For Each g In n.TagGuids
                    FindTag(a, g)
                Next
                s.TagGuids = n.TagGuids.Distinct().ToList()
            End If
            a.AddTagNames(s, n.TagNames)
        End Sub

        Private Shared Sub CheckNote(n As Note, requireContent As Boolean)
            CheckName(n.Title, "Note.title")
            If n.Content Is Nothing Then
                If requireContent Then Throw New EDAMUserException(EDAMErrorCode.DATA_REQUIRED, "Note.content")
                Return
            End If
            ' ENML here: well-formed XML with root en-note; the DOCTYPE is skipped, never fetched.
            Try
                Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing}
                Using r = XmlReader.Create(New StringReader(n.Content), settings)
                    Dim d As New XmlDocument With {.XmlResolver = Nothing}
                    d.Load(r)
                    If d.DocumentElement.Name = "en-note" Then Return
                End Using
            Catch ex As XmlException
            End Try
            Throw New EDAMUserException(EDAMErrorCode.ENML_VALIDATION, "Note.content")
        End Sub

        Private Shared Sub CheckName(name As String, parameter As String)
            ' Only a blank name is rejected here; the service also enforces length limits and
            ' rejects names that begin or end with white space.
            If String.IsNullOrWhiteSpace(name) Then Throw New EDAMUserException(EDAMErrorCode.BAD_DATA_FORMAT, parameter)
        End Sub

        ' A notebook or tag name: not empty, and not taken (compared without letter case).
        Private Shared Sub CheckNewName(name As String, taken As IEnumerable(Of String), parameter As String)
            CheckName(name, parameter)
            If taken.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                Throw New EDAMUserException(EDAMErrorCode.DATA_CONFLICT, parameter)
            End If
        End Sub

        ' --- Notebooks ---

        Public Function ListNotebooks() As List(Of Notebook)
            Return Load().Notebooks
        End Function

        Public Function GetNotebook(guid As String) As Notebook
            Return FindNotebook(Load(), guid)
        End Function

        Public Function CreateNotebook(nb As Notebook) As Notebook
            Dim a = Load()
            CheckNewName(nb.Name, a.Notebooks.Select(Function(x) x.Name), "Notebook.name")
            Dim s As New Notebook With {.Guid = LocalStore.NewGuid(), .Name = nb.Name, .Stack = nb.Stack,
                                        .ServiceUpdated = Now(), .UpdateSequenceNum = a.NextUsn()}
            a.Notebooks.Add(s)
            Save(a)
            Return s
        End Function

        Private Shared Function FindNotebook(a As LocalAccount, guid As String) As Notebook
            Dim nb = a.Notebooks.FirstOrDefault(Function(x) x.Guid = guid)
            If nb Is Nothing Then Throw New EDAMNotFoundException("Notebook.guid", guid)
            Return nb
        End Function

        ' --- Tags ---

        Public Function ListTags() As List(Of Tag)
            Return Load().Tags
        End Function

        Public Function GetTag(guid As String) As Tag
            Return FindTag(Load(), guid)
        End Function

        Public Function CreateTag(t As Tag) As Tag
            Dim a = Load()
            CheckNewName(t.Name, a.Tags.Select(Function(x) x.Name), "Tag.name")
            Dim s As New Tag With {.Guid = LocalStore.NewGuid(), .Name = t.Name, .UpdateSequenceNum = a.NextUsn()}
            a.Tags.Add(s)
            Save(a)
            Return s
        End Function

        Private Shared Function FindTag(a As LocalAccount, guid As String) As Tag
            Dim t = a.Tags.FirstOrDefault(Function(x) x.Guid = guid)
            If t Is Nothing Then Throw New EDAMNotFoundException("Tag.guid", guid)
            Return t
        End Function
    End Class
End Namespace
