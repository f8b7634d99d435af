' A stand-in for the ADO (ADODB) COM library over SQLite via Mono.Data.Sqlite, with only the members
' the program calls. The SQL stays in the Access dialect the program writes: #MM/dd/yyyy HH:mm:ss#
' date literals, SELECT TOP n and DELETE * FROM are translated, the rest SQLite takes as is. Dates
' are written as text 'yyyy-MM-dd HH:mm:ss', which compares in time order and reads back as a date
' from the DATETIME columns.

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Class Connection
        Private mDb As SqliteConnection

        ''' <summary>An ADO connection string; only its Data Source is used.</summary>
        Public Property ConnectionString As String

        ''' <summary>Opens the Data Source file, which must exist.</summary>
        Public Sub Open()
            Dim ado As New System.Data.Common.DbConnectionStringBuilder()
            Dim target As New SqliteConnectionStringBuilder()
            ado.ConnectionString = ConnectionString
            target.DataSource = CStr(ado("Data Source"))
            target.FailIfMissing = True
            mDb = New SqliteConnection(target.ToString())
            mDb.Open()
        End Sub

        Public Sub Close()
            mDb.Close()
        End Sub

        Public Sub Execute(sql As String)
            Using cmd As SqliteCommand = NewCommand(Translate(sql))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function NewCommand(sql As String) As SqliteCommand
            Return New SqliteCommand(sql, mDb)
        End Function

        ''' <summary>Turns the Access date literals, SELECT TOP n and DELETE * into SQLite.</summary>
        Friend Shared Function Translate(sql As String) As String
            Dim m As Match

            sql = Regex.Replace(sql, "#(\d\d/\d\d/\d{4} \d\d:\d\d:\d\d)#",
                Function(d) "'" & DateText(DateTime.ParseExact(d.Groups(1).Value, "MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)) & "'")
            m = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)[\s;]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                sql = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value
            End If
            sql = Regex.Replace(sql, "^\s*DELETE\s+\*\s*FROM\b", "DELETE FROM", RegexOptions.IgnoreCase)
            Return sql
        End Function

        Friend Shared Function DateText(d As DateTime) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Reads all rows on Open. The rows of a one-table SELECT carry their rowid after the fields, so
    ''' Update can write them back.
    ''' </summary>
    Public Class Recordset
        Private Const RowIDName As String = "ADODB_rowid"

        Private mConn As Connection
        Private mSelectHead As String
        Private mTable As String
        Private mNames As New List(Of String)
        Private mRows As New List(Of Object())
        Private mPos As Integer
        Private mChanged As New List(Of Integer)
        Private mAdding As Boolean
        Private mState As ObjectStateEnum = ObjectStateEnum.adStateClosed

        Public Sub Open(sql As String, conn As Connection, cursor As CursorTypeEnum, lock As LockTypeEnum)
            Dim m As Match

            mConn = conn
            mSelectHead = Nothing
            mTable = Nothing
            sql = Connection.Translate(sql)
            m = Regex.Match(sql, "^\s*SELECT\s+(.+?)\s+FROM\s+([^\s,();]+)\s*((?:WHERE|ORDER|LIMIT)\b.*|;?\s*)$",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                mTable = m.Groups(2).Value
                mSelectHead = "SELECT " & m.Groups(1).Value & ", rowid AS " & RowIDName & " FROM " & mTable & " "
                sql = mSelectHead & m.Groups(3).Value
            End If
            mNames.Clear()
            mRows.Clear()
            Query(sql, Nothing)
            mPos = 0
            mChanged.Clear()
            mAdding = False
            mState = ObjectStateEnum.adStateOpen
        End Sub

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return mState
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            If mRows.Count = 0 Then
                Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            End If
            mPos = 0
        End Sub

        Public Sub MoveNext()
            mPos += 1
        End Sub

        ''' <summary>A field of the current row, by name (any letter case) or by position.</summary>
        Public ReadOnly Property Fields(index As Object) As Field
            Get
                Dim i As Integer

                If TypeOf index Is String Then
                    i = mNames.FindIndex(Function(s) String.Equals(s, CStr(index), StringComparison.OrdinalIgnoreCase))
                Else
                    i = CInt(index)
                End If
                If i < 0 OrElse i >= mNames.Count Then
                    Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(index))
                End If
                Return New Field(Me, i)
            End Get
        End Property

        ''' <summary>Starts a new row of NULL fields at the end; Update inserts it.</summary>
        Public Sub AddNew()
            Dim row(mNames.Count) As Object

            For i As Integer = 0 To mNames.Count - 1
                row(i) = DBNull.Value
            Next
            mRows.Add(row)
            mPos = mRows.Count - 1
            mChanged.Clear()
            mAdding = True
        End Sub

        ''' <summary>
        ''' Writes the fields set since AddNew or the last Update: a new row is inserted and read back,
        ''' so a generated ID can be read; an existing row is updated by its rowid.
        ''' </summary>
        Public Sub Update()
            Dim row As Object() = mRows(mPos)
            Dim names As New List(Of String)
            Dim params As New List(Of String)
            Dim sets As New List(Of String)
            Dim rowID As Object

            If mChanged.Count = 0 AndAlso Not mAdding Then
                Return
            End If
            If mTable Is Nothing Then
                Throw New InvalidOperationException("Only the rows of a one-table SELECT can be written.")
            End If
            Using cmd As SqliteCommand = mConn.NewCommand("")
                For Each i As Integer In mChanged
                    names.Add("[" & mNames(i) & "]")
                    params.Add("@p" & i)
                    sets.Add("[" & mNames(i) & "] = @p" & i)
                    If TypeOf row(i) Is DateTime Then
                        cmd.Parameters.AddWithValue("@p" & i, Connection.DateText(row(i)))
                    Else
                        cmd.Parameters.AddWithValue("@p" & i, row(i))
                    End If
                Next
                If mAdding Then
                    cmd.CommandText = "INSERT INTO " & mTable & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", params) & ")"
                Else
                    cmd.CommandText = "UPDATE " & mTable & " SET " & String.Join(", ", sets) & " WHERE rowid = @rowid"
                    cmd.Parameters.AddWithValue("@rowid", row(mNames.Count))
                End If
                cmd.ExecuteNonQuery()
            End Using
            If mAdding Then
                Using cmd As SqliteCommand = mConn.NewCommand("SELECT last_insert_rowid()")
                    rowID = cmd.ExecuteScalar()
                End Using
                mRows.RemoveAt(mPos)
                Query(mSelectHead & "WHERE rowid = @rowid", rowID)
                mAdding = False
            End If
            mChanged.Clear()
        End Sub

        Public Sub Close()
            mRows.Clear()
            mState = ObjectStateEnum.adStateClosed
        End Sub

        Friend Function GetValue(index As Integer) As Object
            Return mRows(mPos)(index)
        End Function

        Friend Sub SetValue(index As Integer, value As Object)
            mRows(mPos)(index) = value
            If Not mChanged.Contains(index) Then
                mChanged.Add(index)
            End If
        End Sub

        ''' <summary>Adds the rows of sql at the end; the rowid, when selected, is kept past the fields.</summary>
        Private Sub Query(sql As String, rowID As Object)
            Using cmd As SqliteCommand = mConn.NewCommand(sql)
                If rowID IsNot Nothing Then
                    cmd.Parameters.AddWithValue("@rowid", rowID)
                End If
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Dim count As Integer = reader.FieldCount - If(mTable Is Nothing, 0, 1)

                    If mNames.Count = 0 Then
                        For i As Integer = 0 To count - 1
                            mNames.Add(reader.GetName(i))
                        Next
                    End If
                    Do While reader.Read()
                        Dim row(count) As Object
                        For i As Integer = 0 To reader.FieldCount - 1
                            row(i) = reader.GetValue(i)
                        Next
                        mRows.Add(row)
                    Loop
                End Using
            End Using
        End Sub
    End Class

    Public Class Field
        Private mRecordset As Recordset
        Private mIndex As Integer

        Friend Sub New(rs As Recordset, index As Integer)
            mRecordset = rs
            mIndex = index
        End Sub

        ''' <summary>NULL reads as DBNull.Value; a value set is written by the recordset's Update.</summary>
        Public Property Value As Object
            Get
                Return mRecordset.GetValue(mIndex)
            End Get
            Set(value As Object)
                mRecordset.SetValue(mIndex, value)
            End Set
        End Property
    End Class

End Namespace
