' Runs before each update of this document and uses the head field U_UpType to choose one
' generation step: "1" creates business partner deduction documents (Z23040) per supplier, "2"
' creates work orders (M0120) from return lines, and "3" creates purchase return requests (B3070)
' per supplier. Each target document is filled through a separately created business object,
' added, and then linked back by writing its new DocEntry and DocNum into the source lines.
' BubbleEvent and ErrorID are passed by reference through every helper, and the supplier helpers
' return at once when BubbleEvent is already false. A helper that throws lands in the handler's
' Catch, which cancels the update with ErrorID -10.
Imports boUDOExt

''' <summary>
''' Extends UDOExt; the only behaviour it adds is the OnUpdate handler and the private document
''' builders it calls.
''' </summary>
Public Class Q0210
    Inherits UDOExt

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Event"
    ''' <summary>
    ''' 单据更新前
    ''' </summary>
    Private Sub Q0210_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        ' Generation happens only in the before-action pass. The after-action call of the same
        ' event does nothing.
        If BeforeAction Then
            ' The head gate is fetched outside the Try so that the Finally block can always reset
            ' U_UpType to "0". This happens on success, on failure and for unknown type values, so
            ' each generation runs once per request.
            Dim poDagHead As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_First)
            Try
                Dim poDagLine As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Twelve)
                ' Any value other than "1", "2" or "3", including "0", matches no case and leaves
                ' the document unchanged apart from the reset in Finally.
                Dim lsUPType As String = poDagHead.GetValue("U_UpType", 0)
                Select Case lsUPType
                    Case "1"
                        '生成业务伙伴扣款单
                        CreateDeductionBySupplier(BubbleEvent, ErrorID)
                        ' BubbleEvent is still true here only if every per-supplier deduction was
                        ' added, so U_IsCreateDe marks a complete run.
                        If BubbleEvent Then
                            poDagHead.SetValue("U_IsCreateDe", "Y", 0)
                        End If
                    Case "2"
                        '生成工单
                        Dim lsWoEntry As String
                        Dim liWoEntry As Integer
                        Dim lsDealType As String
                        Dim ldQuantity As Decimal
                        ' Walks every row of the line table at offset Twelve. Each row whose deal
                        ' type is "R" and that has a positive work order entry and quantity
                        ' produces one new work order.
                        For i = 0 To poDagLine.GetRecordsCount - 1
                            lsWoEntry = poDagLine.GetValue("U_WoEntry", i)
                            ' TryParse writes 0 when parsing fails, so a blank or invalid
                            ' U_WoEntry or U_Quantity fails the test below instead of reusing the
                            ' previous row's value.
                            Integer.TryParse(lsWoEntry, liWoEntry)
                            Decimal.TryParse(poDagLine.GetValue("U_Quantity", i), ldQuantity)
                            lsDealType = poDagLine.GetValue("U_DealType", i)
                            '处理方式为退料
                            If liWoEntry > 0 AndAlso ldQuantity > 0 AndAlso lsDealType = "R" Then
                                CreateWoDoc(BubbleEvent, ErrorID, i)
                            End If
                        Next
                        ' CreateWoDoc signals failure by throwing, so the loop either finishes or
                        ' jumps to Catch. Reaching this point means every qualifying row got its
                        ' work order.
                        If BubbleEvent Then
                            poDagHead.SetValue("U_IsCreateRe", "Y", 0)
                        End If
                    Case "3"
                        '生成采购退货申请
                        CreatePurchaseReBySupplier(BubbleEvent, ErrorID)
                        If BubbleEvent Then
                            poDagHead.SetValue("U_IsCreatePur", "Y", 0)
                        End If
                End Select
            Catch ex As Exception
                ' Any exception from a helper, including the UDOException thrown by CreateWoDoc,
                ' cancels the update. The exception message is reported under error code Q0210002.
                BubbleEvent = False
                ErrorID = -10
                Me.SetError("Q0210002", ex.Message, Nothing, Nothing)
            Finally
                '将更新类型归0
                poDagHead.SetValue("U_UpType", "0", 0)
            End Try

        End If
    End Sub

#End Region

    ''' <summary>
    ''' 按供应商创建扣款单
    ''' </summary>
    Private Sub CreateDeductionBySupplier(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        ' Returns without work when an earlier step has already cancelled the update.
        If Not BubbleEvent Then Return
        Try
            Dim poDagHead As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_First)
            '单据类型
            Dim lsDocType As String = poDagHead.GetValue("U_DocType", 0)
            Dim poDagLine As DataAccessGate

            ' U_DocType decides which line table holds the supplier lines: "1" uses offset
            ' Thirteen and "2" uses offset Fifteen. Any other value cancels the update with error
            ' Q0210001 before anything is created.
            Select Case lsDocType
                Case "1"
                    poDagLine = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Thirteen)
                Case "2"
                    poDagLine = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Fifteen)
                Case Else
                    BubbleEvent = False
                    ErrorID = -10
                    Me.SetError("Q0210001", "单据类型有误！", Nothing, Nothing)
                    Return
            End Select

            ' loCardLines maps a supplier code to the offsets of its lines, and loAmount maps it to
            ' their summed line total. Rows 0 (A, 100), 2 (B, 50) and 3 (A, 30) give A:[0,3] with
            ' 130 and B:[2] with 50. Suppliers are then handled in sorted key order.
            Dim loCardLines As New SortedList
            Dim loOffsetList As ArrayList
            Dim lsCardCode As String
            Dim ldTotal As Decimal
            '行明细金额
            Dim loAmount As New SortedList

            ' A row qualifies only when its deal type is "F", it has an item code and its parsed
            ' U_LineTotal is above zero. Unparsable totals become 0 and are dropped by the check
            ' below.
            For i = 0 To poDagLine.GetRecordsCount - 1
                If poDagLine.GetValue("U_DealType", i) = "F" AndAlso Not String.IsNullOrEmpty(poDagLine.GetValue("U_ItemCode", i)) Then

                    lsCardCode = poDagLine.GetValue("U_CardCode", i)
                    Decimal.TryParse(poDagLine.GetValue("U_LineTotal", i), ldTotal)
                    If ldTotal > 0 Then
                        '同一供应商进行合并
                        If loCardLines.ContainsKey(lsCardCode) Then
                            loOffsetList = loCardLines.Item(lsCardCode)
                            loOffsetList.Add(i)
                            loCardLines(lsCardCode) = loOffsetList
                            loAmount(lsCardCode) += ldTotal
                        Else
                            loOffsetList = New ArrayList
                            loOffsetList.Add(i)
                            loCardLines.Add(lsCardCode, loOffsetList)
                            loAmount.Add(lsCardCode, ldTotal)
                        End If
                    End If
                End If
            Next
            ' SortedList enumerates in key order, so deduction documents are created one per
            ' supplier in ascending card code order. CreateDeductionDoc stops adding further
            ' suppliers once one Add fails.
            Dim loCardLinesEnum As IDictionaryEnumerator = loCardLines.GetEnumerator
            While loCardLinesEnum.MoveNext
                ' The amount is looked up with the same key as the offsets, so each document total
                ' is the sum of exactly the rows in its offset list.
                ldTotal = loAmount(loCardLinesEnum.Key)
                '按供应商创建扣款单
                CreateDeductionDoc(BubbleEvent, ErrorID, loCardLinesEnum.Value, poDagLine, ldTotal)
            End While
        Catch ex As Exception
            ' Rethrows so the OnUpdate handler's Catch sets the error state.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 创建扣款单
    ''' </summary>
    Private Sub CreateDeductionDoc(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer, ByVal loOffsetList As ArrayList, ByRef loDagLine As DataAccessGate, ByVal ldDocTotal As Decimal)
        ' Each call creates one deduction document. It is skipped entirely after a prior failure,
        ' which stops the remaining suppliers.
        If Not BubbleEvent Then Return
        Dim liBsEntry As Integer
        Dim liBsNum As Integer
        ' The business object is created before the Try so that the Finally block can release it
        ' on every exit path, including the early Return after a failed Add.
        Dim loBo As BusinessObject = Me.MyBusinessObject.CreateBusinessObject("Z23040")
        Try
            ' DocEntry and DocNum of this document become U_BsEntry and U_BsNum on the new
            ' deduction, pointing back to the source. A value that cannot be parsed is written as
            ' "0".
            Integer.TryParse(Me.MyBusinessObject.GetValue("DocEntry", et_ArrayOffset.mc_ill_First, 0), liBsEntry)
            Integer.TryParse(Me.MyBusinessObject.GetValue("DocNum", et_ArrayOffset.mc_ill_First, 0), liBsNum)
            Dim poDagHead As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_First)
            '从行获取供应商
            poDagHead.SetValue("U_CardCode", loDagLine.GetValue("U_CardCode", loOffsetList(0)))
            poDagHead.SetValue("U_CardName", loDagLine.GetValue("U_CardName", loOffsetList(0)))
            poDagHead.SetValue("U_OrdType", "1")
            poDagHead.SetValue("U_BsType", "Q0210")
            poDagHead.SetValue("U_BsEntry", liBsEntry.ToString)
            poDagHead.SetValue("U_BsNum", liBsNum.ToString)
            ' The document total is the supplier's summed line total, while U_OpenTotal starts at
            ' "0".
            poDagHead.SetValue("U_DocTotal", ldDocTotal.ToString)
            poDagHead.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
            poDagHead.SetValue("U_OpenTotal", "0")
            poDagHead.SetValue("Status", "O")

            ' A non-zero result from Add is handed back through ErrorID and clears BubbleEvent.
            ' That blocks the remaining suppliers and the U_IsCreateDe flag in the caller.
            ErrorID = loBo.Add(True)
            If ErrorID <> 0 Then
                BubbleEvent = False
                Return
            End If

            Dim liDeEntry, liDeNum As Integer
            ' After a successful Add, the new document's own head gate holds the assigned DocEntry
            ' and DocNum, which are read back for the line links.
            Integer.TryParse(poDagHead.GetValue("DocEntry", 0), liDeEntry)
            Integer.TryParse(poDagHead.GetValue("DocNum", 0), liDeNum)
            '设置行关联字段
            For Each item As Integer In loOffsetList
                loDagLine.SetValue("U_ToEntry", liDeEntry.ToString, item)
                loDagLine.SetValue("U_ToNum", liDeNum.ToString, item)
                loDagLine.SetValue("U_ToType", "Z23040", item)
            Next
            ' Reports success with the new DocEntry; one message is shown per supplier document.
            Me.Message("Z23020001", "成功创建业务伙伴扣款单：" & liDeEntry.ToString, Nothing, et_WarningLevel.wl_Success)
        Catch ex As Exception
            Throw ex
        Finally
            ' Release runs whether Add succeeded, failed or threw.
            loBo.ReleaseObject()
        End Try

    End Sub

    ''' <summary>
    ''' 按供应商创建采购退货申请
    ''' </summary>
    Private Sub CreatePurchaseReBySupplier(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        ' Returns without work when an earlier step has already cancelled the update.
        If Not BubbleEvent Then Return
        ' loBatchList maps U_ItemNo in the lot table (offset Sixteen) to that table's row offsets.
        ' For example, lot rows 0 (ItemNo 1), 1 (ItemNo 1) and 2 (ItemNo 2) give {1: [0, 1], 2:
        ' [2]}.
        Dim loBatchList As New SortedList
        Try
            Dim poDagHead As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_First)
            '单据类型
            Dim lsDocType As String = poDagHead.GetValue("U_DocType", 0)
            Dim loLineLotDag As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Sixteen)
            Dim loLineDag As DataAccessGate
            '构建批次信息
            Dim liItemNo As Integer
            Dim loRowArray As New ArrayList
            For i = 0 To loLineLotDag.GetRecordsCount - 1
                Integer.TryParse(loLineLotDag.GetValue("U_ItemNo", i), liItemNo)
                ' Lot rows whose U_ItemNo is 0, negative or unparsable are left out, so they are
                ' never copied to any request.
                If liItemNo > 0 Then
                    If loBatchList.ContainsKey(liItemNo) Then
                        loRowArray = loBatchList(liItemNo)
                        loRowArray.Add(i)
                        loBatchList(liItemNo) = loRowArray
                    Else
                        loRowArray = New ArrayList
                        loRowArray.Add(i)
                        loBatchList.Add(liItemNo, loRowArray)
                    End If
                End If
            Next

            ' Uses the same U_DocType rule as the deduction path: "1" selects offset Thirteen, "2"
            ' selects offset Fifteen, and anything else cancels with Q0210001.
            Select Case lsDocType
                Case "1"
                    loLineDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Thirteen)
                Case "2"
                    loLineDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Fifteen)
                Case Else
                    BubbleEvent = False
                    ErrorID = -10
                    Me.SetError("Q0210001", "单据类型有误！", Nothing, Nothing)
                    Return
            End Select

            Dim loCardLines As New SortedList
            Dim loOffsetList As ArrayList
            Dim lsCardCode As String
            Dim ldQty As Decimal

            For i = 0 To loLineDag.GetRecordsCount - 1
                ' Only rows with deal type "R", an item code and a positive parsed quantity are
                ' grouped by supplier. Unlike the deduction path, no amount is summed.
                If loLineDag.GetValue("U_DealType", i) = "R" AndAlso Not String.IsNullOrEmpty(loLineDag.GetValue("U_ItemCode", i)) Then
                    lsCardCode = loLineDag.GetValue("U_CardCode", i)
                    Decimal.TryParse(loLineDag.GetValue("U_Quantity", i), ldQty)
                    If ldQty > 0 Then
                        If loCardLines.ContainsKey(lsCardCode) Then
                            loOffsetList = loCardLines.Item(lsCardCode)
                            loOffsetList.Add(i)
                            loCardLines(lsCardCode) = loOffsetList
                        Else
                            loOffsetList = New ArrayList
                            loOffsetList.Add(i)
                            loCardLines.Add(lsCardCode, loOffsetList)
                        End If
                    End If
                End If
            Next
            Dim loCardLinesEnum As IDictionaryEnumerator = loCardLines.GetEnumerator
            While loCardLinesEnum.MoveNext
                ' One return request is built per supplier in ascending card code order. The whole
                ' batch map is passed each time, and lots are picked per line by U_ItemNo.
                CreatePurchaseReDoc(BubbleEvent, ErrorID, loCardLinesEnum.Value, loLineDag, loBatchList)
            End While
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' 创建采购退货申请
    ''' </summary>
    Private Sub CreatePurchaseReDoc(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer, ByVal loOffsetList As ArrayList, ByRef loDagLine As DataAccessGate, ByVal loBatchList As SortedList)
        ' Each call creates one return request. It is skipped after a prior failure, so the
        ' remaining suppliers are not processed.
        If Not BubbleEvent Then Return
        Dim liBsEntry As Integer
        Dim liBsNum As Integer
        Dim liBPLId As Integer
        ' The object is created before the Try so that the Finally block can release it on every
        ' path.
        Dim loBo As BusinessObject = Me.MyBusinessObject.CreateBusinessObject("B3070")
        ' loLtList maps each source row offset to the LineId its copy received. After Add, this is
        ' used to write U_ToLine back to the right source row.
        Dim loLtList As New SortedList
        Dim loLineLotDag As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Sixteen)
        Try
            Integer.TryParse(Me.MyBusinessObject.GetValue("DocEntry", et_ArrayOffset.mc_ill_First, 0), liBsEntry)
            Integer.TryParse(Me.MyBusinessObject.GetValue("DocNum", et_ArrayOffset.mc_ill_First, 0), liBsNum)
            ' The branch id from this document's head is copied to the new request header; if it
            ' cannot be parsed, "0" is written.
            Integer.TryParse(Me.MyBusinessObject.GetValue("U_BPLId", et_ArrayOffset.mc_ill_First, 0), liBPLId)
            Dim poDagHead As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_First)
            '采购退货申请行
            Dim loLineDag As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_Twelve)
            Dim loLineLotDag2 As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_Thirteen)
            Dim liItemNo As Integer
            '单头赋值采购退货申请
            '从行获取供应商
            poDagHead.SetValue("U_CardCode", loDagLine.GetValue("U_CardCode", loOffsetList(0)))
            poDagHead.SetValue("U_CardName", loDagLine.GetValue("U_CardName", loOffsetList(0)))
            poDagHead.SetValue("U_ReqDate", Today.ToString("yyyyMMdd"))
            poDagHead.SetValue("U_RetDate", Today.ToString("yyyyMMdd"))
            poDagHead.SetValue("U_BPLId", liBPLId.ToString)
            poDagHead.SetValue("Status", "O")

            ' Both line tables of the new object are emptied first, so LineId and the lot line
            ' counter can start at 1 and match row position plus one.
            loLineDag.SetRecordsCount(0, False)
            loLineLotDag2.SetRecordsCount(0, False)
            Dim liLineid As Integer = 1
            Dim liLotLineId As Integer = 1
            '创建批次
            Dim loLtArray As New ArrayList
            ' Setting Offset on the source gate makes the parameterless GetValue calls below read
            ' that row. This moves the current row of this document's own line table.
            For Each liOffset As Integer In loOffsetList
                loDagLine.Offset = liOffset
                ' The new line table is grown to liLineid rows and positioned on the last one, so
                ' row i holds LineId i + 1.
                loLineDag.SetRecordsCount(liLineid, True)
                loLineDag.Offset = liLineid - 1
                loLineDag.SetValue("LineId", Convert.ToString(liLineid))
                loLineDag.SetValue("U_ItemCode", loDagLine.GetValue("U_ItemCode"))
                loLineDag.SetValue("U_Descr", loDagLine.GetValue("U_ItemName"))
                loLineDag.SetValue("U_ItemVer", loDagLine.GetValue("U_ItemVer"))
                loLineDag.SetValue("U_ItemVerN", loDagLine.GetValue("U_ItemVerN"))
                Dim ldQty As Decimal
                Decimal.TryParse(loDagLine.GetValue("U_Quantity"), ldQty)
                ' The parsed quantity is used for both the open and the return quantity; an
                ' unparsable quantity is written as "0".
                loLineDag.SetValue("U_OpenQty", ldQty.ToString)
                loLineDag.SetValue("U_RtQty", ldQty.ToString)
                loLineDag.SetValue("U_RetDate", Today.ToString("yyyyMMdd"))
                ' Every request line gets warehouse "01", while lot lines keep the warehouse of
                ' their source lot row.
                loLineDag.SetValue("U_WhsCode", "01")

                Dim ldSelectBt As Decimal
                Dim liTotalObj As Integer
                ' U_SelectBt and U_TotalObj are passed through parsing, so blank or invalid values
                ' are written as "0".
                Decimal.TryParse(loDagLine.GetValue("U_SelectBt"), ldSelectBt)
                loLineDag.SetValue("U_SelectBt", ldSelectBt.ToString)
                Integer.TryParse(loDagLine.GetValue("U_TotalObj"), liTotalObj)
                loLineDag.SetValue("U_TotalObj", liTotalObj.ToString)


                '生成批次
                Integer.TryParse(loDagLine.GetValue("U_ItemNo"), liItemNo)
                If loBatchList.ContainsKey(liItemNo) Then
                    loLtArray = loBatchList(liItemNo)
                    For Each liLotOffset As Integer In loLtArray
                        loLineLotDag.Offset = liLotOffset
                        loLineLotDag2.SetRecordsCount(liLotLineId, True)
                        loLineLotDag2.Offset = liLotLineId - 1
                        loLineLotDag2.SetValue("LineId", Convert.ToString(liLotLineId))
                        loLineLotDag2.SetValue("U_BsLine", Convert.ToString(liLineid))
                        loLineLotDag2.SetValue("U_ItemCode", loLineLotDag.GetValue("U_ItemCode"))
                        loLineLotDag2.SetValue("U_ItemName", loLineLotDag.GetValue("U_ItemName"))
                        loLineLotDag2.SetValue("U_WhsCode", loLineLotDag.GetValue("U_WhsCode"))
                        loLineLotDag2.SetValue("U_DistNumb", loLineLotDag.GetValue("U_DistNumb"))
                        loLineLotDag2.SetValue("U_ObjAbs", loLineLotDag.GetValue("U_ObjAbs"))
                        loLineLotDag2.SetValue("U_SysNumb", loLineLotDag.GetValue("U_SysNumb"))
                        loLineLotDag2.SetValue("U_Qty", loLineLotDag.GetValue("U_Qty"))
                        liLotLineId += 1
                    Next
                End If
                ' Offsets within one supplier group are distinct row indexes, so this Add never
                ' meets a duplicate key.
                loLtList.Add(liOffset, liLineid)
                liLineid += 1
            Next

            ' When Add fails, the code returns with ErrorID set and BubbleEvent false. No link
            ' fields are written, and the Finally block still releases the object.
            ErrorID = loBo.Add(True)
            If ErrorID <> 0 Then
                BubbleEvent = False
                Return
            End If

            Dim liReEntry As Integer
            Dim liReNum As Integer
            ' DocEntry and DocNum are read back from the new object's head after it is added.
            Integer.TryParse(poDagHead.GetValue("DocEntry", 0), liReEntry)
            Integer.TryParse(poDagHead.GetValue("DocNum", 0), liReNum)
            '设置行关联字段
            Dim loLtListEnu As IDictionaryEnumerator = loLtList.GetEnumerator
            While loLtListEnu.MoveNext
                loDagLine.Offset = loLtListEnu.Key
                loDagLine.SetValue("U_ToEntry", liReEntry.ToString)
                loDagLine.SetValue("U_ToNum", liReNum.ToString)
                loDagLine.SetValue("U_ToLine", loLtListEnu.Value.ToString)
                loDagLine.SetValue("U_ToType", "B3070")
            End While
            ' Reports success with the new request's DocEntry; one message appears per supplier.
            Me.Message("Z23020001", "成功创建采购退货申请：" & liReEntry.ToString, Nothing, et_WarningLevel.wl_Success)
        Catch ex As Exception
            Throw ex
        Finally
            loBo.ReleaseObject()
        End Try

    End Sub
    ''' <summary>
    ''' 获取数据表
    ''' </summary>
    Private Function GetDataTable(ByVal lsDtUid As String) As boUDOExt.DataTable
        ' Returns the data table with this UID if it exists, otherwise adds one. CreateWoDoc
        ' removes it in its Finally block, so each work order call gets a new table.
        Dim loDT As boUDOExt.DataTable
        If Me.MyBusinessObject.DataTables.Exists(lsDtUid) Then
            loDT = Me.MyBusinessObject.DataTables.Item(lsDtUid)
        Else
            loDT = Me.MyBusinessObject.DataTables.Add(lsDtUid)
        End If
        Return loDT
    End Function
    ''' <summary>
    ''' 转义SQL字符串值
    ''' </summary>
    Private Shared Function SqlText(ByVal lsValue As String) As String
        ' Doubles each single quote so the value can sit inside a quoted SQL literal, for example
        ' A'B becomes A''B. Nothing becomes an empty string.
        If lsValue Is Nothing Then Return ""
        Return lsValue.Replace("'", "''")
    End Function
    ''' <summary>
    ''' 创建工单
    ''' </summary>
    ''' <param name="liOffset">行偏移</param>
    Private Sub CreateWoDoc(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer, ByVal liOffset As Integer)
        ' Builds one work order from the source line at liOffset. It copies the header of the
        ' existing work order named by U_WoEntry, then reloads materials and operations through
        ' stored procedures for the return quantity.
        Dim lsSql As String = ""
        '单据主键
        Dim liBPLId, liWoEntry As Integer
        Dim ldQty As Decimal
        ' Starts as Nothing so that the Finally block can tell whether CreateBusinessObject
        ' succeeded before releasing anything.
        Dim loBo As BusinessObject = Nothing
        '取工单元数据
        Dim poDagHead As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_First)
        Dim poDagLine As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.mc_ill_Twelve)
        ' Positions the line gate so that the parameterless GetValue calls for U_WoEntry and
        ' U_Quantity read the caller's row.
        poDagLine.Offset = liOffset

        ' One scratch table, "Z23_Sql", serves all three queries in turn, and each ExecuteQuery
        ' replaces its rows. Item and route keys must therefore be taken from the first result
        ' before the second query runs.
        Dim loDT As boUDOExt.DataTable = Me.GetDataTable("Z23_Sql")

        Integer.TryParse(poDagHead.GetValue("U_BPLId", 0), liBPLId)
        Integer.TryParse(poDagLine.GetValue("U_WoEntry"), liWoEntry)
        Try
            loBo = Me.MyBusinessObject.CreateBusinessObject("M0120")
            Dim poDagHeadWo As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_First)
            Dim poDagLineWo As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_Twelve)
            Dim poDagLineWoPcs As DataAccessGate = loBo.GetDAG(et_ArrayOffset.mc_ill_Thirteen)
            Dim lsItemCode, lsItemVer, lsRoutCode, lsRoutVer As String
            '取工单的明细物料，
            lsSql = "select U_DueDate,U_ItemCode,U_ItemName,U_ItemVer,U_ItemVerN,U_BOMVerN,U_RouteVer,U_RouteVerN,U_Uom,U_IsueSource
                    ,U_RouteMgr,U_LimitCp,U_SetAnlys,U_RouteCode,U_StInType,U_StockTrans,U_QC,U_SQC,U_StInLoc,U_SILDesp,U_StTrLoc
                    ,U_STLDesp,U_OsFItem,U_OsBP,U_Spec,U_CrSubWo,U_WsMgr,U_Project
                    from [dbo].[@M0120]
                    where DocEntry=" & liWoEntry.ToString
            ' liWoEntry is an Integer, so the concatenated WHERE clause contains only digits. The
            ' caller has already made sure it is above zero.
            loDT.ExecuteQuery(lsSql)

            ' Header values are copied only when the referenced work order exists and has an item
            ' code.
            If loDT.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(loDT.GetValue("U_ItemCode", 0)) Then

                ' Fixed values are set first. None of these fields appear in the select list, so
                ' the column copy below does not overwrite them.
                poDagHeadWo.SetValue("Status", "1", 0)
                '计划员为空
                poDagHeadWo.SetValue("U_Planner", "", 0)
                poDagHeadWo.SetValue("U_DocDate", Today.ToString("yyyyMMdd"), 0)
                poDagHeadWo.SetValue("U_BPLId", liBPLId.ToString, 0)
                Decimal.TryParse(poDagLine.GetValue("U_Quantity"), ldQty)
                poDagHeadWo.SetValue("U_Quantity", ldQty.ToString, 0)
                poDagHeadWo.SetValue("U_Type", "3", 0)
                Dim lsColName As String
                ' Every column returned by the query is written to the head field with the same
                ' name. GetStandardStr turns dates into yyyyMMdd strings before they are stored.
                For j = 0 To loDT.Columns.Count - 1
                    lsColName = loDT.Columns(j).Name
                    poDagHeadWo.SetValue(lsColName, GetStandardStr(loDT.GetValue(lsColName, 0)), 0)
                Next
                ' Item and route keys are kept for the material and operation queries that follow.
                lsItemVer = loDT.GetValue("U_ItemVer", 0)
                lsItemCode = loDT.GetValue("U_ItemCode", 0)
                lsRoutCode = loDT.GetValue("U_RouteCode", 0)
                lsRoutVer = loDT.GetValue("U_RouteVer", 0)
            End If
            '取工单物料明细
            poDagLineWo.SetRecordsCount(0, False)
            ' Arguments are item code, item version ("0" when empty) and quantity, followed by
            ' three constants. A quantity of 0 or less is sent as 1. Invariant culture makes 2.5
            ' print as "2.5" regardless of the regional decimal separator.
            lsSql = String.Format("exec M0_GetItemDetailForWorkOrder '{0}', '{1}', {2}, '{3}', {4}, {5}", SqlText(lsItemCode), IIf(String.IsNullOrEmpty(lsItemVer), "0", SqlText(lsItemVer)), Convert.ToString(IIf(ldQty <= 0, 1, ldQty), Globalization.CultureInfo.InvariantCulture), "", "0", "0")
            loDT.ExecuteQuery(lsSql)
            If loDT.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(loDT.GetValue("U_ItemCode", 0)) Then
                ' Each result row becomes one material line, with LineId numbered here from 1. Its
                ' fields are copied by name from the procedure output.
                For i As Integer = 0 To loDT.Rows.Count - 1
                    poDagLineWo.SetRecordsCount(i + 1, True)
                    poDagLineWo.SetValue("LineId", Convert.ToString(i + 1), i)
                    poDagLineWo.SetValue("U_ItemNo", loDT.GetValue("U_ItemNo", i), i)
                    poDagLineWo.SetValue("U_ItemCode", loDT.GetValue("U_ItemCode", i), i)
                    poDagLineWo.SetValue("U_ItemName", loDT.GetValue("U_ItemName", i), i)
                    poDagLineWo.SetValue("U_ItemVer", loDT.GetValue("U_ItemVer", i), i)
                    poDagLineWo.SetValue("U_ItemVerN", loDT.GetValue("U_ItemVerN", i), i)
                    poDagLineWo.SetValue("U_BOMType", loDT.GetValue("U_BOMType", i), i)
                    poDagLineWo.SetValue("U_Spec", loDT.GetValue("U_Spec", i), i)
                    poDagLineWo.SetValue("U_BaseQty", loDT.GetValue("U_BaseQty", i), i)
                    poDagLineWo.SetValue("U_Quantity", loDT.GetValue("U_Quantity", i), i)
                    poDagLineWo.SetValue("U_Uom", loDT.GetValue("U_Uom", i), i)
                    poDagLineWo.SetValue("U_LocCode", loDT.GetValue("U_LocCode", i), i)
                    poDagLineWo.SetValue("U_LocName", loDT.GetValue("U_LocName", i), i)
                    poDagLineWo.SetValue("U_IssueType", loDT.GetValue("U_IssueType", i), i)
                    poDagLineWo.SetValue("U_PrparItem", loDT.GetValue("U_PrparItem", i), i)
                    poDagLineWo.SetValue("U_IsueTrans", loDT.GetValue("U_IsueTrans", i), i)
                    poDagLineWo.SetValue("U_TsLocCode", loDT.GetValue("U_TsLocCode", i), i)
                    poDagLineWo.SetValue("U_TsLocName", loDT.GetValue("U_TsLocName", i), i)
                    poDagLineWo.SetValue("U_SetAnlys", loDT.GetValue("U_SetAnlys", i), i)
                    poDagLineWo.SetValue("U_IsuOncRate", loDT.GetValue("U_IsuOncRate", i), i)
                    poDagLineWo.SetValue("U_OverIssue", loDT.GetValue("U_OverIssue", i), i)
                    poDagLineWo.SetValue("U_PcsNo", loDT.GetValue("U_PcsNo", i), i)
                    poDagLineWo.SetValue("U_PcsCode", loDT.GetValue("U_PcsCode", i), i)
                    poDagLineWo.SetValue("U_PcsName", loDT.GetValue("U_PcsName", i), i)
                    poDagLineWo.SetValue("U_PcsDesp", loDT.GetValue("U_PcsDesp", i), i)
                    poDagLineWo.SetValue("U_PcsType", loDT.GetValue("U_PcsType", i), i)
                    poDagLineWo.SetValue("U_FItemCode", loDT.GetValue("U_FItemCode", i), i)
                    poDagLineWo.SetValue("U_FItemName", loDT.GetValue("U_FItemName", i), i)
                    poDagLineWo.SetValue("U_FItemVer", loDT.GetValue("U_FItemVer", i), i)
                    poDagLineWo.SetValue("U_FItemVerN", loDT.GetValue("U_FItemVerN", i), i)
                    poDagLineWo.SetValue("U_FBOMVer", loDT.GetValue("U_FBOMVer", i), i)
                    poDagLineWo.SetValue("U_FBOMVerN", loDT.GetValue("U_FBOMVerN", i), i)
                    poDagLineWo.SetValue("U_BOMMemo", loDT.GetValue("U_BOMMemo", i), i)
                    poDagLineWo.SetValue("U_BOMPath", loDT.GetValue("U_BOMPath", i), i)
                    poDagLineWo.SetValue("U_SuppCatNum", loDT.GetValue("U_SuppCatNum", i), i)
                    poDagLineWo.SetValue("U_OItemCode", loDT.GetValue("U_OItemCode", i), i)
                    poDagLineWo.SetValue("U_OItemName", loDT.GetValue("U_OItemName", i), i)
                    poDagLineWo.SetValue("U_OItemVer", loDT.GetValue("U_OItemVer", i), i)
                    poDagLineWo.SetValue("U_OSpec", loDT.GetValue("U_OSpec", i), i)
                    poDagLineWo.SetValue("U_OQty", loDT.GetValue("U_OQty", i), i)
                    poDagLineWo.SetValue("U_OUom", loDT.GetValue("U_OUom", i), i)
                    poDagLineWo.SetValue("U_ORate", loDT.GetValue("U_ORate", i), i)
                    poDagLineWo.SetValue("U_OLineId", loDT.GetValue("U_OLineId", i), i)
                    poDagLineWo.SetValue("U_RepedQty", loDT.GetValue("U_RepedQty", i), i)
                Next
            End If
            '取工序
            poDagLineWoPcs.SetRecordsCount(0, False)
            ' Operations are loaded only when the source work order had a route code; otherwise
            ' the cleared operation table stays empty.
            If Not String.IsNullOrEmpty(lsRoutCode) Then
                ' Route code and version are quoted and escaped, and the quantity again falls back
                ' to 1 when it is 0 or less.
                lsSql = String.Format("M0_GetPcsDetailForWorkOrder '{0}', '{1}', {2}", SqlText(lsRoutCode), SqlText(lsRoutVer), Convert.ToString(IIf(ldQty <= 0, 1, ldQty), Globalization.CultureInfo.InvariantCulture))
                loDT.ExecuteQuery(lsSql)
                If loDT.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(loDT.GetValue("U_PcsCode", 0)) Then
                    For i = 0 To loDT.Rows.Count - 1
                        poDagLineWoPcs.SetRecordsCount(i + 1, True)
                        ' Unlike the material lines, operation LineIds come from the procedure.
                        ' This keeps the U_PreLineIds and U_NxtLineIds references consistent with
                        ' them.
                        poDagLineWoPcs.SetValue("LineId", loDT.GetValue("LineId", i), i)
                        '工序字段
                        poDagLineWoPcs.SetValue("U_RouteCode", loDT.GetValue("U_RouteCode", i), i) '工艺路线代码
                        poDagLineWoPcs.SetValue("U_RouteVer", loDT.GetValue("U_RouteVer", i), i) '工艺路线版本
                        poDagLineWoPcs.SetValue("U_PcsNo", loDT.GetValue("U_PcsNo", i), i) '段号
                        poDagLineWoPcs.SetValue("U_PcsCode", loDT.GetValue("U_PcsCode", i), i) '工序代码
                        poDagLineWoPcs.SetValue("U_PcsName", loDT.GetValue("U_PcsName", i), i) '工序名称
                        poDagLineWoPcs.SetValue("U_PcsDesp", loDT.GetValue("U_PcsDesp", i), i) '工序描述
                        poDagLineWoPcs.SetValue("U_PcsType", loDT.GetValue("U_PcsType", i), i) '工序类型
                        poDagLineWoPcs.SetValue("U_WIPDesp", loDT.GetValue("U_WIPDesp", i), i) '在制品描述
                        poDagLineWoPcs.SetValue("U_PcsIBsQty", loDT.GetValue("U_PcsIBsQty", i), i) '工序基本数量
                        poDagLineWoPcs.SetValue("U_WIPQty", loDT.GetValue("U_WIPQty", i), i) '在制品数量
                        poDagLineWoPcs.SetValue("U_WIPUom", loDT.GetValue("U_WIPUom", i), i) '在制品单位
                        poDagLineWoPcs.SetValue("U_WorkShop", loDT.GetValue("U_WorkShop", i), i) '车间
                        poDagLineWoPcs.SetValue("U_WorkCenter", loDT.GetValue("U_WorkCenter", i), i) '工作中心
                        poDagLineWoPcs.SetValue("U_FbGrainSiz", loDT.GetValue("U_FbGrainSiz", i), i) '反馈粒度
                        poDagLineWoPcs.SetValue("U_Dispatch", loDT.GetValue("U_Dispatch", i), i) '派工工序
                        poDagLineWoPcs.SetValue("U_SetAnlys", loDT.GetValue("U_SetAnlys", i), i) '设定分析
                        poDagLineWoPcs.SetValue("U_SQC", loDT.GetValue("U_SQC", i), i) '线上判定入库
                        poDagLineWoPcs.SetValue("U_QC", loDT.GetValue("U_QC", i), i) '质检
                        poDagLineWoPcs.SetValue("U_StockIn", loDT.GetValue("U_StockIn", i), i) '入库
                        poDagLineWoPcs.SetValue("U_StInType", loDT.GetValue("U_StInType", i), i) '入库类型
                        poDagLineWoPcs.SetValue("U_StockTrans", loDT.GetValue("U_StockTrans", i), i) '入库转移
                        poDagLineWoPcs.SetValue("U_Os", loDT.GetValue("U_Os", i), i) '委外
                        poDagLineWoPcs.SetValue("U_OsFItem", loDT.GetValue("U_OsFItem", i), i) '委外成品
                        poDagLineWoPcs.SetValue("U_OsBP", loDT.GetValue("U_OsBP", i), i) '委外供应商
                        poDagLineWoPcs.SetValue("U_SFItem", loDT.GetValue("U_SFItem", i), i) '半成品
                        poDagLineWoPcs.SetValue("U_SFIDesp", loDT.GetValue("U_SFIDesp", i), i) '半成品描述
                        poDagLineWoPcs.SetValue("U_SFBOMVer", loDT.GetValue("U_SFBOMVer", i), i) '半成品BOM版本
                        poDagLineWoPcs.SetValue("U_FbTo", loDT.GetValue("U_FbTo", i), i) '反馈至上工序
                        poDagLineWoPcs.SetValue("U_DpchTo", loDT.GetValue("U_DpchTo", i), i) '派工至上工序
                        poDagLineWoPcs.SetValue("U_DfltRscGrp", loDT.GetValue("U_DfltRscGrp", i), i) '默认资源组
                        poDagLineWoPcs.SetValue("U_DfltRscGpN", loDT.GetValue("U_DfltRscGpN", i), i) '默认资源组名称
                        poDagLineWoPcs.SetValue("U_PreLineIds", loDT.GetValue("U_PreLineIds", i), i) '前制程
                        poDagLineWoPcs.SetValue("U_NxtLineIds", loDT.GetValue("U_NxtLineIds", i), i) '后制程
                        poDagLineWoPcs.SetValue("U_CpType", loDT.GetValue("U_CpType", i), i) '工序类型
                        poDagLineWoPcs.SetValue("U_CpQty", loDT.GetValue("U_CpQty", i), i) '生产数量
                        poDagLineWoPcs.SetValue("U_CpTime", loDT.GetValue("U_CpTime", i), i) '生产时间
                        poDagLineWoPcs.SetValue("U_CpTimeUom", loDT.GetValue("U_CpTimeUom", i), i) '时间单位
                        poDagLineWoPcs.SetValue("U_PBufTime", loDT.GetValue("U_PBufTime", i), i) '前缓时间
                        poDagLineWoPcs.SetValue("U_PBufUom", loDT.GetValue("U_PBufUom", i), i) '前缓冲单位
                        poDagLineWoPcs.SetValue("U_NBufTime", loDT.GetValue("U_NBufTime", i), i) '后缓时间
                        poDagLineWoPcs.SetValue("U_NBufUom", loDT.GetValue("U_NBufUom", i), i) '后缓冲单位
                    Next
                End If
            End If
            ' On success, the new work order's DocEntry and DocNum are written to U_NewEntry and
            ' U_NewNum of the source row. On failure a UDOException is thrown, which the OnUpdate
            ' handler turns into ErrorID -10.
            Dim liErr As Integer = loBo.Add(True)
            If liErr = 0 Then
                Dim liWOEntryN As Integer
                Dim liWONumN As Integer
                Integer.TryParse(poDagHeadWo.GetValue("DocEntry", 0), liWOEntryN)
                Integer.TryParse(poDagHeadWo.GetValue("DocNum", 0), liWONumN)
                poDagLine.SetValue("U_NewEntry", liWOEntryN.ToString, liOffset)
                poDagLine.SetValue("U_NewNum", liWONumN.ToString, liOffset)
            Else
                Throw New UDOException
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Releases the work order object and removes the scratch table, so the next call's
            ' GetDataTable adds a fresh one.
            If loBo IsNot Nothing Then
                loBo.ReleaseObject()
                '删除临时表
                Me.MyBusinessObject.DataTables.Remove(loDT.UniqueID)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' 获取标准字符
    ''' </summary>
    Public Shared Function GetStandardStr(ByVal loValue As Object) As String
        ' Dates become yyyyMMdd and decimals go through Convert.ToString, which uses the current
        ' culture. Any other value is assigned to the string through an implicit conversion.
        Dim lsStr As String = String.Empty
        If TypeOf loValue Is Date Then
            Dim ldData As Date = loValue
            lsStr = ldData.ToString("yyyyMMdd")
        ElseIf TypeOf loValue Is Decimal Then
            Dim ldData As Decimal
            ldData = Convert.ToDecimal(loValue)
            lsStr = Convert.ToString(ldData)
        Else
            lsStr = loValue
        End If
        Return lsStr
    End Function


End Class
