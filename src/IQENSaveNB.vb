' Notebook records (name, GUID, stack, default flag, sequence number, update time) are flattened
' to text and stored under one parameter key. Each notebook becomes one tab-separated line, and
' the set joins those lines with newlines. Reading parses the lines back into a fresh set keyed by
' notebook name.
Option Compare Text

Imports EvernoteSDK

Public Class IQNotebook
    Public Name As String
    Public GUID As String
    Public StackName As String
    Public isDefault As Boolean
    Public SeqNb As Long
    Public Updated As DateTime
    Public Function Serialize() As String
        Dim Ret As String
        Dim Sep As String = vbTab
        Ret = Name
        Ret = Ret & Sep & GUID & Sep
        ' CInt turns True into -1 and False into 0, so a default notebook named Work with SeqNb 5
        ' gives "Work", GUID, stack, "-1", "5" and the timestamp, tab-separated.
        Ret = Ret & StackName & Sep & (CInt(isDefault)).ToString & Sep & SeqNb.ToString & Sep
        Ret = Ret & Updated.ToEdamTimestamp
        Return Ret
    End Function
    Public Sub DeSerialize(ByVal ser As String)
        Dim ts As Long
        Dim Arr
        Dim sep = vbTab
        Arr = Split(ser, sep)
        Try
            Name = Arr(0)
            GUID = Arr(1)
            StackName = Arr(2)
            ' A parse failure is swallowed, so fields before the failing one are set and the later
            ' ones keep their previous values.
            isDefault = CBool(Arr(3))
            SeqNb = CLng(Arr(4))
            ts = CLng(Arr(5))
            Updated = ts.ToDateTime
        Catch ex As Exception
        End Try
    End Sub
End Class
Public Class IQNotebooks
    Private mCol As New Collection
    Public Sub add(ByVal IQNB As IQNotebook)

        Dim sKey As String
        sKey = IQNB.Name
        ' Names are unique keys, so a later notebook with the same name replaces the earlier one
        ' and moves to the end of the order.
        If Exist(sKey) Then mCol.Remove(sKey)
        mCol.Add(Item:=IQNB, Key:=sKey)

    End Sub
    Public Function Serialize() As String
        Dim sNB As String
        Dim SepN As String = vbNewLine
        Dim i As Integer
        Dim imax As Integer
        Dim mNB As IQNotebook
        imax = mCol.Count
        Serialize = ""
        For i = 1 To imax
            mNB = mCol(i)
            sNB = mNB.Serialize
            Serialize = Serialize & sNB
            ' No newline follows the last line, and an empty set gives "".
            If i < imax Then Serialize = Serialize & SepN
        Next
    End Function
    Public Sub DeSerialize(ByVal ser As String)
        Dim sNB As String
        Dim SepN As String = vbNewLine
        Dim i As Integer
        Dim imax As Long
        Dim arrNB
        Dim mNB As IQNotebook
        ' Deserializing replaces the whole set, and blank lines are skipped.
        mCol = New Collection
        arrNB = Split(ser, SepN)
        imax = UBound(arrNB)
        For i = 0 To imax
            sNB = arrNB(i)
            If sNB <> "" Then
                mNB = New IQNotebook
                mNB.DeSerialize(sNB)
                Me.add(mNB)
            End If
        Next
    End Sub
    Public Function Exist(ByVal sName As String) As Boolean
        Exist = False
        If mCol.Contains(sName) Then Exist = True
    End Function
    ''' <summary>
    ''' Builds and returns a separate set and leaves this instance unchanged.
    ''' </summary>
    Public Function ReadNBsDB() As IQNotebooks
        Dim Ser As String
        Dim mNotebooks As IQNotebooks
        mNotebooks = New IQNotebooks

        Ser = ReadParamDB("IQENNbs")
        If Ser <> "" Then
            mNotebooks.DeSerialize(Ser)
        End If
        Return mNotebooks
    End Function
    Public Function SaveNBsDB(ByVal IQNBs As IQNotebooks) As Boolean
        Dim Ser As String
        Ser = IQNBs.Serialize
        SaveNBsDB = SaveParamDB("IQENNBs", Ser)
    End Function
End Class
