' Stand-in for the framework's exception of the add-on entities (SOLNONEXException).
Public Class SOLNONEXException
    Inherits NTSException

    Public Sub New(ByVal strMessage As String)
        MyBase.New(strMessage)
    End Sub

End Class
