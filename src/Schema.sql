-- The quality-control module's own tables that its SQL reads, and the registration rows that tell the
-- host which extension class extends which object. Columns the code writes and no SQL reads are
-- created by the host when a document is saved.

-- QC plans: process (@Q0081), characteristic (@Q0082) and sampling (@Q0083) rows of a plan code.
create table [@Q0081] (Code text, LineId integer, U_PcsNo integer, U_PcsCode text, U_WorkCenter text, U_PcsDesp text,
    U_IssueTask text, U_Sampling text, U_Keepsample text, U_ChkAll text, U_JudgeStd text);
create table [@Q0082] (Code text, LineId integer, U_PcsNo integer, U_CharCode text, U_CharName text, U_Sampling text,
    U_Judge text, U_LowLimit real, U_UpLimit real, U_JudgeStd text);
create table [@Q0083] (Code text, LineId integer, U_SamplName text, U_SamplPlan text, U_SamplRate real,
    U_SamplType text, U_Dstructive text, U_Level integer, U_PcsNo integer, U_PcsCode text, U_PcsDesp text,
    U_CharCode text, U_CharName text);
-- Plan assignment: by item and QC type (@Q0181, type '-1' for any), by item version (@Q0182), and the
-- defaults by QC type (@Q0191, U_Code '-1' for the global default); QC type per source object (@Q0192).
create table [@Q0181] (Code text, U_QcType text, U_QcPlan text, U_QcName text, U_QcVer text, U_QcCode text);
create table [@Q0182] (Code text, U_ItemVer text, U_QcType text, U_QcPlan text, U_QcName text, U_QcVer text,
    U_QcCode text);
create table [@Q0191] (Code text, U_Code text, U_QcPlan text, U_QcName text, U_QcVer text, U_QcCode text);
create table [@Q0192] (Code text, U_ObjType text, U_QcType text);

-- Documents: inspection request (@Q0100, lines @Q0101), inspection record (@Q0110), pre-receipt lines (@Q0131).
create table [@Q0100] (DocEntry integer primary key, DocNum integer, Object text, Canceled text default 'N',
    Status text default 'O');
create table [@Q0101] (DocEntry integer, LineId integer, Object text, U_BsType text, U_BsEntry integer,
    U_BsLine integer, U_PcsNo integer, U_PcsCode text, U_PcsDesp text, U_CardCode text, U_CardName text);
create table [@Q0110] (DocEntry integer primary key, DocNum integer, Object text, Canceled text default 'N',
    U_ApQcEntry integer, U_ApQcLine integer, U_ItemCode text);
create table [@Q0131] (DocEntry integer, LineId integer, Object text, U_ApQcEntry integer, U_PNDftEntry integer);

insert into OUDO (Code, ExtName) values
    ('Q0100', 'Q0040.Q0100, Q0040'), ('Q0110', 'Q0040.Q0110, Q0040'), ('Q0120', 'Q0040.Q0120, Q0040'),
    ('Q0130', 'Q0040.Q0130, Q0040'), ('Q0140', 'Q0040.Q0140, Q0040'), ('Q0160', 'Q0040.Q0160, Q0040'),
    ('Q0210', 'Q0040.Q0210, Q0040'), ('M0320', 'Q0040.Q0E100, Q0040'), ('B3060', 'Q0040.Q0E110, Q0040'),
    ('B3150', 'Q0040.Q0E120, Q0040'), ('B3180', 'Q0040.Q0E130, Q0040');
