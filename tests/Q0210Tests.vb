''' <summary>Jobs 14 to 16: deductions, work orders and return requests from nonconforming handling.</summary>
Public Class Q0210Tests
    Inherits JobTest

    ''' <summary>Type 1 handling: lines of offset 13 from two suppliers, rework lines with work orders, batch rows.</summary>
    Private Sub AddHandling(Optional ByVal lsDocType As String = "1")
        Assert.Equal(0, Save("{'object':'Q0210','action':'add','dags':{'1':[{'U_DocType':'" & lsDocType & "','U_BPLId':'1'}],
            '12':[{'U_WoEntry':'3','U_Quantity':'4','U_DealType':'R'},{'U_WoEntry':'3','U_Quantity':'0','U_DealType':'R'},{'U_WoEntry':'3','U_Quantity':'2','U_DealType':'F'},{'U_WoEntry':'','U_Quantity':'2','U_DealType':'R'}],
            '13':[{'U_DealType':'F','U_ItemCode':'I1','U_CardCode':'V2','U_CardName':'Vendor 2','U_LineTotal':'100'},
                  {'U_DealType':'F','U_ItemCode':'I2','U_CardCode':'V1','U_CardName':'Vendor 1','U_LineTotal':'50'},
                  {'U_DealType':'F','U_ItemCode':'I3','U_CardCode':'V2','U_LineTotal':'30.5'},
                  {'U_DealType':'R','U_ItemCode':'I4','U_ItemName':'Item 4','U_CardCode':'V1','U_CardName':'Vendor 1','U_LineTotal':'70','U_Quantity':'6','U_ItemNo':'5'},
                  {'U_DealType':'F','U_ItemCode':'','U_CardCode':'V1','U_LineTotal':'70'},
                  {'U_DealType':'F','U_ItemCode':'I6','U_CardCode':'V1','U_LineTotal':'0'},
                  {'U_DealType':'R','U_ItemCode':'I5','U_CardCode':'V3','U_Quantity':'2','U_ItemNo':'7'},
                  {'U_DealType':'R','U_ItemCode':'I7','U_CardCode':'V1','U_Quantity':'1'}],
            '16':[{'U_ItemNo':'5','U_DistNumb':'L1','U_Qty':'4'},{'U_ItemNo':'7','U_DistNumb':'L2','U_Qty':'2'},{'U_ItemNo':'5','U_DistNumb':'L3','U_Qty':'2'},{'U_ItemNo':'0','U_DistNumb':'L9'}]}}"))
    End Sub

    ''' <summary>
    ''' U_UpType picks the job on update of record 1: 1 for deductions, 2 for work orders, 3 for
    ''' return requests. Save's result is 0 on success and -10 when refused.
    ''' </summary>
    Private Function Act(ByVal lsUpType As String) As Integer
        Return Save("{'object':'Q0210','action':'update','key':'1','dags':{'1':[{'U_UpType':'" & lsUpType & "'}]}}")
    End Function

    <Fact>
    Public Sub Job14_OneDeductionPerSupplierOverItsLines()
        AddHandling()
        Assert.Equal(0, Act("1"))
        Assert.Equal({"1|V1|Vendor 1|50|1|Q0210|1|O|0", "2|V2|Vendor 2|130.5|1|Q0210|1|O|0"},
                     Rows("select DocEntry, U_CardCode, U_CardName, U_DocTotal, U_OrdType, U_BsType, U_BsEntry, Status, U_OpenTotal from [@Z23040]"))
        Assert.Equal({"1|2|Z23040", "2|1|Z23040", "3|2|Z23040", "4||", "5||", "6||", "7||", "8||"},
                     Rows("select LineId, ifnull(U_ToEntry, ''), ifnull(U_ToType, '') from [@Q0212]"))
        ' The job sets its done flag and resets the update type to 0 so it does not run again.
        Assert.Equal("Y|0", Value("select U_IsCreateDe, U_UpType from [@Q0210]"))
    End Sub

    <Fact>
    Public Sub UnknownDocumentTypeStopsTheUpdate()
        AddHandling("3")
        Assert.Equal(-10, Act("1"))
        Assert.Equal("E Q0210001 单据类型有误！", Messages.Last())
        Assert.Equal(-10, Act("3"))
        Assert.Equal("E Q0210001 单据类型有误！", Messages.Last())
        ' Checking sqlite_master shows the target tables were never even created, not merely left
        ' empty.
        Assert.Empty(Rows("select name from sqlite_master where name in ('@Z23040', '@B3070')"))
    End Sub

    <Fact>
    Public Sub Job15_OneWorkOrderPerReworkLine()
        ' The BOM rows are inserted out of item-number order, with an F9 row that must be ignored.
        ' Two route versions share code R1, and RT1's steps are inserted with LineId 2 first.
        Sql("insert into [@M0120] (DocEntry, DocNum, U_DueDate, U_ItemCode, U_ItemName, U_ItemVer, U_RouteCode, U_RouteVer, U_Uom, U_QC)
                values (3, 30, '20261231', 'F1', 'Finished 1', 'A', 'R1', 'V1', 'PCS', 'Y');
             insert into M0_ItemBom (U_FatherCode, U_FatherVer, U_ItemNo, U_ItemCode, U_BaseQty, U_Uom)
                values ('F1', 'A', 20, 'C2', 0.5, 'KG'), ('F1', 'A', 10, 'C1', 2, 'PCS'), ('F9', 'A', 10, 'X', 1, 'PCS');
             insert into [@M0090] (Code, U_Code, U_Version) values ('RT1', 'R1', 'V1'), ('RT2', 'R1', 'V2');
             insert into [@M0091] (Code, LineId, U_PcsNo, U_PcsCode, U_PcsIBsQty, U_WorkShop, U_CpType, U_CpQty, U_PreLineIds, U_NxtLineIds) values
                ('RT1', 2, 20, 'PC20', 1, 'WS2', 'B', 5, '1', ''), ('RT1', 1, 10, 'PC10', 2, 'WS1', 'A', 3, '', '2'), ('RT2', 1, 10, 'PX', 1, '', '', 0, '', '');")
        AddHandling()
        Assert.Equal(0, Act("2"))
        ' Row 3 has a null Status, so the whole concatenation is null and the ifnull fallback
        ' yields "|F1|R1". New order 4 copies item, route, versions, due date, unit and QC flag
        ' from order 3, takes quantity 4 from the handling line and branch 1 from the header.
        Assert.Equal({"3|30||F1|R1", "4|4|1|F1|R1|3|4|1|20261231|Finished 1|A|V1|PCS|Y"},
                     Rows("select DocEntry, DocNum, ifnull(Status || '|' || U_ItemCode || '|' || U_RouteCode || '|' || U_Type || '|' || U_Quantity || '|' || U_BPLId || '|' || U_DueDate || '|' || U_ItemName || '|' || U_ItemVer || '|' || U_RouteVer || '|' || U_Uom || '|' || U_QC, '|' || U_ItemCode || '|' || U_RouteCode) from [@M0120]"))
        ' Components come ordered by item number, each at base quantity × 4: C1 2×4=8, C2 0.5×4=2.
        ' F9's component is not copied.
        Assert.Equal({"1|10|C1|2|8|PCS", "2|20|C2|0.5|2|KG"}, Rows("select LineId, U_ItemNo, U_ItemCode, U_BaseQty, U_Quantity, U_Uom from [@M0121] where DocEntry = 4"))
        ' Only RT1's steps are copied, because its version matches V1, and they are ordered by
        ' step number. WIP quantity is the step base quantity × 4: 2×4=8 and 1×4=4.
        Assert.Equal({"1|R1|V1|10|PC10|8|WS1|A|3||2", "2|R1|V1|20|PC20|4|WS2|B|5|1|"},
                     Rows("select LineId, U_RouteCode, U_RouteVer, U_PcsNo, U_PcsCode, U_WIPQty, U_WorkShop, U_CpType, U_CpQty, ifnull(U_PreLineIds, ''), ifnull(U_NxtLineIds, '') from [@M0122] where DocEntry = 4"))
        Assert.Equal({"1|4|4", "2||", "3||", "4||"}, Rows("select LineId, ifnull(U_NewEntry, ''), ifnull(U_NewNum, '') from [@Q0211]"))
        Assert.Equal("Y", Value("select U_IsCreateRe from [@Q0210]"))
        ' A fractional quantity under a culture with a decimal comma explodes the bill for that quantity.
        Assert.Equal({0, 0}, SaveUnder("de-DE", "{'object':'Q0210','action':'add','dags':{'12':[{'U_WoEntry':'3','U_Quantity':'1,5','U_DealType':'R'}]}}",
                                       "{'object':'Q0210','action':'update','key':'2','dags':{'1':[{'U_UpType':'2'}]}}"))
        ' "1,5" is read as 1.5, so C1 is 2×1.5=3 and C2 is 0.5×1.5=0.75, shown with the culture's
        ' comma. The second handling is key 2 and its order is DocEntry 5.
        Assert.Equal({"C1|3", "C2|0,75"}, Rows("select U_ItemCode, U_Quantity from [@M0121] where DocEntry = 5"))
    End Sub

    <Fact>
    Public Sub Job16_OneReturnRequestPerSupplierWithItsBatches()
        AddHandling()
        Assert.Equal(0, Act("3"))
        Assert.Equal({"1|V1|Vendor 1|1|O", "2|V3||1|O"}, Rows("select DocEntry, U_CardCode, ifnull(U_CardName, ''), U_BPLId, Status from [@B3070]"))
        ' Open and return quantities both take the line quantity, every line gets warehouse 01,
        ' and the description comes from U_ItemName where present.
        Assert.Equal({"1|1|I4|Item 4|6|6|01", "1|2|I7||1|1|01", "2|1|I5||2|2|01"},
                     Rows("select DocEntry, LineId, U_ItemCode, ifnull(U_Descr, ''), U_OpenQty, U_RtQty, U_WhsCode from [@B3071]"))
        ' Batches follow their request line through U_ItemNo. I7 has no item number, so it gets
        ' none.
        Assert.Equal({"1|1|1|L1|4", "1|2|1|L3|2", "2|1|1|L2|2"}, Rows("select DocEntry, LineId, U_BsLine, U_DistNumb, U_Qty from [@B3072]"))
        Assert.Equal({"4|1|1|1|B3070", "7|2|2|1|B3070", "8|1|1|2|B3070"},
                     Rows("select LineId, U_ToEntry, U_ToNum, U_ToLine, U_ToType from [@Q0212] where U_ToType is not null"))
        Assert.Equal("Y", Value("select U_IsCreatePur from [@Q0210]"))
    End Sub
End Class
