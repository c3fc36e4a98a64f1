' Stand-in for the ERP's commissions generation entity (CLEPRGNPV), which GeneraProvvigioni hands a
' posted document to.
Public Class CLEPRGNPV

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As SOLNONEXEventArgs)

    Public strUsaContoFattDoc As String = "0"
    Public DDTEmessiNoSimulazione As Boolean
    Public bProvvig2 As Boolean
    Public LogError As Boolean
    Public LogFileName As String = ""

    Public Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As Object, ByRef oCleLbmenu As Object, ByVal strTabella As String,
                         ByVal bFiller1 As Boolean) As Boolean
        Throw New NotImplementedException("CLEPRGNPV.Init: issue 6, Effects and commissions after posting")
    End Function

    Public Function AggiornaStato(ByVal strDatDa As String, ByVal strDatA As String, ByVal nAgenteDa As Integer, ByVal nAgenteA As Integer,
                                  ByVal bFatture As Boolean, ByVal bFattDiff As Boolean, ByVal bFattAcc As Boolean, ByVal bNoteCred As Boolean,
                                  ByVal bCorrisp As Boolean, ByVal bFattRicFisc As Boolean, ByVal bFattAccRicFisc As Boolean,
                                  ByVal bRicFisc As Boolean, ByVal bDDT As Boolean, ByVal bNoteAddeb As Boolean, ByVal bFiller1 As Boolean,
                                  ByVal nFiller As Integer, ByVal bFiller2 As Boolean, ByVal strWhere As String) As Boolean
        Throw New NotImplementedException("CLEPRGNPV.AggiornaStato: issue 6, Effects and commissions after posting")
    End Function

    Public Function LogStart(ByVal strProgramma As String, ByVal strTitolo As String) As Boolean
        Throw New NotImplementedException("CLEPRGNPV.LogStart: issue 6, Effects and commissions after posting")
    End Function

    Public Sub LogStop()
        Throw New NotImplementedException("CLEPRGNPV.LogStop: issue 6, Effects and commissions after posting")
    End Sub

    Public Function Elabora(ByVal strDatDa As String, ByVal strDatA As String, ByVal nAgenteDa As Integer, ByVal nAgenteA As Integer,
                            ByVal bFatture As Boolean, ByVal bFattDiff As Boolean, ByVal bFattAcc As Boolean, ByVal bNoteCred As Boolean,
                            ByVal bCorrisp As Boolean, ByVal bFattRicFisc As Boolean, ByVal bFattAccRicFisc As Boolean,
                            ByVal bRicFisc As Boolean, ByVal bDDT As Boolean, ByVal bNoteAddeb As Boolean, ByVal bFiller1 As Boolean,
                            ByVal bFiller2 As Boolean, ByVal nFiller1 As Integer, ByVal strFiller1 As String, ByVal nFiller2 As Integer,
                            ByVal strTipo As String, ByVal bFiller3 As Boolean, ByVal strWhere As String) As Boolean
        Throw New NotImplementedException("CLEPRGNPV.Elabora: issue 6, Effects and commissions after posting")
    End Function

End Class
