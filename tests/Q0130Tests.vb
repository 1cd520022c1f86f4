''' <summary>Jobs 1 to 3: the pre-receipt's request, draft and cancel.</summary>
Public Class Q0130Tests
    Inherits JobTest

    Public Sub New()
        Sql("insert into OVTG values ('J1', 13);
             insert into OPOR (DocEntry, DocNum, CardCode, DiscPrcnt) values (5, 5, 'V1', 10);
             insert into POR1 values (5, 0, 'I1', 100, 2.5, 2.825, 0, 'J1'), (5, 1, 'I2', 50, 4, 4.52, 20, 'J1');
             insert into OBIN values (7, 'W1', 'W1-A');
             insert into ODBN values (40, 'I2', 'B1');
             insert into DRF16 values (1, 1, 10000069, 40, 'W1');")
    End Sub

    ''' <summary>Lines 1 and 2 are drafted from PO 5; line 3 has nothing received.</summary>
    Private Sub AddPreReceipt(Optional ByVal lsThirdRecQty As String = "0", Optional ByVal lsSecondPoLine As String = "1")
        Assert.Equal(0, Save("{'object':'Q0130','action':'add','dags':{'1':[{'U_CardCode':'V1','U_CardName':'Vendor 1','U_Receiver':'tom'}],
            '12':[{'U_ItemCode':'I1','U_QC':'Y','U_PreRecQty':'8','U_RecQty':'8','U_BsEntry':'5','U_BsLine':'0','U_LocCode':'W1','U_Uom':'PCS'},
                  {'U_ItemCode':'I2','U_QC':'Y','U_PreRecQty':'5','U_RecQty':'5','U_BsEntry':'5','U_BsLine':'" & lsSecondPoLine & "','U_LocCode':'W1'},
                  {'U_ItemCode':'I1','U_QC':'N','U_RecQty':'" & lsThirdRecQty & "','U_BsEntry':'5','U_BsLine':'0'}],
            '13':[{'U_PreRecLine':'2','U_DistNumber':'B1','U_Quantity':'3','U_ObjType':'10000057','U_MdAbsEntry':'40'},
                  {'U_PreRecLine':'2','U_DistNumber':'B2','U_Quantity':'2','U_ObjType':'10000057'},
                  {'U_PreRecLine':'3','U_DistNumber':'S1','U_Quantity':'1','U_ObjType':'10000056','U_SysNumber':'4'}],
            '14':[{'U_PreRecLine':'1','U_BinEntry':'7','U_Quantity':'8','U_ObjType':''},
                  {'U_PreRecLine':'2','U_BinEntry':'7','U_Quantity':'3','U_ObjType':'10000057','U_UniqueNum':'B1'}]}}"))
    End Sub

    <Fact>
    Public Sub Job1_RequestHasALinePerSubRowOrOneWithPreReceiptQuantity()
        ' Request lines are made only for the two U_QC Y lines.
        AddPreReceipt()
        Assert.Equal(0, Save("{'object':'Q0130','action':'update','key':'1','dags':{'1':[{'U_UpType':'1'}]}}"))
        Assert.Equal({"1|I1||8|1|V1|Vendor 1|PCS", "2|I2|B1|3|2|V1|Vendor 1|", "3|I2|B2|2|2|V1|Vendor 1|"},
                     Rows("select LineId, U_ItemCode, U_DistNumber, U_ApQcQty, U_BsLine, U_CardCode, U_CardName, U_Uom from [@Q0101] where DocEntry = 1"))
        ' The request's creator is the pre-receipt's U_Receiver.
        Assert.Equal("Q0130|tom", Value("select U_BsType, U_Creator from [@Q0100]"))
        Assert.Equal({"1|1|1", "2|1|1", "3||"}, Rows("select LineId, U_ApQcEntry, U_ApQcNum from [@Q0131]"))
        ' The header is marked as having a request, and U_UpType is reset.
        Assert.Equal("Y|0", Value("select U_ApQcCred, U_UpType from [@Q0130]"))
    End Sub

    <Fact>
    Public Sub Job2_DraftFromReceivedLines()
        AddPreReceipt()
        Assert.Equal(0, Save("{'object':'Q0130','action':'update','key':'1','dags':{'1':[{'U_UpType':'2'}]}}"))
        ' LineDisc = (10000 - (100 - 10) * (100 - line disc)) / 100; line totals 20.34 and 16.272 round to 36.61.
        Assert.Equal("1|V1|20|36.61", Value("select DocEntry, CardCode, ObjType, DocTotal from ODRF"))
        Assert.Equal({"0|5|0|I1|8|2.5|10|1", "1|5|1|I2|5|4|28|2"},
                     Rows("select LineNum, BaseEntry, BaseLine, ItemCode, Quantity, PriceBefDi, DiscPrcnt, U_M0_PreRecLine from DRF1"))
        Assert.Equal({"0|1|0|B1|3", "1|1|1|B2|2"}, Rows("select LineNum, DocLineNum, BaseLinNum, DistNumber, Quantity from [@10000057]"))
        ' A bin row with an empty U_ObjType gets SnBType -1.
        Assert.Equal({"0|0|-1|7|8|I1|W1", "1|1|10000069|7|3|I2|W1"},
                     Rows("select BinAllocSe, LineNum, SnBType, BinAbs, Quantity, ItemCode, WhsCode from DRF19 order by BinAllocSe"))
        Assert.Equal({"1|1|1|0|2", "2|1|1|1|2", "3||||"}, Rows("select LineId, U_PNDftEntry, U_PNDftNum, U_PNDftLine, U_LineSts from [@Q0131]"))
        Assert.Equal("0", Value("select count(*) from pragma_table_info('@Q0130') where name = 'Status'"))
        ' A fractional quantity under a culture with a decimal comma still gives a draft.
        Assert.Equal({0, 0}, SaveUnder("de-DE", "{'object':'Q0130','action':'add','dags':{'1':[{'U_CardCode':'V1'}],'12':[{'U_ItemCode':'I1','U_RecQty':'2,5','U_BsEntry':'5','U_BsLine':'0'}]}}",
                                       "{'object':'Q0130','action':'update','key':'2','dags':{'1':[{'U_UpType':'2'}]}}"))
        ' 2.5 × 2.5 × 0.90 × 1.13 = 6.35625 rounds to 6.36, and the total is stored as the text
        ' 6,36.
        Assert.Equal("2|6,36", Value("select DocEntry, DocTotal from ODRF where DocEntry = 2"))
    End Sub

    <Fact>
    Public Sub Job2_HeaderClosesOnceEveryLineHasADraft()
        ' PO line 1's VAT group has no rate: its draft row still gets its own discount, at no VAT.
        Sql("update POR1 set VatGroup = 'J0' where LineNum = 1")
        AddPreReceipt("2")
        Assert.Equal(0, Save("{'object':'Q0130','action':'update','key':'1','dags':{'1':[{'U_UpType':'2'}]}}"))
        Assert.Equal("C", Value("select Status from [@Q0130]"))
        Assert.Equal({"0|10", "1|28", "2|10"}, Rows("select LineNum, DiscPrcnt from DRF1"))
        ' 20.34 + 5 × 4 × 0.72 (no VAT) = 14.4 + 2 × 2.5 × 0.90 × 1.13 = 5.085, which gives 39.825
        ' and rounds to 39.83.
        Assert.Equal("39.83", Value("select DocTotal from ODRF"))
        Assert.Equal(3, Rows("select * from DRF1").Count)
        ' S1 now has a draft line: DocLineNum 2 and SysNumber 4.
        Assert.Equal({"0|2|S1|1|4"}, Rows("select LineNum, DocLineNum, DistNumber, Quantity, SysNumber from [@10000056]"))
    End Sub

    <Fact>
    Public Sub Job2_LineWithoutPurchaseOrderLineStopsTheDraft()
        AddPreReceipt(lsSecondPoLine:="9")
        Assert.Equal(-10, Save("{'object':'Q0130','action':'update','key':'1','dags':{'1':[{'U_UpType':'2'}]}}"))
        Assert.Equal("E Q0130 没有查询到相关源单，行：2", Messages.Last())
        Assert.Null(Value("select DocEntry from ODRF"))
    End Sub

    <Fact>
    Public Sub Job3_CancelIsRefusedOnceARequestOrDraftExists()
        AddPreReceipt()
        Assert.Equal(0, Save("{'object':'Q0130','action':'update','key':'1','dags':{'1':[{'U_UpType':'1'}]}}"))
        ' Pre-receipt 1 has a request, so cancelling it is refused.
        Assert.Equal(-10, Save("{'object':'Q0130','action':'cancel','key':'1'}"))
        Assert.Equal("E Q01300001 行1 已经生成报检单，不能取消", Messages.Last())
        AddPreReceipt()
        Assert.Equal(0, Save("{'object':'Q0130','action':'update','key':'2','dags':{'1':[{'U_UpType':'2'}]}}"))
        ' Pre-receipt 2 has a draft, so cancelling it is refused, this time with the draft
        ' message.
        Assert.Equal(-10, Save("{'object':'Q0130','action':'cancel','key':'2'}"))
        Assert.Equal("E Q01300001 行1 已经生成采购收货草稿，不能取消", Messages.Last())
        AddPreReceipt()
        ' Pre-receipt 3 has neither a request nor a draft and cancels.
        Assert.Equal(0, Save("{'object':'Q0130','action':'cancel','key':'3'}"))
        ' A request on a later line refuses it as well; a cancelled request no longer does.
        Assert.Equal(0, Save("{'object':'Q0130','action':'add','dags':{'12':[{'U_ItemCode':'I1','U_QC':'N'},{'U_ItemCode':'I2','U_QC':'Y','U_PreRecQty':'1'}]}}"))
        Assert.Equal(0, Save("{'object':'Q0130','action':'update','key':'4','dags':{'1':[{'U_UpType':'1'}]}}"))
        Assert.Equal(-10, Save("{'object':'Q0130','action':'cancel','key':'4'}"))
        Assert.Equal("E Q01300001 行2 已经生成报检单，不能取消", Messages.Last())
        ' Cancelling request 1, the one made from pre-receipt 1, lifts the block on that
        ' pre-receipt.
        Assert.Equal(0, Save("{'object':'Q0100','action':'cancel','key':'1'}"))
        Assert.Equal(0, Save("{'object':'Q0130','action':'cancel','key':'1'}"))
        ' Pre-receipts 1 and 3 are cancelled; 2 and 4 are not.
        Assert.Equal({"1|Y", "2|", "3|Y", "4|"}, Rows("select DocEntry, Canceled from [@Q0130] order by DocEntry"))
    End Sub
End Class
