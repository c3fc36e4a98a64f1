' Stand-in for the remote event of the add-on entities (SOLNONEXEventArgs).
Public Class SOLNONEXEventArgs
    Inherits NTSEventArgs

    Public Sub New(Optional ByVal strEvent As String = "", Optional ByVal strMessage As String = "")
        MyBase.New(strEvent, strMessage)
    End Sub

End Class
