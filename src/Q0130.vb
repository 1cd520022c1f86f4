' Turns a flag set on this business object into follow-up documents before an update is saved. The
' header's U_UpType picks one action. "1" builds a single Q0100 object from the lines marked U_QC
' = "Y" and writes its keys back onto those lines. "2" builds an object of type "112" from lines
' that have a positive U_RecQty and no draft yet, prices them through a discount query, and then
' inserts bin rows into DRF19 with a second batch. OnLoad must run first, because both the draft
' path and OnCancel use the shared ioTempDt. OnCancel refuses a cancel while any linked Q0100 or
' draft is still not cancelled.
Imports boUDOExt
Imports System.Globalization

Public Class Q0130
    Inherits UDOExt
    ''' <summary>
    ''' Query table shared by the draft path and OnCancel; set in OnLoad, and each ExecuteQuery
    ''' replaces its contents, so results must be read before the next query.
    ''' </summary>
    Private ioTempDt As boUDOExt.DataTable
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Acts only in the before phase, so the created documents and the write-backs onto lines and
    ''' header become part of the same save.
    ''' </summary>
    Private Sub Q0130_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        If BeforeAction = True Then
            ' 生成相关事件的类型：1.报检事件，2.收货事件
            Dim ioMainDag = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetMain)
            ' The flag is compared as a string; any value other than "1" or "2", including an
            ' empty one, runs no action but still reaches the reset below.
            Dim strUpdateType As String = MyBusinessObject.GetValue("U_UpType", et_ArrayOffset.OffsetMain, 0)
            If strUpdateType = "1" Then
                CreateApQcOrder(BubbleEvent, ErrorID)
            ElseIf strUpdateType = "2" Then
                CreateSystemDraft(BubbleEvent, ErrorID)
            End If
            ' Resets the flag so a later save does not repeat the action; this runs even when the
            ' chosen action set BubbleEvent to False.
            ioMainDag.SetValue("U_UpType", "0")
        End If
    End Sub
    ''' <summary>
    ''' Gathers the sub-lines per line, appends one Q0100 row per sub-line of each U_QC = "Y" line,
    ''' or one row from the line itself when it has none, then adds the object and stamps its
    ''' DocEntry and DocNum on every U_QC = "Y" line. If no line qualifies, an object with no rows
    ''' is still passed to Add.
    ''' </summary>
    Private Sub CreateApQcOrder(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        Dim ioQcBo As BusinessObject = MyBusinessObject.CreateBusinessObject("Q0100")
        Try

            ' 通过预收货单分配的数据建立出相应的引用，并区分数据存在与否
            Dim iPreRecLine As Integer
            ' Maps a line id from U_PreRecLine to the sub-line row indices carrying it, in row
            ' order; sub-lines with U_PreRecLine 1, 2, 1 give {1: [0, 2], 2: [1]}.
            Dim soLine2Pre As New SortedList(Of Integer, List(Of Integer))
            Dim iolist As New List(Of Integer)
            Dim ioQcHdDag As DataAccessGate
            Dim ioQcRowDag As DataAccessGate
            Dim strItemCode, strItemName, strItemVer, strItemVerN, strSpec, strItmMgrType, strUom As String
            Dim iBsLine As Integer
            Dim dApQcQty As Double
            Dim strDistNumber, strMnfSerial, strLotNumber, strMdaAbsEntry, strMnfDate, strExpDate As String
            Dim iQcRowIndex As Integer
            Dim iErrorID As Integer
            Dim exist As Boolean
            ' 物料基本信息
            Dim strQC As String
            Dim strCardCode, strCardName As String
            Dim dPrice As Double
            Dim iApQcEntry As Integer
            Dim iApQcNum As Integer
            exist = False
            Dim ioHdDag As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetMain)
            Dim ioPreRowDag As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetColumn)
            Dim ioPreRowSubDag As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetColumn2)
            ' CInt throws on a non-numeric header value, and the Catch below turns that into
            ' ErrorID -10.
            Dim iBsEntry As Integer = CInt(ioHdDag.GetValue("DocEntry", 0))
            Dim iBsNum As Integer = CInt(ioHdDag.GetValue("DocNum", 0))
            ' 供应商编码/名称
            strCardCode = ioHdDag.GetValue("U_CardCode", 0)
            strCardName = ioHdDag.GetValue("U_CardName", 0)

            ioQcHdDag = ioQcBo.GetDAG(et_ArrayOffset.OffsetMain)
            ioQcRowDag = ioQcBo.GetDAG(et_ArrayOffset.OffsetColumn)
            ' Header fields of the new object: the source type "Q0130", today's date as an
            ' eight-digit year-month-day string, and the receiver as creator.
            ioQcHdDag.SetValue("U_BsType", "Q0130", 0)
            ioQcHdDag.SetValue("U_DocDate", Today().ToString("yyyyMMdd"), 0)
            ioQcHdDag.SetValue("U_Creator", ioHdDag.GetValue("U_Receiver", 0), 0)
            ' Empties the row table so the append arithmetic below starts from zero rows.
            ioQcRowDag.SetRecordsCount(0, False)
            ' 生成质检单
            ' 同一收货行生成行集合
            For iColIndex = 0 To ioPreRowSubDag.GetRecordsCount - 1
                ' A failed parse leaves iPreRecLine at 0, so sub-lines with an unreadable line
                ' reference collect under key 0.
                Integer.TryParse(ioPreRowSubDag.GetValue("U_PreRecLine", iColIndex), iPreRecLine)
                strDistNumber = ioPreRowSubDag.GetValue("U_DistNumber", iColIndex)
                If Not soLine2Pre.ContainsKey(iPreRecLine) Then
                    iolist = New List(Of Integer)
                    iolist.Add(iColIndex)
                    soLine2Pre.Add(iPreRecLine, iolist)
                Else
                    soLine2Pre(iPreRecLine).Add(iColIndex)
                End If
            Next
            ' 生成报检单行
            For iQcIndex = 0 To ioPreRowDag.GetRecordsCount - 1
                ' Only the exact value "Y" selects a line; lines with any other value get no rows
                ' and, further down, no back-reference.
                strQC = ioPreRowDag.GetValue("U_QC", iQcIndex)
                If strQC = "Y" Then
                    ' LineId is the key looked up in soLine2Pre, so it must use the same numbering
                    ' as the sub-lines' U_PreRecLine.
                    Integer.TryParse(ioPreRowDag.GetValue("LineId", iQcIndex), iBsLine)
                    strItemCode = ioPreRowDag.GetValue("U_ItemCode", iQcIndex)
                    strItemName = ioPreRowDag.GetValue("U_ItemName", iQcIndex)
                    strItemVer = ioPreRowDag.GetValue("U_ItemVer", iQcIndex)
                    strItemVerN = ioPreRowDag.GetValue("U_ItemVerN", iQcIndex)
                    strSpec = ioPreRowDag.GetValue("U_Spec", iQcIndex)
                    strItmMgrType = ioPreRowDag.GetValue("U_ItmMgrType", iQcIndex)
                    Double.TryParse(ioPreRowDag.GetValue("U_Price", iQcIndex), dPrice)
                    strUom = ioPreRowDag.GetValue("U_Uom", iQcIndex)
                    If soLine2Pre.ContainsKey(iBsLine) Then
                        iolist = soLine2Pre(iBsLine)
                        For Each rowIndex As Integer In iolist
                            strDistNumber = ioPreRowSubDag.GetValue("U_DistNumber", rowIndex)
                            strMnfSerial = ioPreRowSubDag.GetValue("U_MnfSerial", rowIndex)
                            strLotNumber = ioPreRowSubDag.GetValue("U_LotNumber", rowIndex)
                            strMdaAbsEntry = ioPreRowSubDag.GetValue("U_MdAbsEntry", rowIndex)
                            ' An unparsable quantity becomes 0 and is still written as a row.
                            Double.TryParse(ioPreRowSubDag.GetValue("U_Quantity", rowIndex), dApQcQty)
                            strMnfDate = ioPreRowSubDag.GetValue("U_MnfDate", rowIndex)
                            strExpDate = ioPreRowSubDag.GetValue("U_ExpDate", rowIndex)
                            ' Appends one row: with 3 rows the count becomes 4 and the new row is
                            ' written at index 3.
                            iQcRowIndex = ioQcRowDag.GetRecordsCount
                            ioQcRowDag.SetRecordsCount(iQcRowIndex + 1, True)
                            iQcRowIndex = ioQcRowDag.GetRecordsCount - 1
                            ioQcRowDag.SetValue("U_ItemCode", strItemCode, iQcRowIndex)
                            ioQcRowDag.SetValue("U_ItemName", strItemName, iQcRowIndex)
                            ioQcRowDag.SetValue("U_ItemVer", strItemVer, iQcRowIndex)
                            ioQcRowDag.SetValue("U_ItemVerN", strItemVerN, iQcRowIndex)
                            ioQcRowDag.SetValue("U_Spec", strSpec, iQcRowIndex)
                            ioQcRowDag.SetValue("U_ItmMgrType", strItmMgrType, iQcRowIndex)
                            ioQcRowDag.SetValue("U_DistNumber", strDistNumber, iQcRowIndex)
                            ioQcRowDag.SetValue("U_Uom", strUom, iQcRowIndex)
                            ioQcRowDag.SetValue("U_MnfSerial", strMnfSerial, iQcRowIndex)
                            ioQcRowDag.SetValue("U_LotNumber", strLotNumber, iQcRowIndex)
                            ioQcRowDag.SetValue("U_MdAbsEntry", strMdaAbsEntry, iQcRowIndex)
                            ioQcRowDag.SetValue("U_MnfDate", strMnfDate, iQcRowIndex)
                            ioQcRowDag.SetValue("U_ExpDate", strExpDate, iQcRowIndex)
                            ioQcRowDag.SetValue("U_ApQcQty", dApQcQty.ToString, iQcRowIndex)
                            ioQcRowDag.SetValue("U_BsType", "Q0130", iQcRowIndex)
                            ' Back-references to this document's entry, number and line, so the
                            ' new row can be traced to its source line.
                            ioQcRowDag.SetValue("U_BsEntry", iBsEntry.ToString, iQcRowIndex)
                            ioQcRowDag.SetValue("U_BsNum", iBsNum.ToString, iQcRowIndex)
                            ioQcRowDag.SetValue("U_BsLine", iBsLine.ToString, iQcRowIndex)
                            ioQcRowDag.SetValue("U_CardCode", strCardCode, iQcRowIndex)
                            ioQcRowDag.SetValue("U_CardName", strCardName, iQcRowIndex)
                        Next
                    Else
                        ' Without sub-lines the row takes its dates and quantity (U_PreRecQty)
                        ' from the line itself and leaves the serial and lot fields unset.
                        strMnfDate = ioPreRowDag.GetValue("U_MnfDate", iQcIndex)
                        strExpDate = ioPreRowDag.GetValue("U_ExpDate", iQcIndex)
                        Double.TryParse(ioPreRowDag.GetValue("U_PreRecQty", iQcIndex), dApQcQty)
                        iQcRowIndex = ioQcRowDag.GetRecordsCount
                        ioQcRowDag.SetRecordsCount(iQcRowIndex + 1, True)
                        iQcRowIndex = ioQcRowDag.GetRecordsCount - 1
                        ioQcRowDag.SetValue("U_ItemCode", strItemCode, iQcRowIndex)
                        ioQcRowDag.SetValue("U_ItemName", strItemName, iQcRowIndex)
                        ioQcRowDag.SetValue("U_ItemVer", strItemVer, iQcRowIndex)
                        ioQcRowDag.SetValue("U_ItemVerN", strItemVerN, iQcRowIndex)
                        ioQcRowDag.SetValue("U_Spec", strSpec, iQcRowIndex)
                        ioQcRowDag.SetValue("U_ItmMgrType", strItmMgrType, iQcRowIndex)
                        ioQcRowDag.SetValue("U_Uom", strUom, iQcRowIndex)
                        ioQcRowDag.SetValue("U_MnfDate", strMnfDate, iQcRowIndex)
                        ioQcRowDag.SetValue("U_ExpDate", strExpDate, iQcRowIndex)
                        ioQcRowDag.SetValue("U_ApQcQty", dApQcQty.ToString, iQcRowIndex)
                        ioQcRowDag.SetValue("U_BsType", "Q0130", iQcRowIndex)
                        ioQcRowDag.SetValue("U_BsEntry", iBsEntry.ToString, iQcRowIndex)
                        ioQcRowDag.SetValue("U_BsNum", iBsNum.ToString, iQcRowIndex)
                        ioQcRowDag.SetValue("U_BsLine", iBsLine.ToString, iQcRowIndex)
                        ioQcRowDag.SetValue("U_CardCode", strCardCode, iQcRowIndex)
                        ioQcRowDag.SetValue("U_CardName", strCardName, iQcRowIndex)
                    End If
                End If
            Next
            ' A nonzero result means the add failed; the method leaves with ErrorID -10 before any
            ' key is written back, and Finally still releases the object.
            iErrorID = ioQcBo.Add(False)
            If iErrorID <> 0 Then
                ErrorID = -10
                BubbleEvent = False
                Exit Sub
            End If
            ' After a successful Add the header gate holds the new document's keys, which are
            ' converted to Integer here.
            iApQcEntry = ioQcHdDag.GetValue("DocEntry", 0)
            iApQcNum = ioQcHdDag.GetValue("DocNum", 0)
            ' Every U_QC = "Y" line gets the same single Q0100 entry and number, whether it
            ' produced one row or several.
            For j = 0 To ioPreRowDag.GetRecordsCount - 1
                strQC = ioPreRowDag.GetValue("U_QC", j)
                If strQC = "Y" Then
                    ioPreRowDag.SetValue("U_ApQcEntry", iApQcEntry.ToString, j)
                    ioPreRowDag.SetValue("U_ApQcNum", iApQcNum.ToString, j)
                End If
            Next
            ioHdDag.SetValue("U_ApQcCred", "Y", 0)
        Catch ex As Exception
            ' Any exception is shown with its full text and ends the update with ErrorID -10.
            MyBusinessObject.Message("Q0130", ex.ToString, , et_WarningLevel.Message_Error)
            BubbleEvent = False
            ErrorID = -10
            Exit Sub
        Finally
            ' Runs on every path, including the early Exit Sub after a failed Add.
            If ioQcBo IsNot Nothing Then ioQcBo.ReleaseObject()
        End Try
    End Sub
    ''' <summary>
    ''' Selects lines with a positive U_RecQty and no U_PNDftEntry, and makes one draft row per line
    ''' with its source line from "22". Sub-lines of types 10000056 and 10000057 become draft
    ''' sub-rows. A SQL batch sets DiscPrcnt and DocTotal, and the draft is added. A second batch
    ''' then inserts bin rows into DRF19 for it. Finally each selected line gets the draft keys, and
    ''' the header closes once every line has a draft.
    ''' </summary>
    Private Sub CreateSystemDraft(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        ' 生成采购收货草稿
        Dim ioPoDraftBo As BusinessObject = MyBusinessObject.CreateBusinessObject("112")
        Dim ioHdDag, ioRowDag, ioSerialDag, ioBinDag, ioDraftHdDag, ioDraftRowDag, ioDraftSerialDag, ioDraftBatchDag, ioQueryDag As DataAccessGate
        Dim strCardCode, strLocCode As String
        Dim strPreRecEntry, strPreRecNum As String
        Dim strDraftDocEntry, strPoDraftDocNum As String
        Dim strItemCode, strSnBType As String
        Dim iAddErrorID As Integer
        Dim dPriceBefDi, dPriceAfVAT, dLineTotal As Decimal
        Dim iDcrLineNum, iSerialLineNum, iSubLineNum As Integer
        Dim strBaseEntry, strBaseLineNum As String
        Dim dLineOpenQty As Decimal
        Dim strDistNumber As String
        Dim bDftClose As Boolean
        Dim iBaseDocEntry, iBaseLineNum, iDraftLineNum As Integer
        Dim iPoDraftRowLine, iDcrBaseLine, iIdentity, iDraftRowLine As Integer
        Dim dBinQty As Decimal

        Dim strDcrDistCoditon, strSqlQuery, strObjAbso As String
        Dim iLineId As Integer

        Try
            bDftClose = False

            ' 存放行收货数据
            Dim soBatchRow As New List(Of Integer)
            ' 存放行收货数据 Key=LineId Value=行号
            Dim soLinIdRecDt As New SortedList(Of Integer, Integer)
            ' 存放序列数据
            Dim soPreRecDistDt As New SortedList(Of String, Integer)

            ' 发票（10000056）
            Dim soSerialDt As New SortedList(Of Integer, List(Of Integer))
            ' 发票（10000057）
            Dim soBatchDt As New SortedList(Of Integer, List(Of Integer))
            ' 退货（10000056）
            Dim soDcnSerialDt As New SortedList(Of Integer, List(Of Integer))
            ' 退货（10000057）
            Dim soDcnBinDt As New SortedList(Of Integer, List(Of Integer))

            ' 存放非序列，批次数据
            Dim soBinCodeDt As New SortedList(Of Integer, Integer)

            ioHdDag = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetMain)
            ioRowDag = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetColumn)
            ioSerialDag = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetColumn2)
            ioBinDag = MyBusinessObject.GetDAG(et_ArrayOffset.OffsetColumn3)

            ' 采购收货单头
            ioDraftHdDag = ioPoDraftBo.GetDAG(et_ArrayOffset.OffsetMain)
            ' 采购收货单行
            ioDraftRowDag = ioPoDraftBo.GetDAG(et_ArrayOffset.OffsetColumn)
            ' 采购收货单发票序列行
            ioDraftSerialDag = ioPoDraftBo.GetDAG("10000056", et_ArrayOffset.OffsetMain)
            ' 采购收货单发票批次行
            ioDraftBatchDag = ioPoDraftBo.GetDAG("10000057", et_ArrayOffset.OffsetMain)

            ' Copy of the row gate of object "22", used only to look up the source line of each
            ' selected row.
            ioQueryDag = MyBusinessObject.GetDAG("22", et_ArrayOffset.OffsetColumn).Clone(False)

            ' The discount batch begins with a table variable; every selected line appends one
            ' INSERT below, and the SELECT is appended last.
            strSqlQuery = "DECLARE @table TABLE(LineId int, PoEntry INT, PoLine INT, Quantity DECIMAL(20,6))" + vbCrLf
            strCardCode = ioHdDag.GetValue("U_CardCode", 0)

            ' First pass fixes which lines are drafted: RecQty 5 with an empty U_PNDftEntry is
            ' selected, RecQty 5 with entry 87 is skipped, and RecQty 0 is always skipped. A
            ' repeated LineId makes Add throw.
            For iPreRowIndex = 0 To ioRowDag.GetRecordsCount - 1
                Integer.TryParse(ioRowDag.GetValue("U_PNDftEntry", iPreRowIndex), iBaseDocEntry)
                Decimal.TryParse(ioRowDag.GetValue("U_RecQty", iPreRowIndex), dLineOpenQty)
                If dLineOpenQty > 0 AndAlso iBaseDocEntry <= 0 Then
                    Integer.TryParse(ioRowDag.GetValue("LineId", iPreRowIndex), iLineId)
                    soLinIdRecDt.Add(iLineId, iPreRowIndex)
                End If
            Next

            ' Sub-rows are grouped by U_PreRecLine per object type. Rows of type 10000056 feed
            ' ioDraftSerialDag, rows of type 10000057 feed ioDraftBatchDag, and other types add no
            ' draft rows. An unparsable U_PreRecLine becomes 0.
            For iSerialIndex = 0 To ioSerialDag.GetRecordsCount - 1
                Integer.TryParse(ioSerialDag.GetValue("U_PreRecLine", iSerialIndex), iLineId)
                strObjAbso = ioSerialDag.GetValue("U_ObjType", iSerialIndex)
                strDistNumber = ioSerialDag.GetValue("U_DistNumber", iSerialIndex)

                If strObjAbso = "10000056" Then
                    If Not soSerialDt.ContainsKey(iLineId) Then
                        soBatchRow = New List(Of Integer)
                        soBatchRow.Add(iSerialIndex)
                        soSerialDt.Add(iLineId, soBatchRow)
                    Else
                        soSerialDt(iLineId).Add(iSerialIndex)
                    End If
                ElseIf strObjAbso = "10000057" Then
                    If Not soBatchDt.ContainsKey(iLineId) Then
                        soBatchRow = New List(Of Integer)
                        soBatchRow.Add(iSerialIndex)
                        soBatchDt.Add(iLineId, soBatchRow)
                    Else
                        soBatchDt(iLineId).Add(iSerialIndex)
                    End If
                End If
                ' The pair key is built for every sub-line, whatever its U_ObjType.
                strDcrDistCoditon = iLineId.ToString + "," + strDistNumber
                soPreRecDistDt.Add(strDcrDistCoditon, iSerialIndex)
            Next


            strPreRecEntry = ioHdDag.GetValue("DocEntry", 0)
            strPreRecNum = ioHdDag.GetValue("DocNum", 0)
            dLineTotal = 0
            ' 添加采购入库单头信息
            ioDraftRowDag.SetRecordsCount(0, False)
            ioDraftSerialDag.SetRecordsCount(0, False)
            ioDraftBatchDag.SetRecordsCount(0, False)

            ' Fixed header values for the new draft: the supplier from this header plus constant
            ' type and update codes.
            ioDraftHdDag.SetValue("CardCode", strCardCode, 0)
            ioDraftHdDag.SetValue("ObjType", "20", 0)
            ioDraftHdDag.SetValue("UpdInvnt", "G", 0)
            ioDraftHdDag.SetValue("UpdCardBal", "D", 0)
            ioDraftHdDag.SetValue("DocType", "I", 0)
            ' 添加采购入库单行信息
            For iPreRowIndex = 0 To ioRowDag.GetRecordsCount - 1
                Integer.TryParse(ioRowDag.GetValue("U_PNDftEntry", iPreRowIndex), iBaseDocEntry)
                Decimal.TryParse(ioRowDag.GetValue("U_RecQty", iPreRowIndex), dLineOpenQty)
                If dLineOpenQty > 0 AndAlso iBaseDocEntry <= 0 Then
                    ' 采购收货单行信息
                    ioDraftRowDag.SetRecordsCount(ioDraftRowDag.GetRecordsCount + 1, True)
                    iDcrLineNum = ioDraftRowDag.GetRecordsCount - 1

                    ' 采购收货单-采购申请单列
                    strBaseEntry = ioRowDag.GetValue("U_BsEntry", iPreRowIndex)
                    strBaseLineNum = ioRowDag.GetValue("U_BsLine", iPreRowIndex)
                    Integer.TryParse(ioRowDag.GetValue("LineId", iPreRowIndex), iLineId)
                    ' Finds the source line by entry and line number. A nonzero result stops
                    ' before Add with a message naming the LineId, so no draft is created.
                    ioQueryDag.ClearAllConditions()
                    ioQueryDag.AddStaticCondition("DocEntry", et_QRYOpType.qot_Equal, strBaseEntry, et_QRYRelType.qrt_NoRel)
                    ioQueryDag.AddStaticCondition("LineNum", et_QRYOpType.qot_Equal, strBaseLineNum)
                    iAddErrorID = ioQueryDag.DoQuery()
                    If iAddErrorID <> 0 Then
                        MyBusinessObject.Message("Q0130", "没有查询到相关源单，行：" + System.Convert.ToString(iLineId), , et_WarningLevel.Message_Error)
                        BubbleEvent = False
                        ErrorID = -10
                        Exit Sub
                    End If
                    ' 物料编码
                    strItemCode = ioRowDag.GetValue("U_ItemCode", iPreRowIndex)
                    ' 仓库
                    strLocCode = ioRowDag.GetValue("U_LocCode", iPreRowIndex)
                    ' 数量，单价，头的总价等字段
                    Decimal.TryParse(ioQueryDag.GetValue("PriceBefDi", 0), dPriceBefDi)
                    Decimal.TryParse(ioQueryDag.GetValue("PriceAfVAT", 0), dPriceAfVAT)

                    ' LineNum equals the row's index in the draft.
                    ioDraftRowDag.SetValue("LineNum", System.Convert.ToString(iDcrLineNum), iDcrLineNum)
                    ioDraftRowDag.SetValue("BaseType", "22", iDcrLineNum)
                    ioDraftRowDag.SetValue("BaseEntry", strBaseEntry, iDcrLineNum)
                    ioDraftRowDag.SetValue("BaseLine", strBaseLineNum, iDcrLineNum)
                    ioDraftRowDag.SetValue("ItemCode", strItemCode, iDcrLineNum)
                    ioDraftRowDag.SetValue("Factor1", "1", iDcrLineNum)
                    ioDraftRowDag.SetValue("Factor2", "1", iDcrLineNum)
                    ioDraftRowDag.SetValue("Factor3", "1", iDcrLineNum)
                    ioDraftRowDag.SetValue("Factor4", "1", iDcrLineNum)
                    ioDraftRowDag.SetValue("Quantity", System.Convert.ToString(dLineOpenQty), iDcrLineNum)
                    ioDraftRowDag.SetValue("PriceBefDi", System.Convert.ToString(dPriceBefDi), iDcrLineNum)
                    ioDraftRowDag.SetValue("WhsCode", strLocCode, iDcrLineNum)
                    ioDraftRowDag.SetValue("U_M0_PreRecEntry", strPreRecEntry, iDcrLineNum)
                    ioDraftRowDag.SetValue("U_M0_PreRecNum", strPreRecNum, iDcrLineNum)
                    ioDraftRowDag.SetValue("U_M0_PreRecLine", iLineId.ToString, iDcrLineNum)

                    iPoDraftRowLine = soLinIdRecDt(iLineId)

                    ' 添加序列
                    If soSerialDt.ContainsKey(iLineId) Then
                        soBatchRow = soSerialDt(iLineId)
                        iSubLineNum = 0
                        For Each iRowIndex As Integer In soBatchRow
                            soBinCodeDt.Add(iRowIndex, soBinCodeDt.Count)
                            ioDraftSerialDag.SetRecordsCount(ioDraftSerialDag.GetRecordsCount + 1, True)
                            iSerialLineNum = ioDraftSerialDag.GetRecordsCount - 1
                            Integer.TryParse(ioSerialDag.GetValue("U_SysNumber", iRowIndex), iBaseDocEntry)
                            Integer.TryParse(ioSerialDag.GetValue("U_MdAbsEntry", iRowIndex), iBaseLineNum)
                            Decimal.TryParse(ioSerialDag.GetValue("U_Quantity", iRowIndex), dBinQty)
                            strDistNumber = ioSerialDag.GetValue("U_DistNumber", iRowIndex)
                            ioDraftSerialDag.SetValue("LineNum", iSerialLineNum.ToString, iSerialLineNum)
                            ioDraftSerialDag.SetValue("DocLineNum", iDcrLineNum.ToString, iSerialLineNum)
                            ioDraftSerialDag.SetValue("BaseLinNum", iSubLineNum.ToString, iSerialLineNum)
                            ioDraftSerialDag.SetValue("DocType", "1", iSerialLineNum)
                            ioDraftSerialDag.SetValue("BaseType", "22", iSerialLineNum)
                            ioDraftSerialDag.SetValue("Quantity", System.Convert.ToString(dBinQty), iSerialLineNum)
                            ioDraftSerialDag.SetValue("DistNumber", strDistNumber, iSerialLineNum)
                            If iBaseDocEntry > 0 Then
                                ioDraftSerialDag.SetValue("SysNumber", System.Convert.ToString(iBaseDocEntry), iSerialLineNum)
                            End If
                            ioDraftSerialDag.SetValue("DocEntry", System.Convert.ToString(iBaseLineNum), iSerialLineNum)
                            iSubLineNum += 1
                        Next
                    End If

                    ' 添加批号
                    If soBatchDt.ContainsKey(iLineId) Then
                        soBatchRow = soBatchDt(iLineId)
                        iSubLineNum = 0
                        For Each iRowIndex As Integer In soBatchRow
                            soBinCodeDt.Add(iRowIndex, soBinCodeDt.Count)
                            ioDraftBatchDag.SetRecordsCount(ioDraftBatchDag.GetRecordsCount + 1, True)
                            iSerialLineNum = ioDraftBatchDag.GetRecordsCount - 1
                            Integer.TryParse(ioSerialDag.GetValue("U_SysNumber", iRowIndex), iBaseDocEntry)
                            Integer.TryParse(ioSerialDag.GetValue("U_MdAbsEntry", iRowIndex), iBaseLineNum)
                            Decimal.TryParse(ioSerialDag.GetValue("U_Quantity", iRowIndex), dBinQty)
                            strDistNumber = ioSerialDag.GetValue("U_DistNumber", iRowIndex)
                            ioDraftBatchDag.SetValue("LineNum", iSerialLineNum.ToString, iSerialLineNum)
                            ioDraftBatchDag.SetValue("DocLineNum", iDcrLineNum.ToString, iSerialLineNum)
                            ioDraftBatchDag.SetValue("BaseLinNum", iSubLineNum.ToString, iSerialLineNum)
                            ioDraftBatchDag.SetValue("DocType", "1", iSerialLineNum)
                            ioDraftBatchDag.SetValue("BaseType", "22", iSerialLineNum)
                            ioDraftBatchDag.SetValue("Quantity", System.Convert.ToString(dBinQty), iSerialLineNum)
                            ioDraftBatchDag.SetValue("DistNumber", strDistNumber, iSerialLineNum)
                            If iBaseDocEntry > 0 Then
                                ioDraftBatchDag.SetValue("SysNumber", System.Convert.ToString(iBaseDocEntry), iSerialLineNum)
                            End If
                            ioDraftBatchDag.SetValue("DocEntry", System.Convert.ToString(iBaseLineNum), iSerialLineNum)
                            iSubLineNum += 1
                        Next
                    End If
                    ' LineId is row position plus one. Row index 2 with entry "15", line "0" and
                    ' quantity 12.5 adds VALUES (3, '15','0', 12.5). The quantity uses the
                    ' invariant culture so the decimal separator is always a point.
                    strSqlQuery += "INSERT INTO @table (LineId, PoEntry, PoLine, Quantity) VALUES (" + _
                        System.Convert.ToString(iPreRowIndex + 1) + ", '" + Replace(strBaseEntry, "'", "''") + "','" + Replace(strBaseLineNum, "'", "''") + "', " + dLineOpenQty.ToString(CultureInfo.InvariantCulture) + ")" + vbCrLf
                End If
            Next

            ' LineDisc merges the header and line discounts. For 10 and 5 it is (10000 -
            ' 90*95)/100 = 14.5. LineTotal applies both discounts and the VAT rate to the price
            ' times quantity rounded to 2 places. Price 10, quantity 12.5 and rate 13 give 125 *
            ' 0.855 * 1.13 = 120.76875. A line without a VAT group row uses rate 0.
            strSqlQuery += "SELECT t12.LineId, t11.ItemCode,t11.PriceBefDi, t11.PriceAfVAT, t12.Quantity, t11.DiscPrcnt, t10.DiscPrcnt," + vbCrLf + _
                           vbTab + "                  (10000 - (100 - t10.DiscPrcnt) * (100 - t11.DiscPrcnt)) / 100 LineDisc," + vbCrLf + _
                           vbTab + "                  (100 - t10.DiscPrcnt) * (100 - t11.DiscPrcnt) * round(t11.PriceBefDi * t12.Quantity,2)* ( 100 + isnull(t13.Rate, 0)) / 1000000 LineTotal" + vbCrLf + _
                           "                      FROM OPOR t10 INNER JOIN POR1 t11 on t10.DocEntry = t11.DocEntry" + vbCrLf + _
                           "                      INNER JOIN @table t12 ON t12.PoEntry = t11.DocEntry AND t12.PoLine = t11.LineNum" + vbCrLf + _
                           "                      LEFT JOIN OVTG t13 ON t13.Code = t11.VatGroup" + vbCrLf + _
                           "                      ORDER BY t12.LineId"

            ' 获取折扣
            ioTempDt.ExecuteQuery(strSqlQuery)
            If ioTempDt.Rows.Count > 0 Then
                ' Result row j is written to draft row j, so the query must return exactly one row
                ' per draft row, in the order the rows were added: a line whose VAT group has no
                ' OVTG row still returns, at rate 0. ORDER BY t12.LineId keeps that order because
                ' LineId here is the row position plus one.
                For j = 0 To ioTempDt.Rows.Count - 1
                    ' Offset selects the result row that the GetValue calls below read.
                    ioTempDt.Rows.Offset = j
                    ioDraftRowDag.SetValue("DiscPrcnt", ioTempDt.GetValue("LineDisc"), j)
                    ' Each line total is rounded to 2 places, halves away from zero, before
                    ' summing. 120.76875 adds 120.77, so DocTotal is the sum of rounded lines. If
                    ' the query returns no rows, DocTotal stays 0.
                    dLineTotal += Math.Round(ioTempDt.GetValue("LineTotal"), 2, MidpointRounding.AwayFromZero)
                Next
            End If
            ioDraftHdDag.SetValue("DocTotal", System.Convert.ToString(dLineTotal), 0)
            ' On failure ErrorID takes Add's own result rather than -10, and no message is shown
            ' here.
            iAddErrorID = ioPoDraftBo.Add(True)
            If iAddErrorID <> 0 Then
                ErrorID = iAddErrorID
                BubbleEvent = False
                Exit Sub
            End If

            ' Keys of the added draft; DocEntry is written into every bin row and, with DocNum,
            ' onto the selected lines.
            strDraftDocEntry = ioDraftHdDag.GetValue("DocEntry", 0)
            strPoDraftDocNum = ioDraftHdDag.GetValue("DocNum", 0)

            iIdentity = 0
            iDraftLineNum = 0

            ' Second batch: one table-variable row per bin row, later resolved against the draft's
            ' own sub-tables.
            strSqlQuery = "declare @table table(DocEntry int, LineId int, LineNum int, ItemCode nvarchar(30), SnBType nvarchar(30), UniqueNum nvarchar(30), BinEntry int, Quantity decimal(20,6))" + vbCrLf
            For iBinSerIndex = 0 To ioBinDag.GetRecordsCount - 1
                Integer.TryParse(ioBinDag.GetValue("U_PreRecLine", iBinSerIndex), iLineId)
                If soLinIdRecDt.ContainsKey(iLineId) Then
                    iDcrBaseLine = soLinIdRecDt(iLineId)
                    iDraftLineNum = soLinIdRecDt.IndexOfKey(iLineId)
                    strObjAbso = ioBinDag.GetValue("U_ObjType", iBinSerIndex)
                    ' 获取序列数据（收货行只支持发票(10000056)与退货(10000057)类型）
                    If strObjAbso = "10000056" Then
                        strSnBType = "10000068"
                    ElseIf strObjAbso = "10000057" Then
                        strSnBType = "10000069"
                    Else
                        strSnBType = ""
                    End If

                    ' Integer.Parse and Decimal.Parse with the invariant culture throw on a
                    ' non-numeric bin or quantity, which the Catch turns into ErrorID -10.
                    strSqlQuery += "insert into @table (DocEntry, LineId, LineNum, ItemCode, SnBType, UniqueNum, BinEntry, Quantity) values (" + _
                        strDraftDocEntry + ", " + iIdentity.ToString + ", " + System.Convert.ToString(iDraftLineNum) + ", '" + _
                        Replace(ioRowDag.GetValue("U_ItemCode", iDcrBaseLine), "'", "''") + "', '" + strSnBType + "', '" + Replace(ioBinDag.GetValue("U_UniqueNum", iBinSerIndex), "'", "''") + "', " + _
                        Integer.Parse(ioBinDag.GetValue("U_BinEntry", iBinSerIndex), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) + ", " + _
                        Decimal.Parse(ioBinDag.GetValue("U_Quantity", iBinSerIndex), NumberStyles.Number, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) + ")" + vbCrLf
                    iIdentity += 1
                End If
            Next

            ' Three branches feed DRF19. The first two find the draft's DRF16 row by entry, line
            ' number and type, then match UniqueNum to DistNumber in ODBN or ODSN. The third takes
            ' blank-type rows and the warehouse from OBIN. A row with no match in its branch is
            ' dropped by the inner joins.
            strSqlQuery += "insert into DRF19 (DocEntry, BinAllocSe, LineNum, SubLineNum, SnBType, SnBMDAbs, BinAbs, Quantity, ItemCode, WhsCode, ObjType, LogInstanc, AllowNeg, BinActTyp)" + vbCrLf + _
                            "                        select t10.DocEntry, t10.LineId, t10.LineNum, t10.SubLineNum, t10.SnBType, t10.ObjAbs, t10.BinAbs, t10.Quantity," + vbCrLf + _
                            "                               t10.ItemCode, t10.WhsCode, t10.ObjType, t10.LogInstanc, t10.AllowNeg, t10.BinActTyp from (" + vbCrLf + _
                            "                        select t10.DocEntry, t10.LineId, t10.LineNum, '-1' SubLineNum, t10.SnBType, t11.ObjAbs, t10.BinEntry BinAbs," + vbCrLf + _
                            vbTab + "                        t10.Quantity, t12.ItemCode, t11.WhsCode, '20' ObjType, 0 LogInstanc, 'N' AllowNeg, 1 BinActTyp" + vbCrLf + _
                            "                        from @table t10 inner join DRF16 t11 on t10.DocEntry = t11.AbsEntry and t10.LineNum = t11.LineNum and t10.SnBType = t11.ObjId" + vbCrLf + _
                            "                        inner join ODBN t12 on t11.ObjAbs = t12.AbsEntry and t10.UniqueNum = t12.DistNumber" + vbCrLf + _
                            "                        union all" + vbCrLf + _
                            "                        select t10.DocEntry, t10.LineId, t10.LineNum, '-1' SubLineNum, t10.SnBType, t11.ObjAbs, t10.BinEntry BinAbs," + vbCrLf + _
                            vbTab + "                        t10.Quantity, t12.ItemCode, t11.WhsCode, '20' ObjType, 0 LogInstanc, 'N' AllowNeg, 1 BinActTyp" + vbCrLf + _
                            "                        from @table t10 inner join DRF16 t11 on t10.DocEntry = t11.AbsEntry and t10.LineNum = t11.LineNum and t10.SnBType = t11.ObjId" + vbCrLf + _
                            "                        inner join ODSN t12 on t11.ObjAbs = t12.AbsEntry and t10.UniqueNum = t12.DistNumber" + vbCrLf + _
                            "                        union all" + vbCrLf + _
                            "                        select t10.DocEntry, t10.LineId, t10.LineNum, '-1' SubLineNum, '-1' SnBType, '-1' ObjAbs, t10.BinEntry BinAbs," + vbCrLf + _
                            vbTab + "                        t10.Quantity, t10.ItemCode, t11.WhsCode, '20' ObjType, 0 LogInstanc, 'N' AllowNeg, 1 BinActTyp" + vbCrLf + _
                            "                        from @table t10 inner join OBIN t11 on t10.BinEntry = t11.AbsEntry" + vbCrLf + _
                            "                        where t10.SnBType = ''" + vbCrLf + _
                            "                        ) t10"

            ' Run for its inserts only; the results are not read. With no kept bin rows it inserts
            ' nothing.
            ioTempDt.ExecuteQuery(strSqlQuery)

            iDraftRowLine = 0

            ' Walks the selected lines in LineId order, so U_PNDftLine 0, 1, 2… follows the same
            ' order as the IndexOfKey numbering above. U_LineSts becomes "2".
            For Each iPreRec As KeyValuePair(Of Integer, Integer) In soLinIdRecDt
                ioRowDag.SetValue("U_PNDftEntry", strDraftDocEntry, iPreRec.Value)
                ioRowDag.SetValue("U_PNDftNum", strPoDraftDocNum, iPreRec.Value)
                ioRowDag.SetValue("U_PNDftLine", iDraftRowLine.ToString, iPreRec.Value)
                ioRowDag.SetValue("U_LineSts", "2", iPreRec.Value)
                iDraftRowLine += 1
            Next


            ' A line still without a positive U_PNDftEntry keeps the document open; this includes
            ' lines skipped for zero quantity. Two lines, one with RecQty 0, leave the header
            ' unclosed.
            For iPreRowIndex = 0 To ioRowDag.GetRecordsCount - 1
                Integer.TryParse(ioRowDag.GetValue("U_PNDftEntry", iPreRowIndex), iBaseDocEntry)
                If iBaseDocEntry <= 0 Then
                    bDftClose = True
                End If
            Next

            If bDftClose = False Then
                ioHdDag.SetValue("Status", "C")
            End If
        Catch ex As Exception
            ' Any exception, including a failed Parse or a duplicate key, is shown in full and
            ' ends the update with ErrorID -10.
            MyBusinessObject.Message("Q0130", ex.ToString, , et_WarningLevel.Message_Error)
            BubbleEvent = False
            ErrorID = -10
            Exit Sub
        Finally
            ' Releases the draft object on every path, including the early exits above.
            If ioPoDraftBo IsNot Nothing Then ioPoDraftBo.ReleaseObject()
        End Try
    End Sub
    ''' <summary>
    ''' Reuses the data table named Q0130_TempSql when it already exists, so repeated loads do not
    ''' add a second one; ioTempDt is set only here.
    ''' </summary>
    Private Sub Q0130_OnLoad(ByRef BubbleEvent As Boolean) Handles MyBase.OnLoad
        If MyBusinessObject.DataTables.Exists("Q0130_TempSql") Then
            ioTempDt = MyBusinessObject.DataTables.Item("Q0130_TempSql")
        Else
            ioTempDt = MyBusinessObject.DataTables.Add("Q0130_TempSql")
        End If
    End Sub
    ''' <summary>
    ''' Checks only in the before phase, where BubbleEvent = False stops the cancel.
    ''' </summary>
    Private Sub Q0130_OnCancel(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnCancel
        If BeforeAction = True Then
            Dim iApQcEntry, iPurRecEntry, iDocEntry As Integer
            ' A failed parse leaves iDocEntry at 0, and the query filters on that value.
            Integer.TryParse(MyBusinessObject.GetValue("DocEntry", et_ArrayOffset.OffsetMain, 0), iDocEntry)
            Dim iLineId As Integer
            ' The first line with a request or draft that is not cancelled refuses the cancel.
            Dim strSql As String = "select top 1 t10.LineId, isnull(t11.DocEntry, 0) U_ApQcEntry, isnull(t12.DocEntry, 0) U_PNDftEntry" + vbCrLf + _
                "                from [@Q0131] t10 left join [@Q0100] t11 on t10.U_ApQcEntry = t11.DocEntry and t11.Canceled = 'N'" + vbCrLf + _
                "                left join ODRF t12 on t10.U_PNDftEntry = t12.DocEntry and t12.CANCELED = 'N'" + vbCrLf + _
                "                where t10.DocEntry = " + iDocEntry.ToString + " and (t11.DocEntry is not null or t12.DocEntry is not null)"
            ioTempDt.ExecuteQuery(strSql)
            ' With no returned row the cancel goes ahead. When a line has both links, the Q0100
            ' check comes first and its message is shown. The message names the LineId.
            If ioTempDt.Rows.Count > 0 Then
                Integer.TryParse(ioTempDt.GetValue("LineId", 0), iLineId)
                Integer.TryParse(ioTempDt.GetValue("U_ApQcEntry", 0), iApQcEntry)
                Integer.TryParse(ioTempDt.GetValue("U_PNDftEntry", 0), iPurRecEntry)
                If iApQcEntry > 0 Then
                    BubbleEvent = False
                    ErrorID = -10
                    Message("Q01300001", "行" + iLineId.ToString + " 已经生成报检单，不能取消", , et_WarningLevel.Message_Error)
                ElseIf iPurRecEntry > 0 Then
                    BubbleEvent = False
                    ErrorID = -10
                    Message("Q01300001", "行" + iLineId.ToString + " 已经生成采购收货草稿，不能取消", , et_WarningLevel.Message_Error)
                End If
            End If
        End If
    End Sub
End Class
