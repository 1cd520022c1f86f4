Imports boUDOExt

''' <summary>
''' Builds an inspection document from the receipt rows flagged U_QC = "Y" when U_UpType is
''' "CrApQcDoc", after an add or before an update.
''' </summary>
Public Class Q0E120
    Inherits UDOExt

    ''' <summary>
    ''' On add this runs only after the action; the update handler below runs only before it.
    ''' </summary>
    Private Sub Q0E120_OnAdd(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnAdd
        If BeforeAction = False Then
            Dim lsType As String
            lsType = MyBusinessObject.GetValue("U_UpType", et_ArrayOffset.Header, 0)
            If lsType = "CrApQcDoc" Then
                Try
                    CreateApQcOrder(BubbleEvent, ErrorID)
                    If BubbleEvent = False Then
                        MyBusinessObject.SetValue("U_UpType", "0", et_ArrayOffset.Header, 0)
                    End If
                Catch ex As Exception
                    ' Rethrowing with a bare Throw keeps the original stack trace. The Finally
                    ' still resets U_UpType before the exception leaves this handler. Exceptions
                    ' raised inside CreateApQcOrder's own Try never reach here, because that
                    ' method catches them itself.
                    Throw
                Finally
                    ' Runs on every path, so the flag is always back to "0" once this returns
                    ' or throws.
                    MyBusinessObject.SetValue("U_UpType", "0", et_ArrayOffset.Header, 0)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' This mirrors OnAdd but acts before the update. Setting BubbleEvent to False inside
    ''' CreateApQcOrder therefore stops the update itself, and anything changed on MyBusinessObject
    ''' here is part of what the update writes.
    ''' </summary>
    Private Sub Q0E120_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        ' on before actions
        If BeforeAction = True Then
            Dim lsType As String
            lsType = MyBusinessObject.GetValue("U_UpType", et_ArrayOffset.Header, 0)
            If lsType = "CrApQcDoc" Then
                Try
                    CreateApQcOrder(BubbleEvent, ErrorID)
                    If BubbleEvent = False Then
                        MyBusinessObject.SetValue("U_UpType", "0", et_ArrayOffset.Header, 0)
                    End If
                Catch ex As Exception
                    Throw
                Finally
                    ' On this before-update path the reset happens before the save. The record is
                    ' then written with U_UpType "0", so a later update rebuilds the inspection
                    ' only if the flag is set to "CrApQcDoc" again.
                    MyBusinessObject.SetValue("U_UpType", "0", et_ArrayOffset.Header, 0)
                End Try
            End If
        End If
    End Sub

    '根据收货创建报检
    Private Sub CreateApQcOrder(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        ' Created before the Try so the Finally can always release it.
        Dim oApQc As BusinessObject = MyBusinessObject.CreateBusinessObject("Q0100")
        Dim dagApQcH As DataAccessGate
        Dim dagApQcR As DataAccessGate
        Dim SqlItm As DataTable

        '批次信息(U_PdnLine, 批次行)
        Dim dicBatch As New SortedList(Of Integer, List(Of Integer))
        ' This is scratch storage, reused both to build each group in the batch loop and to read a
        ' group back in the row loop.
        Dim lisBatchLine As New List(Of Integer)
        ' Two loops share this variable. The batch loop fills it from U_PreRecLine and the row
        ' loop fills it from LineId, so the two values must use the same line numbering for
        ' batches to match their rows.
        Dim iPdnLine As Integer
        Dim iBatchLine As Integer

        Dim lsItmCode As String
        Dim lsItmName As String
        Dim lsItmVer As String
        Dim lsItmVerN As String
        Dim lsItmMgType As String

        Dim lsDistNum As String
        Dim lsMnfSr As String
        Dim lsLotNum As String
        Dim lsMdAbs As String

        Dim lsMnfDate As String
        Dim lsExpDate As String

        Dim lsUom As String
        Dim ldQty As Double

        Dim lsCardCode As String
        Dim lsCardName As String

        Dim liApQcEntry As Integer
        Dim liLine As Integer

        Dim lsQcFlag As String

        ' Any exception inside this block becomes an error message plus ErrorID -10, rather than
        ' propagating to the event handlers.
        Try
            SqlItm = MyBusinessObject.GetDataTable("Q0_Sql")
            ' get dag - header, row, etc.
            Dim dagHeader As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
            Dim dagRow As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Detail)
            ' Batch lines live in a separate child table. Each one points back to its receipt row
            ' through U_PreRecLine.
            Dim dagBatch As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.ChildTable2)

            ' Implicit conversion to Integer; a non-numeric value throws and is handled by the
            ' Catch below.
            Dim liDlnEntry As Integer = dagHeader.GetValue("DocEntry", 0)
            Dim liDlnNum As Integer = dagHeader.GetValue("DocNum", 0)


            lsCardCode = dagHeader.GetValue("U_CardCode", 0)
            lsCardName = dagHeader.GetValue("U_CardName", 0)

            dagApQcH = oApQc.GetDAG(et_ArrayOffset.Header)
            dagApQcR = oApQc.GetDAG(et_ArrayOffset.Detail)

            ' The header and every inspection row carry the same source type "B3150". U_BsEntry,
            ' U_BsNum and U_BsLine on the rows then identify the exact receipt line.
            dagApQcH.SetValue("U_BsType", "B3150", 0)
            ' The date is stored as an eight-digit year-month-day string, not as a date value.
            dagApQcH.SetValue("U_DocDate", Today.ToString("yyyyMMdd"), 0)
            dagApQcH.SetValue("U_Creator", dagHeader.GetValue("U_PreRecver", 0), 0)
            dagApQcH.SetValue("U_BPLId", dagHeader.GetValue("U_BPLId", 0), 0)

            ' Starting from zero rows means every row added below is appended, so the count at the
            ' end equals the number of inspection lines created.
            dagApQcR.SetRecordsCount(0)
            ' This loop groups batch-line indexes by the receipt line they belong to. For example,
            ' batch rows 0 and 1 with U_PreRecLine 3 and row 2 with 5 give {3: [0, 1], 5: [2]}. An
            ' unparsable U_PreRecLine makes TryParse set iPdnLine to 0, so that row is grouped
            ' under key 0.
            For x As Integer = 0 To dagBatch.GetRecordsCount - 1
                Integer.TryParse(dagBatch.GetValue("U_PreRecLine", x), iPdnLine)
                lsDistNum = dagBatch.GetValue("U_DistNumber", x)
                If dicBatch.ContainsKey(iPdnLine) = False Then
                    lisBatchLine = New List(Of Integer)
                    lisBatchLine.Add(x)
                    dicBatch.Add(iPdnLine, lisBatchLine)
                Else
                    dicBatch(iPdnLine).Add(x)
                End If
            Next

            For i As Integer = 0 To dagRow.GetRecordsCount - 1
                lsQcFlag = dagRow.GetValue("U_QC", i)
                ' An empty or unparsable U_ApQcEntry reads as 0, so such rows count as not yet
                ' sent.
                Integer.TryParse(dagRow.GetValue("U_ApQcEntry", i), liApQcEntry)
                ' Only rows flagged "Y" and not yet linked to an inspection are processed. All
                ' other rows are left untouched, including their U_PdnQty.
                If lsQcFlag = "Y" AndAlso liApQcEntry = 0 Then
                    ' The non-batch branch below uses this same ldQty, so nothing may reassign
                    ' it before that branch.
                    Double.TryParse(dagRow.GetValue("U_PdnQty", i), ldQty)

                    ' Zero or unparsable quantities are skipped. Since U_PdnQty is zeroed
                    ' below, a saved row is skipped on a later run.
                    If ldQty = 0 Then
                        Continue For
                    End If
                    ' If LineId cannot be parsed, iPdnLine becomes 0. The row could then pick up
                    ' batches filed under key 0.
                    Integer.TryParse(dagRow.GetValue("LineId", i), iPdnLine)
                    lsItmCode = dagRow.GetValue("U_ItemCode", i)
                    lsItmName = dagRow.GetValue("U_ItemName", i)
                    lsItmVer = dagRow.GetValue("U_ItemVer", i)
                    lsItmVerN = dagRow.GetValue("U_ItemVerN", i)
                    lsItmMgType = dagRow.GetValue("U_ItmMgrType", i)
                    lsUom = dagRow.GetValue("U_Uom", i)
                    '收货行有批次
                    If dicBatch.ContainsKey(iPdnLine) = True Then
                        lisBatchLine = dicBatch.Item(iPdnLine)
                        For Each iBatchLine In lisBatchLine
                            lsDistNum = dagBatch.GetValue("U_DistNumber", iBatchLine)
                            lsMnfSr = dagBatch.GetValue("U_MnfSerial", iBatchLine)
                            lsLotNum = dagBatch.GetValue("U_LotNumber", iBatchLine)
                            lsMdAbs = dagBatch.GetValue("U_MdAbsEntry", iBatchLine)

                            ' This overwrites the receipt row's quantity with the batch quantity.
                            ' For a row with U_PdnQty 10 and batches of 4 and 6, two inspection
                            ' rows are written with 4 and 6. A batch quantity that fails to parse
                            ' is written as 0 and is not skipped.
                            Double.TryParse(dagBatch.GetValue("U_Quantity", iBatchLine), ldQty)
                            lsMnfDate = dagBatch.GetValue("U_MnfDate", iBatchLine)
                            lsExpDate = dagBatch.GetValue("U_ExpDate", iBatchLine)
                            ' Grow by one, keeping existing rows, then write at the new last
                            ' index.
                            liLine = dagApQcR.GetRecordsCount
                            dagApQcR.SetRecordsCount(liLine + 1, True)
                            liLine = dagApQcR.GetRecordsCount - 1

                            dagApQcR.SetValue("U_ItemCode", lsItmCode, liLine)
                            dagApQcR.SetValue("U_ItemName", lsItmName, liLine)
                            dagApQcR.SetValue("U_ItemVer", lsItmVer, liLine)
                            dagApQcR.SetValue("U_ItemVerN", lsItmVerN, liLine)
                            dagApQcR.SetValue("U_ItmMgrType", lsItmMgType, liLine)
                            dagApQcR.SetValue("U_DistNumber", lsDistNum, liLine)
                            dagApQcR.SetValue("U_Uom", lsUom, liLine)

                            dagApQcR.SetValue("U_MnfSerial", lsMnfSr, liLine)
                            dagApQcR.SetValue("U_LotNumber", lsLotNum, liLine)
                            dagApQcR.SetValue("U_MdAbsEntry", lsMdAbs, liLine)

                            dagApQcR.SetValue("U_MnfDate", lsMnfDate, liLine)
                            dagApQcR.SetValue("U_ExpDate", lsExpDate, liLine)

                            ' The requested quantity and the open quantity start out equal.
                            ' ToString formats with the current culture.
                            dagApQcR.SetValue("U_ApQcQty", ldQty.ToString, liLine)
                            dagApQcR.SetValue("U_OpenQcQty", ldQty.ToString, liLine)
                            dagApQcR.SetValue("U_BsType", "B3150", liLine)
                            dagApQcR.SetValue("U_BsEntry", liDlnEntry.ToString, liLine)
                            dagApQcR.SetValue("U_BsNum", liDlnNum.ToString, liLine)
                            ' U_BsLine stores the receipt LineId, so each inspection row, batch or
                            ' not, can be traced back to its receipt line.
                            dagApQcR.SetValue("U_BsLine", iPdnLine.ToString, liLine)
                            dagApQcR.SetValue("U_CardCode", lsCardCode, liLine)
                            dagApQcR.SetValue("U_CardName", lsCardName, liLine)
                        Next
                    Else
                        '新增行
                        liLine = dagApQcR.GetRecordsCount
                        ' Without batches, exactly one inspection row is created, carrying the
                        ' receipt row's own U_PdnQty. That value is still held in ldQty from the
                        ' parse above.
                        dagApQcR.SetRecordsCount(liLine + 1, True)
                        liLine = dagApQcR.GetRecordsCount - 1

                        dagApQcR.SetValue("U_ItemCode", lsItmCode, liLine)
                        dagApQcR.SetValue("U_ItemName", lsItmName, liLine)
                        dagApQcR.SetValue("U_ItemVer", lsItmVer, liLine)
                        dagApQcR.SetValue("U_ItemVerN", lsItmVerN, liLine)
                        dagApQcR.SetValue("U_ItmMgrType", lsItmMgType, liLine)
                        dagApQcR.SetValue("U_Uom", lsUom, liLine)
                        dagApQcR.SetValue("U_ApQcQty", ldQty.ToString, liLine)

                        dagApQcR.SetValue("U_OpenQcQty", ldQty.ToString, liLine)
                        dagApQcR.SetValue("U_BsType", "B3150", liLine)
                        dagApQcR.SetValue("U_BsEntry", liDlnEntry.ToString, liLine)
                        dagApQcR.SetValue("U_BsNum", liDlnNum.ToString, liLine)
                        dagApQcR.SetValue("U_BsLine", iPdnLine.ToString, liLine)
                        dagApQcR.SetValue("U_CardCode", lsCardCode, liLine)
                        dagApQcR.SetValue("U_CardName", lsCardName, liLine)
                    End If
                    ' Moves the quantity to U_ApQcQty and zeroes U_PdnQty on the row being
                    ' saved.
                    dagRow.SetValue("U_ApQcQty", dagRow.GetValue("U_PdnQty", i), i)
                    ' This zeroing happens before oApQc.Add, so it has already been applied even
                    ' when the add below fails.
                    dagRow.SetValue("U_PdnQty", "0", i)
                End If
            Next

            ' Nothing to inspect cancels the action with ErrorID -10.
            If dagApQcR.GetRecordsCount = 0 Then
                BubbleEvent = False
                ErrorID = -10
                ' The message is registered under the same key as the class, alongside the cancel
                ' and the -10 code.
                SetError("Q0E120", "没有可报检的行！")
            Else
                Dim liRes As Integer
                ' A non-zero result cancels the action and is passed on as ErrorID.
                liRes = oApQc.Add(False)

                ' Only a zero result counts as success. BubbleEvent then keeps its incoming value
                ' and the action goes ahead.
                If liRes <> 0 Then
                    ErrorID = liRes
                    BubbleEvent = False
                End If

            End If
        Catch ex As Exception
            ' The full exception text, including its stack, is shown as an error message. The
            ' action is cancelled the same way as when nothing is found to inspect.
            MyBusinessObject.Message("Q0E120", ex.ToString, Nothing, et_WarningLevel.et_WL_Error)
            BubbleEvent = False
            ErrorID = -10
        Finally
            ' The new business object is released on success, cancellation and exception alike.
            ' The check only guards against CreateBusinessObject having returned Nothing.
            If oApQc IsNot Nothing Then
                oApQc.ReleaseObject()
            End If
        End Try
    End Sub

End Class
