''' <summary>Jobs 17 to 21: requests and tasks from other modules' documents.</summary>
Public Class Q0ETests
    Inherits JobTest

    ''' <summary>
    ''' xUnit builds the class anew for each fact, so every fact starts from this seed. Route RT1
    ''' carries the QC plan. Step 10 makes semi-finished S1 (BOM version B1, unit EA) and has two QC
    ''' characteristics. Step 20 is a stock-in step with no semi item. The Q0192 rows pair M0320
    ''' with type P and B3180 with type O, the QC types seen later.
    ''' </summary>
    Public Sub New()
        Sql("insert into OITM values ('F1', 'Finished 1', 'PCS'), ('S1', 'Semi 1', 'PCS');
             insert into [@M0120] (DocEntry, DocNum, U_ItemCode, U_RouteCode, U_RouteVer) values (3, 30, 'F1', 'R1', 'V1');
             insert into [@M0090] (Code, U_Code, U_Version, U_Q0_QcCode, U_Q0_QcPlan, U_Q0_QcName, U_Q0_QcVer) values ('RT1', 'R1', 'V1', 'QR1', 'PR1', 'Route plan', 'V1');
             insert into [@M0091] (Code, LineId, U_PcsNo, U_WorkShop, U_StockIn, U_SFItem, U_SFBOMVer, U_SFUom, U_Q0_PcsNo, U_Q0_PcsCode, U_Q0_PcsDesp) values
                ('RT1', 1, 10, 'WS1', 'N', 'S1', 'B1', 'EA', 10, 'PC10', 'Cut'), ('RT1', 2, 20, 'WS2', 'Y', null, null, null, 20, 'PC20', 'Paint');
             insert into [@M0241] values ('S1', 'B1', 'SV1', 'Semi ver 1');
             insert into [@M009EQ001] values ('RT1', 1, 10, 'C1', 'Length', 'Y', 1, 2), ('RT1', 2, 10, 'C2', 'Width', 'N', null, null);
             insert into [@Q0192] values ('Q0', 'M0320', 'P'), ('Q0', 'B3180', 'O');")
    End Sub

    ''' <summary>
    ''' Each line string is appended after a template for work order 3 on route R1/V1 with a
    ''' self-check pass quantity of 0. A line repeating U_SQCPassQty expects its own value, such as
    ''' 4, to take effect.
    ''' </summary>
    Private Function Feedback(ByVal lsFbType As String, ByVal lsUpType As String, ByVal ParamArray laLines() As String) As Integer
        Assert.Equal(0, Save("{'object':'M0320','action':'add','dags':{'1':[{'U_FbType':'" & lsFbType & "','U_BPLId':'1'}],'12':[" &
                             String.Join(",", laLines.Select(Function(l) "{'U_ItemCode':'F1','U_ItemName':'Finished 1','U_SQCPassQty':'0','U_WoEntry':'3','U_RouteCode':'R1','U_RouteVer':'V1'," & l & "}")) & "]}}"))
        ' The update targets the feedback just added, through DocEntry, and returns Save's result
        ' so callers can expect 0, -1 or -10.
        Return Save("{'object':'M0320','action':'update','key':'" & DocEntry & "','dags':{'1':[{'U_UpType':'" & lsUpType & "'}]}}")
    End Function

    <Fact>
    Public Sub Job17_RequestFromQualifyingFeedbackLines()
        Assert.Equal(0, Feedback("2", "Q0_CrApQc", "'U_Qc':'Y','U_PassQty':'12','U_PcsNo':'10','U_WIPUom':'PCS'", "'U_Qc':'N','U_PassQty':'5'",
                                 "'U_Qc':'Y','U_PassQty':'6','U_SQCPassQty':'4','U_SQC':'Y','U_PcsNo':'20','U_StockIn':'Y','U_StInType':'2'"))
        Assert.Equal("1|M0320|1", Value("select DocEntry, U_BsType, U_BPLId from [@Q0100]"))
        Assert.Equal({"1|F1|12|12|PCS|M0320|1|1|10|WS2", "3|F1|4|4||M0320|1|3|20|WS2"},
                     Rows("select LineId, U_ItemCode, U_ApQcQty, U_OpenQcQty, ifnull(U_Uom, ''), U_BsType, U_BsEntry, U_BsLine, U_PcsNo, U_WorkShop from [@Q0101]"))
        ' The update type is cleared once the request exists.
        Assert.Equal("", Value("select U_UpType from [@M0320]"))
    End Sub

    <Fact>
    Public Sub StockInRulesDecideWhichLinesGetARequest()
        ' Feedback type 1 applies the stock-in type rule to every line: type 1 needs a receipt, type 2
        ' must have none, an empty type fails, any other passes. Lines 7 to 9 fail the general checks.
        Assert.Equal(0, Feedback("1", "Q0_CrApQc", "'U_Qc':'Y','U_PassQty':'1','U_StInType':'1'", "'U_Qc':'Y','U_PassQty':'2','U_StInType':'1','U_RecEntry':'5'",
                                 "'U_Qc':'Y','U_PassQty':'3','U_StInType':'2','U_RecEntry':'5'", "'U_Qc':'Y','U_PassQty':'4','U_StInType':'2'",
                                 "'U_Qc':'Y','U_PassQty':'5'", "'U_Qc':'Y','U_PassQty':'6','U_StInType':'3'",
                                 "'U_Qc':'Y','U_PassQty':'7','U_StInType':'3','U_ApQcEntry':'8'", "'U_Qc':'Y','U_PassQty':'8','U_StInType':'3','U_SQC':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'0','U_StInType':'3'"))
        Assert.Equal({"2|2", "4|4", "6|6"}, Rows("select LineId, U_ApQcQty from [@Q0101] where DocEntry = 1"))
        ' Other feedback types apply it only to stocked-in lines.
        Assert.Equal(0, Feedback("2", "Q0_CrApQc", "'U_Qc':'Y','U_PassQty':'1'", "'U_Qc':'Y','U_PassQty':'2','U_StockIn':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'3','U_StockIn':'Y','U_StInType':'1'", "'U_Qc':'Y','U_PassQty':'4','U_StockIn':'Y','U_StInType':'2'"))
        Assert.Equal({"1|1", "4|4"}, Rows("select LineId, U_ApQcQty from [@Q0101] where DocEntry = 2"))
        ' Nothing qualifying cancels the save without a document.
        Assert.Equal(-1, Feedback("2", "Q0_CrApQc", "'U_Qc':'N','U_PassQty':'1'"))
        ' The refused save adds no third request.
        Assert.Equal(2, Rows("select * from [@Q0100]").Count)
    End Sub

    <Fact>
    Public Sub Job18_TaskPerFlaggedLineFromItsRouteStep()
        Assert.Equal(0, Feedback("2", "Q0_CrQcTsk", "'U_Qc':'Y','U_PassQty':'12','U_PcsNo':'10','U_Q0_CrQcTsk':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'6','U_SQCPassQty':'4','U_SQC':'Y','U_PcsNo':'20','U_Q0_CrQcTsk':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'6','U_PcsNo':'20'"))
        ' Task 1 uses step 10's semi item S1 with version SV1, its name and unit EA, for quantity
        ' 12. Step 20 has no semi item, so task 2 falls back to F1 with unit PCS from the item
        ' master and quantity 4. Both take plan fields from the route header and type P from the
        ' M0320 mapping.
        Assert.Equal({"1|QR1|PR1|V1|Route plan|10|PC10|Cut|S1|Semi 1|SV1|Semi ver 1|EA|M0320|1|1|1|P|12",
                      "2|QR1|PR1|V1|Route plan|20|PC20|Paint|F1|Finished 1|||PCS|M0320|1|2|1|P|4"},
                     Rows("select DocEntry, U_QcCode, U_QcPlan, U_QcVer, U_QcName, U_PcsNo, U_PcsCode, U_PcsDesp, U_ItemCode, U_ItemName, ifnull(U_ItemVer, ''), ifnull(U_ItemVerN, ''), U_Unit, U_BsType, U_BsEntry, U_BsLine, U_BPLId, U_QcType, U_QcQty from [@Q0140]"))
        ' Only step 10 has characteristics, so only task 1 gets lines. An absent limit stays null.
        Assert.Equal({"1|1|C1|Length|Y|1|2", "1|2|C2|Width|N||"}, Rows("select DocEntry, LineId, U_CharCode, U_CharName, U_Judge, ifnull(U_LowLimit, ''), ifnull(U_UpLimit, '') from [@Q0141]"))
        Assert.Equal({"1|Y|N", "2|Y|N", "3||"}, Rows("select LineId, ifnull(U_Q0_QcTskCreated, ''), ifnull(U_Q0_CrQcTsk, '') from [@M0321]"))
        ' One success message per task, carrying its number.
        Assert.Equal({"S Q0E100 创建质检作业单成功，单号：1", "S Q0E100 创建质检作业单成功，单号：2"}, Messages)
    End Sub

    <Fact>
    Public Sub TaskChecksWarnAndSkipTheLine()
        ' Each line fails a different check: no QC, self-check pass 0, pass 0, and step 30 missing
        ' from the route. The save still returns 0.
        Assert.Equal(0, Feedback("2", "Q0_CrQcTsk", "'U_Qc':'N','U_PassQty':'1','U_PcsNo':'10','U_Q0_CrQcTsk':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'1','U_SQC':'Y','U_PcsNo':'10','U_Q0_CrQcTsk':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'0','U_PcsNo':'10','U_Q0_CrQcTsk':'Y'",
                                 "'U_Qc':'Y','U_PassQty':'1','U_PcsNo':'30','U_Q0_CrQcTsk':'Y'"))
        ' Feedback type 1 is refused per line rather than failing the save.
        Assert.Equal(0, Feedback("1", "Q0_CrQcTsk", "'U_Qc':'Y','U_PassQty':'1','U_PcsNo':'10','U_Q0_CrQcTsk':'Y'"))
        Assert.Equal({"W Q0E100 行1 不需要质检，不能创建质检作业单", "W Q0E100 行2 需要自检，自检合格数量为0，不能创建质检作业单",
                      "W Q0E100 行3 合格数量为0，不能创建质检作业单", "W Q0E100 行：4 没有质检工序信息，创建质检作业单失败！",
                      "W Q0E100 行1 反馈类型是生产订单，不能创建质检作业单"}, Messages)
        ' All five refusals leave the task table never created.
        Assert.Empty(Rows("select name from sqlite_master where name = '@Q0140'"))
    End Sub

    <Fact>
    Public Sub Job19_RequestFromPurchaseDocumentLines()
        Assert.Equal(0, Save("{'object':'B3060','action':'add','dags':{'1':[{'U_ReqDate':'20261201'}],'12':[{'U_ItemCode':'I1','U_Descr':'Item 1','U_ItemVer':'A','U_Spec':'s','U_RtQty':'3','U_RetDate':'20261205'},
            {'U_ItemCode':''},{'U_ItemCode':'I2','U_Q0_ApQcEntry':'9'},{'U_ItemCode':'I3','U_RtQty':'1'}]}}"))
        Assert.Equal(0, Save("{'object':'B3060','action':'update','key':'1','dags':{'1':[{'U_UpType':'Q0_CrApQc'}]}}"))
        Assert.Equal("B3060", Value("select U_BsType from [@Q0100]"))
        Assert.Equal({"1|I1|Item 1|A|s|3|3|20261201|20261205|B3060|1|1|1", "4|I3||||1|1|20261201||B3060|1|1|4"},
                     Rows("select LineId, U_ItemCode, ifnull(U_ItemName, ''), ifnull(U_ItemVer, ''), ifnull(U_Spec, ''), U_ApQcQty, U_OpenQcQty, U_MnfDate, ifnull(U_ExpDate, ''), U_BsType, U_BsEntry, U_BsNum, U_BsLine from [@Q0101]"))
        ' The success message uses code B4040 rather than a Q0E code.
        Assert.Equal({"S B4040 成功创建报检单：1"}, Messages)
        Assert.Equal("", Value("select U_UpType from [@B3060]"))
    End Sub

    Private Const Receipt As String = "'1':[{#'U_CardCode':'V1','U_CardName':'Vendor 1','U_PreRecver':'ann','U_BPLId':'1'}],
        '12':[{'LineId':'1','U_QC':'Y','U_ItemCode':'I1','U_Uom':'PCS','U_PdnQty':'10'},{'LineId':'2','U_QC':'Y','U_ItemCode':'I2','U_PdnQty':'4'},
              {'LineId':'3','U_QC':'N','U_ItemCode':'I3','U_PdnQty':'4'},{'LineId':'4','U_QC':'Y','U_ItemCode':'I4','U_PdnQty':'0'},{'LineId':'5','U_QC':'Y','U_ApQcEntry':'2','U_PdnQty':'1'}],
        '13':[{'U_PreRecLine':'2','U_DistNumber':'B1','U_Quantity':'3','U_MnfDate':'20261101'},{'U_PreRecLine':'2','U_DistNumber':'B2','U_Quantity':'1'}]"

    <Fact>
    Public Sub Job20_RequestFromGoodsReceiptLinesAndBatches()
        ' Carrying the job in the add creates request 1 at once.
        Assert.Equal(0, Save("{'object':'B3150','action':'add','dags':{" & Receipt.Replace("#", "'U_UpType':'CrApQcDoc',") & "}}"))
        ' Without the job, this add creates nothing until the update on the next line.
        Assert.Equal(0, Save("{'object':'B3150','action':'add','dags':{" & Receipt.Replace("#", "") & "}}"))
        Assert.Equal(0, Save("{'object':'B3150','action':'update','key':'2','dags':{'1':[{'U_UpType':'CrApQcDoc'}]}}"))
        Assert.Equal({"1|B3150|ann|1", "2|B3150|ann|1"}, Rows("select DocEntry, U_BsType, U_Creator, U_BPLId from [@Q0100]"))
        Assert.Equal({"1|I1||10|10|1|1|V1||PCS", "2|I2|B1|3|3|1|2|V1|20261101|", "3|I2|B2|1|1|1|2|V1||", "1|I1||10|10|2|1|V1||PCS"},
                     Rows("select LineId, U_ItemCode, ifnull(U_DistNumber, ''), U_ApQcQty, U_OpenQcQty, U_BsEntry, U_BsLine, U_CardCode, ifnull(U_MnfDate, ''), ifnull(U_Uom, '') from [@Q0101] where LineId = 1 or DocEntry = 1"))
        ' After an add and before an update the receipt quantity moves to U_ApQcQty on the saved lines.
        Dim laMoved = {"1|0|10", "2|0|4", "3|4|", "4|0|", "5|1|"}
        Assert.Equal(laMoved, Rows("select LineId, U_PdnQty, ifnull(U_ApQcQty, '') from [@B3151] where DocEntry = 1"))
        ' Receipt 2 was added without the job yet ends the same as receipt 1.
        Assert.Equal(laMoved, Rows("select LineId, U_PdnQty, ifnull(U_ApQcQty, '') from [@B3151] where DocEntry = 2"))
        ' The update type is reset to 0 on both receipts.
        Assert.Equal({"0", "0"}, Rows("select U_UpType from [@B3150]"))
        ' An update without a job still succeeds after the move.
        Assert.Equal(0, Save("{'object':'B3150','action':'update','key':'1','dags':{'1':[{'U_Remarks':'edited'}]}}"))
        ' With every quantity moved, rerunning the job finds nothing and refuses.
        Assert.Equal(-10, Save("{'object':'B3150','action':'update','key':'2','dags':{'1':[{'U_UpType':'CrApQcDoc'}]}}"))
        Assert.Equal("E Q0E120 没有可报检的行！", Messages.Last())
        Assert.Equal(2, Rows("select * from [@Q0100]").Count)
        ' An add with nothing to inspect is cancelled and stores no receipt.
        Assert.Equal(-10, Save("{'object':'B3150','action':'add','dags':{'1':[{'U_CardCode':'V3','U_UpType':'CrApQcDoc'}],'12':[{'LineId':'1','U_QC':'N','U_PdnQty':'1','U_ItemCode':'I1'}]}}"))
        ' The refused add stores no receipt 3.
        Assert.Equal({"1", "2"}, Rows("select DocEntry from [@B3150] order by DocEntry"))
    End Sub

    <Fact>
    Public Sub Job21_RequestFromOutsourcingIssueLinesAndBatches()
        Assert.Equal(0, Save("{'object':'B3180','action':'add','dags':{'1':[{'U_CardCode':'V3','U_ShipUser':'bob','U_BPLId':'1'}],
            '12':[{'LineId':'1','U_Qc':'Y','U_ItemCode':'I1','U_DlnQty':'7'},{'LineId':'2','U_Qc':'Y','U_ItemCode':'I2','U_DlnQty':'5'},{'LineId':'3','U_Qc':'N','U_ItemCode':'I3','U_DlnQty':'5'}],
            '13':[{'U_ItemLine':'2','U_DistNumber':'L1','U_Quantity':'2'},{'U_ItemLine':'2','U_DistNumber':'L2','U_Quantity':'3'}]}}"))
        Assert.Equal(0, Save("{'object':'B3180','action':'update','key':'1','dags':{'1':[{'U_UpType':'CrApQcDoc'}]}}"))
        ' The creator comes from U_ShipUser and QC type O from the B3180 mapping.
        Assert.Equal("B3180|bob|1|O", Value("select U_BsType, U_Creator, U_BPLId, U_QcType from [@Q0100]"))
        Assert.Equal({"1|I1||7|1|1|V3", "2|I2|L1|2|1|2|V3", "3|I2|L2|3|1|2|V3"},
                     Rows("select LineId, U_ItemCode, ifnull(U_DistNumber, ''), U_ApQcQty, U_BsEntry, U_BsLine, U_CardCode from [@Q0101]"))
        Assert.Equal({"1|0|7", "2|0|5", "3|5|"}, Rows("select LineId, U_DlnQty, ifnull(U_ApQcQty, '') from [@B3181]"))
        ' The update type is reset to 0.
        Assert.Equal("0", Value("select U_UpType from [@B3180]"))
    End Sub
End Class
