' Acts in the before-update event of Q0E100, where the header flag U_UpType picks one of two
' actions. "Q0_CrApQc" builds one Q0100 record from the qualifying detail lines, and "Q0_CrQcTsk"
' adds one Q0140 record per detail line marked U_Q0_CrQcTsk "Y". CanCreateApQc and CheckQcTaskDoc
' decide which lines qualify for each path; both read the same U_Qc, U_SQC and pass-quantity
' fields. Queries run through named DataTables from GetDataTable, and the "Q0_Sql" table is shared
' and cleared between uses. A failing Add or an exception cancels the save through BubbleEvent and
' ErrorID.
Imports boUDOExt

Public Class Q0E100 : Inherits UDOExt
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' With no Finally here, U_UpType is cleared only after the chosen builder returns without
    ''' throwing, even if it cancelled the save. An exception leaves the flag set and becomes
    ''' ErrorID -10, with the message recorded under Q0E100.
    ''' </summary>
    Private Sub Q0E100_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        If BeforeAction Then
            Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)

            Try
                Dim lsUpType As String = loDao.GetValue("U_UpType", 0)

                If lsUpType = "Q0_CrApQc" Then
                    CreateApQcOrder(BubbleEvent, ErrorID)
                    loDao.SetValue("U_UpType", "", 0)
                ElseIf lsUpType = "Q0_CrQcTsk" Then
                    CreateQcTaskDoc(BubbleEvent, ErrorID)
                    loDao.SetValue("U_UpType", "", 0)
                End If
            Catch ex As Exception
                BubbleEvent = False
                ErrorID = -10
                SetError("Q0E100", ex.Message, Nothing, Nothing)
                Return
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Gathers every detail line that passes CanCreateApQc, has an item code and has U_ApQcEntry 0
    ''' into a single new Q0100 record. The header carries source type M0320 plus this document's
    ''' DocEntry, DocNum and U_BPLId.
    ''' </summary>
    Private Sub CreateApQcOrder(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        '创建应质检单
        Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
        Dim loMtxDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Detail)

        Dim loApQcBo As BusinessObject = MyBusinessObject.CreateBusinessObject("Q0100")
        Dim loApQcDao As DataAccessGate = loApQcBo.GetDAG(et_ArrayOffset.Header)
        Dim loApQcMtxDao As DataAccessGate = loApQcBo.GetDAG(et_ArrayOffset.Detail)

        Dim loTmpDt As DataTable = GetDataTable("M0_Sql")

        Try
            loApQcDao.Offset = 0
            Dim lsBsEntry As String = loDao.GetValue("DocEntry")
            Dim lsBsNum As String = loDao.GetValue("DocNum")
            loApQcDao.SetValue("U_BsType", "M0320")
            loApQcDao.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
            loApQcDao.SetValue("U_BPLId", loDao.GetValue("U_BPLId", 0))
            ' The Q0100 detail starts empty, so the record holds only the lines appended in the
            ' loop below.
            loApQcMtxDao.SetRecordsCount(0, False)

            For liRow As Integer = 0 To loMtxDao.GetRecordsCount - 1
                If CanCreateApQc(liRow) Then
                    ' CanCreateApQc reads by explicit row, but the calls below pass no row index,
                    ' so the offset is moved to liRow first.
                    loMtxDao.Offset = liRow

                    Dim liApQcEntry As Integer
                    Int32.TryParse(loMtxDao.GetValue("U_ApQcEntry"), liApQcEntry)

                    If Not String.IsNullOrEmpty(loMtxDao.GetValue("U_ItemCode")) AndAlso liApQcEntry = 0 Then
                        ' Each qualifying line is appended at the end and the offset is moved to
                        ' it. LineId is the source row position plus one, so row 0 gives LineId 1
                        ' even when rows before it were skipped. U_BsLine keeps the source line's
                        ' own LineId.
                        loApQcMtxDao.SetRecordsCount(loApQcMtxDao.GetRecordsCount + 1, True)
                        loApQcMtxDao.Offset = loApQcMtxDao.GetRecordsCount - 1

                        loApQcMtxDao.SetValue("LineId", Convert.ToString(liRow + 1))
                        loApQcMtxDao.SetValue("U_ItemCode", loMtxDao.GetValue("U_ItemCode"))
                        loApQcMtxDao.SetValue("U_ItemName", loMtxDao.GetValue("U_ItemName"))
                        loApQcMtxDao.SetValue("U_ItemVer", loMtxDao.GetValue("U_ItemVer"))
                        loApQcMtxDao.SetValue("U_Spec", loMtxDao.GetValue("U_Spec"))

                        ' The quantity follows U_SQC, as in CanCreateApQc: with "Y" it is the
                        ' self-check pass quantity, otherwise the pass quantity, so self-check 4
                        ' and pass 12 without U_SQC gives an ordered and open quantity of 12.
                        If loMtxDao.GetValue("U_SQC") = "Y" Then
                            loApQcMtxDao.SetValue("U_ApQcQty", loMtxDao.GetValue("U_SQCPassQty"))
                            loApQcMtxDao.SetValue("U_OpenQcQty", loMtxDao.GetValue("U_SQCPassQty"))
                        Else
                            loApQcMtxDao.SetValue("U_ApQcQty", loMtxDao.GetValue("U_PassQty"))
                            loApQcMtxDao.SetValue("U_OpenQcQty", loMtxDao.GetValue("U_PassQty"))
                        End If
                        loApQcMtxDao.SetValue("U_Uom", loMtxDao.GetValue("U_WIPUom"))
                        loApQcMtxDao.SetValue("U_BsType", "M0320")
                        loApQcMtxDao.SetValue("U_BsEntry", lsBsEntry)
                        loApQcMtxDao.SetValue("U_BsNum", lsBsNum)
                        loApQcMtxDao.SetValue("U_BsLine", loMtxDao.GetValue("LineId"))
                        loApQcMtxDao.SetValue("U_RouteCode", loMtxDao.GetValue("U_RouteCode"))
                        loApQcMtxDao.SetValue("U_RouteVer", loMtxDao.GetValue("U_RouteVer"))
                        loApQcMtxDao.SetValue("U_RouteVerN", loMtxDao.GetValue("U_RouteVerN"))
                        loApQcMtxDao.SetValue("U_PcsNo", loMtxDao.GetValue("U_PcsNo"))
                        loApQcMtxDao.SetValue("U_PcsCode", loMtxDao.GetValue("U_PcsCode"))
                        loApQcMtxDao.SetValue("U_PcsName", loMtxDao.GetValue("U_PcsName"))
                        loApQcMtxDao.SetValue("U_PcsDesp", loMtxDao.GetValue("U_PcsDesp"))

                        Dim liWoEntry As Integer
                        ' A missing or non-numeric U_WoEntry gives 0, and the lookup then uses
                        ' DocEntry 0.
                        Int32.TryParse(loMtxDao.GetValue("U_WoEntry"), liWoEntry)

                        Dim lsSql As String
                        lsSql = "select t12.U_WorkShop
                                from [@M0120] t10 inner join [@M0090] t11 on t10.U_RouteCode = t11.U_Code and t10.U_RouteVer = t11.U_Version
                                inner join [@M0091] t12 on t12.Code = t11.Code and isnull(t12.U_StockIn, 'N') = 'Y'
                                where t10.DocEntry = " + liWoEntry.ToString
                        ' The query follows the [@M0120] record's route code and version to
                        ' [@M0091] lines with U_StockIn 'Y'. The callback copies U_WorkShop from
                        ' result row 0 onto the new Q0100 line, so only the first match is used.
                        Methods.ExecuteSql(loTmpDt, lsSql, Sub()
                                                               loApQcMtxDao.SetValue("U_WorkShop", loTmpDt.GetValue("U_WorkShop", 0))
                                                           End Sub)
                    End If
                End If
            Next

            ' With no qualifying line, no Q0100 is added. BubbleEvent False cancels the save, but
            ' ErrorID keeps its previous value.
            If loApQcMtxDao.GetRecordsCount = 0 Then
                BubbleEvent = False
                Return
            End If

            ' A non-zero return from Add is passed on as ErrorID and cancels the save.
            Dim liRet As Integer = loApQcBo.Add(True)
            If liRet <> 0 Then
                BubbleEvent = False
                ErrorID = liRet
                Return
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The Q0100 object is released on every path, including the early returns and a
            ' rethrown exception.
            loApQcBo.ReleaseObject()
        End Try
    End Sub

    ''' <summary>
    ''' Checks the rules in order and returns False at the first one that fails. The line needs U_Qc
    ''' "Y", no U_ApQcEntry above 0, and a positive value in the quantity field that U_SQC selects.
    ''' Then U_StInType and U_RecEntry are tested: type "1" needs a U_RecEntry, type "2" must have
    ''' none, an empty type fails and any other type passes. Example: header U_FbType "2", U_StockIn
    ''' "N", U_SQC "N" and U_PassQty 5 give True whatever the type.
    ''' </summary>
    Private Function CanCreateApQc(ByRef liRow As Integer) As Boolean
        Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
        Dim loMtxDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Detail)

        Dim lsNeedQc As String = loMtxDao.GetValue("U_Qc", liRow)

        Dim liApQcEntry As Integer
        Int32.TryParse(loMtxDao.GetValue("U_ApQcEntry", liRow), liApQcEntry)
        Dim liRecEntry As Integer
        Int32.TryParse(loMtxDao.GetValue("U_RecEntry", liRow), liRecEntry)
        Dim lsSQC As String = loMtxDao.GetValue("U_SQC", liRow)
        Dim lsStockIn As String = loMtxDao.GetValue("U_StockIn", liRow)
        Dim lsStInType As String = loMtxDao.GetValue("U_StInType", liRow)
        Dim lsFbType As String = loDao.GetValue("U_FbType", 0)
        Dim ldQcQty As Decimal
        Decimal.TryParse(loMtxDao.GetValue("U_PassQty", liRow), ldQcQty)
        Dim ldSQCPassQty As Decimal
        Decimal.TryParse(loMtxDao.GetValue("U_SQCPassQty", liRow), ldSQCPassQty)
        Dim ldQcPassQty As Decimal
        Decimal.TryParse(loMtxDao.GetValue("U_QCPassQty", liRow), ldQcPassQty)

        If lsNeedQc <> "Y" Then
            '不需要质检
            Return False
        End If

        If liApQcEntry > 0 Then
            '已经创建了质检单
            Return False
        End If

        ' U_SQC "Y" switches the test to U_SQCPassQty and ignores U_PassQty, so self-check 0 with
        ' pass 10 still returns False.
        If lsSQC = "Y" Then
            If ldSQCPassQty <= 0 Then
                '自检合格数量为0的不生成质检单
                Return False
            End If
        Else
            If ldQcQty <= 0 Then
                Return False
            End If
        End If

        ' Both branches hold the same U_StInType test. With header U_FbType "1" it applies to
        ' every line; otherwise it applies only to lines with U_StockIn "Y".
        If lsFbType = "1" Then
            If lsStInType = "1" Then
                If liRecEntry = 0 Then
                    Return False
                End If
            ElseIf lsStInType = "2" Then
                If liRecEntry > 0 Then
                    Return False
                End If
            ElseIf String.IsNullOrEmpty(lsStInType) Then
                Return False
            End If
        Else
            If lsStockIn = "Y" Then
                If lsStInType = "1" Then
                    If liRecEntry = 0 Then
                        Return False
                    End If
                ElseIf lsStInType = "2" Then
                    If liRecEntry > 0 Then
                        Return False
                    End If
                ElseIf String.IsNullOrEmpty(lsStInType) Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Visits only the detail rows returned by the U_Q0_CrQcTsk "Y" filter. For each one it
    ''' validates the line, looks up the QC and process data for its route, version and U_PcsNo,
    ''' then fills and adds a Q0140 record. Lines that fail validation or lack QC process data are
    ''' skipped with a warning. The first failing Add stops the loop and cancels the save, so any
    ''' later flagged lines are not processed.
    ''' </summary>
    Private Sub CreateQcTaskDoc(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        '质检作业单
        Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
        Dim loMtxDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Detail)
        Dim loQcBo As BusinessObject = Nothing
        Dim loTmpDt As DataTable = GetDataTable("Q0_Sql")

        Try
            Dim lsItem As String
            Dim lsItemName As String
            Dim lsItemVer As String
            Dim lsItemVerN As String
            Dim lsUom As String
            Dim lsSql As String
            Dim ldQcQty As Decimal
            Dim ldPassQty As Decimal
            Dim ldSQCPassQty As Decimal
            Dim lsSQC As String
            Dim lsRoute As String
            Dim lsVersion As String
            Dim liPcsNo As Integer
            Dim lsErrMsg As String

            For Each liRow As Integer In loMtxDao.SelectRecords("[U_Q0_CrQcTsk]=""Y""")
                lsErrMsg = CheckQcTaskDoc(liRow)
                If Not String.IsNullOrEmpty(lsErrMsg) Then
                    Message("Q0E100", lsErrMsg, Nothing, CType(87, et_WarningLevel))
                    Continue For
                End If

                ' A new Q0140 object is created for every line, so header fields never carry
                ' over from the previous line; the previous line's object is released.
                If loQcBo IsNot Nothing Then loQcBo.ReleaseObject()
                loQcBo = MyBusinessObject.CreateBusinessObject("Q0140")
                Dim loQcDao As DataAccessGate = loQcBo.GetDAG(et_ArrayOffset.Header)
                Dim loQcMtxDao As DataAccessGate = loQcBo.GetDAG(et_ArrayOffset.Detail)

                lsRoute = loMtxDao.GetValue("U_RouteCode", liRow)
                lsVersion = loMtxDao.GetValue("U_RouteVer", liRow)
                Int32.TryParse(loMtxDao.GetValue("U_PcsNo", liRow), liPcsNo)
                ' Single quotes in the route and version are doubled before being placed in the
                ' query text. The query joins the route header [@M0090] to its [@M0091] line for
                ' this U_PcsNo, then adds that line's U_SFItem with its OITM name and the [@M0241]
                ' version that matches U_SFBOMVer.
                lsSql = "select t10.U_Q0_QcCode, t10.U_Q0_QcPlan, t10.U_Q0_QcName, t10.U_Q0_QcVer, t11.U_Q0_PcsNo, t11.U_Q0_PcsCode, t11.U_Q0_PcsDesp,
                        t11.U_SFItem, t12.ItemName, t13.U_ItemVer, t13.U_ItemVerN, t11.U_SFUom
                    from [@M0090] t10 inner join [@M0091] t11 on t10.Code = t11.Code
                        left join OITM t12 on t11.U_SFItem = t12.ItemCode
                        left join [@M0241] t13 on t11.U_SFItem = t13.Code and t11.U_SFBOMVer = t13.U_BOMVer
                    where t10.U_Code = '" + Replace(lsRoute, "'", "''") + "' and t10.U_Version = '" + Replace(lsVersion, "'", "''") + "' and t11.U_PcsNo = " + liPcsNo.ToString
                loTmpDt.ExecuteQuery(lsSql)

                ' Only result row 0 is used. An empty U_Q0_QcCode counts as no row, and the line
                ' is skipped with a warning that names its LineId.
                If loTmpDt.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(loTmpDt.GetValue("U_Q0_QcCode", 0)) Then
                    loQcDao.SetValue("U_QcCode", loTmpDt.GetValue("U_Q0_QcCode", 0), 0)
                    loQcDao.SetValue("U_QcPlan", loTmpDt.GetValue("U_Q0_QcPlan", 0), 0)
                    loQcDao.SetValue("U_QcVer", loTmpDt.GetValue("U_Q0_QcVer", 0), 0)
                    loQcDao.SetValue("U_QcName", loTmpDt.GetValue("U_Q0_QcName", 0), 0)
                    loQcDao.SetValue("U_PcsNo", loTmpDt.GetValue("U_Q0_PcsNo", 0), 0)
                    loQcDao.SetValue("U_PcsCode", loTmpDt.GetValue("U_Q0_PcsCode", 0), 0)
                    loQcDao.SetValue("U_PcsDesp", loTmpDt.GetValue("U_Q0_PcsDesp", 0), 0)
                Else
                    Message("Q0E100", "行：" + loMtxDao.GetValue("LineId", liRow) + " 没有质检工序信息，创建质检作业单失败！", Nothing, CType(87, et_WarningLevel))
                    Continue For
                End If

                ' When the route line names no U_SFItem, the item comes from the detail line and
                ' the unit from the item's InvntryUom in OITM. Otherwise the item name, versions
                ' and U_SFUom come from the route query row.
                lsItem = loTmpDt.GetValue("U_SFItem", 0)
                If String.IsNullOrEmpty(lsItem) Then
                    lsItem = loMtxDao.GetValue("U_ItemCode", liRow)
                    lsItemName = loMtxDao.GetValue("U_ItemName", liRow)
                    lsItemVer = loMtxDao.GetValue("U_ItemVer", liRow)
                    lsItemVerN = loMtxDao.GetValue("U_ItemVerN", liRow)

                    loTmpDt.Clear()
                    lsSql = "select t10.InvntryUom from OITM t10 where t10.ItemCode = '" + Replace(lsItem, "'", "''") + "'"
                    loTmpDt.ExecuteQuery(lsSql)
                    If loTmpDt.Rows.Count > 0 Then
                        lsUom = loTmpDt.GetValue("InvntryUom", 0)
                    End If
                    loTmpDt.Clear()
                Else
                    lsItemName = loTmpDt.GetValue("ItemName", 0)
                    lsItemVer = loTmpDt.GetValue("U_ItemVer", 0)
                    lsItemVerN = loTmpDt.GetValue("U_ItemVerN", 0)
                    lsUom = loTmpDt.GetValue("U_SFUom", 0)
                    loTmpDt.Clear()
                End If

                loQcDao.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))

                loQcDao.SetValue("U_ItemCode", lsItem, 0)
                loQcDao.SetValue("U_ItemName", lsItemName, 0)
                loQcDao.SetValue("U_ItemVer", lsItemVer, 0)
                loQcDao.SetValue("U_ItemVerN", lsItemVerN, 0)
                loQcDao.SetValue("U_Unit", lsUom, 0)

                loQcDao.SetValue("U_BsType", "M0320", 0)
                loQcDao.SetValue("U_BsEntry", loDao.GetValue("DocEntry", 0), 0)
                loQcDao.SetValue("U_BsNum", loDao.GetValue("DocNum", 0), 0)
                loQcDao.SetValue("U_BPLId", loDao.GetValue("U_BPLId", 0), 0)
                loQcDao.SetValue("U_BsLine", loMtxDao.GetValue("LineId", liRow), 0)
                ' GetQcTypeByDocType runs its own query on the same "Q0_Sql" table. It must stay
                ' after the route row has been read out and cleared above, and before the
                ' characteristic query below reuses the table.
                loQcDao.SetValue("U_QcType", GetQcTypeByDocType("M0320"))

                lsSQC = loMtxDao.GetValue("U_SQC", liRow)
                Decimal.TryParse(loMtxDao.GetValue("U_PassQty", liRow), ldPassQty)
                Decimal.TryParse(loMtxDao.GetValue("U_SQCPassQty", liRow), ldSQCPassQty)

                ' The quantity follows U_SQC, as in CheckQcTaskDoc. For example, U_SQC "Y" with
                ' self-check 6 and pass 9 gives U_QcQty 6.
                If lsSQC = "Y" Then
                    ldQcQty = ldSQCPassQty
                Else
                    ldQcQty = ldPassQty
                End If
                loQcDao.SetValue("U_QcQty", Convert.ToString(ldQcQty))

                ' The detail is emptied before the characteristics are added. If the route has
                ' none, or the first row's U_CharCode is empty, the task is added with no lines.
                loQcMtxDao.SetRecordsCount(0, False)
                lsSql = "select t11.U_CharCode, t11.U_CharName, t11.U_Judge, t11.U_LowLimit, t11.U_UpLimit
                    from [@M0090] t10 inner join [@M009EQ001] t11 on t10.Code = t11.Code 
                    where t10.U_Code = '" + Replace(lsRoute, "'", "''") + "' and t10.U_Version = '" + Replace(lsVersion, "'", "''") + "' and t11.U_PcsNo = " + liPcsNo.ToString
                loTmpDt.ExecuteQuery(lsSql)

                If loTmpDt.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(loTmpDt.GetValue("U_CharCode", 0)) Then
                    For liLn As Integer = 0 To loTmpDt.Rows.Count - 1
                        ' Query row i becomes line i with LineId i+1, and the count grows one row
                        ' at a time, so three rows give LineIds 1, 2 and 3.
                        loQcMtxDao.SetRecordsCount(liLn + 1, True)
                        loQcMtxDao.Offset = liLn
                        loQcMtxDao.SetValue("LineId", Convert.ToString(liLn + 1), liLn)
                        loQcMtxDao.SetValue("U_CharCode", loTmpDt.GetValue("U_CharCode", liLn), liLn)
                        loQcMtxDao.SetValue("U_CharName", loTmpDt.GetValue("U_CharName", liLn), liLn)
                        loQcMtxDao.SetValue("U_Judge", loTmpDt.GetValue("U_Judge", liLn), liLn)
                        loQcMtxDao.SetValue("U_LowLimit", loTmpDt.GetValue("U_LowLimit", liLn), liLn)
                        loQcMtxDao.SetValue("U_UpLimit", loTmpDt.GetValue("U_UpLimit", liLn), liLn)
                    Next
                End If

                loTmpDt.Clear()

                Dim liRet As Integer = loQcBo.Add(True)

                ' On success, the line's request flag is switched to "N" and U_Q0_QcTskCreated is
                ' set, so a later run skips it. The new DocNum is read back from the header for
                ' the success message.
                If liRet = 0 Then
                    loMtxDao.SetValue("U_Q0_QcTskCreated", "Y", liRow)
                    loMtxDao.SetValue("U_Q0_CrQcTsk", "N", liRow)
                    Message("Q0E100", "创建质检作业单成功，单号：" + loQcDao.GetValue("DocNum", 0), Nothing, et_WarningLevel.et_WL_Success)
                Else
                    ErrorID = liRet
                    BubbleEvent = False
                    Return
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            If loQcBo IsNot Nothing Then
                loQcBo.ReleaseObject()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the line may get a QC task; otherwise it returns a message
    ''' naming the line's LineId. The line needs U_Qc "Y", the header U_FbType must not be "1", and
    ''' the quantity that U_SQC selects must be above zero.
    ''' </summary>
    Private Function CheckQcTaskDoc(ByVal liOffset As Integer) As String
        Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
        Dim loMtxDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Detail)

        Dim lsNeedQc As String = loMtxDao.GetValue("U_Qc", liOffset)
        Dim lsSQC As String = loMtxDao.GetValue("U_SQC", liOffset)
        Dim lsFbType As String = loDao.GetValue("U_FbType", 0)
        Dim lsRoute As String = loMtxDao.GetValue("U_RouteCode", liOffset)
        Dim lsVersion As String = loMtxDao.GetValue("U_RouteVer", liOffset)
        Dim ldPassQty As Decimal
        Decimal.TryParse(loMtxDao.GetValue("U_PassQty", liOffset), ldPassQty)
        Dim ldSQCPassQty As Decimal
        Decimal.TryParse(loMtxDao.GetValue("U_SQCPassQty", liOffset), ldSQCPassQty)
        Dim liPcsNo As Integer
        Int32.TryParse(loMtxDao.GetValue("U_PcsNo", liOffset), liPcsNo)

        If lsNeedQc <> "Y" Then
            Return "行" + loMtxDao.GetValue("LineId", liOffset) + " 不需要质检，不能创建质检作业单"
        End If

        ' A header U_FbType of "1" rejects every line here. In CanCreateApQc, the same type can
        ' still allow a QC order under the U_StInType rules.
        If lsFbType = "1" Then
            Return "行" + loMtxDao.GetValue("LineId", liOffset) + " 反馈类型是生产订单，不能创建质检作业单"
        Else
            If lsSQC = "Y" Then
                If ldSQCPassQty <= 0 Then
                    Return "行" + loMtxDao.GetValue("LineId", liOffset) + " 需要自检，自检合格数量为0，不能创建质检作业单"
                End If
            Else
                If ldPassQty <= 0 Then
                    Return "行" + loMtxDao.GetValue("LineId", liOffset) + " 合格数量为0，不能创建质检作业单"
                End If
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns this object's DataTable with the given id, creating it on first use. Repeated calls
    ''' with the same id therefore share one table and its rows.
    ''' </summary>
    Private Function GetDataTable(ByVal lsDtUid As String) As DataTable
        If MyBusinessObject.DataTables.Exists(lsDtUid) Then
            Return MyBusinessObject.DataTables.Item(lsDtUid)
        Else
            Return MyBusinessObject.DataTables.Add(lsDtUid)
        End If
    End Function

    Private Function GetQcTypeByDocType(ByVal lsDocType As String) As String
        Dim lsQcType As String
        Dim lsSql As String
        Dim loTmpDt As DataTable = GetDataTable("Q0_Sql")

        lsSql = "select t10.U_QcType from [@Q0192] t10 where t10.U_ObjType = '" + Replace(lsDocType, "'", "''") + "'"
        loTmpDt.ExecuteQuery(lsSql)
        If loTmpDt.Rows.Count > 0 Then
            lsQcType = loTmpDt.GetValue("U_QcType", 0)
        Else
            lsQcType = ""
        End If

        loTmpDt.Clear()
        Return lsQcType
    End Function
End Class
