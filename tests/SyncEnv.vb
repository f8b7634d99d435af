Imports Mono.Data.Sqlite
Imports EvernoteSDK.Advanced

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh item database made from the schema and an empty stand-in account folder. Sync starts
''' the built program against them as the item database program does; the other members read and
''' write the database's rows and open the stand-in's account.
''' </summary>
Public Class SyncEnv
    Public ReadOnly DbPath As String
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    Sub New()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "ensync-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Environment.SetEnvironmentVariable("EVERNOTE_STUB_DIR", Path.Combine(sDir, "en"))
        DbPath = Path.Combine(sDir, "iq.db")
        SqliteConnection.CreateFile(DbPath)
        Exec(File.ReadAllText(Path.Combine(Bin, "schema.sql")))
    End Sub

    ''' <summary>Starts the program with these arguments and answers its exit code.</summary>
    Function Run(ByVal sArgs As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "EvernoteSync.exe") & """ " & sArgs)
        psi.UseShellExecute = False
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
            Return If(p.ExitCode > 127, p.ExitCode - 256, p.ExitCode)
        End Using
    End Function

    Function Sync(ByVal n As Long) As Integer
        Return Run("/LastSeq=" & n & " ""/Conn=Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & DbPath & """")
    End Function

    Function Exec(ByVal sSQL As String, ParamArray args() As Object) As Object
        Using c As New SqliteConnection("Data Source=" & DbPath)
            c.Open()
            Using cmd As SqliteCommand = c.CreateCommand()
                cmd.CommandText = sSQL
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Function Param(ByVal sName As String) As String
        Return Exec("SELECT Value FROM ¯DBOptions WHERE Param=@p0", sName) & ""
    End Function

    Sub SetParam(ByVal sName As String, ByVal sValue As String)
        Exec("INSERT OR REPLACE INTO ¯DBOptions (Param, Value) VALUES (@p0, @p1)", sName, sValue)
    End Sub

    Function Text(ByVal FID As Long, ByVal ItemID As Long) As String
        Return Exec("SELECT Value FROM ¯fText WHERE FieldID=@p0 AND ItemID=@p1", FID, ItemID) & ""
    End Function

    Function YesNo(ByVal FID As Long, ByVal ItemID As Long) As Boolean
        Return CBool(If(Exec("SELECT Value FROM ¯fYesNo WHERE FieldID=@p0 AND ItemID=@p1", FID, ItemID), False))
    End Function

    ''' <summary>The item whose guid field (148) holds sGuid, or 0.</summary>
    Function ItemByGuid(ByVal sGuid As String) As Long
        Return CLng(If(Exec("SELECT ItemID FROM ¯fText WHERE FieldID=148 AND Value=@p0", sGuid), 0L))
    End Function

    Shared Function DateText(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>An item with a name and a doc, modified at dDate, flagged ENSync (field 145) unless bSync is False.</summary>
    Function AddItem(ByVal sName As String, ByVal sDoc As String, ByVal dDate As Date, Optional ByVal bSync As Boolean = True) As Long
        Dim s As String = DateText(dDate)
        Dim ID As Long = CLng(Exec("INSERT INTO ¯Items (Created, ModifiedValue, IDUser) VALUES (@p0, @p0, 'test'); SELECT last_insert_rowid();", s))
        Exec("INSERT INTO ¯fText (ItemID, FieldID, Value, Modified) VALUES (@p0, 1, @p1, @p2)", ID, sName, s)
        If sDoc <> "" Then Exec("INSERT INTO ¯fText (ItemID, FieldID, Value, Modified) VALUES (@p0, 10, @p1, @p2)", ID, sDoc, s)
        If bSync Then Exec("INSERT INTO ¯fYesNo (ItemID, FieldID, Value, Modified) VALUES (@p0, 145, 1, @p1)", ID, s)
        Return ID
    End Function

    ''' <summary>The stand-in's account, signed in by an earlier /LastSeq=-1 run.</summary>
    Function Store() As ENNoteStoreClient
        ENSessionAdvanced.SetSharedSessionConsumerKey("key", "secret", "www.evernote.com")
        ENSessionAdvanced.SharedSession.Startup()
        Return ENSessionAdvanced.SharedSession.PrimaryNoteStore
    End Function

    Shared Function Enml(ByVal sBody As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><!DOCTYPE en-note SYSTEM ""http://xml.evernote.com/pub/enml2.dtd""><en-note>" & sBody & "</en-note>"
    End Function
End Class
