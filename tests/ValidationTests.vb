''' <summary>Jobs 5, 6, 10 and 13: the checks that need no SQL.</summary>
Public Class ValidationTests
    Inherits JobTest

    <Fact>
    Public Sub Job5_RequestWithoutLinesIsRefused()
        ' An empty line set and a line without an item code are both refused with Q0100001 and
        ' store nothing.
        Assert.Equal(-10, Save("{'object':'Q0100','action':'add','dags':{'12':[]}}"))
        Assert.Equal(-10, Save("{'object':'Q0100','action':'add','dags':{'12':[{'U_QcQty':'5'}]}}"))
        Assert.All(Messages, Sub(m) Assert.StartsWith("E Q0100001 ", m))
        Assert.Equal(2, Messages.Count)
        Assert.Null(Value("select DocEntry from [@Q0100]"))
        ' One line with an item code is enough to pass.
        Assert.Equal(0, Save("{'object':'Q0100','action':'add','dags':{'12':[{'U_ItemCode':'I1'}]}}"))
    End Sub

    <Fact>
    Public Sub Job6_RequestWithQcNumberCannotBeCancelled()
        ' The saves here are not asserted; only the cancels are.
        Save("{'object':'Q0100','action':'add','dags':{'12':[{'U_ItemCode':'I1','U_QCNum':'7'},{'U_ItemCode':'I2'}]}}")
        ' A refused cancel leaves Canceled at N.
        Assert.Equal(-10, Save("{'object':'Q0100','action':'cancel','key':'1'}"))
        Assert.Equal("N", Value("select Canceled from [@Q0100]"))
        ' A QC number on a later line refuses it too.
        Save("{'object':'Q0100','action':'add','dags':{'12':[{'U_ItemCode':'I1'},{'U_ItemCode':'I2','U_QCNum':'7'}]}}")
        Assert.Equal(-10, Save("{'object':'Q0100','action':'cancel','key':'2'}"))
        Save("{'object':'Q0100','action':'add','dags':{'12':[{'U_ItemCode':'I1'},{'U_ItemCode':'I2'}]}}")
        ' With no QC number on any line, the cancel goes through.
        Assert.Equal(0, Save("{'object':'Q0100','action':'cancel','key':'3'}"))
        Assert.Equal({"1|N", "2|N", "3|Y"}, Rows("select DocEntry, Canceled from [@Q0100]"))
    End Sub

    <Fact>
    Public Sub Job10_BatchLinesMustBalance()
        ' An empty line set and a zero request quantity are refused.
        Assert.Equal(-10, Save("{'object':'Q0120','action':'add','dags':{'12':[]}}"))
        Assert.Equal(-10, Save("{'object':'Q0120','action':'add','dags':{'12':[{'U_ApQcQty':'0'}]}}"))
        Assert.Equal(-10, Save("{'object':'Q0120','action':'add','dags':{'12':[{'U_ApQcEntry':'1','LineId':'1','U_ApQcQty':'100','U_PassQty':'97','U_DefectQty':'3'},{'U_ApQcEntry':'1','LineId':'2','U_ApQcQty':'10','U_PassQty':'7','U_DefectQty':'2'}]}}"))
        Assert.Equal("E Q0120001 行：2,合格数量加不合格数量不等于报检数量", Messages.Last())
        ' The balanced line alone is saved as DocEntry 1.
        Assert.Equal(0, Save("{'object':'Q0120','action':'add','dags':{'12':[{'U_ApQcEntry':'1','LineId':'1','U_ApQcQty':'100','U_PassQty':'97','U_DefectQty':'3'}]}}"))
        Assert.Equal("1", DocEntry)
    End Sub

    <Fact>
    Public Sub Job13_Q0160IsSavedUnchanged()
        ' Q0160 adds and updates pass through without checks or messages.
        Assert.Equal(0, Save("{'object':'Q0160','action':'add','dags':{'1':[{'U_Name':'A'}],'12':[{'U_Code':'C1'}]}}"))
        Assert.Equal(0, Save("{'object':'Q0160','action':'update','key':'1','dags':{'1':[{'U_Name':'B'}]}}"))
        Assert.Equal("1|B", Value("select DocEntry, U_Name from [@Q0160]"))
        Assert.Equal("1|1|C1", Value("select DocEntry, LineId, U_Code from [@Q0161]"))
        Assert.Empty(Messages)
    End Sub
End Class
