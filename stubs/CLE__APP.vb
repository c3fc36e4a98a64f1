' Stand-in for the ERP's application object (CLE__APP) that the host hands to every entity: the
' company, the user, the folders, the global options and the translation of texts.
Public Class CLE__APP

    Public Class CLE__USER
        Public Nome As String = ""
    End Class

    Public Class CLE__GVAR
        Public bIvaSpeseIncassoDaImponibMaggiore As Boolean = False
        Public bSpesePiedeIvateDocScorporo As Boolean = False
    End Class

    Public Ditta As String = ""
    Public User As New CLE__USER
    Public oGvar As New CLE__GVAR
    Public Dir As String = IO.Path.GetTempPath
    Public NetDir As String = AppContext.BaseDirectory
    Public ServerDir As String = AppContext.BaseDirectory
    Public InfoError As String = ""
    Public FormatImporti As String = "#,##0.00"

    ''' <summary>The text in the user's language: the ERP runs in Italian, so the text as given.</summary>
    Public Function Tr(ByVal oSender As Object, ByVal lCode As Long, ByVal strText As String) As String
        Return strText
    End Function

End Class
