' Stand-in for the host's business object (the host and boUDOExt can't be had here): one document
' of an object code, its gates, saving and loading in the SQLite company database, and the events
' it raises on its extension class.

Public Class BusinessObject
    Private ReadOnly msCode As String
    Private moExt As UDOExt
    Private msKey As String
    Private ReadOnly moDags As New Dictionary(Of String, DataAccessGate)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property DataTables As New DataTables

    Friend Sub New(ByVal lsCode As String)
        msCode = lsCode
        GetDAG(1).SetRecordsCount(1)
    End Sub

    ''' <summary>Hands this document to its extension and raises OnLoad.</summary>
    Friend Sub Attach(ByVal loExt As UDOExt)
        moExt = loExt
        loExt.MyBusinessObject = Me
        loExt.Raise("Load", True, True, 0)
    End Sub

    Public Function CreateBusinessObject(ByVal lsCode As String) As BusinessObject
        Return Company.CreateBusinessObject(lsCode)
    End Function

    Public Function GetDAG(ByVal liOffset As Integer) As DataAccessGate
        Return GetDAG(msCode, liOffset)
    End Function

    ''' <summary>This document's gate on the table of that object's offset, loaded when first asked.</summary>
    Public Function GetDAG(ByVal lsCode As String, ByVal liOffset As Integer) As DataAccessGate
        Dim lsTable As String = Company.TableOf(lsCode, liOffset)
        Dim loDag As DataAccessGate = Nothing
        If Not moDags.TryGetValue(lsTable, loDag) Then
            loDag = New DataAccessGate(lsTable, False)
            moDags.Add(lsTable, loDag)
            Dim loCols As HashSet(Of String) = Company.Columns(lsTable)
            If msKey IsNot Nothing AndAlso loCols.Contains("DocEntry") AndAlso loCols.Contains("Object") Then
                loDag.Load(Company.Query("select * from [" & lsTable & "] where DocEntry = @e and Object = @o order by rowid",
                                         New Dictionary(Of String, Object) From {{"@e", msKey}, {"@o", msCode}}))
            End If
        End If
        Return loDag
    End Function

    Public Function GetValue(ByVal lsField As String, ByVal liOffset As Integer, ByVal liRow As Integer) As String
        Return GetDAG(liOffset).GetValue(lsField, liRow)
    End Function

    Public Sub SetValue(ByVal lsField As String, ByVal lsValue As String, ByVal liOffset As Integer, ByVal liRow As Integer)
        GetDAG(liOffset).SetValue(lsField, lsValue, liRow)
    End Sub

    Public Function GetDataTable(ByVal lsUid As String) As DataTable
        Return If(DataTables.Exists(lsUid), DataTables.Item(lsUid), DataTables.Add(lsUid))
    End Function

    Public Sub Message(ByVal lsCode As String, ByVal lsText As String, Optional ByVal loArgs As Object = Nothing, Optional ByVal liLevel As et_WarningLevel = et_WarningLevel.et_WL_Error)
        Company.Say(liLevel, lsCode, lsText)
    End Sub

    ''' <summary>Loads the header by DocEntry: 0 when found, -1 when not.</summary>
    Public Function GetByKey(ByVal lsKey As String, ByVal liOffset As Integer) As Integer
        Dim lsTable As String = Company.TableOf(msCode, liOffset)
        If Not Company.Columns(lsTable).Contains("DocEntry") Then Return -1
        Dim loRes = Company.Query("select * from [" & lsTable & "] where DocEntry = @e", New Dictionary(Of String, Object) From {{"@e", lsKey}})
        If loRes.Rows.Count = 0 Then Return -1
        moDags.Clear()
        msKey = Nothing
        Dim loHead As DataAccessGate = GetDAG(liOffset)
        loHead.Load(loRes)
        msKey = loHead.GetValue("DocEntry", 0)
        Return 0
    End Function

    ''' <summary>Adds the document with the next DocEntry of its table.</summary>
    Public Function Add(ByVal lbTrigger As Boolean) As Integer
        Return Act("Add", lbTrigger, Sub()
                                         Dim lsTable As String = Company.TableOf(msCode, 1)
                                         Dim lsNext As String = "1"
                                         If Company.Columns(lsTable).Contains("DocEntry") Then
                                             lsNext = Company.Query("select ifnull(max(DocEntry), 0) + 1 from [" & lsTable & "]", Nothing).Rows(0)(0).ToString()
                                         End If
                                         GetDAG(1).SetValue("DocEntry", lsNext, 0)
                                         GetDAG(1).SetValue("DocNum", lsNext, 0)
                                         msKey = lsNext
                                         Write()
                                     End Sub)
    End Function

    Public Function Update(ByVal lbTrigger As Boolean) As Integer
        Return Act("Update", lbTrigger, AddressOf Write)
    End Function

    ''' <summary>The host's cancel: the header gets Canceled "Y".</summary>
    Public Function Cancel(ByVal lbTrigger As Boolean) As Integer
        Return Act("Cancel", lbTrigger, Sub()
                                            GetDAG(1).SetValue("Canceled", "Y", 0)
                                            Write()
                                        End Sub)
    End Function

    Public Sub ReleaseObject()
        If moExt IsNot Nothing Then moExt.MyBusinessObject = Nothing
        moExt = Nothing
    End Sub

    ''' <summary>
    ''' One action is one transaction: it runs inside a savepoint (nested for the documents that handlers
    ''' save meanwhile), released when it returns 0 and rolled back when it is cancelled or throws.
    ''' </summary>
    Private Function Act(ByVal lsAction As String, ByVal lbTrigger As Boolean, ByVal loWrite As Action) As Integer
        Company.Execute("savepoint act", Nothing)
        Dim liResult As Integer = Run(lsAction, lbTrigger, loWrite)
        If liResult <> 0 Then Company.Execute("rollback to act", Nothing)
        Company.Execute("release act", Nothing)
        Return liResult
    End Function

    ''' <summary>
    ''' With lbTrigger, raises OnIsValid(True) and On&lt;Action&gt;(True); only if BubbleEvent stays True is
    ''' the document written, then On&lt;Action&gt;(False), and what that handler changed is written too.
    ''' Returns 0, or the ErrorID the handlers set (-1 where they cancelled without one, or an exception escaped).
    ''' </summary>
    Private Function Run(ByVal lsAction As String, ByVal lbTrigger As Boolean, ByVal loWrite As Action) As Integer
        Dim lbBubble As Boolean = True
        Dim liError As Integer = 0
        Dim loExt As UDOExt = If(lbTrigger, moExt, Nothing)
        Try
            If loExt IsNot Nothing Then
                loExt.Raise("IsValid", True, lbBubble, liError)
                If lbBubble Then loExt.Raise(lsAction, True, lbBubble, liError)
                If Not lbBubble Then Return If(liError <> 0, liError, -1)
            End If
            loWrite()
            If loExt IsNot Nothing Then loExt.Raise(lsAction, False, lbBubble, liError)
            If loExt IsNot Nothing AndAlso lbBubble Then Write()
        Catch ex As Exception
            Company.Say(et_WarningLevel.et_WL_Error, msCode, ex.Message)
            Return -1
        End Try
        Return If(lbBubble, 0, If(liError <> 0, liError, -1))
    End Function

    ''' <summary>
    ''' Writes the header and every gate handed out: rows get the DocEntry unless they carry their own,
    ''' LineId = position + 1 when empty, and Object = this object code. Missing tables and columns are
    ''' created; "" is stored as NULL.
    ''' </summary>
    Private Sub Write()
        For Each loDag As DataAccessGate In moDags.Values
            If loDag.IsQuery Then Continue For
            Dim lbHead As Boolean = loDag Is GetDAG(1)
            For i As Integer = 0 To loDag.Rows.Count - 1
                Dim loRow = loDag.Rows(i)
                If loRow.GetValueOrDefault("DocEntry", "") = "" Then loRow("DocEntry") = msKey
                If Not lbHead AndAlso loRow.GetValueOrDefault("LineId", "") = "" Then loRow("LineId") = (i + 1).ToString()
                loRow("Object") = msCode
            Next
            Dim loCols As HashSet(Of String) = Company.Columns(loDag.Table)
            If loCols.Contains("DocEntry") AndAlso (lbHead OrElse loCols.Contains("Object")) Then
                Company.Execute("delete from [" & loDag.Table & "] where DocEntry = @e" & If(lbHead, "", " and Object = @o"),
                                New Dictionary(Of String, Object) From {{"@e", msKey}, {"@o", msCode}})
            End If
            For Each loRow In loDag.Rows
                Company.EnsureColumns(loDag.Table, loRow.Keys)
                Dim loParams As New Dictionary(Of String, Object)
                Dim loNames As New List(Of String)
                For Each loPair In loRow
                    loNames.Add("[" & loPair.Key & "]")
                    loParams("@v" & loParams.Count.ToString()) = If(loPair.Value = "", Nothing, loPair.Value)
                Next
                Company.Execute("insert into [" & loDag.Table & "] (" & String.Join(", ", loNames) & ") values (" & String.Join(", ", loParams.Keys) & ")", loParams)
            Next
        Next
    End Sub
End Class
