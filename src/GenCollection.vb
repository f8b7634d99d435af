Option Compare Text

''' <summary>
''' A keyed list of text pairs, such as the entries of a style ("color: red; display: none") or
''' the attributes of a tag. Keys match without letter case.
''' </summary>
Public Class GenCollection
    Public mCol As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Splits sList at sDelim and adds each entry, split at the first sPairDelim into key and
    ''' value; an entry without sPairDelim is its own key and value. Entries equal to sSkip are
    ''' left out, bTrim trims keys and values, and a repeated key keeps the last value.
    ''' </summary>
    Public Sub LoadFromList(ByVal sList As String, ByVal sDelim As String, ByVal sSkip As String, ByVal bTrim As Boolean, ByVal sPairDelim As String)
        Dim sKey, sValue As String
        Dim iPos As Integer
        For Each sEntry As String In Split(sList, sDelim)
            If bTrim Then sEntry = Trim(sEntry)
            If sEntry <> sSkip Then
                iPos = 0
                If sPairDelim <> "" Then iPos = InStr(sEntry, sPairDelim)
                If iPos > 0 Then
                    sKey = Left(sEntry, iPos - 1)
                    sValue = Mid(sEntry, iPos + Len(sPairDelim))
                Else
                    sKey = sEntry
                    sValue = sEntry
                End If
                If bTrim Then
                    sKey = Trim(sKey)
                    sValue = Trim(sValue)
                End If
                mCol(sKey) = sValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Joins the entries as key, sPairDelim, value, separated by sDelim.
    ''' </summary>
    Public Function SaveAsList(ByVal sDelim As String, ByVal sPairDelim As String) As String
        Dim lEntries As New List(Of String)
        For Each KVP As KeyValuePair(Of String, String) In mCol
            lEntries.Add(KVP.Key & sPairDelim & KVP.Value)
        Next
        Return Join(lEntries.ToArray(), sDelim)
    End Function

    Public Function Exists(ByVal sKey As String) As Boolean
        Return mCol.ContainsKey(sKey)
    End Function

    Public Function Count() As Long
        Return mCol.Count
    End Function

    ''' <summary>
    ''' The value of the entry at index i, counted from 0 in the order of adding.
    ''' </summary>
    Public Function item(ByVal i As Long) As String
        Return mCol.Values.ElementAt(i)
    End Function

    Public Sub Clear()
        mCol.Clear()
    End Sub
End Class
