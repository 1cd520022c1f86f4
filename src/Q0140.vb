' Acts in the before-update event: when the header field U_UpType is "1", it copies this
' document's sampling settings into the Q0110 record whose key is in U_QcEntry. The event handler
' reads the flag and calls CreateSampleDocs, and its Finally resets the flag to empty on success
' and on failure alike. CreateSampleDocs loads the Q0110 record, finds or appends the sampling
' line that matches U_Level, U_PcsNo and U_CharCode, copies the plan fields onto it and updates
' the record. A refused update or an exception cancels this save through BubbleEvent and ErrorID.
Imports boUDOExt

Public Class Q0140 : Inherits UDOExt
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' On an exception, BubbleEvent False and ErrorID -10 cancel the save, and SetError records the
    ''' message under Q0140.
    ''' </summary>
    Private Sub Q0140_OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer) Handles MyBase.OnUpdate
        If BeforeAction Then
            Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_Head)
            Dim lsUpType As String = loDao.GetValue("U_UpType", 0)

            Try
                If lsUpType = "1" Then
                    CreateSampleDocs(BubbleEvent, ErrorID)
                End If
            Catch ex As Exception
                BubbleEvent = False
                SetError("Q0140", ex.Message, Nothing, Nothing)
                ErrorID = -10
                Return
            Finally
                loDao.SetValue("U_UpType", "", 0)
            End Try
        End If
    End Sub

    Private Sub CreateSampleDocs(ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
        '更新抽样单
        '同时只能有一个更新
        Dim loQcBo As BusinessObject = MyBusinessObject.CreateBusinessObject("Q0110")

        Try
            Dim loDao As DataAccessGate = MyBusinessObject.GetDAG(et_ArrayOffset.et_AO_Head)
            Dim loMtxDao As DataAccessGate = MyBusinessObject.GetDAG("Q0110", et_ArrayOffset.et_AO_QcSamphLins)

            Dim liQcEntry As Integer
            ' An empty or non-numeric U_QcEntry leaves liQcEntry at 0, so key "0" is requested.
            Int32.TryParse(loDao.GetValue("U_QcEntry", 0), liQcEntry)
            Dim liRet As Integer = loQcBo.GetByKey(liQcEntry.ToString, et_ArrayOffset.et_AO_Head)

            ' Only return codes 0 and -1025 let the copy go ahead. With any other code nothing is
            ' written and the save is not cancelled.
            If liRet = 0 OrElse liRet = -1025 Then
                Dim loQcDao As DataAccessGate = loQcBo.GetDAG(et_ArrayOffset.et_AO_Head)
                Dim loQcMtxDao As DataAccessGate = loQcBo.GetDAG(et_ArrayOffset.et_AO_QcSamphLins)
                loQcDao.SetValue("U_UpType", "2", 0)
                If String.IsNullOrEmpty(loQcDao.GetValue("U_CheckDate", 0)) Then
                    loQcDao.SetValue("U_CheckDate", Today.ToString("yyyyMMdd"), 0)
                End If
                loQcDao.SetValue("U_BPLId", loDao.GetValue("U_BPLId", 0), 0)

                Dim lsLevel As String = loMtxDao.GetValue("U_Level", 0)
                ' The filter grows with the level. For example, level 3 with U_PcsNo 20 and
                ' U_CharCode A1 gives [U_Level]=3 and [U_PcsNo]=20 and [U_CharCode]="A1" and
                ' [U_SamplEntry]=0, while level 1 keeps only U_Level and U_SamplEntry.
                Dim lsSelect As String = "[U_Level]=" + lsLevel
                Dim liPcsNo As Integer
                Dim lsCharCode As String
                If Not lsLevel = "1" Then
                    Int32.TryParse(loMtxDao.GetValue("U_PcsNo", 0), liPcsNo)

                    lsSelect = lsSelect + " and [U_PcsNo]=" + liPcsNo.ToString
                    If Not lsLevel = "2" Then
                        lsCharCode = loMtxDao.GetValue("U_CharCode", 0)
                        lsSelect = lsSelect + " and [U_CharCode]=""" + lsCharCode + """"
                    End If
                End If

                lsSelect = lsSelect + " and [U_SamplEntry]=0"

                ' A trailing line with an empty U_Level is removed first, so an append below does
                ' not leave a blank line in front of the new one.
                If String.IsNullOrEmpty(loQcMtxDao.GetValue("U_Level", loQcMtxDao.GetRecordsCount - 1)) Then
                    loQcMtxDao.RemoveRecord(loQcMtxDao.GetRecordsCount - 1)
                End If

                Dim liRow As Integer = loQcMtxDao.SelectRecord(lsSelect)

                If liRow = -1 Then
                    ' With no match, one line is appended. For level 1, liPcsNo was never parsed
                    ' and stays 0, so U_PcsNo becomes "0".
                    loQcMtxDao.SetRecordsCount(loQcMtxDao.GetRecordsCount + 1, True)
                    liRow = loQcMtxDao.GetRecordsCount - 1

                    loQcMtxDao.SetValue("U_Level", lsLevel, liRow)
                    loQcMtxDao.SetValue("U_PcsNo", liPcsNo.ToString, liRow)
                    loQcMtxDao.SetValue("U_PcsCode", loMtxDao.GetValue("U_PcsCode"), liRow)
                    loQcMtxDao.SetValue("U_PcsDesp", loMtxDao.GetValue("U_PcsDesp"), liRow)
                    loQcMtxDao.SetValue("U_CharCode", loMtxDao.GetValue("U_CharCode"), liRow)
                    loQcMtxDao.SetValue("U_CharName", loMtxDao.GetValue("U_CharName"), liRow)
                End If

                ' Plan fields are written on found and new lines alike, so a repeat run refreshes
                ' an existing line that still has U_SamplEntry 0.
                loQcMtxDao.SetValue("U_SamplPlan", loMtxDao.GetValue("U_SamplPlan"), liRow)
                loQcMtxDao.SetValue("U_SamplName", loMtxDao.GetValue("U_SamplName"), liRow)
                loQcMtxDao.SetValue("U_SamplType", loMtxDao.GetValue("U_SamplType"), liRow)
                loQcMtxDao.SetValue("U_SamplRate", loMtxDao.GetValue("U_SamplRate"), liRow)
                loQcMtxDao.SetValue("U_SamplQty", loMtxDao.GetValue("U_SamplQty"), liRow)
                loQcMtxDao.SetValue("U_Dstructive", loMtxDao.GetValue("U_Dstructive"), liRow)
                loQcMtxDao.SetValue("U_CreateDoc", "Y", liRow)
                liRet = loQcBo.Update(True)
                ' A refused record update cancels the task save with its code.
                If liRet <> 0 Then
                    BubbleEvent = False
                    ErrorID = liRet
                End If
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If loQcBo IsNot Nothing Then
                loQcBo.ReleaseObject()
            End If
        End Try
    End Sub
End Class
