' Stand-in for the ERP framework's base of business entities (CLE__BASN): what the host hands in
' at Init, the entity's log, its remote events and the licence calls. The licence stand-in always
' answers 0: the company has bought no module.
Public Class CLE__BASN

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)

    Public oApp As CLE__APP
    Public strDittaCorrente As String = ""
    Public oScript As Object
    Public oCleComm As CLELBMENU
    Public ocldBase As CLD__BASE
    Public CustomClass As Object
    ''' <summary>The entity's log, one line a message, errors marked.</summary>
    Public ReadOnly aLog As New List(Of String)

    ''' <summary>Takes what the host hands in and creates the data layer named by strTabella
    ''' (BDxxxxxx stands for CLDxxxxxx), or the framework's own.</summary>
    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As Object, ByRef oCleLbmenu As Object,
                                     ByVal strTabella As String, ByVal bFiller1 As Boolean, Optional ByVal strFiller1 As String = "",
                                     Optional ByVal strFiller2 As String = "") As Boolean
        oApp = App
        oScript = oScriptEngine
        oCleComm = CType(oCleLbmenu, CLELBMENU)
        strDittaCorrente = App.Ditta
        Dim oDal As Object = Nothing
        If strTabella <> "" AndAlso CLN__STD.NTSIstanziaDll(App.ServerDir, App.NetDir, "", strTabella, oDal, "", False) Then
            ocldBase = CType(oDal, CLD__BASE)
        Else
            ocldBase = New CLD__BASE
        End If
        ocldBase.strDittaCorrente = strDittaCorrente
        Return True
    End Function

    Public Overridable Function LogWrite(ByVal strText As String, ByVal bError As Boolean) As Boolean
        aLog.Add(If(bError, "ERR ", "") & strText)
        Return True
    End Function

    Public Overridable Sub ThrowRemoteEvent(ByVal e As NTSEventArgs)
        RaiseEvent RemoteEvent(Me, e)
    End Sub

    Public Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

End Class
