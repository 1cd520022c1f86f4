-- Stand-in company database (SQLite) for the ERP host, which can't be had here: the host's tables and
-- the other modules' tables that the classes' SQL reads, with the columns it names, and the two
-- stand-in procedures of the production module (M0). Amount, price, percent and rate columns are REAL.
create table OUDO (Code text primary key, ExtName text);
create table OITM (ItemCode text primary key, ItemName text, InvntryUom text);
create table OPOR (DocEntry integer primary key, DocNum integer, CardCode text, DiscPrcnt real default 0);
create table POR1 (DocEntry integer, LineNum integer, ItemCode text, Quantity real, PriceBefDi real, PriceAfVAT real,
    DiscPrcnt real default 0, VatGroup text);
create table OVTG (Code text primary key, Rate real);
create table ODRF (DocEntry integer primary key, DocNum integer, ObjType text, CardCode text, DocTotal real,
    CANCELED text default 'N');
create table DRF16 (AbsEntry integer, LineNum integer, ObjId integer, ObjAbs integer, WhsCode text);
create table DRF19 (DocEntry integer, BinAllocSe integer, LineNum integer, SubLineNum integer, SnBType integer,
    SnBMDAbs integer, BinAbs integer, Quantity real, ItemCode text, WhsCode text, ObjType text, LogInstanc integer,
    AllowNeg text, BinActTyp integer);
create table ODBN (AbsEntry integer primary key, ItemCode text, DistNumber text);
create table ODSN (AbsEntry integer primary key, ItemCode text, DistNumber text);
create table OBIN (AbsEntry integer primary key, WhsCode text, BinCode text);

-- Production module: routes (@M0090 header, @M0091 steps, @M009EQ001 step characteristics), work orders,
-- BOM versions and the feedback lines that inspection requests point back at.
create table [@M0090] (Code text primary key, U_Code text, U_Version text, U_Q0_QcCode text, U_Q0_QcPlan text,
    U_Q0_QcName text, U_Q0_QcVer text);
create table [@M0091] (Code text, LineId integer, U_PcsNo integer, U_PcsCode text, U_PcsName text, U_PcsDesp text,
    U_PcsType text, U_WIPDesp text, U_PcsIBsQty real, U_WIPUom text, U_WorkShop text, U_WorkCenter text,
    U_FbGrainSiz text, U_Dispatch text, U_SetAnlys text, U_SQC text, U_QC text, U_StockIn text, U_StInType text,
    U_StockTrans text, U_Os text, U_OsFItem text, U_OsBP text, U_SFItem text, U_SFIDesp text, U_SFBOMVer text,
    U_SFUom text, U_FbTo text, U_DpchTo text, U_DfltRscGrp text, U_DfltRscGpN text, U_PreLineIds text,
    U_NxtLineIds text, U_CpType text, U_CpQty real, U_CpTime real, U_CpTimeUom text, U_PBufTime real,
    U_PBufUom text, U_NBufTime real, U_NBufUom text, U_Q0_PcsNo integer, U_Q0_PcsCode text, U_Q0_PcsDesp text);
create table [@M009EQ001] (Code text, LineId integer, U_PcsNo integer, U_CharCode text, U_CharName text,
    U_Judge text, U_LowLimit real, U_UpLimit real);
create table [@M0120] (DocEntry integer primary key, DocNum integer, Object text, U_DueDate text, U_ItemCode text,
    U_ItemName text, U_ItemVer text, U_ItemVerN text, U_BOMVer text, U_BOMVerN text, U_RouteVer text,
    U_RouteVerN text, U_Uom text, U_IsueSource text, U_RouteMgr text, U_LimitCp text, U_SetAnlys text,
    U_RouteCode text, U_StInType text, U_StockTrans text, U_QC text, U_SQC text, U_StInLoc text, U_SILDesp text,
    U_StTrLoc text, U_STLDesp text, U_OsFItem text, U_OsBP text, U_Spec text, U_CrSubWo text, U_WsMgr text,
    U_Project text);
create table [@M0241] (Code text, U_BOMVer text, U_ItemVer text, U_ItemVerN text);
create table [@M0321] (DocEntry integer, LineId integer, Object text, U_WoEntry integer, U_WoNum integer);
create table [@M0341] (DocEntry integer, LineId integer, Object text, U_WoEntry integer, U_WoNum integer);
create table [@M0361] (DocEntry integer, LineId integer, Object text, U_WoEntry integer, U_WoNum integer);

