''' <summary>
''' The host's part: opens the company database (a new one gets the host's tables and the module's
''' Schema.sql), runs each .sql file as it is and each .json file as one user action, with bTrigger
''' True as a user's save does. Prints every message, then the result and the DocEntry.
''' </summary>
Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Console.OutputEncoding = Encoding.UTF8
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: dotnet run --project example -- company.db FILE...")
            Return 2
        End If
        Company.Open(args(0), SchemaSql())
        For Each lsFile As String In args.Skip(1)
            If lsFile.EndsWith(".sql", StringComparison.OrdinalIgnoreCase) Then
                Company.RunScript(File.ReadAllText(lsFile))
            Else
                Dim lsDocEntry As String = ""
                Dim liResult As Integer = RunAction(File.ReadAllText(lsFile), lsDocEntry)
                Console.WriteLine("result: " & liResult.ToString())
                Console.WriteLine("DocEntry: " & lsDocEntry)
            End If
        Next
        Return 0
    End Function

    ''' <summary>The module's tables and registration rows, shipped in the Q0040 assembly.</summary>
    Public Function SchemaSql() As String
        Using loReader As New StreamReader(GetType(Q0040.Q0160).Assembly.GetManifestResourceStream("Q0040.Schema.sql"))
            Return loReader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' One action on one document, e.g. {"object":"Q0130","action":"update","key":"1","dags":{"1":[{"U_UpType":"1"}]}}.
    ''' "dags" maps an offset, or CODE/offset, to rows; on update the given header fields overwrite the
    ''' loaded ones and a given child gate replaces its rows.
    ''' </summary>
    Public Function RunAction(ByVal lsJson As String, ByRef lsDocEntry As String) As Integer
        Using loDoc As JsonDocument = JsonDocument.Parse(lsJson)
            Dim loRoot As JsonElement = loDoc.RootElement
            Dim lsAction As String = loRoot.GetProperty("action").GetString()
            Dim loBo As BusinessObject = Company.CreateBusinessObject(loRoot.GetProperty("object").GetString())
            Dim loValue As JsonElement
            If lsAction <> "add" Then
                Dim liFound As Integer = loBo.GetByKey(Text(loRoot.GetProperty("key")), 1)
                If liFound <> 0 Then Return liFound
            End If
            If loRoot.TryGetProperty("dags", loValue) Then
                For Each loGate As JsonProperty In loValue.EnumerateObject()
                    Dim laName() As String = loGate.Name.Split("/"c)
                    Dim loDag As DataAccessGate = If(laName.Length = 2, loBo.GetDAG(laName(0), CInt(laName(1))), loBo.GetDAG(CInt(laName(0))))
                    Dim loRows As List(Of JsonElement) = loGate.Value.EnumerateArray().ToList()
                    If laName.Length = 1 AndAlso laName(0) = "1" Then
                        loRows = loRows.Take(1).ToList()
                    Else
                        loDag.SetRecordsCount(loRows.Count, False)
                    End If
                    For i As Integer = 0 To loRows.Count - 1
                        For Each loField As JsonProperty In loRows(i).EnumerateObject()
                            loDag.SetValue(loField.Name, Text(loField.Value), i)
                        Next
                    Next
                Next
            End If
            Dim liResult As Integer
            Select Case lsAction
                Case "add" : liResult = loBo.Add(True)
                Case "update" : liResult = loBo.Update(True)
                Case "cancel" : liResult = loBo.Cancel(True)
                Case Else : Throw New ArgumentException("action must be add, update or cancel: " & lsAction)
            End Select
            lsDocEntry = loBo.GetDAG(1).GetValue("DocEntry", 0)
            Return liResult
        End Using
    End Function

    Private Function Text(ByVal loValue As JsonElement) As String
        Return If(loValue.ValueKind = JsonValueKind.String, loValue.GetString(), loValue.GetRawText())
    End Function
End Module
