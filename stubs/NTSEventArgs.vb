' Stand-in for the ERP framework's remote event (NTSEventArgs): a message an entity sends to its host.
Public Class NTSEventArgs
    Inherits EventArgs

    Public strEvent As String
    Public strMessage As String

    Public Sub New(Optional ByVal strEvent As String = "", Optional ByVal strMessage As String = "")
        Me.strEvent = strEvent
        Me.strMessage = strMessage
    End Sub

End Class
