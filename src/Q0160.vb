' Declares Q0160 as a UDOExt subclass with only a constructor and no event handling.
Imports boUDOExt

Public Class Q0160 : Inherits UDOExt
    Public Sub New()
        MyBase.New()
    End Sub
End Class
