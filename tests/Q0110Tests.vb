''' <summary>Jobs 7 to 9: tasks and nonconforming handling from an inspection record.</summary>
Public Class Q0110Tests
    Inherits JobTest

    <Fact>
    Public Sub Job7_OneTaskPerOpenProcessRow()
        ' The process rows in table 15 are step 10 with a code and date, step 20 already linked to
        ' task 9, step 0, and step 30.
        Assert.Equal(0, Save("{'object':'Q0110','action':'add','dags':{'1':[{'U_UpType':'1','U_QcCode':'QP1','U_QcPlan':'P1','U_ItemCode':'I1','U_QcQty':'10','U_QcType':'1','U_BPLId':'1','U_Uom':'PCS'}],
            '15':[{'U_PcsNo':'10','U_PcsCode':'PC10','U_PSDate':'20261220'},{'U_PcsNo':'20','U_TskEntry':'9'},{'U_PcsNo':'0'},{'U_PcsNo':'30','U_PcsCode':'PC30'}],
            '14':[{'U_PcsNo':'20','U_CharCode':'C0'},{'U_PcsNo':'10','U_CharCode':'C1','U_Judge':'Y','U_LowLimit':'1.5','U_UpLimit':'x'},{'U_PcsNo':'10','U_CharCode':'C2','U_Judge':'N','U_LowLimit':'3'}],
            '18':[{'U_PcsNo':'10','U_Level':'2','U_SamplPlan':'SP1','U_CusSql':'q'},{'U_PcsNo':'20','U_Level':'1'}]}}"))
        ' Only steps 10 and 30 get tasks, because step 20 is already linked and step 0 gets none.
        ' Each task copies the record's item, U_Uom as U_Unit, quantity, code and type, with
        ' U_BsType Q0110.
        Assert.Equal({"1|10|PC10|20261220|I1|PCS|10|Q0110|0|QP1|1", "2|30|PC30||I1|PCS|10|Q0110|0|QP1|1"},
                     Rows("select DocEntry, U_PcsNo, U_PcsCode, ifnull(U_FromDate, ''), U_ItemCode, U_Unit, U_QcQty, U_BsType, U_BsEntry, U_QcCode, U_QcType from [@Q0140]"))
        ' Only task 1 (step 10) gets characteristics, since C0 belongs to step 20. Limits appear
        ' only where U_Judge is Y: C1 keeps 1.5 and its 'x' reads 0, while C2's given 3 is left
        ' empty.
        Assert.Equal({"1|1|C1|Y|1.5|0", "1|2|C2|N||"}, Rows("select DocEntry, LineId, U_CharCode, U_Judge, U_LowLimit, U_UpLimit from [@Q0141]"))
        ' Only step 10's sampling row reaches task 1; the step 20 row has no task to go to.
        Assert.Equal({"1|1|2|SP1|q"}, Rows("select DocEntry, LineId, U_Level, U_SamplPlan, U_CusSql from [@Q0143]"))
        ' Process rows 1 and 4 now point at tasks 1 and 2. Row 2 keeps its 9 with no number, and
        ' row 3 (step 0) gets nothing.
        Assert.Equal({"1|1|1", "2|9|", "3||", "4|2|2"}, Rows("select LineId, U_TskEntry, U_TskNum from [@Q0114]"))
        ' Saving again creates no second task for linked rows.
        Assert.Equal(0, Save("{'object':'Q0110','action':'update','key':'1','dags':{'1':[{'U_UpType':'1'}]}}"))
        ' The rows linked by the first save are skipped, so the task count stays at 2.
        Assert.Equal(2, Rows("select * from [@Q0140]").Count)
    End Sub

    <Fact>
    Public Sub Job8_DefectsGiveNonconformingHandlingByLineSourceType()
        Sql("insert into OITM values ('I1', 'Item 1', 'PCS');
             insert into [@Q0101] (DocEntry, LineId, U_BsType, U_BsEntry, U_BsLine, U_PcsNo, U_PcsCode, U_PcsDesp) values
                (1, 1, 'M0320', 4, 2, 20, 'PC20', 'step 20'), (1, 2, 'M0360', 4, 2, 30, 'PC30', 'step 30'),
                (1, 3, 'M0340', 4, 2, 40, 'PC40', 'step 40'), (1, 4, 'B3060', 4, 2, 50, 'PC50', 'step 50');
             insert into [@M0321] values (4, 2, 'M0320', 3, 30); insert into [@M0361] values (4, 2, 'M0360', 5, 50);
             insert into [@M0341] values (4, 2, 'M0340', 6, 60);
             insert into [@M0120] (DocEntry, DocNum, U_BOMVer, U_BOMVerN) values (3, 30, 'B3', 'BOM 3'), (5, 50, 'B5', 'BOM 5'), (6, 60, 'B6', 'BOM 6');")
        Dim laTypes() As String = {"M0320", "M0360", "M0340", "B3060"}
        For i As Integer = 1 To 4
            ' Record i is added for request line i and then updated with U_UpType 2 and a defect
            ' quantity of i.
            Assert.Equal(0, Save("{'object':'Q0110','action':'add','dags':{'1':[{'U_ApQcEntry':'1','U_ApQcLine':'" & i & "','U_ItemCode':'I1','U_ItemName':'Item 1','U_BsType':'" & laTypes(i - 1) & "','U_BPLId':'1'}]}}"))
            Assert.Equal(0, Save("{'object':'Q0110','action':'update','key':'" & i & "','dags':{'1':[{'U_UpType':'2','U_DefectQty':'" & i & "'}]}}"))
        Next
        ' Each handling document has U_DocType 1, takes record i as its U_BsEntry and U_BsNum, and
        ' copies the line's source type into U_SourType.
        Assert.Equal({"1|1|1|1|Q0110|M0320|I1", "2|1|2|2|Q0110|M0360|I1", "3|1|3|3|Q0110|M0340|I1", "4|1|4|4|Q0110|B3060|I1"},
                     Rows("select DocEntry, U_DocType, U_BsEntry, U_BsNum, U_BsType, U_SourType, U_ItemCode from [@Q0210]"))
        ' U_Quantity is the defect quantity i, and U_LineNo is 10. Work order and BOM come through
        ' the source table and [@M0120]; the B3060 line leaves them empty. Step data comes from
        ' the request line and the unit from OITM.
        Assert.Equal({"1|10|1|3|30|B3|BOM 3|20|PC20|step 20|PCS", "2|10|2|5|50|B5|BOM 5|30|PC30|step 30|PCS",
                      "3|10|3|6|60|B6|BOM 6|40|PC40|step 40|PCS", "4|10|4|||||50|PC50|step 50|PCS"},
                     Rows("select DocEntry, U_LineNo, U_Quantity, U_WoEntry, U_WoNum, U_BOMVer, U_BOMVerN, U_PcsNo, U_PcsCode, U_PcsName, U_Unit from [@Q0211]"))
        ' Each record stores the entry and number of its handling document.
        Assert.Equal({"1|1|1", "2|2|2", "3|3|3", "4|4|4"}, Rows("select DocEntry, U_DlEntry, U_DlNum from [@Q0110]"))
        ' No defect quantity, or a record already linked, no document.
        Assert.Equal(0, Save("{'object':'Q0110','action':'update','key':'1','dags':{'1':[{'U_UpType':'2','U_DefectQty':'0'}]}}"))
        ' Record 2 already has a handling document, so a new defect quantity adds none.
        Assert.Equal(0, Save("{'object':'Q0110','action':'update','key':'2','dags':{'1':[{'U_UpType':'2','U_DefectQty':'5'}]}}"))
        ' Neither the zero quantity nor the linked record adds a document; four remain.
        Assert.Equal(4, Rows("select * from [@Q0210]").Count)
        ' A record added with type 2 reads its request line before it is saved.
        Assert.Equal(0, Save("{'object':'Q0110','action':'add','dags':{'1':[{'U_ApQcEntry':'1','U_ApQcLine':'1','U_ItemCode':'I1','U_BsType':'M0320','U_UpType':'2','U_DefectQty':'7'}]}}"))
        ' Document 5 takes quantity 7, with work order 3 and BOM B3 through the M0320 line,
        ' although the record was added and linked in one save.
        Assert.Equal("5|7|3|B3|20|PCS", Value("select DocEntry, U_Quantity, U_WoEntry, U_BOMVer, U_PcsNo, U_Unit from [@Q0211] where DocEntry = 5"))
    End Sub

    <Fact>
    Public Sub Job9_GoodsReceiptDefectsGiveTypeTwoWithTheSupplier()
        Sql("insert into OITM values ('I1', 'Item 1', 'PCS');
             insert into [@Q0101] (DocEntry, LineId, U_BsType, U_CardCode, U_CardName) values (1, 1, 'B3150', 'V1', 'Vendor 1');")
        ' This add is not asserted; only the update below is checked.
        Save("{'object':'Q0110','action':'add','dags':{'1':[{'U_ApQcEntry':'1','U_ApQcLine':'1','U_ItemCode':'I1','U_ItemName':'Item 1','U_BsType':'B3150','U_BPLId':'1'}]}}")
        Assert.Equal(0, Save("{'object':'Q0110','action':'update','key':'1','dags':{'1':[{'U_UpType':'2','U_DefectQty':'3'}]}}"))
        ' A B3150 line gives U_DocType 2, where the lines above gave 1.
        Assert.Equal("1|2|B3150|Q0110|1", Value("select DocEntry, U_DocType, U_SourType, U_BsType, U_BsEntry from [@Q0210]"))
        ' The [@Q0214] row has U_ItemNo 10 and takes its supplier from the request line rather
        ' than from the record.
        Assert.Equal({"1|I1|10|3|PCS|V1|Vendor 1"}, Rows("select DocEntry, U_ItemCode, U_ItemNo, U_Quantity, U_Unit, U_CardCode, U_CardName from [@Q0214]"))
        Assert.Equal("1|1", Value("select U_DlEntry, U_DlNum from [@Q0110]"))
        ' A second defect update on the linked record adds no document, so the count below stays
        ' at 1.
        Assert.Equal(0, Save("{'object':'Q0110','action':'update','key':'1','dags':{'1':[{'U_UpType':'2','U_DefectQty':'3'}]}}"))
        Assert.Equal(1, Rows("select * from [@Q0210]").Count)
    End Sub
End Class
