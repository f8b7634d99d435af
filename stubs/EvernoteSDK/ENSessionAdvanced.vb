' Stands in for the Evernote Cloud SDK session (EvernoteSDK.Advanced.ENSessionAdvanced) and
' EvernoteSDK.TimeConversions_EvernoteSDK. Sign-in is a plain stand-in: each service host has one
' local account kept in ONE readable XML file, <folder>/<host>.xml, where <folder> is
' %EVERNOTE_STUB_DIR% or, unset, .evernote-stub under the user's home folder.
Imports Evernote.EDAM.Type

Namespace EvernoteSDK
    Public Module TimeConversions_EvernoteSDK
        Private ReadOnly Epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        ' Milliseconds since 1970-01-01 UTC to a local DateTime.
        <Extension>
        Public Function ToDateTime(timestamp As Long) As DateTime
            Return Epoch.AddTicks(timestamp * TimeSpan.TicksPerMillisecond).ToLocalTime()
        End Function

        ' A DateTime (Unspecified counts as local) to milliseconds since 1970-01-01 UTC.
        <Extension>
        Public Function ToEdamTimestamp(d As DateTime) As Long
            Return (d.ToUniversalTime() - Epoch).Ticks \ TimeSpan.TicksPerMillisecond
        End Function
    End Module
End Namespace

