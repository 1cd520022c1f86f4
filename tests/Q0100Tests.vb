''' <summary>Job 4: inspection records from a request, with the plan lookup it rests on.</summary>
Public Class Q0100Tests
    Inherits JobTest

    Private Const Plans As String = "
        insert into [@Q0191] (U_Code, U_QcPlan, U_QcName, U_QcVer, U_QcCode) values ('-1', 'P10', 'N10', 'V10', 'Q10'), ('T', 'P11', 'N11', 'V11', 'Q11');
        insert into [@Q0181] (Code, U_QcType, U_QcPlan, U_QcName, U_QcVer, U_QcCode) values
            ('I12', '-1', 'P12', 'N12', 'V12', 'Q12'), ('I13', '-1', 'P12', 'N12', 'V12', 'Q12'), ('I13', 'T', 'P13', 'N13', 'V13', 'Q13'),
            ('I14', '-1', 'P12', 'N12', 'V12', 'Q12'), ('I15', '-1', 'P12', 'N12', 'V12', 'Q12'), ('I15', 'T', 'P13', 'N13', 'V13', 'Q13');
        insert into [@Q0182] (Code, U_ItemVer, U_QcType, U_QcPlan, U_QcName, U_QcVer, U_QcCode) values
            ('I14', 'A', '-1', 'P14', 'N14', 'V14', 'Q14'), ('I14', 'B', 'T', 'P15', 'N15', 'V15', 'Q15'),
            ('I15', 'A', '-1', 'P14', 'N14', 'V14', 'Q14'), ('I15', 'A', 'T', 'P15', '', 'V15', 'Q15'), ('I16', 'A', 'T', 'P15', 'N15', 'V15', 'Q15');"

    ''' <summary>
    ''' One JSON row for table 12, with U_OpenQcQty set equal to U_QcQty, so a line with a positive
    ''' quantity stays open after its record is made.
    ''' </summary>
    Private Function Line(ByVal lsItem As String, ByVal lsVer As String, ByVal lsQty As String) As String
        Return "{'U_ItemCode':'" & lsItem & "','U_ItemVer':'" & lsVer & "','U_QcQty':'" & lsQty & "','U_OpenQcQty':'" & lsQty & "'}"
    End Function

    ''' <summary>
    ''' Adds a request with the given type on branch 2, then saves it again with U_UpType 1 to make
    ''' the records. Returns the second save's result; that update takes DocEntry as its key.
    ''' </summary>
    Private Function CreateRecords(ByVal lsQcType As String, ByVal ParamArray laLines() As String) As Integer
        Assert.Equal(0, Save("{'object':'Q0100','action':'add','dags':{'1':[{'U_QcType':'" & lsQcType & "','U_BPLId':'2'}],'12':[" & String.Join(",", laLines) & "]}}"))
        Return Save("{'object':'Q0100','action':'update','key':'" & DocEntry & "','dags':{'1':[{'U_UpType':'1'}]}}")
    End Function

    <Fact>
    Public Sub Job4_OneRecordPerLineWithQuantity()
        ' The default plan QD lists its process rows as step 20 then step 10, so the expected rows
        ' below show the copies reordered.
        Sql("insert into [@Q0191] (U_Code, U_QcPlan, U_QcName, U_QcVer, U_QcCode) values ('-1', 'PD', 'Default', 'V0', 'QD');
             insert into [@Q0081] values ('QD', 1, 20, 'PC20', 'WC', 'step 20', 'Y', 'Y', 'N', 'N', 'S'), ('QD', 2, 10, 'PC10', 'WC', 'step 10', 'Y', 'Y', 'N', 'N', 'S');
             insert into [@Q0082] values ('QD', 1, 20, 'C2', 'Width', 'Y', 'N', null, 'x', 'S'), ('QD', 2, 10, 'C1', 'Length', 'Y', 'Y', 1.5, 2.5, 'S');
             insert into [@Q0083] values ('QD', 1, 'S1', 'SP1', 10, 'T', 'N', 2, 10, 'PC10', 'step 10', 'C1', 'Length'), ('QD', 2, 'S2', 'SP2', 5, 'T', 'N', 1, 20, 'PC20', 'step 20', '', '');")
        ' Three lines: I1 version A with 10, I3 with 4, and I2 with 0. Only the first two get a
        ' record, each with type 1, branch 2 and the '-1' default plan.
        Assert.Equal(0, CreateRecords("1", Line("I1", "A", "10"), Line("I3", "", "4"), Line("I2", "", "0")))
        Assert.Equal({"1|1|1|I1|A|10|1|2|PD|V0|QD|Default", "2|1|2|I3||4|1|2|PD|V0|QD|Default"},
                     Rows("select DocEntry, U_ApQcEntry, U_ApQcLine, U_ItemCode, U_ItemVer, U_QcQty, U_QcType, U_BPLId, U_QcPlan, U_QcVer, U_QcCode, U_QcName from [@Q0110]"))
        ' Process rows are copied in step order, so LineId 1 takes step 10 even though it is the
        ' second row in [@Q0081].
        Assert.Equal({"1|10|PC10", "2|20|PC20"}, Rows("select LineId, U_PcsNo, U_PcsCode from [@Q0112] where DocEntry = 1"))
        ' Characteristics follow the same step order; C2's null lower limit and its 'x' upper
        ' limit both read 0.
        Assert.Equal({"1|10|C1|1.5|2.5", "2|20|C2|0|0"}, Rows("select LineId, U_PcsNo, U_CharCode, U_LowLimit, U_UpLimit from [@Q0113] where DocEntry = 1"))
        ' Sampling rows come out by U_Level: S2 (level 1, step 20) first, then S1 (level 2, step
        ' 10).
        Assert.Equal({"1|1|20|S2", "2|2|10|S1"}, Rows("select LineId, U_Level, U_PcsNo, U_SamplName from [@Q0117] where DocEntry = 1"))
        Assert.Equal({"1|1|1|0|N", "2|2|2|0|N", "3|||0|N"}, Rows("select LineId, U_QcEntry, U_QcNum, U_QcQty, U_CreateQc from [@Q0101]"))
        ' Each U_OpenQcQty still equals its quantity, so the request stays open; compare the next
        ' test.
        Assert.Equal("O", Value("select Status from [@Q0100]"))
        ' One success message per record, each led by S, the letter of et_WL_Success.
        Assert.Equal({"S Q0100001 成功创建质检单：1", "S Q0100001 成功创建质检单：2"}, Messages)
    End Sub

    <Fact>
    Public Sub Job4_RequestClosesWhenNoLineIsOpen()
        Sql("insert into [@Q0191] (U_Code, U_QcCode) values ('-1', 'QD')")
        ' I1 has nothing open and I2 has no quantity at all, so no line is left open after the
        ' update.
        Assert.Equal(0, Save("{'object':'Q0100','action':'add','dags':{'12':[{'U_ItemCode':'I1','U_QcQty':'5','U_OpenQcQty':'0'},{'U_ItemCode':'I2','U_QcQty':'0'}]}}"))
        Assert.Equal(0, Save("{'object':'Q0100','action':'update','key':'1','dags':{'1':[{'U_UpType':'1'}]}}"))
        ' With no open line the request closes, and U_UpType is reset to 0.
        Assert.Equal("C|0", Value("select Status, U_UpType from [@Q0100]"))
    End Sub

    <Fact>
    Public Sub PlanLookupTakesTheMostSpecificLevelColumnByColumn()
        Sql(Plans)
        ' I13 has item rows for both '-1' and 'T', and the 'T' row wins (P13); I12 has only its
        ' '-1' item row, which gives P12.
        Assert.Equal(0, CreateRecords("T", Line("I15", "A", "1"), Line("I14", "A", "1"), Line("I13", "A", "1"), Line("I12", "A", "1"),
                                      Line("I16", "A", "1"), Line("I14", "B", "1")))
        ' I15: version and type, its blank name from the next level; I16 has no '-1' item row, so its
        ' version rows are not reached; I14 B: a version row of the type counts only with the item row.
        Assert.Equal({"I15|P15|N14|Q15", "I14|P14|N14|Q14", "I13|P13|N13|Q13", "I12|P12|N12|Q12", "I16|P11|N11|Q11", "I14|P15|N15|Q15"},
                     Rows("select U_ItemCode, U_QcPlan, U_QcName, U_QcCode from [@Q0110] order by DocEntry"))
        ' No row at any level names type Z, so I1 falls back to the '-1' row of [@Q0191] (P10,
        ' Q10).
        Assert.Equal(0, CreateRecords("Z", Line("I1", "", "1")))
        ' DocEntry 7 follows the six records made above.
        Assert.Equal("I1|P10|Q10", Value("select U_ItemCode, U_QcPlan, U_QcCode from [@Q0110] where DocEntry = 7"))
    End Sub

    <Fact>
    Public Sub WithoutADefaultRowTheRecordHasNoPlan()
        ' With no plan rows at all, the record is still created and the save returns 0.
        Assert.Equal(0, CreateRecords("T", Line("I1", "", "1")))
        Assert.Equal("I1", Value("select U_ItemCode from [@Q0110]"))
        Assert.Equal("0", Value("select count(*) from pragma_table_info('@Q0110') where name in ('U_QcPlan', 'U_QcCode')"))
    End Sub

    <Fact>
    Public Sub PlanWithoutCodeStopsTheRunAtThatLine()
        ' The default row has a plan but an empty code, while I1 has its own item row with code
        ' QI1.
        Sql("insert into [@Q0191] (U_Code, U_QcPlan, U_QcCode) values ('-1', 'PD', '');
             insert into [@Q0181] (Code, U_QcType, U_QcCode) values ('I1', '-1', 'QI1')")
        Assert.Equal(-10, CreateRecords("X", Line("I1", "", "1"), Line("I2", "", "1"), Line("I1", "", "1")))
        Assert.Equal("E Q0100002 创建质检单失败！第2行物料未维护质检方案！", Messages.Last())
        Assert.Equal("0", Value("select count(*) from [@Q0110]"))
    End Sub
End Class
