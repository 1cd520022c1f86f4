' Q0110 reacts to the add and update events of its own record, in the before-action phase. On
' those events it creates linked child documents, chosen by the header value U_UpType. "1" creates
' one Q0140 document for each process row that has no linked task yet. "2" creates one Q0210
' document, using the B3150 variant or the general variant depending on U_BsType. Each creator
' copies header fields, may fill line fields from an SQL query prefixed by RecordDeclare on the
' shared "Q0_Sql" data table, adds the child, and writes the child's DocEntry and DocNum back onto
' this record so that later saves skip work already done. A failed add sets BubbleEvent to False,
' which stops the save of this record.
Imports boUDOExt


Public Class Q0110
    Inherits boUDOExt.UDOExt

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Works only in the before-action phase, so that the back-links written by the creators are
    ''' stored with the record being added. Any U_UpType other than "1" or "2" leaves the event
    ''' untouched.
    ''' </summary>
    Private Sub Q0110_OnAdd(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles Me.OnAdd
        Dim lsBsType, lsUpType As String


        If BeforeAction Then
            Dim loDag As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_First)
            lsUpType = loDag.GetValue("U_UpType", 0)
            lsBsType = loDag.GetValue("U_BsType", 0)


            '================================================================================================================
            '创建质检作业安排单
            If lsUpType = "1" Then
                CreateQcTaskDocs(BubbleEvent, ErrorID)
                '=================================================================================
                '创建不合格品处理单
            ElseIf lsUpType = "2" Then
                ' U_BsType "B3150" selects the variant that takes supplier data and puts item
                ' fields on the line. Every other source type goes to CreateZ23DocType1.
                If lsBsType = "B3150" Then
                    CreateZ23DocType2(BubbleEvent, ErrorID)
                Else
                    CreateZ23DocType1(BubbleEvent, ErrorID)
                End If
            End If
        End If

    End Sub


    '=================================================================================================================
    '产生不合格品处理单的方法
    '=================================================================================================================
    Private Sub CreateZ23DocType1(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)

        Dim loBsDag As DataAccessGate
        Dim liBPLId, liDocEntry, liDocNum As Integer
        Dim lnQty As Decimal
        Dim loDag, loDagGrid As DataAccessGate
        Dim loBo As BusinessObject
        Dim lsSql As String = ""
        Dim loDt As boUDOExt.DataTable


        ' A handler earlier in the chain may already have cancelled the event, and then no
        ' document is created.
        If Not BubbleEvent Then
            Return
        End If

        loBsDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_First)

        ' Both objects are obtained before the Try, so the Finally below can release and remove
        ' them whether or not a document is created.
        loBo = Me.MyBusinessObject.CreateBusinessObject("Q0210")
        loDt = GetDataTable("Q0_Sql")
        Try
            ' TryParse leaves 0 when a value is blank or unparsable. For example, a blank U_BPLId
            ' is later written as "0" rather than left empty.
            Dim lsSourType As String = loBsDag.GetValue("U_BsType", 0)
            Decimal.TryParse(loBsDag.GetValue("U_DefectQty"), lnQty)
            Integer.TryParse(loBsDag.GetValue("U_BPLId", 0), liBPLId)
            Integer.TryParse(loBsDag.GetValue("DocEntry", 0), liDocEntry)
            Integer.TryParse(loBsDag.GetValue("DocNum", 0), liDocNum)

            Dim liDlEntry As Integer
            Integer.TryParse(loBsDag.GetValue("U_DlEntry", 0), liDlEntry)

            ' A missing or unparsable defect quantity parses to 0, and a record already linked to a
            ' nonconforming document has U_DlEntry, so no document is created; the business object
            ' and data table created above are still released in Finally.
            If lnQty > 0 AndAlso liDlEntry <= 0 Then
                '标头信息
                loDag = loBo.GetDAG(et_ArrayOffset.am_First)
                ' am_Offset12 is the line table that this variant fills; CreateZ23DocType2 writes
                ' to am_Offset15 instead.
                loDagGrid = loBo.GetDAG(et_ArrayOffset.am_Offset12)

                loDag.SetValue("U_DocType", "1")
                ' The "yyyyMMdd" format gives an eight-digit year-month-day string.
                loDag.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
                loDag.SetValue("U_ItemName", loBsDag.GetValue("U_ItemName"))
                loDag.SetValue("U_ItemCode", loBsDag.GetValue("U_ItemCode"))
                loDag.SetValue("U_ItemVer", loBsDag.GetValue("U_ItemVer", 0))
                loDag.SetValue("U_ItemVerN", loBsDag.GetValue("U_ItemVerN", 0))
                loDag.SetValue("U_BPLId", liBPLId.ToString)
                loDag.SetValue("U_BsEntry", liDocEntry.ToString)
                loDag.SetValue("U_BsNum", liDocNum.ToString)
                ' The new document points back to this header with line "0" and type "Q0110",
                ' while U_SourType keeps the type of this record's own source.
                loDag.SetValue("U_BsLine", "0")
                loDag.SetValue("U_BsType", "Q0110")
                loDag.SetValue("U_SourType", lsSourType)
                '行信息
                loDagGrid.SetRecordsCount(0, False)
                loDagGrid.SetRecordsCount(loDagGrid.GetRecordsCount + 1, True)
                loDagGrid.Offset = loDagGrid.GetRecordsCount - 1

                ' The single line is always numbered 10.
                loDagGrid.SetValue("U_LineNo", "10")
                loDagGrid.SetValue("U_Quantity", lnQty.ToString)

                '获取单位,工序,工单号,制造BOM信息
                If lsSourType = "M0320" Then
                    lsSql = RecordDeclare() & "select  t12.InvntryUom,t11.U_PcsCode,t11.U_PcsDesp,t11.U_PcsNo,t21.U_WoEntry,t21.U_WoNum  ,t22.U_BOMVer,t22.U_BOMVerN
                        from (select @ApQcEntry U_ApQcEntry, @ApQcLine U_ApQcLine, @ItemCode U_ItemCode) t10
                        inner join [dbo].[@Q0101] t11 on t10.U_ApQcEntry=t11.DocEntry and t10.U_ApQcLine=t11.LineId
                        inner join dbo.OITM t12 on t12.ItemCode =t10.U_ItemCode
                        inner join [dbo].[@M0321] t21 on t21.DocEntry=t11.U_BsEntry and t21.LineId=t11.U_BsLine and t11.U_BsType=t21.Object 
                        inner join [dbo].[@M0120] t22 on t22.DocEntry=t21.U_WoEntry"
                ElseIf lsSourType = "M0360" Then
                    lsSql = RecordDeclare() & "select  t12.InvntryUom,t11.U_PcsCode,t11.U_PcsDesp,t11.U_PcsNo,t21.U_WoEntry,t21.U_WoNum ,t22.U_BOMVer,t22.U_BOMVerN 
                        from (select @ApQcEntry U_ApQcEntry, @ApQcLine U_ApQcLine, @ItemCode U_ItemCode) t10
                        inner join [dbo].[@Q0101] t11 on t10.U_ApQcEntry=t11.DocEntry and t10.U_ApQcLine=t11.LineId
                        inner join dbo.OITM t12 on t12.ItemCode =t10.U_ItemCode
                        inner join [dbo].[@M0361] t21 on t21.DocEntry=t11.U_BsEntry and t21.LineId=t11.U_BsLine and t11.U_BsType=t21.Object 
                        inner join [dbo].[@M0120] t22 on t22.DocEntry=t21.U_WoEntry"
                ElseIf lsSourType = "M0340" Then
                    lsSql = RecordDeclare() & "select  t12.InvntryUom,t11.U_PcsCode,t11.U_PcsDesp,t11.U_PcsNo,t21.U_WoEntry,t21.U_WoNum ,t22.U_BOMVer,t22.U_BOMVerN 
                        from (select @ApQcEntry U_ApQcEntry, @ApQcLine U_ApQcLine, @ItemCode U_ItemCode) t10
                        inner join [dbo].[@Q0101] t11 on t10.U_ApQcEntry=t11.DocEntry and t10.U_ApQcLine=t11.LineId
                        inner join dbo.OITM t12 on t12.ItemCode =t10.U_ItemCode
                        inner join [dbo].[@M0341] t21 on t21.DocEntry=t11.U_BsEntry and t21.LineId=t11.U_BsLine and t11.U_BsType=t21.Object 
                        inner join [dbo].[@M0120] t22 on t22.DocEntry=t21.U_WoEntry"
                Else
                    lsSql = RecordDeclare() & "select  t12.InvntryUom,t11.U_PcsCode,t11.U_PcsDesp,t11.U_PcsNo,'' U_WoEntry,''  U_WoNum,''  U_BOMVer,''  U_BOMVerN  
                        from (select @ApQcEntry U_ApQcEntry, @ApQcLine U_ApQcLine, @ItemCode U_ItemCode) t10
                        inner join [dbo].[@Q0101] t11 on t10.U_ApQcEntry=t11.DocEntry and t10.U_ApQcLine=t11.LineId
                        inner join dbo.OITM t12 on t12.ItemCode =t10.U_ItemCode"
                End If

                ' Every join is an inner join. If the request line, the item in OITM or the source
                ' line is missing, no row is returned, and the line keeps only its number and
                ' quantity.
                loDt.ExecuteQuery(lsSql)
                If loDt.Rows.Count > 0 Then
                    loDagGrid.SetValue("U_WoEntry", loDt.GetValue("U_WoEntry", 0))
                    loDagGrid.SetValue("U_WoNum", loDt.GetValue("U_WoNum", 0))
                    loDagGrid.SetValue("U_BOMVer", loDt.GetValue("U_BOMVer", 0))
                    loDagGrid.SetValue("U_BOMVerN", loDt.GetValue("U_BOMVerN", 0))
                    loDagGrid.SetValue("U_PcsNo", loDt.GetValue("U_PcsNo", 0))
                    loDagGrid.SetValue("U_PcsCode", loDt.GetValue("U_PcsCode", 0))
                    loDagGrid.SetValue("U_PcsName", loDt.GetValue("U_PcsDesp", 0))
                    loDagGrid.SetValue("U_Unit", loDt.GetValue("InvntryUom", 0))
                End If
                ' Clearing the rows here leaves the shared "Q0_Sql" table empty before it is
                ' removed in Finally.
                loDt.Clear()

                ' The code treats 0 from Add as success; any other value stays in ErrorID for the
                ' caller.
                ErrorID = loBo.Add(True)
                If ErrorID = 0 Then
                    Dim liQcDocEntry, liQcDocNum As Integer
                    ' The new document's keys are read back from the header gate that was filled
                    ' before Add.
                    Integer.TryParse(loDag.GetValue("DocEntry", 0), liQcDocEntry)
                    Integer.TryParse(loDag.GetValue("DocNum", 0), liQcDocNum)
                    ' This link is what the U_DlEntry check at the start of both creators tests,
                    ' so an update after a successful add creates no second document.
                    loBsDag.SetValue("U_DlEntry", liQcDocEntry.ToString)
                    loBsDag.SetValue("U_DlNum", liQcDocNum.ToString)
                Else
                    ' Setting BubbleEvent to False cancels the save of this record; ErrorID still
                    ' holds the code returned by Add.
                    Me.Message("Q0110", "创建不合格品处理单失败！", Nothing, et_WarningLevel.wl_Error)
                    BubbleEvent = False
                    Return
                End If

            End If

        Catch ex As Exception
            ' The caller sees the cancelled flag and error code -10, and also receives the
            ' exception, which is re-thrown.
            BubbleEvent = False
            ErrorID = -10
            Throw ex
        Finally
            ' Removing the data table by its UniqueID means that the next GetDataTable("Q0_Sql")
            ' call adds a new table.
            loBo.ReleaseObject()
            Me.MyBusinessObject.DataTables.Remove(loDt.UniqueID)
        End Try

    End Sub


    ''' <summary>
    ''' Creates a Q0210 document of type "2" for B3150 sources. Unlike type 1, it puts item code,
    ''' name and version on the line and fills the customer or vendor code and name from the request
    ''' line instead of work order data.
    ''' </summary>
    Private Sub CreateZ23DocType2(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)

        Dim lnQty As Decimal
        Dim loBsDag As DataAccessGate
        Dim liBPLId, liDocEntry, liDocNum As Integer
        Dim loDag, loDagGrid As DataAccessGate

        If Not BubbleEvent Then
            Return
        End If

        loBsDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_First)
        ' U_DefectQty is read without a row index here and in CreateZ23DocType1, while the other
        ' header fields pass row 0.
        Decimal.TryParse(loBsDag.GetValue("U_DefectQty"), lnQty)
        Dim liDlEntry As Integer
        Integer.TryParse(loBsDag.GetValue("U_DlEntry", 0), liDlEntry)

        ' Zero or negative defect quantity, or a record already linked to a nonconforming
        ' document, returns before any object is created, so there is nothing to release.
        If lnQty <= 0 OrElse liDlEntry > 0 Then
            Return
        End If

        Dim loBo As BusinessObject = Me.MyBusinessObject.CreateBusinessObject("Q0210")
        Dim loDt As boUDOExt.DataTable = GetDataTable("Q0_Sql")

        Try
            Integer.TryParse(loBsDag.GetValue("U_BPLId", 0), liBPLId)
            Integer.TryParse(loBsDag.GetValue("DocEntry", 0), liDocEntry)
            Integer.TryParse(loBsDag.GetValue("DocNum", 0), liDocNum)

            loDag = loBo.GetDAG(et_ArrayOffset.am_First)
            ' am_Offset15 is this variant's line table.
            loDagGrid = loBo.GetDAG(et_ArrayOffset.am_Offset15)
            '标头信息
            loDag.SetValue("U_DocType", "2")
            loDag.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
            loDag.SetValue("U_ItemName", loBsDag.GetValue("U_ItemName"))
            loDag.SetValue("U_ItemCode", loBsDag.GetValue("U_ItemCode"))
            loDag.SetValue("U_ItemVer", loBsDag.GetValue("U_ItemVer", 0))
            loDag.SetValue("U_ItemVerN", loBsDag.GetValue("U_ItemVerN", 0))
            loDag.SetValue("U_BPLId", liBPLId.ToString)
            loDag.SetValue("U_BsEntry", liDocEntry.ToString)
            loDag.SetValue("U_BsNum", liDocNum.ToString)
            loDag.SetValue("U_BsLine", "0")
            loDag.SetValue("U_BsType", "Q0110")
            ' Fixed to "B3150", which is the only U_BsType value that reaches this method.
            loDag.SetValue("U_SourType", "B3150")
            '==================================================================================================================================================
            '行信息
            loDagGrid.SetRecordsCount(0, False)
            ' As in type 1, this empties the lines, appends one and points Offset at it.
            loDagGrid.SetRecordsCount(loDagGrid.GetRecordsCount + 1, True)
            loDagGrid.Offset = loDagGrid.GetRecordsCount - 1

            loDagGrid.SetValue("U_ItemCode", loBsDag.GetValue("U_ItemCode"))
            loDagGrid.SetValue("U_ItemName", loBsDag.GetValue("U_ItemName"))
            loDagGrid.SetValue("U_ItemVer", loBsDag.GetValue("U_ItemVer"))
            loDagGrid.SetValue("U_ItemVerN", loBsDag.GetValue("U_ItemVerN"))
            ' This variant numbers its line through U_ItemNo, not U_LineNo, again with the value
            ' 10.
            loDagGrid.SetValue("U_ItemNo", "10")
            loDagGrid.SetValue("U_Quantity", lnQty.ToString)
            ' Only the request line and the item are joined, so the source type plays no part in
            ' the query.
            Dim lsSql As String = RecordDeclare() & "select t11.U_CardCode,t11.U_CardName,t12.InvntryUom from (select @ApQcEntry U_ApQcEntry, @ApQcLine U_ApQcLine, @ItemCode U_ItemCode) t10
                                inner join [dbo].[@Q0101] t11 on t10.U_ApQcEntry=t11.DocEntry and t10.U_ApQcLine=t11.LineId
                                inner join dbo.OITM t12 on t12.ItemCode =t10.U_ItemCode"

            loDt.ExecuteQuery(lsSql)
            ' If no row matches, the line keeps the values copied above, and unit, card code and
            ' card name stay unset.
            If loDt.Rows.Count > 0 Then
                loDagGrid.SetValue("U_Unit", loDt.GetValue("InvntryUom"))
                loDagGrid.SetValue("U_CardCode", loDt.GetValue("U_CardCode"))
                loDagGrid.SetValue("U_CardName", loDt.GetValue("U_CardName"))

            End If

            ' Same success check and write-back as in CreateZ23DocType1.
            ErrorID = loBo.Add(True)
            If ErrorID = 0 Then
                Dim liQcDocEntry, liQcDocNum As Integer
                Integer.TryParse(loDag.GetValue("DocEntry", 0), liQcDocEntry)
                Integer.TryParse(loDag.GetValue("DocNum", 0), liQcDocNum)
                loBsDag.SetValue("U_DlEntry", liQcDocEntry.ToString)
                loBsDag.SetValue("U_DlNum", liQcDocNum.ToString)
            Else
                Me.Message("Q0110", "创建不合格品处理单失败！", Nothing, et_WarningLevel.wl_Error)
                BubbleEvent = False
                Return
            End If
        Catch ex As Exception
            ' Same error handling as type 1: cancel, set -10 and re-throw.
            BubbleEvent = False
            ErrorID = -10
            Throw ex
        Finally
            loBo.ReleaseObject()
            Me.MyBusinessObject.DataTables.Remove(loDt.UniqueID)
        End Try
    End Sub

    '=================================================================================================================
    '生成质检作业单
    '=================================================================================================================
    Private Sub CreateQcTaskDocs(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)

        ' The gates of this record (header, characteristics, process rows, sampling) are read; the
        ' gates of each new Q0140 object are written.
        Dim loQcDag, loQcChrDag, loQcPcsDag, loQcSamplDag, loTskDag, loTskChrDag, loTskSamplDag As DataAccessGate
        ' Starts as Nothing so that Finally releases an object only if one was created.
        Dim loTskBs As BusinessObject = Nothing
        Dim lsPSDate, lsJudge As String
        Dim lnLowLimit, lnUpLimit, lnQcQty As Decimal
        Dim liRet As Integer

        Try
            ' Source gates: am_First is the header, am_Offset14 the characteristics, am_Offset15
            ' the process rows and am_Offset18 the sampling rows. All of them are filtered or
            ' indexed by U_PcsNo below.
            loQcDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_First)
            loQcChrDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_Offset14)
            loQcPcsDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_Offset15)
            loQcSamplDag = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_Offset18)
            loQcDag.Offset = 0

            ' These header values are read once and copied unchanged into every task created in
            ' the loop.
            Dim lsQcPlan As String = loQcDag.GetValue("U_QcPlan", 0)
            Dim lsQcVer As String = loQcDag.GetValue("U_QcVer", 0)
            Dim lsQcCode As String = loQcDag.GetValue("U_QcCode", 0)
            Dim lsQcName As String = loQcDag.GetValue("U_QcName", 0)
            Dim lsItemCode As String = loQcDag.GetValue("U_ItemCode", 0)
            Dim lsItemName As String = loQcDag.GetValue("U_ItemName", 0)
            Dim lsDistNumber As String = loQcDag.GetValue("U_DistNumber", 0)
            Dim lsItemVer As String = loQcDag.GetValue("U_ItemVer", 0)
            Dim lsItemUom As String = loQcDag.GetValue("U_Uom", 0)
            Dim lsItemVerN As String = loQcDag.GetValue("U_ItemVerN", 0)

            Decimal.TryParse(loQcDag.GetValue("U_QcQty", 0), lnQcQty)
            Dim liBsDocNum, liBsDocEntry, liBPLId As Integer
            Integer.TryParse(loQcDag.GetValue("DocNum", 0), liBsDocNum)
            Integer.TryParse(loQcDag.GetValue("DocEntry", 0), liBsDocEntry)
            Integer.TryParse(loQcDag.GetValue("U_BPLId", 0), liBPLId)


            ' One pass per process row; with no process rows, no task is created.
            For i As Integer = 0 To loQcPcsDag.GetRecordsCount - 1
                Dim liPcsNo, liTskEntry As Integer
                Integer.TryParse(loQcPcsDag.GetValue("U_PcsNo", i), liPcsNo)
                Integer.TryParse(loQcPcsDag.GetValue("U_TskEntry", i), liTskEntry)
                ' Only process rows that have a step number and no linked task get a task
                ' document, so running this again on update skips rows already written back below
                ' and creates no duplicates.
                If liTskEntry <= 0 AndAlso liPcsNo > 0 Then
                    ' The planned start date is taken from the process row and written only when
                    ' non-empty, so a blank value does not overwrite U_FromDate.
                    lsPSDate = loQcPcsDag.GetValue("U_PSDate", i)
                    ' A new Q0140 object is created for each qualifying row, so the header and
                    ' lines start empty for every task; the previous row's object is released.
                    If Not loTskBs Is Nothing Then loTskBs.ReleaseObject()
                    loTskBs = Me.MyBusinessObject.CreateBusinessObject("Q0140")
                    loTskDag = loTskBs.GetDAG(et_ArrayOffset.am_First)
                    loTskChrDag = loTskBs.GetDAG(et_ArrayOffset.am_Offset12)
                    loTskSamplDag = loTskBs.GetDAG(et_ArrayOffset.am_Offset14)

                    ' Offset is set to 0 so that the header values go to the single header record.
                    loTskDag.Offset = 0
                    loTskDag.SetValue("U_QcCode", lsQcCode)
                    loTskDag.SetValue("U_QcPlan", lsQcPlan)
                    loTskDag.SetValue("U_QcVer", lsQcVer)
                    loTskDag.SetValue("U_QcName", lsQcName)
                    loTskDag.SetValue("U_DocDate", Today.ToString("yyyyMMdd"))
                    If Not String.IsNullOrEmpty(lsPSDate) Then
                        loTskDag.SetValue("U_FromDate", lsPSDate)
                    End If
                    loTskDag.SetValue("U_ItemCode", lsItemCode)
                    loTskDag.SetValue("U_ItemName", lsItemName)
                    loTskDag.SetValue("U_DistNumber", lsDistNumber)
                    loTskDag.SetValue("U_ItemVer", lsItemVer)
                    loTskDag.SetValue("U_Unit", lsItemUom)
                    loTskDag.SetValue("U_ItemVerN", lsItemVerN)

                    loTskDag.SetValue("U_PcsCode", loQcPcsDag.GetValue("U_PcsCode", i))
                    loTskDag.SetValue("U_PcsDesp", loQcPcsDag.GetValue("U_PcsDesp", i))
                    ' Writes the parsed number, so a stored "07" is written as "7".
                    loTskDag.SetValue("U_PcsNo", Convert.ToString(liPcsNo))
                    ' Every task gets the full QC quantity of the header; it is not divided among
                    ' the process rows.
                    loTskDag.SetValue("U_QcQty", Convert.ToString(lnQcQty))
                    loTskDag.SetValue("U_BsType", "Q0110")
                    loTskDag.SetValue("U_BsEntry", liBsDocEntry.ToString)
                    loTskDag.SetValue("U_BsNum", liBsDocNum.ToString)
                    loTskDag.SetValue("U_BPLId", liBPLId.ToString)
                    loTskDag.SetValue("U_QcType", loQcDag.GetValue("U_QcType", 0))

                    ' The characteristic lines start empty before the matching rows are appended.
                    loTskChrDag.SetRecordsCount(0, False)

                    Dim liLineId As Integer = 1
                    For Each liIndex As Integer In loQcChrDag.SelectRecords("[U_PcsNo]=" & Convert.ToString(liPcsNo))
                        loQcChrDag.Offset = liIndex
                        loTskChrDag.SetRecordsCount(loTskChrDag.GetRecordsCount() + 1, True)
                        loTskChrDag.Offset = loTskChrDag.GetRecordsCount - 1
                        loTskChrDag.SetValue("U_CharCode", loQcChrDag.GetValue("U_CharCode"))
                        loTskChrDag.SetValue("U_CharName", loQcChrDag.GetValue("U_CharName"))
                        loTskChrDag.SetValue("LineId", liLineId.ToString)
                        loTskChrDag.SetValue("U_Sampling", loQcChrDag.GetValue("U_Sampling"))
                        lsJudge = loQcChrDag.GetValue("U_Judge")
                        loTskChrDag.SetValue("U_Judge", lsJudge)
                        ' Limits are copied only when U_Judge is "Y". An unparsable limit becomes
                        ' 0 and is written as "0"; for other judge values the limits are left
                        ' unset.
                        If lsJudge = "Y" Then
                            Decimal.TryParse(loQcChrDag.GetValue("U_LowLimit"), lnLowLimit)
                            Decimal.TryParse(loQcChrDag.GetValue("U_UpLimit"), lnUpLimit)
                            loTskChrDag.SetValue("U_LowLimit", lnLowLimit.ToString)
                            loTskChrDag.SetValue("U_UpLimit", lnUpLimit.ToString)
                        End If
                        liLineId += 1
                    Next
                    ' The sampling lines are rebuilt the same way, filtered on the same step
                    ' number, with LineId starting again at 1.
                    loTskSamplDag.SetRecordsCount(0, False)

                    liLineId = 1
                    For Each liIndex As Integer In loQcSamplDag.SelectRecords("[U_PcsNo]=" & liPcsNo.ToString)
                        loQcSamplDag.Offset = liIndex
                        loTskSamplDag.SetRecordsCount(loTskSamplDag.GetRecordsCount() + 1, True)
                        loTskSamplDag.Offset = loTskSamplDag.GetRecordsCount - 1
                        loTskSamplDag.SetValue("LineId", liLineId.ToString)
                        loTskSamplDag.SetValue("U_Level", loQcSamplDag.GetValue("U_Level"))
                        loTskSamplDag.SetValue("U_SamplPlan", loQcSamplDag.GetValue("U_SamplPlan"))
                        loTskSamplDag.SetValue("U_SamplName", loQcSamplDag.GetValue("U_SamplName"))
                        loTskSamplDag.SetValue("U_SamplType", loQcSamplDag.GetValue("U_SamplType"))
                        loTskSamplDag.SetValue("U_SamplRate", loQcSamplDag.GetValue("U_SamplRate"))
                        loTskSamplDag.SetValue("U_Dstructive", loQcSamplDag.GetValue("U_Dstructive"))
                        ' The step number comes from the matching sampling row itself, which by
                        ' the filter equals liPcsNo.
                        loTskSamplDag.SetValue("U_PcsNo", loQcSamplDag.GetValue("U_PcsNo"))
                        loTskSamplDag.SetValue("U_PcsCode", loQcSamplDag.GetValue("U_PcsCode"))
                        loTskSamplDag.SetValue("U_PcsDesp", loQcSamplDag.GetValue("U_PcsDesp"))
                        loTskSamplDag.SetValue("U_CharCode", loQcSamplDag.GetValue("U_CharCode"))
                        loTskSamplDag.SetValue("U_CharName", loQcSamplDag.GetValue("U_CharName"))
                        loTskSamplDag.SetValue("U_CusSql", loQcSamplDag.GetValue("U_CusSql"))



                        liLineId += 1
                    Next
                    ' At the first failed Add the method returns with that error. Rows after it
                    ' are not processed, tasks already added for earlier rows stay added, and
                    ' Finally still releases the current object.
                    liRet = loTskBs.Add(True)
                    If liRet <> 0 Then
                        ErrorID = liRet
                        BubbleEvent = False
                        Return
                    Else
                        ' Writing the new task's DocEntry and DocNum onto row i is what makes the
                        ' check above skip this row next time; it is written during the
                        ' before-action, so it is saved with this record.
                        loQcPcsDag.SetValue("U_TskEntry", loTskDag.GetValue("DocEntry", 0), i)
                        loQcPcsDag.SetValue("U_TskNum", loTskDag.GetValue("DocNum", 0), i)
                        ' One success message is shown for each task created, giving its DocNum.
                        Me.Message("Q0100001", "成功创建质检作业单：" & loTskDag.GetValue("DocNum", 0), Nothing, et_WarningLevel.wl_Success)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Exceptions are not re-thrown here, unlike in the Z23 creators. The event is
            ' cancelled, the exception text goes to SetError, and ErrorID keeps its earlier value.
            BubbleEvent = False
            Me.SetError("M0110", ex.ToString, Nothing, Nothing)
        Finally
            ' Only the last task object is still held at this point; earlier ones were released
            ' when the next row replaced them.
            If Not loTskBs Is Nothing Then
                loTskBs.ReleaseObject()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Declares this record's request entry, request line and item for the queries above, which
    ''' read them from the record itself: before an add it is not in [@Q0110] yet.
    ''' </summary>
    Private Function RecordDeclare() As String
        ' Both numbers go through TryParse, so only integers enter the SQL text, and a blank value
        ' becomes 0, which matches no request line. The item code has its single quotes doubled,
        ' so A'B becomes 'A''B'. vbCrLf separates the declare statement from the select that
        ' follows.
        Dim loDag As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_First)
        Dim liApQcEntry, liApQcLine As Integer
        Integer.TryParse(loDag.GetValue("U_ApQcEntry", 0), liApQcEntry)
        Integer.TryParse(loDag.GetValue("U_ApQcLine", 0), liApQcLine)
        Return String.Format("declare @ApQcEntry int = {0}, @ApQcLine int = {1}, @ItemCode nvarchar(50) = '{2}'", liApQcEntry, liApQcLine, Replace(loDag.GetValue("U_ItemCode", 0), "'", "''")) & vbCrLf
    End Function

    ''' <summary>
    ''' Reuses the table if one with this ID is already registered on the business object, and adds
    ''' a new one otherwise. Both Z23 creators use "Q0_Sql" and remove it again in Finally.
    ''' </summary>
    Private Function GetDataTable(ByVal lsUid As String) As boUDOExt.DataTable

        If Me.MyBusinessObject.DataTables.Exists(lsUid) Then
            Return Me.MyBusinessObject.DataTables.Item(lsUid)
        Else
            Return Me.MyBusinessObject.DataTables.Add(lsUid)
        End If

    End Function

    ''' <summary>
    ''' Same dispatch as the add handler. Repeated saves are kept from duplicating documents by the
    ''' U_DlEntry and U_TskEntry checks inside the creators.
    ''' </summary>
    Private Sub Q0110_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles Me.OnUpdate
        Dim lsUpType, lsBsType As String
        If BeforeAction Then
            Dim loDag As DataAccessGate = Me.MyBusinessObject.GetDAG(et_ArrayOffset.am_First)
            lsUpType = loDag.GetValue("U_UpType", 0)
            lsBsType = loDag.GetValue("U_BsType", 0)

            If lsUpType = "1" Then
                CreateQcTaskDocs(BubbleEvent, ErrorID)
            ElseIf lsUpType = "2" Then
                If lsBsType = "B3150" Then
                    CreateZ23DocType2(BubbleEvent, ErrorID)
                Else
                    CreateZ23DocType1(BubbleEvent, ErrorID)
                End If
            End If
        End If

    End Sub

End Class
