' Stand-in for the ERP framework's exception (NTSException), thrown when GestErrorCallThrow is on.
Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub

End Class
