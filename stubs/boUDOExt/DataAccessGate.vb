' Stand-in for the host framework's data access gate (boUDOExt can't be had here): the rows of one
' table of a document, field names case-insensitive, a field never set reading "".

Public Class DataAccessGate
    Friend ReadOnly Table As String
    Friend ReadOnly Rows As New List(Of Dictionary(Of String, String))
    ''' <summary>True for a gate from Clone: it is only queried, never saved.</summary>
    Friend ReadOnly IsQuery As Boolean
    Private ReadOnly moConditions As New List(Of KeyValuePair(Of String, String))

    ''' <summary>The current row, used by the forms without a row index.</summary>
    Public Property Offset As Integer

    Friend Sub New(ByVal lsTable As String, ByVal lbQuery As Boolean)
        Table = lsTable
        IsQuery = lbQuery
    End Sub

    Friend Shared Function NewRow() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Function

    Public Function GetValue(ByVal lsField As String, Optional ByVal liRow As Integer = -1) As String
        If liRow < 0 Then liRow = Offset
        Dim lsValue As String = Nothing
        If liRow >= Rows.Count OrElse Not Rows(liRow).TryGetValue(lsField, lsValue) Then Return ""
        Return lsValue
    End Function

    Public Sub SetValue(ByVal lsField As String, ByVal lsValue As String, Optional ByVal liRow As Integer = -1)
        If liRow < 0 Then liRow = Offset
        If liRow >= Rows.Count Then Throw New IndexOutOfRangeException("Row " & liRow.ToString() & " of " & Table & " does not exist")
        Rows(liRow)(lsField) = If(lsValue, "")
    End Sub

    Public Function GetRecordsCount() As Integer
        Return Rows.Count
    End Function

    ''' <summary>Grows with empty rows or cuts from the end; lbKeep False empties the rows first.</summary>
    Public Sub SetRecordsCount(ByVal liCount As Integer, Optional ByVal lbKeep As Boolean = True)
        If Not lbKeep Then Rows.Clear()
        While Rows.Count < liCount
            Rows.Add(NewRow())
        End While
        If Rows.Count > liCount Then Rows.RemoveRange(liCount, Rows.Count - liCount)
    End Sub

    Public Sub RemoveRecord(ByVal liRow As Integer)
        If liRow >= 0 AndAlso liRow < Rows.Count Then Rows.RemoveAt(liRow)
    End Sub

    ''' <summary>
    ''' Indexes of the rows matching a filter of terms [Field]=value joined by "and": a number
    ''' compares numerically (an empty field counts as 0), "text" compares as text.
    ''' </summary>
    Public Function SelectRecords(ByVal lsFilter As String) As Integer()
        Dim loTerms = Regex.Split(lsFilter.Trim(), "\s+and\s+", RegexOptions.IgnoreCase).
            Select(Function(t) Regex.Match(t.Trim(), "^\[([^\]]+)\]\s*=\s*(.*)$")).ToList()
        Return Enumerable.Range(0, Rows.Count).Where(Function(r) loTerms.All(Function(m) Matches(GetValue(m.Groups(1).Value, r), m.Groups(2).Value.Trim()))).ToArray()
    End Function

    ''' <summary>The first matching row, or -1.</summary>
    Public Function SelectRecord(ByVal lsFilter As String) As Integer
        Dim laRows As Integer() = SelectRecords(lsFilter)
        Return If(laRows.Length > 0, laRows(0), -1)
    End Function

    Private Shared Function Matches(ByVal lsActual As String, ByVal lsWanted As String) As Boolean
        If lsWanted.Length >= 2 AndAlso lsWanted.StartsWith("""") AndAlso lsWanted.EndsWith("""") Then
            Return lsActual = lsWanted.Substring(1, lsWanted.Length - 2)
        End If
        Dim ldActual, ldWanted As Decimal
        Return (lsActual = "" OrElse Decimal.TryParse(lsActual, NumberStyles.Number, CultureInfo.InvariantCulture, ldActual)) AndAlso
            (lsWanted = "" OrElse Decimal.TryParse(lsWanted, NumberStyles.Number, CultureInfo.InvariantCulture, ldWanted)) AndAlso
            ldActual = ldWanted
    End Function

    ''' <summary>A gate on the same table that is never saved; with lbRows it starts with these rows.</summary>
    Public Function Clone(ByVal lbRows As Boolean) As DataAccessGate
        Dim loGate As New DataAccessGate(Table, True)
        If lbRows Then loGate.Rows.AddRange(Rows.Select(Function(r) New Dictionary(Of String, String)(r, StringComparer.OrdinalIgnoreCase)))
        Return loGate
    End Function

    Public Sub ClearAllConditions()
        moConditions.Clear()
    End Sub

    ''' <summary>Adds field = value; conditions are joined by AND.</summary>
    Public Sub AddStaticCondition(ByVal lsField As String, ByVal liOp As et_QRYOpType, ByVal lsValue As String, Optional ByVal liRel As et_QRYRelType = et_QRYRelType.qrt_NoRel)
        moConditions.Add(New KeyValuePair(Of String, String)(lsField, lsValue))
    End Sub

    ''' <summary>Fills the gate from its table by the conditions: 0 when rows were found, -1 when not.</summary>
    Public Function DoQuery() As Integer
        Rows.Clear()
        Offset = 0
        If Not Company.TableExists(Table) Then Return -1
        Dim loParams As New Dictionary(Of String, Object)
        Dim lsWhere As String = String.Join(" and ", moConditions.Select(Function(c, i) "[" & c.Key & "] = @c" & i.ToString()))
        For i As Integer = 0 To moConditions.Count - 1
            loParams("@c" & i.ToString()) = moConditions(i).Value
        Next
        Load(Company.Query("select * from [" & Table & "]" & If(lsWhere = "", "", " where " & lsWhere), loParams))
        Return If(Rows.Count > 0, 0, -1)
    End Function

    ''' <summary>Appends the rows of a result, every value as text.</summary>
    Friend Sub Load(ByVal loResult As QueryResult)
        For Each laValues As Object() In loResult.Rows
            Dim loRow = NewRow()
            For i As Integer = 0 To laValues.Length - 1
                loRow(loResult.Names(i)) = Convert.ToString(laValues(i), CultureInfo.InvariantCulture)
            Next
            Rows.Add(loRow)
        Next
    End Sub
End Class
