''' <summary>Job 11: inspection records from a batch; job 12: a task's sampling line on its record.</summary>
Public Class Q0120Q0140Tests
    Inherits JobTest

    <Fact>
    Public Sub Job11_OneRecordPerConfirmedLineWithAResult()
        ' Item I1 has its own plan QP1, listing step 20 before step 10, with one characteristic
        ' and one sampling row, both on step 10.
        Sql("insert into [@Q0191] (U_Code, U_QcPlan, U_QcCode) values ('-1', 'PD', 'QD');
             insert into [@Q0181] (Code, U_QcType, U_QcPlan, U_QcName, U_QcVer, U_QcCode) values ('I1', '-1', 'P1', 'Item plan', 'V1', 'QP1');
             insert into [@Q0081] (Code, LineId, U_PcsNo, U_PcsCode) values ('QP1', 1, 20, 'PC20'), ('QP1', 2, 10, 'PC10');
             insert into [@Q0082] (Code, LineId, U_PcsNo, U_CharCode, U_LowLimit) values ('QP1', 1, 10, 'C1', 1.5);
             insert into [@Q0083] (Code, LineId, U_SamplName, U_SamplRate, U_Level, U_PcsNo) values ('QP1', 1, 'S1', 12.5, 2, 10);")
        Dim lsLines As String = "'12':[{'LineId':'1','U_ApQcEntry':'4','U_ApQcNum':'4','U_ApQcLine':'1','U_ItemCode':'I1','U_ItemVer':'A','U_QcType':'1','U_ApQcQty':'10','U_PassQty':'8','U_DefectQty':'2','U_Confirmed':'Y','U_BsType':'B3150'},
               {'LineId':'2','U_ApQcEntry':'4','U_ItemCode':'I2','U_ApQcQty':'5','U_PassQty':'5','U_DefectQty':'0','U_Confirmed':'N'},
               {'LineId':'3','U_ApQcEntry':'4','U_ItemCode':'I3','U_ApQcQty':'0','U_PassQty':'0','U_DefectQty':'0','U_Confirmed':'Y'}]"
        Assert.Equal(0, Save("{'object':'Q0120','action':'add','dags':{'1':[{'U_DocDate':'20261201','U_BPLId':'1'}]," & lsLines & ",
            '13':[{'U_ApQcLine':'1','U_QcResult':'OK','U_QcQty':'8'},{'U_ApQcLine':'2','U_QcResult':'X'},{'U_ApQcLine':'1','U_QcResult':'NG','U_QcQty':'2'}]}}"))
        Assert.Equal(0, Save("{'object':'Q0120','action':'update','key':'1','dags':{'1':[{'U_UpType':'1'}]}}"))
        Assert.Equal({"1|4|1|I1|A|10|10|8|2|B3150|20261201|1|P1|Item plan|QP1"},
                     Rows("select DocEntry, U_ApQcEntry, U_ApQcLine, U_ItemCode, U_ItemVer, U_ApQcQty, U_QcQty, U_PassQty, U_DefectQty, U_BsType, U_DocDate, U_BPLId, U_QcPlan, U_QcName, U_Qccode from [@Q0110]"))
        Assert.Equal({"1|OK|8", "2|NG|2"}, Rows("select LineId, U_QcResult, U_QcQty from [@Q0111]"))
        ' Process rows are copied in step order, as in the request tests.
        Assert.Equal({"1|10|PC10", "2|20|PC20"}, Rows("select LineId, U_PcsNo, U_PcsCode from [@Q0112]"))
        Assert.Equal({"1|10|C1|1.5"}, Rows("select LineId, U_PcsNo, U_CharCode, U_LowLimit from [@Q0113]"))
        Assert.Equal({"1|S1|12.5|2"}, Rows("select LineId, U_SamplName, U_SamplRate, U_Level from [@Q0117]"))
        Assert.Equal({"1|1|1|Y", "2|||", "3|||"}, Rows("select LineId, U_QcEntry, U_QcNum, U_Created from [@Q0121]"))
        ' U_UpType is reset to 0 after the records are made.
        Assert.Equal("0", Value("select U_UpType from [@Q0120]"))
        ' A batch whose every line gets its record is closed; each record has its line's checker.
        Assert.Equal(0, Save("{'object':'Q0120','action':'add','dags':{'12':[{'LineId':'1','U_ApQcEntry':'5','U_ItemCode':'I1','U_ApQcQty':'3','U_PassQty':'3','U_Confirmed':'Y','U_Checker':'ann'},
            {'LineId':'2','U_ApQcEntry':'5','U_ItemCode':'I2','U_ApQcQty':'1','U_PassQty':'1','U_Confirmed':'Y','U_Checker':'bob'}]}}"))
        Assert.Equal(0, Save("{'object':'Q0120','action':'update','key':'2','dags':{'1':[{'U_UpType':'1'}]}}"))
        Assert.Equal({"1|", "2|C"}, Rows("select DocEntry, ifnull(Status, '') from [@Q0120]"))
        ' I2 has no item rows, yet its record is made through the default row, and each record
        ' keeps its own line's checker.
        Assert.Equal({"2|I1|ann", "3|I2|bob"}, Rows("select DocEntry, U_ItemCode, U_Checker from [@Q0110] where DocEntry > 1"))
    End Sub

    ''' <summary>A record with sampling lines, and one task pointing at it; returns the task's update result.</summary>
    Private Function UpdateTask(ByVal lsTaskRow As String, Optional ByVal lsQcEntry As String = "1") As Integer
        ' The record and the task are created only on the first call of each test; later calls
        ' update the same pair.
        If Rows("select DocEntry from [@Q0110]").Count = 0 Then
            ' The record's sampling rows are level 1 at step 20 (already linked to 5), level 1 at
            ' step 30, level 2 at step 10, level 3 at step 10 with C1, and one with an empty
            ' level.
            Assert.Equal(0, Save("{'object':'Q0110','action':'add','dags':{'1':[{'U_ItemCode':'I1'}],
                '18':[{'U_Level':'1','U_PcsNo':'20','U_SamplEntry':'5'},{'U_Level':'1','U_PcsNo':'30'},{'U_Level':'2','U_PcsNo':'10'},
                      {'U_Level':'3','U_PcsNo':'10','U_CharCode':'C1'},{'U_Level':''}]}}"))
            Assert.Equal(0, Save("{'object':'Q0140','action':'add','dags':{'1':[{'U_ItemCode':'I1'}]}}"))
        End If
        ' Updates task 1 with U_UpType 1, a record entry and branch 3. The 'Q0110/18' rows stand
        ' for the task's sampling line that is written onto that record.
        Return Save("{'object':'Q0140','action':'update','key':'1','dags':{'1':[{'U_UpType':'1','U_QcEntry':'" & lsQcEntry & "','U_BPLId':'3'}],'Q0110/18':[" & lsTaskRow & "]}}")
    End Function

    <Fact>
    Public Sub Job12_TaskWritesItsSamplingLineOntoTheRecord()
        ' A level-2 line at step 10 matches the record's third sampling row.
        Assert.Equal(0, UpdateTask("{'U_Level':'2','U_PcsNo':'10','U_SamplPlan':'SPX','U_SamplName':'N','U_SamplType':'T','U_SamplRate':'25','U_SamplQty':'4','U_Dstructive':'Y'}"))
        Assert.Equal({"1", "2", "3|SPX|N|T|25|4|Y|Y", "4"},
                     Rows("select LineId || ifnull('|' || U_SamplPlan || '|' || U_SamplName || '|' || U_SamplType || '|' || U_SamplRate || '|' || U_SamplQty || '|' || U_Dstructive || '|' || U_CreateDoc, '') from [@Q0117] where Object = 'Q0110'"))
        ' The record gets U_UpType 2, the task's branch 3, and today's date as U_CheckDate.
        Assert.Equal("2|3|" & Date.Today.ToString("yyyyMMdd"), Value("select U_UpType, U_BPLId, U_CheckDate from [@Q0110]"))
        ' The task's own U_UpType is cleared once the save is done.
        Assert.Equal("", Value("select U_UpType from [@Q0140]"))
        ' A record update that the database refuses cancels the task save.
        Sql("create trigger lock_q0110 before delete on [@Q0110] begin select raise(abort, 'locked'); end")
        ' The task save returns -1 while the record's lines stay as they were.
        Assert.Equal(-1, UpdateTask("{'U_Level':'1','U_SamplPlan':'L1'}"))
        Assert.Equal(4, Rows("select * from [@Q0117] where Object = 'Q0110'").Count)
        ' The task's own sampling row still holds SPX, not L1, so its save did not go through
        ' either.
        Assert.Equal("SPX", Value("select U_SamplPlan from [@Q0117] where Object = 'Q0140'"))
    End Sub

    <Fact>
    Public Sub SamplingLineIsFoundByLevelOrAppended()
        ' Level 1 matches on level only and skips the linked line; level 2 adds the step.
        Assert.Equal(0, UpdateTask("{'U_Level':'1','U_PcsNo':'99','U_SamplPlan':'L1'}"))
        Assert.Equal(0, UpdateTask("{'U_Level':'2','U_PcsNo':'10','U_SamplPlan':'L2'}"))
        ' Any other level adds the characteristic: C2 is new, so a line is appended after the real ones.
        Assert.Equal(0, UpdateTask("{'U_Level':'3','U_PcsNo':'10','U_CharCode':'C2','U_CharName':'Width','U_PcsCode':'PC10','U_SamplPlan':'L3'}"))
        ' Level 2 at a step with no level-2 line appends one too; level 1 appends with step 0 once none is open.
        Assert.Equal(0, UpdateTask("{'U_Level':'2','U_PcsNo':'20','U_SamplPlan':'L4'}"))
        Assert.Equal(0, UpdateTask("{'U_Level':'3','U_PcsNo':'10','U_CharCode':'C1','U_SamplPlan':'L5'}"))
        Assert.Equal({"1|20||||5", "2|30||L1|Y|", "3|10||L2|Y|", "4|10|C1|L5|Y|", "5|10|C2|L3|Y|", "6|20||L4|Y|"},
                     Rows("select LineId, U_PcsNo, ifnull(U_CharCode, ''), ifnull(U_SamplPlan, ''), ifnull(U_CreateDoc, ''), ifnull(U_SamplEntry, '') from [@Q0117] where Object = 'Q0110'"))
        ' The appended line takes its level, step, step code and characteristic name from the task
        ' row.
        Assert.Equal("3|10|PC10|Width", Value("select U_Level, U_PcsNo, U_PcsCode, U_CharName from [@Q0117] where Object = 'Q0110' and LineId = 5"))
        ' A task whose record does not exist changes nothing and is saved.
        Assert.Equal(0, UpdateTask("{'U_Level':'1','U_SamplPlan':'L6'}", "9"))
        ' Record 9 does not exist, so the save returns 0 and all six lines are unchanged.
        Assert.Equal(6, Rows("select * from [@Q0117] where Object = 'Q0110'").Count)
    End Sub
End Class
