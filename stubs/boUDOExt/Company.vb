' Stand-in for the ERP host's session and company database (the host and its SQL Server database
' can't be had here): one SQLite connection, the messages the host shows, the tables behind each
' object, and the T-SQL rewrites that ../shared/design.md lists, and no others.

''' <summary>The company database and the host's side: opening it, creating documents, messages.</summary>
Public NotInheritable Class Company
    Private Shared moConn As SqliteConnection

    ''' <summary>Every message and error shown, as "E|W|S code text", oldest first.</summary>
    Public Shared ReadOnly Property Messages As New List(Of String)

    ''' <summary>
    ''' Opens the company database at lsPath (":memory:" for one in memory). A new database gets the
    ''' host's tables first, then each of the given scripts.
    ''' </summary>
    Public Shared Sub Open(ByVal lsPath As String, ByVal ParamArray laScripts() As String)
        Dim lbNew As Boolean = lsPath = ":memory:" OrElse Not IO.File.Exists(lsPath)
        If moConn IsNot Nothing Then moConn.Dispose()
        moConn = New SqliteConnection("Data Source=" & lsPath)
        moConn.Open()
        Messages.Clear()
        If lbNew Then
            Using loReader As New IO.StreamReader(GetType(Company).Assembly.GetManifestResourceStream("boUDOExt.Company.sql"))
                RunScript(loReader.ReadToEnd())
            End Using
            For Each lsScript As String In laScripts
                RunScript(lsScript)
            Next
        End If
    End Sub

    ''' <summary>Runs SQLite text as it is, as the host's own screens would enter master data.</summary>
    Public Shared Sub RunScript(ByVal lsSql As String)
        Using loCmd As New SqliteCommand(lsSql, moConn)
            loCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Creates a document of an object code, with its extension class when OUDO names one.</summary>
    Public Shared Function CreateBusinessObject(ByVal lsCode As String) As BusinessObject
        Dim loBo As New BusinessObject(lsCode)
        Dim loRes = Query("select ExtName from OUDO where Code = @c", New Dictionary(Of String, Object) From {{"@c", lsCode}})
        Dim lsExt As String = If(loRes.Rows.Count > 0, loRes.Rows(0)(0).ToString(), "")
        If lsExt <> "" Then
            Dim loExt As UDOExt = CType(Activator.CreateInstance(Type.GetType(lsExt, True)), UDOExt)
            loBo.Attach(loExt)
        End If
        Return loBo
    End Function

    ''' <summary>Writes one message line to standard output and keeps it.</summary>
    Friend Shared Sub Say(ByVal liLevel As Integer, ByVal lsCode As String, ByVal lsText As String)
        Dim lsLine As String = ChrW(liLevel) & " " & lsCode & " " & lsText
        Messages.Add(lsLine)
        Console.WriteLine(lsLine)
    End Sub

    ''' <summary>
    ''' Table of an object's offset: 1 is @CODE, n >= 12 is @ + CODE less its last character + (n - 11).
    ''' Host objects 22 and 112 are purchase orders (OPOR/POR1) and drafts (ODRF/DRF1).
    ''' </summary>
    Friend Shared Function TableOf(ByVal lsCode As String, ByVal liOffset As Integer) As String
        If lsCode = "22" Then Return If(liOffset = 1, "OPOR", "POR1")
        If lsCode = "112" Then Return If(liOffset = 1, "ODRF", "DRF1")
        If liOffset = 1 Then Return "@" & lsCode
        Return "@" & lsCode.Substring(0, lsCode.Length - 1) & (liOffset - 11).ToString()
    End Function

    Friend Shared Function TableExists(ByVal lsTable As String) As Boolean
        Return Columns(lsTable).Count > 0
    End Function

    ''' <summary>The columns of a table; none when it does not exist.</summary>
    Friend Shared Function Columns(ByVal lsTable As String) As HashSet(Of String)
        Dim loCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each loRow In Query("select name from pragma_table_info(@t)", New Dictionary(Of String, Object) From {{"@t", lsTable}}).Rows
            loCols.Add(loRow(0).ToString())
        Next
        Return loCols
    End Function

    ''' <summary>Creates the table and the columns that are missing; keys are integers, the rest text.</summary>
    Friend Shared Sub EnsureColumns(ByVal lsTable As String, ByVal loFields As IEnumerable(Of String))
        Dim loCols As HashSet(Of String) = Columns(lsTable)
        For Each lsField As String In loFields
            If loCols.Contains(lsField) Then Continue For
            Dim lsType As String = If(Regex.IsMatch(lsField, "^(DocEntry|DocNum|LineId)$", RegexOptions.IgnoreCase), "INTEGER", "TEXT")
            If loCols.Count = 0 Then
                Execute("create table [" & lsTable & "] ([" & lsField & "] " & lsType & ")", Nothing)
            Else
                Execute("alter table [" & lsTable & "] add column [" & lsField & "] " & lsType, Nothing)
            End If
            loCols.Add(lsField)
        Next
    End Sub

    ''' <summary>Runs one SQLite statement with parameters; Nothing when it returns no rows.</summary>
    Friend Shared Function Execute(ByVal lsSql As String, ByVal loParams As Dictionary(Of String, Object)) As QueryResult
        Using loCmd As New SqliteCommand(lsSql, moConn)
            If loParams IsNot Nothing Then
                For Each loPair In loParams
                    If lsSql.IndexOf(loPair.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        loCmd.Parameters.AddWithValue(loPair.Key, If(loPair.Value, DBNull.Value))
                    End If
                Next
            End If
            Using loReader As SqliteDataReader = loCmd.ExecuteReader()
                If loReader.FieldCount = 0 Then Return Nothing
                Dim loRes As New QueryResult
                For i As Integer = 0 To loReader.FieldCount - 1
                    loRes.Names.Add(loReader.GetName(i))
                Next
                While loReader.Read()
                    Dim laRow(loReader.FieldCount - 1) As Object
                    For i As Integer = 0 To loReader.FieldCount - 1
                        laRow(i) = If(loReader.IsDBNull(i), "", loReader.GetValue(i))
                    Next
                    loRes.Rows.Add(laRow)
                End While
                Return loRes
            End Using
        End Using
    End Function

    Friend Shared Function Query(ByVal lsSql As String, ByVal loParams As Dictionary(Of String, Object)) As QueryResult
        Return If(Execute(lsSql, loParams), New QueryResult)
    End Function

    ''' <summary>
    ''' Runs the T-SQL text that the classes send: split into statements with ScriptDom and run in
    ''' order after the rewrites of design.md. Returns the rows of the last statement that returns rows.
    ''' </summary>
    Friend Shared Function RunTSql(ByVal lsSql As String) As QueryResult
        Dim loErrors As IList(Of ParseError) = Nothing
        Dim loScript As TSqlScript = CType(New TSql160Parser(True).Parse(New IO.StringReader(lsSql.Replace(ChrW(&H3000), " "c)), loErrors), TSqlScript)
        If loErrors.Count > 0 Then Throw New Exception("Incorrect syntax: " & loErrors(0).Message)
        Dim loTokens As IList(Of TSqlParserToken) = loScript.ScriptTokenStream
        Dim loParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim loTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim loResult As QueryResult = Nothing
        Try
            For Each loBatch As TSqlBatch In loScript.Batches
                For Each loStmt As TSqlStatement In loBatch.Statements
                    Dim loRes As QueryResult = Nothing
                    If TypeOf loStmt Is DeclareVariableStatement Then
                        ' Scalar declares become bound parameters of the statements after them.
                        For Each loDecl As DeclareVariableElement In CType(loStmt, DeclareVariableStatement).Declarations
                            loParams(loDecl.VariableName.Value) = LiteralValue(loDecl.Value, loParams)
                        Next
                    ElseIf TypeOf loStmt Is DeclareTableVariableStatement Then
                        ' A table variable becomes a temporary table, dropped after the batch.
                        Dim lsName As String = CType(loStmt, DeclareTableVariableStatement).Body.VariableName.Value
                        Dim liOpen As Integer = loStmt.FirstTokenIndex
                        While loTokens(liOpen).TokenType <> TSqlTokenType.LeftParenthesis
                            liOpen += 1
                        End While
                        loTables.Add(lsName)
                        Execute("create temp table [" & lsName & "] " & TextOf(loTokens, liOpen, loStmt.LastTokenIndex, loTables, Nothing), Nothing)
                    ElseIf TypeOf loStmt Is ExecuteStatement Then
                        loRes = RunProcedure(CType(loStmt, ExecuteStatement), loParams)
                    Else
                        loRes = Execute(StatementText(loStmt, loTokens, loTables), loParams)
                    End If
                    If loRes IsNot Nothing Then loResult = loRes
                Next
            Next
        Finally
            For Each lsName As String In loTables
                Execute("drop table if exists temp.[" & lsName & "]", Nothing)
            Next
        End Try
        Return loResult
    End Function

    ''' <summary>A statement's text; select top N becomes limit N.</summary>
    Private Shared Function StatementText(ByVal loStmt As TSqlStatement, ByVal loTokens As IList(Of TSqlParserToken), ByVal loTables As HashSet(Of String)) As String
        Dim loSelect As SelectStatement = TryCast(loStmt, SelectStatement)
        Dim loSpec As QuerySpecification = If(loSelect Is Nothing, Nothing, TryCast(loSelect.QueryExpression, QuerySpecification))
        If loSpec IsNot Nothing AndAlso loSpec.TopRowFilter IsNot Nothing Then
            Dim loTop As TopRowFilter = loSpec.TopRowFilter
            Return TextOf(loTokens, loStmt.FirstTokenIndex, loStmt.LastTokenIndex, loTables, loTop).TrimEnd(";"c, " "c) &
                " limit " & TextOf(loTokens, loTop.Expression.FirstTokenIndex, loTop.Expression.LastTokenIndex, loTables, Nothing)
        End If
        Return TextOf(loTokens, loStmt.FirstTokenIndex, loStmt.LastTokenIndex, loTables, Nothing)
    End Function

    ''' <summary>
    ''' Token text with the rewrites: dbo. prefixes go, isnull( becomes ifnull(, table variables
    ''' name their temporary tables; the tokens of loSkip are left out.
    ''' </summary>
    Private Shared Function TextOf(ByVal loTokens As IList(Of TSqlParserToken), ByVal liFrom As Integer, ByVal liTo As Integer, ByVal loTables As HashSet(Of String), ByVal loSkip As TSqlFragment) As String
        Dim loSb As New StringBuilder
        Dim i As Integer = liFrom
        While i <= liTo
            Dim lsText As String = loTokens(i).Text
            If loSkip IsNot Nothing AndAlso i >= loSkip.FirstTokenIndex AndAlso i <= loSkip.LastTokenIndex Then
                lsText = ""
            ElseIf (lsText.Equals("dbo", StringComparison.OrdinalIgnoreCase) OrElse lsText.Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) AndAlso
                i < liTo AndAlso loTokens(i + 1).TokenType = TSqlTokenType.Dot Then
                lsText = ""
                i += 1
            ElseIf lsText.Equals("isnull", StringComparison.OrdinalIgnoreCase) AndAlso i < liTo AndAlso loTokens(i + 1).TokenType = TSqlTokenType.LeftParenthesis Then
                lsText = "ifnull"
            ElseIf loTokens(i).TokenType = TSqlTokenType.Variable AndAlso loTables.Contains(lsText) Then
                lsText = "[" & lsText & "]"
            End If
            loSb.Append(lsText)
            i += 1
        End While
        Return loSb.ToString()
    End Function

    ''' <summary>exec NAME args, or NAME args: the stand-in procedure of that name, its arguments as @p1, @p2, ...</summary>
    Private Shared Function RunProcedure(ByVal loStmt As ExecuteStatement, ByVal loParams As Dictionary(Of String, Object)) As QueryResult
        Dim loProc As ExecutableProcedureReference = CType(loStmt.ExecuteSpecification.ExecutableEntity, ExecutableProcedureReference)
        Dim lsName As String = loProc.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
        Dim loBody = Query("select Body from StandInProcedure where Name = @n", New Dictionary(Of String, Object) From {{"@n", lsName}})
        If loBody.Rows.Count = 0 Then Throw New Exception("Could not find stored procedure '" & lsName & "'.")
        Dim loArgs As New Dictionary(Of String, Object)
        For i As Integer = 0 To loProc.Parameters.Count - 1
            loArgs("@p" & (i + 1).ToString()) = LiteralValue(loProc.Parameters(i).ParameterValue, loParams)
        Next
        Return Execute(loBody.Rows(0)(0).ToString(), loArgs)
    End Function

    Private Shared Function LiteralValue(ByVal loExpr As ScalarExpression, ByVal loParams As Dictionary(Of String, Object)) As Object
        If TypeOf loExpr Is IntegerLiteral Then Return Long.Parse(CType(loExpr, Literal).Value, CultureInfo.InvariantCulture)
        If TypeOf loExpr Is NumericLiteral Then Return Double.Parse(CType(loExpr, Literal).Value, CultureInfo.InvariantCulture)
        If TypeOf loExpr Is NullLiteral Then Return Nothing
        If TypeOf loExpr Is VariableReference Then Return loParams(CType(loExpr, VariableReference).Name)
        Return CType(loExpr, Literal).Value
    End Function
End Class

''' <summary>Column names and rows of one result.</summary>
Friend Class QueryResult
    Public ReadOnly Names As New List(Of String)
    Public ReadOnly Rows As New List(Of Object())
End Class
