' Handles events of a business object whose head row and `et_AO_ApQcOrigion` line table describe
' an inspection request, and creates one Q0110 document for each line with a positive quantity.
' Before an update, a head flag `U_UpType` of "1" triggers `CreateQcDocs`, and the flag is reset
' to "0" whether creation succeeds or fails. Before validation the line table must hold real
' detail, and before cancel no line may carry a `U_QCNum`. `CreateQcDocs` resolves a plan per line
' through a fallback query, copies the plan's process, characteristic and sampling rows into the
' new document, writes the new document's keys back onto the line, and closes the head when no
' line has open quantity left. Every handler reports failure by setting `BubbleEvent` to False and
' `ErrorID` to a nonzero value.
Option Explicit On
Option Strict On

Imports boUDOExt

''' <summary>
''' Extends UDOExt; the private handlers below attach to the base class events through their Handles
''' clauses.
''' </summary>
Public Class Q0100
    Inherits UDOExt

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs only in the before-action phase, so a failure here can still stop the save. An
    ''' exception from `CreateQcDocs` becomes error -10 with the exception text. Failures that
    ''' `CreateQcDocs` reports itself through `BubbleEvent` and `ErrorID` pass through unchanged.
    ''' </summary>
    Private Sub Q0100_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles Me.OnUpdate
        If BeforeAction = True Then
            Dim dag_Head As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_Head)

            ' Any value other than "1", including empty, leaves the update untouched apart from
            ' the reset in Finally.
            Dim UpType As String = dag_Head.GetValue("U_UpType", 0)
            Try
                If UpType = "1" Then
                    CreateQcDocs(BubbleEvent, ErrorID)
                End If

            Catch ex As Exception
                BubbleEvent = False
                ErrorID = -10
                SetError("Q0100", ex.Message, Nothing, Nothing)
                Exit Sub
            Finally
                ' Finally also runs after the Exit Sub in the Catch. The trigger is therefore set
                ' back to "0" on every path, and a later save creates no documents unless the flag
                ' is set to "1" again.
                dag_Head.SetValue("U_UpType", "0", 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rejects a save whose line table has no lines, or exactly one line with no item code. Two or
    ''' more lines pass even when none of them has an item code.
    ''' </summary>
    Private Sub Q0100_OnIsValid(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles Me.OnIsValid
        If BeforeAction = True Then
            Dim dag_ApQcOrigion As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_ApQcOrigion)
            Dim num As Integer = dag_ApQcOrigion.GetRecordsCount()
            ' Example: 0 lines fails; 1 line with empty `U_ItemCode` fails; 1 line with an item
            ' code passes.
            If (num = 0) OrElse (num = 1 AndAlso String.IsNullOrEmpty(dag_ApQcOrigion.GetValue("U_ItemCode", 0))) Then
                BubbleEvent = False
                ErrorID = -10
                ' The message says the inspection detail lines must not be empty.
                SetError("Q0100001", "报检明细不能为空！", Nothing, Nothing)
                Exit Sub
            End If
        End If
    End Sub

    Private Sub Q0100_OnCancel(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles Me.OnCancel
        If BeforeAction = True Then
            ' The check throws inside the Try, so a refusal and any failure reading the tables
            ' share one error path. The first line with a value ends the scan.
            Try
                Dim dag_Head As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_Head)
                Dim dag_ApQcOrigion As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_ApQcOrigion)

                ' Every line's U_QCNum is read. If any is non-empty, the cancel is refused.
                For intI As Integer = 0 To dag_ApQcOrigion.GetRecordsCount() - 1
                    Dim U_QCNum As String = dag_ApQcOrigion.GetValue("U_QCNum", intI)

                    If Not String.IsNullOrEmpty(U_QCNum) Then
                        ' This text, saying the request already produced inspection documents and
                        ' cannot be cancelled, becomes the `SetError` message below.
                        Throw New Exception("报检单已生成质检单，不能取消！")
                    End If
                Next

            Catch ex As Exception
                BubbleEvent = False
                ErrorID = -10
                SetError("Q0100001", ex.Message, Nothing, Nothing)
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds and adds one Q0110 document per line with a positive `U_QcQty`, adding each one
    ''' before the next line is read. A missing plan code or a failed Add sets `BubbleEvent` and
    ''' `ErrorID` and leaves via Exit Sub; the remaining lines and the closing step are then
    ''' skipped. Exceptions propagate to the update handler.
    ''' </summary>
    Private Sub CreateQcDocs(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        Dim ret As Integer
        Dim dag_Head As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_Head)
        Dim dag_ApQcOrigion As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_ApQcOrigion)
        Dim oQcDoc As BusinessObject = Nothing
        ' One named data table is reused for every query in the loop. It is cleared after each
        ' result is consumed.
        Dim DataTable As DataTable = GetDataTable("Q0_Sql")
        Try
            Dim lineId, intApQcDocNum, intApQcDocEntry As Integer
            Dim strApQcTyp As String
            Dim intBPLId As Integer

            dag_Head.Offset = 0

            strApQcTyp = dag_Head.GetValue("U_QcType", 0)
            ' TryParse leaves the target at 0 when the text is not an integer, so an empty
            ' `DocNum`, `DocEntry` or `U_BPLId` is written as "0" into each new document.
            Integer.TryParse(dag_Head.GetValue("DocNum", 0), intApQcDocNum)
            Integer.TryParse(dag_Head.GetValue("DocEntry", 0), intApQcDocEntry)
            Integer.TryParse(dag_Head.GetValue("U_BPLId", 0), intBPLId)

            Dim dag_QcDoc, dag_QcLine_ItmDoc, dag_QcLine_PcsCheck, dag_QcLine_ChrCheck, dag_QcLine_SamphDoc As DataAccessGate
            Dim strQcCode As String
            Dim dQcQty, dCheckUp, dCheckLow, dSamphRate As Decimal
            Dim PcsNo, Level As Integer
            Dim U_ItemCode, U_ItemVer As String

            For intI As Integer = 0 To dag_ApQcOrigion.GetRecordsCount() - 1
                ' The `GetValue` and `SetValue` calls on this line without a row index rely on
                ' this offset, including the write-back after a successful Add.
                dag_ApQcOrigion.Offset = intI
                Decimal.TryParse(dag_ApQcOrigion.GetValue("U_QcQty"), dQcQty)
                ' Lines with a zero, negative or unparsable quantity are skipped. A line converted
                ' earlier has `U_QcQty` set to "0" below, so a later run skips it too.
                If dQcQty <= 0 Then
                    Continue For
                End If
                U_ItemCode = dag_ApQcOrigion.GetValue("U_ItemCode")
                U_ItemVer = dag_ApQcOrigion.GetValue("U_ItemVer")

                ' The previous line's document is released before the next one is created.
                If oQcDoc IsNot Nothing Then oQcDoc.ReleaseObject()
                ' A fresh object is created per request line. Its four line tables are emptied so
                ' that only rows copied from the plan end up in them.
                oQcDoc = MyBusinessObject.CreateBusinessObject("Q0110")
                dag_QcDoc = oQcDoc.GetDAG(et_ArrayOffset.et_AO_Head)
                dag_QcLine_ItmDoc = oQcDoc.GetDAG(et_ArrayOffset.et_AO_QcLines)
                dag_QcLine_PcsCheck = oQcDoc.GetDAG(et_ArrayOffset.et_AO_QcPcsLines)
                dag_QcLine_ChrCheck = oQcDoc.GetDAG(et_ArrayOffset.et_AO_QcChrLines)
                dag_QcLine_SamphDoc = oQcDoc.GetDAG(et_ArrayOffset.et_AO_QcSamphLins)

                dag_QcLine_ItmDoc.SetRecordsCount(0, False)
                dag_QcLine_PcsCheck.SetRecordsCount(0, False)
                dag_QcLine_ChrCheck.SetRecordsCount(0, False)
                dag_QcLine_SamphDoc.SetRecordsCount(0, False)

                dag_QcDoc.Offset = 0
                dag_QcDoc.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
                ' These fields link the new document back to this request's head and current line;
                ' the fields after them copy source references and item attributes unchanged.
                dag_QcDoc.SetValue("U_ApQcEntry", intApQcDocEntry.ToString())
                dag_QcDoc.SetValue("U_ApQcNum", intApQcDocNum.ToString())
                dag_QcDoc.SetValue("U_ApQcLine", dag_ApQcOrigion.GetValue("LineId"))
                dag_QcDoc.SetValue("U_CheckDate", Today.ToString("yyyyMMdd"))
                dag_QcDoc.SetValue("U_BsType", dag_ApQcOrigion.GetValue("U_BsType"))
                dag_QcDoc.SetValue("U_BsEntry", dag_ApQcOrigion.GetValue("U_BsEntry"))
                dag_QcDoc.SetValue("U_BsNum", dag_ApQcOrigion.GetValue("U_BsNum"))
                dag_QcDoc.SetValue("U_BsLine", dag_ApQcOrigion.GetValue("U_BsLine"))
                dag_QcDoc.SetValue("U_ItemName", dag_ApQcOrigion.GetValue("U_ItemName"))
                dag_QcDoc.SetValue("U_ItemVerN", dag_ApQcOrigion.GetValue("U_ItemVerN"))
                dag_QcDoc.SetValue("U_Spec", dag_ApQcOrigion.GetValue("U_Spec"))
                dag_QcDoc.SetValue("U_Uom", dag_ApQcOrigion.GetValue("U_Uom"))
                dag_QcDoc.SetValue("U_ItmMgrType", dag_ApQcOrigion.GetValue("U_ItmMgrType"))
                dag_QcDoc.SetValue("U_DistNumber", dag_ApQcOrigion.GetValue("U_DistNumber"))
                dag_QcDoc.SetValue("U_MnfSerial", dag_ApQcOrigion.GetValue("U_MnfSerial"))
                dag_QcDoc.SetValue("U_LotNumber", dag_ApQcOrigion.GetValue("U_LotNumber"))
                dag_QcDoc.SetValue("U_MdAbsEntry", dag_ApQcOrigion.GetValue("U_MdAbsEntry"))
                dag_QcDoc.SetValue("U_MnfDate", dag_ApQcOrigion.GetValue("U_MnfDate"))
                dag_QcDoc.SetValue("U_ExpDate", dag_ApQcOrigion.GetValue("U_ExpDate"))
                dag_QcDoc.SetValue("U_QcQty", dQcQty.ToString())
                dag_QcDoc.SetValue("U_QcType", strApQcTyp)
                dag_QcDoc.SetValue("U_ItemCode", U_ItemCode)
                dag_QcDoc.SetValue("U_ItemVer", U_ItemVer)
                dag_QcDoc.SetValue("U_BPLId", intBPLId.ToString())

                ' Each plan column is picked independently from the most specific non-empty
                ' source: t15 (item, version, type), t14 (item, version, type '-1'), t13 (item,
                ' type), t12 (item, type '-1'), t11 (the Q0191 row for this type), then t10 (the
                ' Q0191 row coded '-1'). For example, `U_QcPlan` may come from t13 while
                ' `U_QcName` comes from t12 when t13's name is empty. t13 to t15 join on t12.Code,
                ' so they match only when t12 found the item. Single quotes are doubled to keep
                ' each value inside its SQL literal.
                Dim strSql As String = $"
                    declare @ItemCode nvarchar(30) = '{Replace(U_ItemCode, "'", "''")}', @ItemVer nvarchar(30) = '{Replace(U_ItemVer, "'", "''")}', @QcType nvarchar(10) = '{Replace(strApQcTyp, "'", "''")}'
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
                    where t10.U_Code = '-1'"
                ' With no Q0191 row coded '-1', the where clause yields no rows. The document is
                ' then added without plan fields or check lines.
                DataTable.ExecuteQuery(strSql)
                If DataTable.Rows.Count > 0 Then
                    ' This resolved code decides whether check lines can be copied; if it is
                    ' empty, the whole method stops with an error.
                    strQcCode = CStr(DataTable.GetValue("U_QcCode", 0))
                    dag_QcDoc.SetValue("U_QcPlan", CStr(DataTable.GetValue("U_QcPlan", 0)))
                    dag_QcDoc.SetValue("U_QcVer", CStr(DataTable.GetValue("U_QcVer", 0)))
                    dag_QcDoc.SetValue("U_QcCode", strQcCode)
                    dag_QcDoc.SetValue("U_QcName", CStr(DataTable.GetValue("U_QcName", 0)))

                    DataTable.Clear()
                    If Not String.IsNullOrEmpty(strQcCode) Then
                        ' LineId is generated as 1..n in `U_PcsNo` order rather than taken from
                        ' the plan table.
                        strSql = "select cast(row_number() over (order by t10.U_PcsNo) as int) LineId, t10.U_PcsNo, t10.U_PcsCode, t10.U_WorkCenter, t10.U_PcsDesp, t10.U_IssueTask, 
	                                t10.U_Sampling, t10.U_Keepsample, t10.U_ChkAll, t10.U_JudgeStd
                                from [@Q0081] t10
                                where t10.Code='" & Replace(strQcCode, "'", "''") & "'"
                        DataTable.ExecuteQuery(strSql)
                        For intJ As Integer = 0 To DataTable.Rows.Count - 1
                            ' Each row grows the table by one and moves the offset to the new last
                            ' row, so the `SetValue` calls without a row index fill that row.
                            dag_QcLine_PcsCheck.SetRecordsCount(dag_QcLine_PcsCheck.GetRecordsCount() + 1, True)
                            dag_QcLine_PcsCheck.Offset = dag_QcLine_PcsCheck.GetRecordsCount() - 1
                            ' TryParse falls back to 0 when the value is not numeric.
                            Integer.TryParse(CStr(DataTable.GetValue("LineId", intJ)), lineId)
                            Integer.TryParse(CStr(DataTable.GetValue("U_PcsNo", intJ)), PcsNo)
                            dag_QcLine_PcsCheck.SetValue("LineId", lineId.ToString())
                            dag_QcLine_PcsCheck.SetValue("U_PcsNo", PcsNo.ToString())
                            dag_QcLine_PcsCheck.SetValue("U_PcsCode", CStr(DataTable.GetValue("U_PcsCode", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_WorkCenter", CStr(DataTable.GetValue("U_WorkCenter", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_PcsDesp", CStr(DataTable.GetValue("U_PcsDesp", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_IssueTask", CStr(DataTable.GetValue("U_IssueTask", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_Sampling", CStr(DataTable.GetValue("U_Sampling", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_Keepsample", CStr(DataTable.GetValue("U_Keepsample", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_ChkAll", CStr(DataTable.GetValue("U_ChkAll", intJ)))
                            dag_QcLine_PcsCheck.SetValue("U_JudgeStd", CStr(DataTable.GetValue("U_JudgeStd", intJ)))
                        Next
                        DataTable.Clear()

                        ' Characteristic rows are numbered the same way. Rows sharing a `U_PcsNo`
                        ' have no defined order among themselves.
                        strSql = "select cast(row_number() over (order by t10.U_PcsNo) as int) LineId, t10.U_PcsNo, t10.U_CharCode, t10.U_CharName, t10.U_Sampling, t10.U_Judge, 
	                                t10.U_LowLimit, t10.U_UpLimit, t10.U_JudgeStd
                                from [@Q0082] t10
                                where t10.Code='" & Replace(strQcCode, "'", "''") & "'"
                        DataTable.ExecuteQuery(strSql)
                        If DataTable.Rows.Count > 0 Then
                            For intJ As Integer = 0 To DataTable.Rows.Count - 1
                                dag_QcLine_ChrCheck.SetRecordsCount(dag_QcLine_ChrCheck.GetRecordsCount + 1, True)
                                dag_QcLine_ChrCheck.Offset = dag_QcLine_ChrCheck.GetRecordsCount() - 1
                                Integer.TryParse(CStr(DataTable.GetValue("LineId", intJ)), lineId)
                                Integer.TryParse(CStr(DataTable.GetValue("U_PcsNo", intJ)), PcsNo)
                                ' Limits go through Decimal and back to text, so an empty or
                                ' non-numeric limit is stored as "0".
                                Decimal.TryParse(CStr(DataTable.GetValue("U_LowLimit", intJ)), dCheckLow)
                                Decimal.TryParse(CStr(DataTable.GetValue("U_UpLimit", intJ)), dCheckUp)
                                dag_QcLine_ChrCheck.SetValue("LineId", lineId.ToString())
                                dag_QcLine_ChrCheck.SetValue("U_PcsNo", PcsNo.ToString())
                                dag_QcLine_ChrCheck.SetValue("U_CharCode", CStr(DataTable.GetValue("U_CharCode", intJ)))
                                dag_QcLine_ChrCheck.SetValue("U_CharName", CStr(DataTable.GetValue("U_CharName", intJ)))
                                dag_QcLine_ChrCheck.SetValue("U_Sampling", CStr(DataTable.GetValue("U_Sampling", intJ)))
                                dag_QcLine_ChrCheck.SetValue("U_Judge", CStr(DataTable.GetValue("U_Judge", intJ)))
                                dag_QcLine_ChrCheck.SetValue("U_LowLimit", dCheckLow.ToString())
                                dag_QcLine_ChrCheck.SetValue("U_UpLimit", dCheckUp.ToString())
                                dag_QcLine_ChrCheck.SetValue("U_JudgeStd", CStr(DataTable.GetValue("U_JudgeStd", intJ)))
                            Next
                        End If
                        DataTable.Clear()

                        ' Sampling rows are numbered by `U_Level`, then by `U_PcsNo`. Level and
                        ' rate are parsed like the limits above, so bad values become 0.
                        strSql = "select cast(row_number() over (order by t10.U_Level, t10.U_PcsNo) as int) LineId, t10.U_SamplName, t10.U_SamplPlan, t10.U_SamplRate, t10.U_SamplType, 
	                                t10.U_Dstructive, t10.U_Level, t10.U_PcsNo, t10.U_PcsCode, t10.U_PcsDesp, t10.U_CharCode, t10.U_CharName
                                from [@Q0083] t10
                                where t10.Code='" & Replace(strQcCode, "'", "''") & "'"
                        DataTable.ExecuteQuery(strSql)
                        If DataTable.Rows.Count > 0 Then
                            For intJ As Integer = 0 To DataTable.Rows.Count - 1
                                dag_QcLine_SamphDoc.SetRecordsCount(dag_QcLine_SamphDoc.GetRecordsCount + 1, True)
                                dag_QcLine_SamphDoc.Offset = dag_QcLine_SamphDoc.GetRecordsCount() - 1
                                Integer.TryParse(CStr(DataTable.GetValue("LineId", intJ)), lineId)
                                Integer.TryParse(CStr(DataTable.GetValue("U_PcsNo", intJ)), PcsNo)
                                Integer.TryParse(CStr(DataTable.GetValue("U_Level", intJ)), Level)
                                Decimal.TryParse(CStr(DataTable.GetValue("U_SamplRate", intJ)), dSamphRate)
                                dag_QcLine_SamphDoc.SetValue("LineId", lineId.ToString())
                                dag_QcLine_SamphDoc.SetValue("U_PcsNo", PcsNo.ToString())
                                dag_QcLine_SamphDoc.SetValue("U_Level", Level.ToString())
                                dag_QcLine_SamphDoc.SetValue("U_SamplRate", dSamphRate.ToString())
                                dag_QcLine_SamphDoc.SetValue("U_SamplName", CStr(DataTable.GetValue("U_SamplName", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_SamplPlan", CStr(DataTable.GetValue("U_SamplPlan", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_SamplType", CStr(DataTable.GetValue("U_SamplType", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_Dstructive", CStr(DataTable.GetValue("U_Dstructive", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_PcsCode", CStr(DataTable.GetValue("U_PcsCode", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_PcsDesp", CStr(DataTable.GetValue("U_PcsDesp", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_CharCode", CStr(DataTable.GetValue("U_CharCode", intJ)))
                                dag_QcLine_SamphDoc.SetValue("U_CharName", CStr(DataTable.GetValue("U_CharName", intJ)))
                            Next
                        End If
                        DataTable.Clear()
                    Else
                        ' The row number is `intI + 1`, counted over all lines including skipped
                        ' ones; for example, the third line reports 3. Documents already added for
                        ' earlier lines are not undone here, and Finally still releases the
                        ' current object.
                        Message("Q0100002", "创建质检单失败！第" + Convert.ToString(intI + 1) + "行物料未维护质检方案！", Nothing, et_WarningLevel.et_WL_Error)
                        ErrorID = -10
                        BubbleEvent = False
                        Exit Sub
                    End If
                End If

                ' Add returns 0 on success. Any other value is passed on as `ErrorID` and ends the
                ' method, leaving later lines, `U_CreateQc` and the head status untouched.
                ret = oQcDoc.Add(True)
                If ret <> 0 Then
                    ErrorID = ret
                    BubbleEvent = False
                    Exit Sub
                Else
                    ' The new document's `DocEntry` and `DocNum` are read back from its head after
                    ' Add and stored on the current line. Zeroing `U_QcQty` makes the quantity
                    ' check skip this line on any later run.
                    dag_ApQcOrigion.SetValue("U_QcEntry", dag_QcDoc.GetValue("DocEntry", 0))
                    dag_ApQcOrigion.SetValue("U_QcNum", dag_QcDoc.GetValue("DocNum", 0))
                    dag_ApQcOrigion.SetValue("U_QcQty", "0")

                    Message("Q0100001", "成功创建质检单：" + dag_QcDoc.GetValue("DocNum", 0), Nothing, et_WarningLevel.et_WL_Success)

                End If
            Next

            ' Reached only when no line stopped the loop. Every line's `U_CreateQc` is set to "N",
            ' and the head becomes "C" only if no line has `U_OpenQcQty` above zero. Example: open
            ' quantities 0 and 0 close the head; 0 and 5 leave it open. Empty or unparsable values
            ' count as 0.
            Dim bAllClosed As Boolean = True
            Dim dOpenQcQty As Decimal
            For z As Integer = 0 To dag_ApQcOrigion.GetRecordsCount() - 1
                Decimal.TryParse(dag_ApQcOrigion.GetValue("U_OpenQcQty", z), dOpenQcQty)
                dag_ApQcOrigion.SetValue("U_CreateQc", "N", z)
                If dOpenQcQty > 0 Then
                    bAllClosed = False
                End If
            Next
            If bAllClosed Then
                dag_Head.SetValue("Status", "C", 0)
            End If
        Catch ex As Exception
            ' The exception is rethrown so the update handler reports it as error -10.
            Throw ex
        Finally
            ' Releases the most recently created object, including after an Exit Sub or exception;
            ' each earlier object was released when the following line started.
            If oQcDoc IsNot Nothing Then
                oQcDoc.ReleaseObject()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the business object's data table with this id, creating it on the first call so
    ''' later calls share the same table.
    ''' </summary>
    Private Function GetDataTable(ByVal lsDtUid As String) As DataTable
        If MyBusinessObject.DataTables.Exists(lsDtUid) = True Then
            Return MyBusinessObject.DataTables.Item(lsDtUid)
        Else
            Return MyBusinessObject.DataTables.Add(lsDtUid)
        End If
    End Function

End Class