-- Stand-in bill of materials: the components of an item version (U_FatherCode, U_FatherVer).
create table M0_ItemBom (U_FatherCode text, U_FatherVer text, U_ItemNo integer, U_ItemCode text, U_ItemName text,
    U_ItemVer text, U_ItemVerN text, U_BOMType text, U_Spec text, U_BaseQty real, U_Uom text, U_LocCode text,
    U_LocName text, U_IssueType text, U_PrparItem text, U_IsueTrans text, U_TsLocCode text, U_TsLocName text,
    U_SetAnlys text, U_IsuOncRate real, U_OverIssue text, U_PcsNo integer, U_PcsCode text, U_PcsName text,
    U_PcsDesp text, U_PcsType text, U_FItemCode text, U_FItemName text, U_FItemVer text, U_FItemVerN text,
    U_FBOMVer text, U_FBOMVerN text, U_BOMMemo text, U_BOMPath text, U_SuppCatNum text, U_OItemCode text,
    U_OItemName text, U_OItemVer text, U_OSpec text, U_OQty real, U_OUom text, U_ORate real, U_OLineId integer,
    U_RepedQty real);

-- Stand-in procedures: the body runs with the call's arguments bound as @p1, @p2, ...
create table StandInProcedure (Name text primary key, Body text);
-- M0_GetItemDetailForWorkOrder(item, itemVer, qty, '', 0, 0): the item version's components for qty units.
insert into StandInProcedure values ('M0_GetItemDetailForWorkOrder', 'select U_ItemNo, U_ItemCode, U_ItemName,
    U_ItemVer, U_ItemVerN, U_BOMType, U_Spec, U_BaseQty, U_BaseQty * @p3 U_Quantity, U_Uom, U_LocCode, U_LocName,
    U_IssueType, U_PrparItem, U_IsueTrans, U_TsLocCode, U_TsLocName, U_SetAnlys, U_IsuOncRate, U_OverIssue, U_PcsNo,
    U_PcsCode, U_PcsName, U_PcsDesp, U_PcsType, U_FItemCode, U_FItemName, U_FItemVer, U_FItemVerN, U_FBOMVer,
    U_FBOMVerN, U_BOMMemo, U_BOMPath, U_SuppCatNum, U_OItemCode, U_OItemName, U_OItemVer, U_OSpec, U_OQty, U_OUom,
    U_ORate, U_OLineId, U_RepedQty
    from M0_ItemBom where U_FatherCode = @p1 and U_FatherVer = @p2 order by U_ItemNo');
-- M0_GetPcsDetailForWorkOrder(route, routeVer, qty): the route version's steps in U_PcsNo order.
insert into StandInProcedure values ('M0_GetPcsDetailForWorkOrder', 'select t11.LineId, t10.U_Code U_RouteCode,
    t10.U_Version U_RouteVer, t11.U_PcsNo, t11.U_PcsCode, t11.U_PcsName, t11.U_PcsDesp, t11.U_PcsType, t11.U_WIPDesp,
    t11.U_PcsIBsQty, t11.U_PcsIBsQty * @p3 U_WIPQty, t11.U_WIPUom, t11.U_WorkShop, t11.U_WorkCenter,
    t11.U_FbGrainSiz, t11.U_Dispatch, t11.U_SetAnlys, t11.U_SQC, t11.U_QC, t11.U_StockIn, t11.U_StInType,
    t11.U_StockTrans, t11.U_Os, t11.U_OsFItem, t11.U_OsBP, t11.U_SFItem, t11.U_SFIDesp, t11.U_SFBOMVer, t11.U_FbTo,
    t11.U_DpchTo, t11.U_DfltRscGrp, t11.U_DfltRscGpN, t11.U_PreLineIds, t11.U_NxtLineIds, t11.U_CpType, t11.U_CpQty,
    t11.U_CpTime, t11.U_CpTimeUom, t11.U_PBufTime, t11.U_PBufUom, t11.U_NBufTime, t11.U_NBufUom
    from [@M0090] t10 inner join [@M0091] t11 on t10.Code = t11.Code
    where t10.U_Code = @p1 and t10.U_Version = @p2 order by t11.U_PcsNo');
