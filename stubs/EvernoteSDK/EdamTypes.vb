' Stands in for the Evernote EDAM data types of the Evernote Cloud SDK for Windows
' (Evernote.EDAM.Type, Evernote.EDAM.NoteStore, Evernote.EDAM.Error): only the members src/ uses.
' Note, Notebook and Tag are also the records of the local account file (see ENSessionAdvanced.vb).

Namespace Evernote.EDAM.Type
    Public Class Note
        Public Property Guid As String
        Public Property Title As String
        Public Property Content As String
        Public Property Created As Long
        Public Property Updated As Long
        Public Property Deleted As Long
        Public Property Active As Boolean = True
        Public Property UpdateSequenceNum As Integer
        Public Property NotebookGuid As String
        Public Property TagGuids As List(Of String)
        Public Property TagNames As List(Of String)
        Public Property Attributes As NoteAttributes
    End Class

    Public Class NoteAttributes
        Public Property SourceURL As String
    End Class

    Public Class Notebook
        Public Property Guid As String
        Public Property Name As String
        Public Property Stack As String
        Public Property DefaultNotebook As Boolean
        Public Property UpdateSequenceNum As Integer
        Public Property ServiceUpdated As Long
    End Class

    Public Class Tag
        Public Property Guid As String
        Public Property Name As String
        Public Property UpdateSequenceNum As Integer
    End Class

    ' Every order is served as UPDATE_SEQUENCE_NUMBER by the local store.
    Public Enum NoteSortOrder
        UPDATE_SEQUENCE_NUMBER = 4
    End Enum
End Namespace

Namespace Evernote.EDAM.NoteStore
    Public Class NoteFilter
        Public Property Order As Evernote.EDAM.Type.NoteSortOrder
        Public Property Ascending As Boolean
        Public Property Inactive As Boolean
        Public Property NotebookGuid As String
        Public Property TagGuids As List(Of String)
    End Class

    Public Class NotesMetadataResultSpec
        Public Property IncludeTitle As Boolean
        Public Property IncludeUpdated As Boolean
        Public Property IncludeDeleted As Boolean
        Public Property IncludeUpdateSequenceNum As Boolean
        Public Property IncludeAttributes As Boolean
        Public Property IncludeTagGuids As Boolean
    End Class

    Public Class NoteMetadata
        Public Property Guid As String
        Public Property Title As String
        Public Property Updated As Long
        Public Property Deleted As Long
        Public Property UpdateSequenceNum As Integer
        Public Property Attributes As Evernote.EDAM.Type.NoteAttributes
        Public Property TagGuids As List(Of String)
    End Class

    Public Class NotesMetadataList
        Public Property Notes As List(Of NoteMetadata)
        Public Property TotalNotes As Integer
    End Class

    Public Class SyncState
        Public Property UpdateCount As Integer
    End Class
End Namespace

Namespace Evernote.EDAM.Error
    Public Enum EDAMErrorCode
        BAD_DATA_FORMAT = 2
        DATA_REQUIRED = 5
        AUTH_EXPIRED = 9
        DATA_CONFLICT = 10
        ENML_VALIDATION = 11
        RATE_LIMIT_REACHED = 19
    End Enum

    Public Class EDAMUserException
        Inherits Exception
        Public Property ErrorCode As EDAMErrorCode
        ''' <summary>
        ''' Unlike the SDK's EDAMUserException, which keeps the parameter in its own Parameter
        ''' property, this stub keeps it only inside the message text.
        ''' </summary>
        Public Sub New(code As EDAMErrorCode, parameter As String)
            MyBase.New(code.ToString() & ": " & parameter)
            ErrorCode = code
        End Sub
    End Class

    ' Never raised by the local store (it has no rate limit); kept for callers that catch it.
    Public Class EDAMSystemException
        Inherits Exception
        Public Property ErrorCode As EDAMErrorCode
        Public Property RateLimitDuration As Integer
        Public Sub New(code As EDAMErrorCode, message As String)
            MyBase.New(code.ToString() & ": " & message)
            ErrorCode = code
        End Sub
    End Class

    Public Class EDAMNotFoundException
        Inherits Exception
        ''' <summary>
        ''' The SDK's EDAMNotFoundException exposes Identifier and Key properties; this stub has
        ''' neither and keeps the two values only in the message.
        ''' </summary>
        Public Sub New(identifier As String, key As String)
            MyBase.New("Not found: " & identifier & " " & key)
        End Sub
    End Class
End Namespace
