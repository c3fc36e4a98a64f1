' The members of CLEVEPNFA that the other partial files use and none declares: the posting state
' shared by ElaboraTipo and the ScriviRiga methods, the company's settings, the module flags, Init
' and the entry point Elabora.
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    Public bAlfproRicFromTabnuma As Boolean
    Public bAutotrasportatore As Boolean
    Public bCaDcRaggruppaCorr As Boolean
    Public bCeas As Boolean
    Public bCollega_MG_DI As Boolean
    Public bDocIntraNumreg2DaTabnuma As Boolean
    Public bGestPVR As Boolean
    Public bProfes As Boolean
    Public bRevChargeNumdocDaPartita As Boolean
    Public bRidCodClieDebTurnoDest As Boolean
    Public bUsaAggContropAnagra As Boolean
    Public bUsaContoFatt As Boolean
    Public dTavere As Decimal
    Public dTdare As Decimal
    Public dttAnagcaPecx As New DataTable
    Public dttCA2 As New DataTable
    Public dttMO As New DataTable
    Public dttPeac As New DataTable
    Public dttPecg As New DataTable
    Public dttPecx As New DataTable
    Public dttPeve As New DataTable
    Public lAconcauz As Integer
    Public lConcauz As Integer
    Public lNumRegCorr As Integer
    Public lNumRegTot As Integer
    Public lRkfatt As Integer
    Public lRkincas As Integer
    Public lRkomag As Integer
    Public nCauemfs As Integer
    Public nCauinc As Integer
    Public nCaunoaf As Integer
    Public nCaupag As Integer
    Public nCaurcarc As Integer
    Public nCaurcfrc As Integer
    Public nCaurcftXcee As Integer
    Public nCaurcftcee As Integer
    Public nCaurcnaXcee As Integer
    Public nCaurcnacee As Integer
    Public nCaurffs As Integer
    Public nCausaleTpbf As Integer
    Public nCaustib As Integer
    Public nCaustom As Integer
    Public nCaustomac As Integer
    Public nPeacIva15 As Integer
    Public nPeveIva15 As Integer
    Public strCautregiva As String = ""
    Public strCodCascom As String = ""
    Public strCodSpegen As String = ""
    Public strDAOmagom As String = ""
    Public strDataPlafondProposta As String = ""
    Public strDescauc As String = ""
    Public strDtulliqi As String = ""
    Public strFattXtracee As String = ""
    Public strFattsosp As String = ""
    Public strGestdtciva As String = ""
    Public strNaturaOperazDaCodiva As String = ""
    Public strOldgesived As String = ""
    Public strOpz19 As String = ""
    Public strSerfatt As String = ""
    Public strSerfatt2 As String = ""
    Public strSernoac As String = ""
    Public strSernoac2 As String = ""
    Public strSernoad As String = ""
    Public strSernoad2 As String = ""
    Public strTdociva As String = ""
    Public strTipodoc As String = ""
    Public strTiponume As String = ""
    Public strTiponume2 As String = ""
    Public strTipoprot As String = ""
    Public strTipoprot2 As String = ""
    Public strTmptregiva As String = ""

    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As Object, ByRef oCleLbmenu As Object,
                                   ByVal strTabella As String, ByVal bFiller1 As Boolean, Optional ByVal strFiller1 As String = "",
                                   Optional ByVal strFiller2 As String = "") As Boolean
        Try
            If Not MyBase.Init(App, oScriptEngine, oCleLbmenu, "BDVEPNFA", bFiller1, strFiller1, strFiller2) Then Return False
            oCldPnfa = CType(ocldBase, CLDVEPNFA)
            LeggiDatiDitta()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>The module flags, from the licence calls, and the company's data that posting reads: its
    ''' flags, the counterparts (TABCOVE) and the VAT codes (TABCIVA).</summary>
    Public Overridable Sub LeggiDatiDitta()
        bModuliAcquistati = (ModuliDittaDitt(strDittaCorrente) And 1) <> 0 Or (ModuliExtDittaDitt(strDittaCorrente) And 1024) <> 0
        bCa = (ModuliDittaDitt(strDittaCorrente) And 128) <> 0 Or (ModuliSupDittaDitt(strDittaCorrente) And 128) <> 0
        bCa2 = (ModuliSupDittaDitt(strDittaCorrente) And 256) <> 0
        bAggProvvig = (ModuliDittaDitt(strDittaCorrente) And 8) <> 0
        bGenEffetti = bModuliAcquistati

        Dim dttAnaz As DataTable = oCldPnfa.GetTabella(strDittaCorrente, "TABANAZ")
        bProfes = dttAnaz.Rows.Count > 0 AndAlso NTSCStr(dttAnaz.Rows(0)("tb_azprofes")) = "S"

        dsCove = New DataSet
        dsCove.Tables.Add(oCldPnfa.GetTabella(strDittaCorrente, "TABCOVE"))
        dsTabciva = New DataSet
        dsTabciva.Tables.Add(oCldPnfa.GetTabella(strDittaCorrente, "TABCIVA"))
    End Sub

    Public Overridable Function Elabora() As Boolean
        Throw New NotImplementedException("Elabora: issue 3, Post documents")
    End Function

    Public Overridable Function TestPrecontrolliNotule() As Boolean
        Throw New NotImplementedException("TestPrecontrolliNotule: issue 3, Post documents")
    End Function

    Public Overridable Function WriPriana(ByRef dtrTm As DataRow, ByVal lConto As Integer, ByVal strDarave As String, ByVal dImporto As Decimal,
                                          ByVal lControp As Integer, ByVal dImpVal As Decimal, ByVal dIvaInded As Decimal, ByVal dIvaIndedVal As Decimal,
                                          ByVal strDtIniz As String, ByVal strDtFin As String, ByVal bIva As Boolean, ByRef dtrPN As DataRow,
                                          ByRef dttTmOrig As DataTable) As Boolean
        Throw New NotImplementedException("WriPriana: issue 3, Post documents")
    End Function

End Class
