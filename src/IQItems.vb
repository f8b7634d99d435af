''' <summary>
''' Reads item data through ADO recordsets opened on db2. It can list the item IDs that have a row
''' for a given field in ¯fYesNo or ¯fText, list items modified since a date, find one item by a
''' text value, and read a single text or yes/no value together with its Modified date. Each method
''' builds its SQL by joining its arguments into the string, then opens its own recordset, copies
''' the rows into a Collection or IQItem and closes the recordset. No method depends on another
''' having been called first.
''' </summary>
Public Class IQItems

    Dim mCol As Collection

    Public Sub New()
        mCol = New Collection
    End Sub

    ''' <summary>
    ''' Returns the ItemID values in a Collection, each keyed "ID" plus the ID, so item 7 gets the
    ''' key "ID7". With no rows the Collection is empty. Collection.Add throws on a duplicate key,
    ''' so two rows with the same ItemID end the call with an exception, and no Try guards this
    ''' method.
    ''' </summary>
    Public Function GetItemsbyYNField(ByVal FID As Long) As Collection

        Dim myValue As Long
        Dim myCol As New Collection
        Dim rs As New ADODB.Recordset
        Dim sSQL As String

        sSQL = "SELECT ItemID from ¯fYesNo WHERE FieldID=" & FID
        rs.Open(sSQL, db2, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        ' MoveFirst is called only when a row exists, because ADO raises an error on MoveFirst
        ' over an empty recordset.
        If (rs.EOF = False) Then
            rs.MoveFirst()
        End If

        Do While Not (rs.EOF)
            myValue = rs.Fields("ItemID").Value
            myCol.Add(myValue, "ID" & myValue)
            rs.MoveNext()
        Loop
        rs.Close()

        Return myCol

    End Function

    Public Function GetUpdatedItems(ByVal dSince As Date) As Collection

        Dim sSQL As String
        Dim sDate As String
        Dim myItem As IQItem
        Dim myCol As New Collection
        Dim rs As New ADODB.Recordset

        ' The backslashes make / and : literal, so the current culture's separators are not
        ' substituted. The result then goes between the # delimiters in the query.
        sDate = Format(dSince, "MM\/dd\/yyyy HH\:mm\:ss") 'Microsoft Access requires a special date format 
        sSQL = "SELECT ¯Items.ID, ¯Items.ModifiedValue FROM ¯Items INNER JOIN ¯fYesNo On ¯Items.ID = ¯fYesNo.ItemID "

        ' Only items that have a ¯fYesNo row with FieldID 145 pass the join, and the ORDER BY puts
        ' the most recently modified items first.
        sSQL = sSQL & "WHERE(((¯Items.ModifiedValue) > #" & sDate & "#) And ((¯fYesNo.FieldID)= 145)) "

        sSQL = sSQL & "ORDER BY ¯Items.ModifiedValue DESC;"


        Try

        rs.Open(sSQL, db2, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        ' Any failure while opening or reading falls to the Catch, and the Collection is returned
        ' holding whatever items were added before the failure.
        If (rs.State > ADODB.ObjectStateEnum.adStateClosed) Then

            If (rs.EOF = False) Then
                rs.MoveFirst()
            End If

            Do While Not (rs.EOF)
                    myItem = New IQItem

                    myItem.ID = rs.Fields("ID").Value
                    myItem.ItemLastMod = rs.Fields("ModifiedValue").Value
                    myCol.Add(myItem, "ID" & myItem.ID)
                    rs.MoveNext()
            Loop
            rs.Close()

        End If

        Catch ex As Exception
            'Could not open rs
        End Try

        Return myCol

    End Function

    ''' <summary>
    ''' Works like GetItemsbyYNField, but reads from ¯fText, with the same key scheme and the same
    ''' duplicate-key behaviour.
    ''' </summary>
    Public Function GetItemsbyTextField(ByVal FID As Long) As Collection

        Dim myValue As Long
        Dim myCol As New Collection
        Dim rs As New ADODB.Recordset
        Dim sSQL As String

        sSQL = "SELECT ItemID from ¯fText WHERE FieldID=" & FID
        rs.Open(sSQL, db2, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If (rs.EOF = False) Then
            rs.MoveFirst()
        End If

        Do While Not (rs.EOF)
            myValue = rs.Fields("ItemID").Value
            myCol.Add(myValue, "ID" & myValue)
            rs.MoveNext()
        Loop
        rs.Close()

        Return myCol

    End Function


    Public Function GetItembyGuid(ByVal sGuid As String) As IQItem

        Dim myItem As IQItem

        ' Searches the text field ENGuidFID, so an unmatched Guid gives an IQItem whose ID is 0.
        myItem = GetItembyTextValue(ENGuidFID, sGuid)

        Return myItem
    End Function


    ''' <summary>
    ''' Returns a new IQItem holding the first matching ItemID. When no row matches or the query
    ''' fails, ID stays 0, which is how a missing item shows to callers.
    ''' </summary>
    Public Function GetItembyTextValue(ByVal FID As Long, ByVal sText As String) As IQItem

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        Dim myItem As New IQItem

        myItem.ID = 0
        ' Each single quote in sText is doubled, so it's becomes it''s inside the quoted SQL
        ' literal.
        sSQL = "SELECT ItemID FROM ¯fText WHERE ((FieldID=" & FID & ") And (Value = '" & Replace(sText, "'", "''") & "'));"

        Try

            rs.Open(sSQL, db2, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            If (rs.EOF = False) Then
                rs.MoveFirst()
                myItem.ID = rs.Fields("ItemID").Value

            End If
            rs.Close()

        Catch ex As Exception
            'No Item with this value
        End Try

        Return myItem

    End Function

    Public Function ReadText(ByVal FID As Long, ByVal ItemID As Long, ByRef ValDate As Date) As String

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        Dim sValue As String

        ReadText = ""
        sSQL = "SELECT Value, Modified FROM ¯fText WHERE ((ItemID=" & ItemID & ") AND (FieldID=" & FID & "));"

        Try
            sValue = ""
            ' These defaults are returned when no row matches or an error occurs: an empty string,
            ' and a ValDate 10000 days before now.
            ValDate = Now().AddDays(-10000)
            rs.Open(sSQL, db2, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            If (rs.EOF = False) Then
                rs.MoveFirst()
                sValue = rs.Fields(0).Value
                ValDate = rs.Fields(1).Value

            End If
            rs.Close()

        Catch ex As Exception
            'Error Here
        End Try

        ReadText = sValue

    End Function

    ''' <summary>
    ''' Works like ReadText against ¯fYesNo and returns False when no row is found. ValDate is not
    ''' reset first, so it keeps the caller's value unless a row is read.
    ''' </summary>
    Public Function ReadYesNo(ByVal FID As Long, ByVal ItemID As Long, ByRef ValDate As Date) As Boolean

        Dim rs As New ADODB.Recordset
        Dim sSQL As String
        Dim myVal As Boolean

        ReadYesNo = False
        sSQL = "SELECT Value, Modified FROM ¯fYesNo WHERE ((ItemID=" & ItemID & ") AND (FieldID=" & FID & "));"

        Try
            myVal = False
            rs.Open(sSQL, db2, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            If (rs.EOF = False) Then
                rs.MoveFirst()
                myVal = rs.Fields(0).Value
                ValDate = rs.Fields(1).Value

            End If
            rs.Close()

        Catch ex As Exception
            'Error Here
        End Try

        ReadYesNo = myVal

    End Function


End Class
