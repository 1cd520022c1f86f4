' Before-update handling that, when the header's U_UpType holds "Q0_CrApQc", builds and adds a new
' "Q0100" business object from the current document's detail rows. CreateApQcOrder copies each
' detail row that has an item code and an empty U_Q0_ApQcEntry. It stamps each copied line with
' source type "B3060" and the source DocEntry, DocNum and LineId. It reports an Add failure
' through the ByRef BubbleEvent and ErrorID. Exceptions it raises reach the OnUpdate handler,
' which turns them into error -10, and U_UpType is cleared afterwards so the trigger acts once per
' save.
Imports boUDOExt

Public Class Q0E110
    Inherits UDOExt

    ''' <summary>
    ''' Runs only in the before phase; failures are signalled by setting BubbleEvent to False
    ''' together with an ErrorID.
    ''' </summary>
    Private Sub Q0E110_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        ' on before actions
        If BeforeAction = True Then
            ' get dag - header, row, etc.
            Dim dagHeader As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
            Try
                Dim lsType As String
                lsType = dagHeader.GetValue("U_UpType", 0)
                If lsType = "Q0_CrApQc" Then
                    CreateApQcOrder(BubbleEvent, ErrorID)
                    ' Reached whenever CreateApQcOrder returns without throwing, including after a
                    ' non-zero Add result.
                    dagHeader.SetValue("U_UpType", "", 0)
                End If
            Catch ex As Exception
                ' Exceptions, including those rethrown by CreateApQcOrder, become error -10
                ' carrying the exception message.
                BubbleEvent = False
                ErrorID = -10
                SetError("Q0E110", ex.Message)
            End Try
        End If
    End Sub


    '根据采购订单创建外购入库报检
    Private Sub CreateApQcOrder(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        '入库主档
        Dim dagH As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Header)
        Dim dagR As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.Detail)
        '新建外购入库报检
        Dim oApQc As BusinessObject = MyBusinessObject.CreateBusinessObject("Q0100")
        Dim dagApQcH As DataAccessGate = oApQc.GetDAG(et_ArrayOffset.Header)
        Dim dagApQcR As DataAccessGate = oApQc.GetDAG(et_ArrayOffset.Detail)
        Dim lsDocNum As String
        Dim lsDocEntry As String
        Dim lsDate As String
        Try
            dagApQcH.Offset = 0
            lsDocEntry = dagH.GetValue("DocEntry")
            lsDocNum = dagH.GetValue("DocNum")
            ' The source header's U_ReqDate becomes the U_MnfDate of every copied line.
            lsDate = dagH.GetValue("U_ReqDate")
            dagApQcH.SetValue("U_BsType", "B3060")
            dagApQcH.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
            ' Empties the new detail so it holds only the lines appended below.
            dagApQcR.SetRecordsCount(0)
            For i As Integer = 0 To dagR.GetRecordsCount - 1
                dagR.Offset = i
                '此处加上判断，只有明细行已录入物料+采购退货行的检验单号为空时才执行代码，根据检验单号进行过滤，如果有单号则不再创建新的检验单。
                If String.IsNullOrEmpty(dagR.GetValue("U_ItemCode")) = False AndAlso String.IsNullOrEmpty(dagR.GetValue("U_Q0_ApQcEntry")) = True Then
                    ' Grows the detail by one row and points the offset at it before its fields
                    ' are set.
                    dagApQcR.SetRecordsCount(dagApQcR.GetRecordsCount + 1, True)
                    dagApQcR.Offset = dagApQcR.GetRecordsCount - 1
                    ' LineId follows the source row position, so skipped rows leave gaps: source
                    ' rows 0, 1, 2 with row 1 skipped give LineIds 1 and 3.
                    dagApQcR.SetValue("LineId", Convert.ToString(i + 1))
                    dagApQcR.SetValue("U_ItemCode", dagR.GetValue("U_ItemCode"))
                    dagApQcR.SetValue("U_ItemName", dagR.GetValue("U_Descr"))
                    dagApQcR.SetValue("U_ItemVer", dagR.GetValue("U_ItemVer"))
                    dagApQcR.SetValue("U_ItemVerN", dagR.GetValue("U_ItemVerN"))
                    dagApQcR.SetValue("U_Spec", dagR.GetValue("U_Spec"))
                    ' Requested and open inspection quantity both start at the source U_RtQty.
                    dagApQcR.SetValue("U_ApQcQty", dagR.GetValue("U_RtQty"))
                    dagApQcR.SetValue("U_OpenQcQty", dagR.GetValue("U_RtQty"))
                    dagApQcR.SetValue("U_MnfDate", lsDate)
                    dagApQcR.SetValue("U_ExpDate", dagR.GetValue("U_RetDate"))
                    dagApQcR.SetValue("U_BsType", "B3060")
                    dagApQcR.SetValue("U_BsEntry", lsDocEntry)
                    dagApQcR.SetValue("U_BsNum", lsDocNum)
                    dagApQcR.SetValue("U_BsLine", dagR.GetValue("LineId"))
                End If
            Next
            Dim liResult As Integer
            ' Zero means the add succeeded; any other value is passed back as ErrorID.
            liResult = oApQc.Add(True)
            If liResult <> 0 Then
                BubbleEvent = False
                ErrorID = liResult
            Else
                ' The message shows the new inspection document's DocNum.
                Message("B4040", "成功创建报检单：" & dagApQcH.GetValue("DocNum", 0), Nothing, et_WarningLevel.et_WL_Success)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            oApQc.ReleaseObject()
            ' Clears the trigger even when Add fails or an exception is rethrown.
            dagH.SetValue("U_UpType", "")
        End Try
    End Sub

    Private Function GetDataTable(lsDtUid As String) As DataTable
        If MyBusinessObject.DataTables.Exists(lsDtUid) Then
            Return MyBusinessObject.DataTables.Item(lsDtUid)
        Else
            Return MyBusinessObject.DataTables.Add(lsDtUid)
        End If
    End Function
End Class
