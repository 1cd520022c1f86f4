''' <summary>
''' Helpers shared by the extension classes.
''' </summary>
Public Module Methods
    ''' <summary>
    ''' Runs the query on the table, calls loOnRows when it returned rows, then clears the table so
    ''' its rows cannot be read as rows of a later query.
    ''' </summary>
    Public Sub ExecuteSql(ByVal loDt As DataTable, ByVal lsSql As String, ByVal loOnRows As Action)
        loDt.ExecuteQuery(lsSql)
        If loDt.Rows.Count > 0 Then
            loOnRows()
        End If
        loDt.Clear()
    End Sub
End Module
