' Stand-in for the host framework's extension base class (boUDOExt can't be had here): the host
' creates one for each document of a registered object code and raises these events on it.

Public Class UDOExt
    Public Event OnLoad(ByRef BubbleEvent As Boolean)
    Public Event OnIsValid(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
    Public Event OnAdd(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
    Public Event OnUpdate(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)
    Public Event OnCancel(ByVal BeforeAction As Boolean, ByRef BubbleEvent As Boolean, ByRef ErrorID As Integer)

    ''' <summary>The document being saved.</summary>
    Public Property MyBusinessObject As BusinessObject

    Friend Sub Raise(ByVal lsEvent As String, ByVal lbBefore As Boolean, ByRef lbBubble As Boolean, ByRef liError As Integer)
        Select Case lsEvent
            Case "Load" : RaiseEvent OnLoad(lbBubble)
            Case "IsValid" : RaiseEvent OnIsValid(lbBefore, lbBubble, liError)
            Case "Add" : RaiseEvent OnAdd(lbBefore, lbBubble, liError)
            Case "Update" : RaiseEvent OnUpdate(lbBefore, lbBubble, liError)
            Case "Cancel" : RaiseEvent OnCancel(lbBefore, lbBubble, liError)
        End Select
    End Sub

    Public Sub Message(ByVal lsCode As String, ByVal lsText As String, Optional ByVal loArgs As Object = Nothing, Optional ByVal liLevel As et_WarningLevel = et_WarningLevel.et_WL_Error)
        Company.Say(liLevel, lsCode, lsText)
    End Sub

    Public Sub SetError(ByVal lsCode As String, ByVal lsText As String, Optional ByVal loA As Object = Nothing, Optional ByVal loB As Object = Nothing)
        Company.Say(et_WarningLevel.et_WL_Error, lsCode, lsText)
    End Sub
End Class
