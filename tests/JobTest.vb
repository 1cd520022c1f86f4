<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the job tests: each test runs on a new company database in memory, filled by its own
''' rows, and saves documents through the example's RunAction as a user's save does.
''' </summary>
Public MustInherit Class JobTest
    Protected DocEntry As String

    Protected Sub New()
        Company.Open(":memory:", Program.SchemaSql())
    End Sub

    Protected Sub Sql(ByVal lsScript As String)
        Company.RunScript(lsScript)
    End Sub

    ''' <summary>Runs one action; the JSON may use ' for ".</summary>
    Protected Function Save(ByVal lsJson As String) As Integer
        Return Program.RunAction(lsJson.Replace("'"c, """"c), DocEntry)
    End Function

    ''' <summary>Runs the actions under the named culture, then restores the current one; returns their results.</summary>
    Protected Function SaveUnder(ByVal lsCulture As String, ByVal ParamArray laJson() As String) As Integer()
        Dim loCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo(lsCulture)
        Try
            Return laJson.Select(Function(j) Save(j)).ToArray()
        Finally
            Globalization.CultureInfo.CurrentCulture = loCulture
        End Try
    End Function

    ''' <summary>The rows of a query, each as its values joined by "|".</summary>
    Protected Function Rows(ByVal lsSql As String) As List(Of String)
        Dim loDt As DataTable = Company.CreateBusinessObject("T").GetDataTable("T")
        loDt.ExecuteQuery(lsSql)
        Dim loRows As New List(Of String)
        For i As Integer = 0 To loDt.Rows.Count - 1
            Dim loValues As New List(Of String)
            For j As Integer = 0 To loDt.Columns.Count - 1
                loValues.Add(CStr(loDt.GetValue(j, i)))
            Next
            loRows.Add(String.Join("|", loValues))
        Next
        Return loRows
    End Function

    Protected Function Value(ByVal lsSql As String) As String
        Dim loRows As List(Of String) = Rows(lsSql)
        Return If(loRows.Count = 0, Nothing, loRows(0))
    End Function

    Protected ReadOnly Property Messages As List(Of String)
        Get
            Return Company.Messages
        End Get
    End Property
End Class
