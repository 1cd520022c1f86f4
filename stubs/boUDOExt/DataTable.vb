' Stand-in for the host framework's query tables (boUDOExt can't be had here): named tables that
' run T-SQL on the SQLite company database through Company.RunTSql.

''' <summary>The named DataTables of one business object.</summary>
Public Class DataTables
    Private ReadOnly moTables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    Public Function Exists(ByVal lsUid As String) As Boolean
        Return moTables.ContainsKey(lsUid)
    End Function

    Public Function Item(ByVal lsUid As String) As DataTable
        Return moTables(lsUid)
    End Function

    Public Function Add(ByVal lsUid As String) As DataTable
        Dim loDt As New DataTable(lsUid)
        moTables.Add(lsUid, loDt)
        Return loDt
    End Function

    Public Sub Remove(ByVal lsUid As String)
        moTables.Remove(lsUid)
    End Sub
End Class

''' <summary>The result of the last query; NULL reads "".</summary>
Public Class DataTable
    Private moResult As New QueryResult

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Rows As New DataRows(Me)
    Public ReadOnly Property Columns As New DataColumns(Me)

    Friend Sub New(ByVal lsUid As String)
        UniqueID = lsUid
    End Sub

    Friend ReadOnly Property Result As QueryResult
        Get
            Return moResult
        End Get
    End Property

    ''' <summary>Replaces the table with the rows of the last statement that returns rows.</summary>
    Public Sub ExecuteQuery(ByVal lsSql As String)
        moResult = If(Company.RunTSql(lsSql), New QueryResult)
        Rows.Offset = 0
    End Sub

    ''' <summary>A value by column name or index; the row defaults to Rows.Offset.</summary>
    Public Function GetValue(ByVal loColumn As Object, Optional ByVal liRow As Integer = -1) As Object
        Dim liCol As Integer
        If TypeOf loColumn Is String Then
            liCol = moResult.Names.FindIndex(Function(n) n.Equals(CStr(loColumn), StringComparison.OrdinalIgnoreCase))
            If liCol < 0 Then Throw New Exception("Column '" & CStr(loColumn) & "' not found in " & UniqueID)
        Else
            liCol = CInt(loColumn)
        End If
        If liRow < 0 Then liRow = Rows.Offset
        If liRow >= moResult.Rows.Count Then Return ""
        Return moResult.Rows(liRow)(liCol)
    End Function

    Public Sub Clear()
        moResult = New QueryResult
        Rows.Offset = 0
    End Sub
End Class

Public Class DataRows
    Private ReadOnly moTable As DataTable
    Public Property Offset As Integer

    Friend Sub New(ByVal loTable As DataTable)
        moTable = loTable
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moTable.Result.Rows.Count
        End Get
    End Property
End Class

Public Class DataColumns
    Private ReadOnly moTable As DataTable

    Friend Sub New(ByVal loTable As DataTable)
        moTable = loTable
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moTable.Result.Names.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal liIndex As Integer) As DataColumn
        Get
            Return New DataColumn(moTable.Result.Names(liIndex))
        End Get
    End Property
End Class

Public Class DataColumn
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal lsName As String)
        Name = lsName
    End Sub
End Class