Namespace EvernoteSDK.Advanced
    Public Class ENSessionAdvanced
        Private Shared _shared As ENSessionAdvanced
        Private ReadOnly file As String
        Private ReadOnly served As Boolean
        Private signedIn As Boolean

        Private Sub New(host As String)
            If String.IsNullOrEmpty(host) Then host = "www.evernote.com"
            file = LocalStore.PathFor(host)
            served = {"www.evernote.com", "www.yinxiang.com", "app.yinxiang.com"}.Contains(host.ToLowerInvariant())
        End Sub

        ' The key and secret are not checked; the host picks the local account.
        Public Shared Sub SetSharedSessionConsumerKey(consumerKey As String, consumerSecret As String, Optional host As String = Nothing)
            _shared = New ENSessionAdvanced(host)
        End Sub

        Public Shared ReadOnly Property SharedSession As ENSessionAdvanced
            Get
                If _shared Is Nothing Then _shared = New ENSessionAdvanced(Nothing)
                Return _shared
            End Get
        End Property

        ' Picks up an earlier sign-in recorded in the account file.
        Public Sub Startup()
            signedIn = IO.File.Exists(file) AndAlso LocalStore.Load(file).SignedIn
        End Sub

        Public ReadOnly Property IsAuthenticated As Boolean
            Get
                Return signedIn
            End Get
        End Property

        ' Signs the host's account in, creating it when new, and records the sign-in in its file.
        ' On a host the service does not serve the sign-in fails, and that signs out every account.
        Public Sub AuthenticateToEvernote()
            If Not served Then
                Dim dir = Path.GetDirectoryName(file)
                For Each f In If(Directory.Exists(dir), Directory.GetFiles(dir, "*.xml"), {})
                    Dim o = LocalStore.Load(f)
                    o.SignedIn = False
                    LocalStore.Save(f, o)
                Next
                signedIn = False
                Return
            End If
            Dim a = LocalStore.Load(file)
            a.SignedIn = True
            LocalStore.Save(file, a)
            signedIn = True
        End Sub

        Public ReadOnly Property UserDisplayName As String
            Get
                Return If(signedIn, LocalStore.Load(file).UserName, "")
            End Get
        End Property

        Public ReadOnly Property PrimaryNoteStore As ENNoteStoreClient
            Get
                Return If(signedIn, New ENNoteStoreClient(file), Nothing)
            End Get
        End Property
    End Class

    ' The account file's root element <Account>.
    <XmlRoot("Account")>
    Public Class LocalAccount
        Public Property UserName As String
        Public Property SignedIn As Boolean
        Public Property UpdateCount As Integer
        Public Property Notebooks As New List(Of Notebook)
        Public Property Tags As New List(Of Tag)
        Public Property Notes As New List(Of Note)

        Friend Function NextUsn() As Integer
            UpdateCount += 1
            Return UpdateCount
        End Function

        Friend Function DefaultNotebookGuid() As String
            Dim nb = If(Notebooks.FirstOrDefault(Function(x) x.DefaultNotebook), Notebooks.FirstOrDefault())
            If nb Is Nothing Then
                nb = New Notebook With {.Guid = LocalStore.NewGuid(), .Name = "First Notebook", .DefaultNotebook = True,
                                        .UpdateSequenceNum = NextUsn(), .ServiceUpdated = DateTime.Now.ToEdamTimestamp()}
                Notebooks.Add(nb)
            End If
            Return nb.Guid
        End Function

        ' Adds the named tags to the note, making a tag for a new name.
        Friend Sub AddTagNames(n As Note, names As List(Of String))
            If names Is Nothing Then Return
            For Each s In names.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) x.Trim())
                Dim t = Tags.FirstOrDefault(Function(x) String.Equals(x.Name, s, StringComparison.OrdinalIgnoreCase))
                If t Is Nothing Then
                    t = New Tag With {.Guid = LocalStore.NewGuid(), .Name = s, .UpdateSequenceNum = NextUsn()}
                    Tags.Add(t)
                End If
                If Not n.TagGuids.Contains(t.Guid) Then n.TagGuids.Add(t.Guid)
            Next
        End Sub

        ' Completes records written by hand: a missing Guid, UpdateSequenceNum (0), time (0),
        ' NotebookGuid or Content is filled in and TagNames become tags. Returns True if it changed.
        Friend Function Tidy() As Boolean
            Dim oldCount = UpdateCount
            Dim changed = False
            Dim now = DateTime.Now.ToEdamTimestamp()
            UpdateCount = Math.Max(UpdateCount, Notebooks.Select(Function(x) x.UpdateSequenceNum).Concat(
                Tags.Select(Function(x) x.UpdateSequenceNum)).Concat(Notes.Select(Function(x) x.UpdateSequenceNum)).DefaultIfEmpty(0).Max())
            For Each nb In Notebooks
                If String.IsNullOrEmpty(nb.Guid) Then nb.Guid = LocalStore.NewGuid() : changed = True
                If nb.UpdateSequenceNum = 0 Then nb.UpdateSequenceNum = NextUsn()
                If nb.ServiceUpdated = 0 Then nb.ServiceUpdated = now : changed = True
            Next
            For Each t In Tags
                If String.IsNullOrEmpty(t.Guid) Then t.Guid = LocalStore.NewGuid() : changed = True
                If t.UpdateSequenceNum = 0 Then t.UpdateSequenceNum = NextUsn()
            Next
            For Each n In Notes
                If n.TagGuids Is Nothing Then n.TagGuids = New List(Of String)
                If String.IsNullOrEmpty(n.Guid) Then n.Guid = LocalStore.NewGuid() : changed = True
                If String.IsNullOrEmpty(n.NotebookGuid) Then n.NotebookGuid = DefaultNotebookGuid() : changed = True
                If n.Content Is Nothing Then n.Content = "<?xml version=""1.0"" encoding=""UTF-8""?><en-note/>" : changed = True
                If n.Created = 0 Then n.Created = now : changed = True
                If n.Updated = 0 Then n.Updated = now : changed = True
                If Not n.Active AndAlso n.Deleted = 0 Then n.Deleted = now : changed = True
                If n.TagNames IsNot Nothing Then AddTagNames(n, n.TagNames) : n.TagNames = Nothing : changed = True
                If n.UpdateSequenceNum = 0 Then n.UpdateSequenceNum = NextUsn()
            Next
            Return changed OrElse UpdateCount <> oldCount
        End Function
    End Class

    ' Finds, reads and writes the account files.
    Friend Module LocalStore
        Private ReadOnly Serializer As New XmlSerializer(GetType(LocalAccount))

        Function NewGuid() As String
            Return System.Guid.NewGuid().ToString()
        End Function

        Function PathFor(host As String) As String
            Dim dir = Environment.GetEnvironmentVariable("EVERNOTE_STUB_DIR")
            If String.IsNullOrEmpty(dir) Then
                dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".evernote-stub")
            End If
            Dim bad = Path.GetInvalidFileNameChars()
            Return Path.Combine(dir, New String(host.Select(Function(c) If(bad.Contains(c), "_"c, c)).ToArray()) & ".xml")
        End Function

        ' A missing file gives a new account: the current user, one default notebook, signed out.
        Function Load(file As String) As LocalAccount
            Dim a As LocalAccount
            If Not IO.File.Exists(file) Then
                a = New LocalAccount With {.UserName = Environment.UserName}
                a.DefaultNotebookGuid()
                Return a
            End If
            Using r = IO.File.OpenRead(file)
                a = CType(Serializer.Deserialize(r), LocalAccount)
            End Using
            If a.Tidy() Then Save(file, a)
            Return a
        End Function

        Sub Save(file As String, a As LocalAccount)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            Dim ns As New XmlSerializerNamespaces()
            ns.Add("", "")
            Using w = XmlWriter.Create(file, New XmlWriterSettings With {.Indent = True, .Encoding = New UTF8Encoding(False)})
                Serializer.Serialize(w, a, ns)
            End Using
        End Sub
    End Module
End Namespace
