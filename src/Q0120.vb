' Validates and posts a batch quality-check document whose detail lines each record pass and
' defect quantities against a request quantity. On validation, the detail grid must hold at least
' one real line, and each line's pass plus defect quantity must equal its request quantity. On
' update, when the header flag U_UpType is "1", each confirmed detail line that has not yet been
' created becomes its own Q0110 document. That document is filled from the header, the line, the
' line's linked item-inspection rows and a QC plan looked up by SQL, and the line then records the
' new document's keys. A scratch data table named Q0_Sql is reused for every lookup and cleared
' between queries.
Imports boUDOExt

''' <summary>
''' The handlers attach to base-class events through Handles MyBase, and they report failure through
''' the ByRef BubbleEvent and ErrorID arguments plus SetError or Message.
''' </summary>
Public Class Q0120
    Inherits UDOExt

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Q0120"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Handles the <see cref="E:IsValid" /> event.
    ''' </summary>
    ''' <param name="BeforeAction">if set to <c>true</c> [before action].</param>
    ''' <param name="BubbleEvent">if set to <c>true</c> [bubble event].</param>
    ''' <param name="ErrorID">The error identifier.</param>
    Private Sub Q0120_OnIsValid(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnIsValid
        ' The checks run only in the before-action phase; the after-action call does nothing.
        If BeforeAction Then
            Try
                ' Offset StartAt + 11 is the quality-check detail grid, the same DAG that
                ' CreateQcDocBatch reads and writes back to.
                Dim loDAGQcDtl As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.StartAt + 11)

                If loDAGQcDtl.GetRecordsCount = 0 Then
                    Throw New Exception("质检明细不能为空")
                End If

                Dim lnApQcEntry As Integer
                ' GetValue with row 0 reads the first line; TryParse leaves lnApQcEntry at 0 when
                ' the value is empty or not an integer.
                Int32.TryParse(loDAGQcDtl.GetValue("U_ApQcEntry", 0), lnApQcEntry)

                ' A single line with no usable request entry counts as an empty grid and raises
                ' the same message; with two or more lines this check is skipped.
                If loDAGQcDtl.GetRecordsCount = 1 AndAlso lnApQcEntry = 0 Then
                    Throw New Exception("质检明细不能为空")
                End If

                Dim lnPassQty, lnDefectQty, lnApQcQty As Decimal
                Dim lnLineId As Integer

                For i As Integer = 0 To loDAGQcDtl.GetRecordsCount() - 1
                    loDAGQcDtl.Offset = i

                    ' A failed TryParse yields 0, so a blank pass, defect or request quantity is
                    ' checked as 0.
                    Decimal.TryParse(loDAGQcDtl.GetValue("U_PassQty"), lnPassQty)
                    Decimal.TryParse(loDAGQcDtl.GetValue("U_DefectQty"), lnDefectQty)
                    Decimal.TryParse(loDAGQcDtl.GetValue("U_ApQcQty"), lnApQcQty)
                    Int32.TryParse(loDAGQcDtl.GetValue("LineId"), lnLineId)
                    ' For example, a request of 10 with pass 8 and defect 2 passes; pass 8 with
                    ' defect 1 fails, and the message names that row's LineId.
                    If lnApQcQty <> lnPassQty + lnDefectQty Then
                        Throw New Exception("行：" & lnLineId.ToString & ",合格数量加不合格数量不等于报检数量")
                    End If
                Next
            Catch ex As Exception
                ' Any exception, including the messages thrown above, cancels the event with
                ' ErrorID -10 and reports the exception text under code Q0120001.
                BubbleEvent = False
                ErrorID = -10
                SetError("Q0120001", ex.Message, Nothing, Nothing)
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles the <see cref="E:Update" /> event.
    ''' </summary>
    ''' <param name="BeforeAction">if set to <c>true</c> [before action].</param>
    ''' <param name="BubbleEvent">if set to <c>true</c> [bubble event].</param>
    ''' <param name="ErrorID">The error identifier.</param>
    Private Sub Q0120_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        '事件前主库数据
        If BeforeAction Then
            Dim loDAGMain As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Main)

            ' U_UpType on header row 0 acts as a one-shot request flag; only the value "1"
            ' triggers document creation.
            Dim lsUserAct As String = loDAGMain.GetValue("U_UpType", 0)
            Try
                If lsUserAct = "1" Then
                    CreateQcDocBatch(BubbleEvent, ErrorID)
                End If
            Catch ex As Exception
                BubbleEvent = False
                ErrorID = -10
                SetError("Q01200001", ex.Message, Nothing, Nothing)
                Exit Sub
            Finally
                ' The flag is reset to "0" whether creation succeeded, failed or was never
                ' requested, so documents are created again only when the flag is set anew.
                loDAGMain.SetValue("U_UpType", "0", 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates one Q0110 document for each eligible detail line and writes its DocEntry and DocNum
    ''' back to that line. If Add returns non-zero, it stores that code in ErrorID, sets BubbleEvent
    ''' to False and stops processing the remaining lines.
    ''' </summary>
    Private Sub CreateQcDocBatch(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        Dim loDAGMain As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Main)
        Dim loDAGQcDtl As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.StartAt + 11)
        ' StartAt + 12 holds item-inspection rows, which are tied to detail lines through
        ' U_ApQcLine = LineId.
        Dim loDAGItmInsp As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.StartAt + 12)

        Dim loDAGQc As DataAccessGate, loDAGKeepSamp As DataAccessGate
        Dim loDAGPcsCheck As DataAccessGate, loDAGCharCheck As DataAccessGate, loDAGSamplDtl As DataAccessGate
        Dim loBOQc As BusinessObject = Nothing
        ' One scratch table serves all four queries below, so it must be cleared after each query
        ' before the next one runs.
        Dim loDTTemp As DataTable = GetDataTable("Q0_Sql")

        Dim lsSql As String
        Dim lsFilter As String, liCount As Integer
        Dim llLoop As Integer, lnRet As Integer

        Dim laItmInsp() As Integer

        Dim liLineId As Integer, liPcsNo As Integer
        Dim liLevel As Integer
        Dim lnPassQty As Decimal, lnDefectQty As Decimal
        Dim lnLowLimit As Decimal, lnUpLimit As Decimal, lnSampleRate As Decimal
        Dim lsItemCode As String, lsItemVer As String, lsQcType As String, lsQcCode As String = Nothing

        liCount = loDAGQcDtl.GetRecordsCount()
        ' The exception escapes to OnUpdate, which turns it into a cancelled event.
        If liCount = 0 Then
            Throw New Exception("没有任何质检结果！")
        End If

        Try

            For llLoop = 0 To liCount - 1
                loDAGQcDtl.Offset = llLoop
                Decimal.TryParse(loDAGQcDtl.GetValue("U_PassQty"), lnPassQty)
                Decimal.TryParse(loDAGQcDtl.GetValue("U_DefectQty"), lnDefectQty)

                ' A line is processed only when it has a request entry, is not yet created, is
                ' confirmed and has some quantity. For example, a confirmed line with pass 0 and
                ' defect 0 is skipped. The U_Created mark is what keeps a second run from
                ' producing a duplicate document.
                If Not String.IsNullOrEmpty(loDAGQcDtl.GetValue("U_ApQcEntry")) AndAlso
                    loDAGQcDtl.GetValue("U_Created") <> "Y" AndAlso
                    loDAGQcDtl.GetValue("U_Confirmed") = "Y" AndAlso
                    lnPassQty + lnDefectQty > 0 Then
                    ' A fresh Q0110 object is created for each eligible line, once the previous
                    ' line's object is released.
                    If Not loBOQc Is Nothing Then loBOQc.ReleaseObject()
                    loBOQc = MyBusinessObject.CreateBusinessObject("Q0110")
                    ' The new document's header is Main; the grids at StartAt + 11, 12, 13 and 17
                    ' receive the keep-sample, process, characteristic and sampling rows filled
                    ' below.
                    loDAGQc = loBOQc.GetDAG(et_ArrayOffset.Main)
                    loDAGKeepSamp = loBOQc.GetDAG(et_ArrayOffset.StartAt + 11)
                    loDAGPcsCheck = loBOQc.GetDAG(et_ArrayOffset.StartAt + 12)
                    loDAGCharCheck = loBOQc.GetDAG(et_ArrayOffset.StartAt + 13)
                    loDAGSamplDtl = loBOQc.GetDAG(et_ArrayOffset.StartAt + 17)

                    ' Emptying the four child grids first means every row is appended from zero,
                    ' so indexes like i and GetRecordsCount - 1 line up.
                    loDAGKeepSamp.SetRecordsCount(0, True)
                    loDAGPcsCheck.SetRecordsCount(0, True)
                    loDAGCharCheck.SetRecordsCount(0, True)
                    loDAGSamplDtl.SetRecordsCount(0, True)

                    lsItemCode = loDAGQcDtl.GetValue("U_ItemCode")
                    lsItemVer = loDAGQcDtl.GetValue("U_ItemVer")
                    lsQcType = loDAGQcDtl.GetValue("U_QcType")

                    ' Dates and branch come from header row 0; every other field comes from the
                    ' current detail line selected by Offset.
                    loDAGQc.SetValue("U_DocDate", loDAGMain.GetValue("U_DocDate", 0))
                    loDAGQc.SetValue("U_CheckDate", loDAGMain.GetValue("U_CheckDate", 0))
                    loDAGQc.SetValue("U_BPLId", loDAGMain.GetValue("U_BPLId", 0))
                    loDAGQc.SetValue("U_Checker", loDAGQcDtl.GetValue("U_Checker"))
                    loDAGQc.SetValue("U_BsType", loDAGQcDtl.GetValue("U_BsType"))
                    loDAGQc.SetValue("U_BsEntry", loDAGQcDtl.GetValue("U_BsEntry"))
                    loDAGQc.SetValue("U_BsNum", loDAGQcDtl.GetValue("U_BsNum"))
                    loDAGQc.SetValue("U_BsLine", loDAGQcDtl.GetValue("U_BsLine"))
                    loDAGQc.SetValue("U_ItemName", loDAGQcDtl.GetValue("U_ItemName"))
                    loDAGQc.SetValue("U_Spec", loDAGQcDtl.GetValue("U_Spec"))
                    loDAGQc.SetValue("U_Uom", loDAGQcDtl.GetValue("U_Uom"))
                    loDAGQc.SetValue("U_ApQcQty", loDAGQcDtl.GetValue("U_ApQcQty"))
                    loDAGQc.SetValue("U_OpenApQty", loDAGQcDtl.GetValue("U_OpenApQty"))
                    ' The checked quantity is set to the full request quantity, which equals pass
                    ' plus defect once OnIsValid has passed.
                    loDAGQc.SetValue("U_QcQty", loDAGQcDtl.GetValue("U_ApQcQty"))
                    loDAGQc.SetValue("U_PassQty", loDAGQcDtl.GetValue("U_PassQty"))
                    loDAGQc.SetValue("U_DefectQty", loDAGQcDtl.GetValue("U_DefectQty"))
                    loDAGQc.SetValue("U_DefectTyp", loDAGQcDtl.GetValue("U_DefectTyp"))
                    loDAGQc.SetValue("U_DefectRsn", loDAGQcDtl.GetValue("U_DefectRsn"))
                    loDAGQc.SetValue("U_ItmMgrType", loDAGQcDtl.GetValue("U_ItmMgrType"))
                    loDAGQc.SetValue("U_DistNumber", loDAGQcDtl.GetValue("U_DistNumber"))
                    loDAGQc.SetValue("U_MnfSerial", loDAGQcDtl.GetValue("U_MnfSerial"))
                    loDAGQc.SetValue("U_LotNumber", loDAGQcDtl.GetValue("U_LotNumber"))
                    loDAGQc.SetValue("U_MdAbsEntry", loDAGQcDtl.GetValue("U_MdAbsEntry"))
                    loDAGQc.SetValue("U_MnfDate", loDAGQcDtl.GetValue("U_MnfDate"))
                    loDAGQc.SetValue("U_ExpDate", loDAGQcDtl.GetValue("U_ExpDate"))
                    loDAGQc.SetValue("U_ApQcEntry", loDAGQcDtl.GetValue("U_ApQcEntry"))
                    loDAGQc.SetValue("U_ApQcNum", loDAGQcDtl.GetValue("U_ApQcNum"))
                    loDAGQc.SetValue("U_ApQcLine", loDAGQcDtl.GetValue("U_ApQcLine"))
                    loDAGQc.SetValue("U_ApQcUser", loDAGQcDtl.GetValue("U_ApQcUser"))
                    loDAGQc.SetValue("U_ApQcDate", loDAGQcDtl.GetValue("U_ApQcDate"))
                    loDAGQc.SetValue("U_ItemCode", lsItemCode)
                    loDAGQc.SetValue("U_ItemVer", lsItemVer)
                    loDAGQc.SetValue("U_QcType", lsQcType)

                    ' For a line with LineId 3 the filter is [U_ApQcLine]=3, and SelectRecords
                    ' returns the positions of the matching inspection rows.
                    lsFilter = "[U_ApQcLine]=" + loDAGQcDtl.GetValue("LineId")
                    laItmInsp = loDAGItmInsp.SelectRecords(lsFilter)
                    If laItmInsp.Length > 0 Then
                        For i = 0 To laItmInsp.Length - 1
                            loDAGItmInsp.Offset = laItmInsp(i)
                            ' Raising the count to i + 1 and moving to row i appends one
                            ' keep-sample row per matched inspection row, in the order
                            ' SelectRecords returned them.
                            loDAGKeepSamp.SetRecordsCount(i + 1, True)
                            loDAGKeepSamp.Offset = i
                            loDAGKeepSamp.SetValue("U_QcResult", loDAGItmInsp.GetValue("U_QcResult"))
                            loDAGKeepSamp.SetValue("U_QcResultN", loDAGItmInsp.GetValue("U_QcResultN"))
                            loDAGKeepSamp.SetValue("U_ResultType", loDAGItmInsp.GetValue("U_ResultType"))
                            loDAGKeepSamp.SetValue("U_QcQty", loDAGItmInsp.GetValue("U_QcQty"))
                        Next
                    End If

                    ' Each plan column is chosen independently from the most specific source that
                    ' has a non-empty value. The order is: item version with this QC type (t15),
                    ' item version with type '-1' (t14), item with this QC type (t13), item with
                    ' type '-1' (t12), the @Q0191 row for this QC type (t11), and finally the
                    ' @Q0191 row coded '-1' (t10). Because t13 to t15 join on t12.Code, an item
                    ' with no '-1' row gets only @Q0191 values. Single quotes in the inputs are
                    ' doubled before they go into the literals.
                    lsSql = String.Format(
                        "
                        declare @ItemCode nvarchar(30) = '{0}', @ItemVer nvarchar(30) = '{1}', @QcType nvarchar(10) = '{2}'
                        select iif(isnull(t15.U_QcPlan, '') <> '',
                                   t15.U_QcPlan,
                                   iif(isnull(t14.U_QcPlan, '') <> '',
                                       t14.U_QcPlan,
                                       iif(isnull(t13.U_QcPlan, '') <> '',
                                           t13.U_QcPlan,
                                           iif(isnull(t12.U_QcPlan, '') <> '',
                                               t12.U_QcPlan,
                                               iif(isnull(t11.U_QcPlan, '') <> '', t11.U_QcPlan, t10.U_QcPlan))))) U_QcPlan,
                            iif(isnull(t15.U_QcName, '') <> '',
                                t15.U_QcName,
                                iif(isnull(t14.U_QcName, '') <> '',
                                    t14.U_QcName,
                                    iif(isnull(t13.U_QcName, '') <> '',
                                        t13.U_QcName,
                                        iif(isnull(t12.U_QcName, '') <> '',
                                            t12.U_QcName,
                                            iif(isnull(t11.U_QcName, '') <> '', t11.U_QcName, t10.U_QcName))))) U_QcName,
                            iif(isnull(t15.U_QcVer, '') <> '',
                                t15.U_QcVer,
                                iif(isnull(t14.U_QcVer, '') <> '',
                                    t14.U_QcVer,
                                    iif(isnull(t13.U_QcVer, '') <> '',
                                        t13.U_QcVer,
                                        iif(isnull(t12.U_QcVer, '') <> '',
                                            t12.U_QcVer,
                                            iif(isnull(t11.U_QcVer, '') <> '', t11.U_QcVer, t10.U_QcVer))))) U_QcVer,
                            iif(isnull(t15.U_QcCode, '') <> '',
                                t15.U_QcCode,
                                iif(isnull(t14.U_QcCode, '') <> '',
                                    t14.U_QcCode,
                                    iif(isnull(t13.U_QcCode, '') <> '',
                                        t13.U_QcCode,
                                        iif(isnull(t12.U_QcCode, '') <> '',
                                            t12.U_QcCode,
                                            iif(isnull(t11.U_QcCode, '') <> '', t11.U_QcCode, t10.U_QcCode))))) U_QcCode
                        from [@Q0191] t10
                            left join [@Q0191] t11 on t11.U_Code = @QcType
                            left join [@Q0181] t12 on t12.Code = @ItemCode and t12.U_QcType = '-1'
                            left join [@Q0181] t13 on t12.Code = t13.Code and t13.U_QcType = @QcType
                            left join [@Q0182] t14 on t12.Code = t14.Code and t14.U_ItemVer = @ItemVer and t14.U_QcType = '-1'
                            left join [@Q0182] t15 on t12.Code = t15.Code and t15.U_ItemVer = @ItemVer and t15.U_QcType = @QcType
                        where t10.U_Code = '-1'", Replace(lsItemCode, "'", "''"), Replace(lsItemVer, "'", "''"), Replace(lsQcType, "'", "''"))
                    loDTTemp.ExecuteQuery(lsSql)
                    ' No row is returned when @Q0191 has no '-1' row, and the plan fields are then
                    ' left unset. Otherwise only row 0 is read.
                    If loDTTemp.Rows.Count > 0 Then
                        lsQcCode = CStr(loDTTemp.GetValue("U_QcCode", 0))

                        loDAGQc.SetValue("U_QcPlan", CStr(loDTTemp.GetValue("U_QcPlan", 0)))
                        loDAGQc.SetValue("U_QcVer", CStr(loDTTemp.GetValue("U_QcVer", 0)))
                        loDAGQc.SetValue("U_Qccode", lsQcCode)
                        loDAGQc.SetValue("U_QcName", CStr(loDTTemp.GetValue("U_QcName", 0)))
                    End If

                    loDTTemp.Clear()

                    ' The process, characteristic and sampling copies below run only when a QC
                    ' code is present.
                    If Not String.IsNullOrEmpty(lsQcCode) Then
                        ' LineId is generated as 1, 2, 3 and so on in U_PcsNo order, so the copied
                        ' process rows get consecutive ids.
                        lsSql = "select cast(row_number() over (order by t10.U_PcsNo) as int) LineId, t10.U_PcsNo, t10.U_PcsCode, t10.U_WorkCenter, t10.U_PcsDesp, t10.U_IssueTask, 
	                                t10.U_Sampling, t10.U_Keepsample, t10.U_ChkAll, t10.U_JudgeStd
                                from [@Q0081] t10
                                where t10.Code='" + Replace(lsQcCode, "'", "''") + "'"
                        loDTTemp.ExecuteQuery(lsSql)
                        If loDTTemp.Rows.Count > 0 Then
                            For i = 0 To loDTTemp.Rows.Count - 1
                                loDTTemp.Rows.Offset = i

                                ' Each result row is appended by raising the count by one and
                                ' moving Offset to the new last row; for example, a count of 2
                                ' becomes 3 and Offset becomes 2.
                                loDAGPcsCheck.SetRecordsCount(loDAGPcsCheck.GetRecordsCount + 1, True)
                                loDAGPcsCheck.Offset = loDAGPcsCheck.GetRecordsCount - 1
                                ' Non-numeric LineId or U_PcsNo values are written as "0", because
                                ' a failed TryParse yields 0.
                                Int32.TryParse(loDTTemp.GetValue("LineId"), liLineId)
                                Int32.TryParse(loDTTemp.GetValue("U_PcsNo"), liPcsNo)

                                loDAGPcsCheck.SetValue("LineId", liLineId.ToString)
                                loDAGPcsCheck.SetValue("U_PcsNo", liPcsNo.ToString)
                                loDAGPcsCheck.SetValue("U_PcsCode", CStr(loDTTemp.GetValue("U_PcsCode")))
                                loDAGPcsCheck.SetValue("U_WorkCenter", CStr(loDTTemp.GetValue("U_WorkCenter")))
                                loDAGPcsCheck.SetValue("U_PcsDesp", CStr(loDTTemp.GetValue("U_PcsDesp")))
                                loDAGPcsCheck.SetValue("U_IssueTask", CStr(loDTTemp.GetValue("U_IssueTask")))
                                loDAGPcsCheck.SetValue("U_Sampling", CStr(loDTTemp.GetValue("U_Sampling")))
                                loDAGPcsCheck.SetValue("U_Keepsample", CStr(loDTTemp.GetValue("U_Keepsample")))
                                loDAGPcsCheck.SetValue("U_ChkAll", CStr(loDTTemp.GetValue("U_ChkAll")))
                                loDAGPcsCheck.SetValue("U_JudgeStd", CStr(loDTTemp.GetValue("U_JudgeStd")))
                            Next
                        End If

                        loDTTemp.Clear()

                        lsSql = "select cast(row_number() over (order by t10.U_PcsNo) as int) LineId, t10.U_PcsNo, t10.U_CharCode, t10.U_CharName, t10.U_Sampling, t10.U_Judge, 
	                                t10.U_LowLimit, t10.U_UpLimit, t10.U_JudgeStd
                                from [@Q0082] t10
                                where t10.Code='" + Replace(lsQcCode, "'", "''") + "'"
                        loDTTemp.ExecuteQuery(lsSql)
                        If loDTTemp.Rows.Count > 0 Then
                            For i = 0 To loDTTemp.Rows.Count - 1
                                loDTTemp.Rows.Offset = i

                                loDAGCharCheck.SetRecordsCount(loDAGCharCheck.GetRecordsCount + 1, True)
                                loDAGCharCheck.Offset = loDAGCharCheck.GetRecordsCount - 1
                                Int32.TryParse(loDTTemp.GetValue("LineId"), liLineId)
                                Int32.TryParse(loDTTemp.GetValue("U_PcsNo"), liPcsNo)
                                ' Limits pass through Decimal before being written back, so a
                                ' blank or non-numeric limit is stored as "0".
                                Decimal.TryParse(loDTTemp.GetValue("U_LowLimit"), lnLowLimit)
                                Decimal.TryParse(loDTTemp.GetValue("U_UpLimit"), lnUpLimit)

                                loDAGCharCheck.SetValue("LineId", liLineId.ToString)
                                loDAGCharCheck.SetValue("U_PcsNo", liPcsNo.ToString)
                                loDAGCharCheck.SetValue("U_CharCode", CStr(loDTTemp.GetValue("U_CharCode")))
                                loDAGCharCheck.SetValue("U_CharName", CStr(loDTTemp.GetValue("U_CharName")))
                                loDAGCharCheck.SetValue("U_Sampling", CStr(loDTTemp.GetValue("U_Sampling")))
                                loDAGCharCheck.SetValue("U_Judge", CStr(loDTTemp.GetValue("U_Judge")))
                                loDAGCharCheck.SetValue("U_LowLimit", lnLowLimit.ToString)
                                loDAGCharCheck.SetValue("U_UpLimit", lnUpLimit.ToString)
                                loDAGCharCheck.SetValue("U_JudgeStd", CStr(loDTTemp.GetValue("U_JudgeStd")))
                            Next
                        End If

                        loDTTemp.Clear()

                        ' Sampling rows are numbered by level first and then by process number.
                        ' For example, level 1 rows precede all level 2 rows whatever their
                        ' U_PcsNo.
                        lsSql = "select cast(row_number() over (order by t10.U_Level, t10.U_PcsNo) as int) LineId, t10.U_SamplName, t10.U_SamplPlan, t10.U_SamplRate, t10.U_SamplType, 
	                                t10.U_Dstructive, t10.U_Level, t10.U_PcsNo, t10.U_PcsCode, t10.U_PcsDesp, t10.U_CharCode, t10.U_CharName
                                from [@Q0083] t10
                                where t10.Code='" + Replace(lsQcCode, "'", "''") + "'"
                        loDTTemp.ExecuteQuery(lsSql)
                        If loDTTemp.Rows.Count > 0 Then
                            For i = 0 To loDTTemp.Rows.Count - 1
                                loDTTemp.Rows.Offset = i

                                loDAGSamplDtl.SetRecordsCount(loDAGSamplDtl.GetRecordsCount + 1, True)
                                loDAGSamplDtl.Offset = loDAGSamplDtl.GetRecordsCount - 1

                                ' Values here are read by explicit row index i, which matches the
                                ' Rows.Offset set just above.
                                Int32.TryParse(loDTTemp.GetValue("LineId", i), liLineId)
                                Int32.TryParse(loDTTemp.GetValue("U_PcsNo", i), liPcsNo)
                                Int32.TryParse(loDTTemp.GetValue("U_Level", i), liLevel)
                                Decimal.TryParse(loDTTemp.GetValue("U_SamplRate", i), lnSampleRate)

                                loDAGSamplDtl.SetValue("LineId", liLineId.ToString)
                                loDAGSamplDtl.SetValue("U_PcsNo", liPcsNo.ToString)
                                loDAGSamplDtl.SetValue("U_Level", liLevel.ToString)
                                loDAGSamplDtl.SetValue("U_SamplRate", lnSampleRate.ToString)

                                loDAGSamplDtl.SetValue("U_SamplName", CStr(loDTTemp.GetValue("U_SamplName", i)))
                                loDAGSamplDtl.SetValue("U_SamplPlan", CStr(loDTTemp.GetValue("U_SamplPlan", i)))
                                loDAGSamplDtl.SetValue("U_SamplType", CStr(loDTTemp.GetValue("U_SamplType", i)))
                                loDAGSamplDtl.SetValue("U_Dstructive", CStr(loDTTemp.GetValue("U_Dstructive", i)))
                                loDAGSamplDtl.SetValue("U_PcsCode", CStr(loDTTemp.GetValue("U_PcsCode", i)))
                                loDAGSamplDtl.SetValue("U_PcsDesp", CStr(loDTTemp.GetValue("U_PcsDesp", i)))
                                loDAGSamplDtl.SetValue("U_CharCode", CStr(loDTTemp.GetValue("U_CharCode", i)))
                                loDAGSamplDtl.SetValue("U_CharName", CStr(loDTTemp.GetValue("U_CharName", i)))

                            Next
                        End If

                        loDTTemp.Clear()
                    End If

                    ' Add(True) saves the new document. A non-zero result stops the batch at this
                    ' line, and the Finally block still releases the object.
                    lnRet = loBOQc.Add(True)
                    If lnRet <> 0 Then
                        ErrorID = lnRet
                        BubbleEvent = False
                        Exit Sub
                    End If

                    ' DocNum is read from the new document's header after Add, so the success
                    ' message shows the number that was actually assigned.
                    Message("Q01200001", "成功创建质检单:" & loDAGQc.GetValue("DocNum", 0), Nothing, et_WarningLevel.Success)

                    ' Writing the new keys and the "Y" mark back onto the detail line links it to
                    ' its document and makes later runs skip it.
                    loDAGQcDtl.SetValue("U_QcEntry", loDAGQc.GetValue("DocEntry"))
                    loDAGQcDtl.SetValue("U_QcNum", loDAGQc.GetValue("DocNum"))
                    loDAGQcDtl.SetValue("U_Created", "Y")
                End If
            Next
            ' The header is closed with Status "C" only if every detail line, including ones
            ' skipped as ineligible, carries U_Created = "Y"; a single unmarked line keeps it
            ' open.
            Dim lbCreatedAll As Boolean = True
            Dim llLoop2 As Integer

            For llLoop2 = 0 To liCount - 1
                loDAGQcDtl.Offset = llLoop2
                If loDAGQcDtl.GetValue("U_Created") <> "Y" Then
                    lbCreatedAll = False
                    Exit For
                End If
            Next

            If lbCreatedAll Then
                loDAGMain.SetValue("Status", "C", 0)
            End If
        Finally
            ' Objects from earlier lines are released when the next one is created, so only the
            ' last one remains to release here.
            If Not loBOQc Is Nothing Then
                loBOQc.ReleaseObject()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the named table if it already exists on the business object and adds it otherwise,
    ''' so repeated runs reuse one table instead of adding a duplicate UID.
    ''' </summary>
    Private Function GetDataTable(ByVal lsDtUid As String) As DataTable
        If MyBusinessObject.DataTables.Exists(lsDtUid) Then
            Return MyBusinessObject.DataTables.Item(lsDtUid)
        Else
            Return MyBusinessObject.DataTables.Add(lsDtUid)
        End If
    End Function

End Class
