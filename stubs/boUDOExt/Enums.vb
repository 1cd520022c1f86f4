' Stand-in for the host framework's enumerations and exception (boUDOExt can't be had here).
' The values are those that ../shared/design.md gives; several names alias one value.

''' <summary>Table offsets of a document: 1 is the header, 12 and up its child tables.</summary>
Public Enum et_ArrayOffset
    Header = 1 : Main = 1 : OffsetMain = 1 : mc_ill_First = 1 : am_First = 1 : et_AO_Head = 1 : StartAt = 1
    Detail = 12 : OffsetColumn = 12 : mc_ill_Twelve = 12 : am_Offset12 = 12 : et_AO_ApQcOrigion = 12 : et_AO_QcLines = 12
    ChildTable2 = 13 : OffsetColumn2 = 13 : mc_ill_Thirteen = 13 : et_AO_QcPcsLines = 13
    OffsetColumn3 = 14 : am_Offset14 = 14 : et_AO_QcChrLines = 14
    am_Offset15 = 15 : mc_ill_Fifteen = 15
    mc_ill_Sixteen = 16
    am_Offset18 = 18 : et_AO_QcSamphLins = 18
End Enum

''' <summary>Message levels; the value is the letter written before the message.</summary>
Public Enum et_WarningLevel
    et_WL_Error = 69 : wl_Error = 69 : Message_Error = 69
    et_WL_Success = 83 : wl_Success = 83 : Success = 83
End Enum

Public Enum et_QRYOpType
    qot_Equal
End Enum

Public Enum et_QRYRelType
    qrt_NoRel
End Enum

Public Class UDOException
    Inherits Exception
    Public Sub New()
        MyBase.New("UDO error")
    End Sub
End Class
