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

        ' The company's registry: professional firm, CEAS, dates of the last journal print, analytic
        ' update and VAT settlement.
        Dim dttAnaz As DataTable = oCldPnfa.GetTabella(strDittaCorrente, "TABANAZ")
        If dttAnaz.Rows.Count > 0 Then
            With dttAnaz.Rows(0)
                bProfes = NTSCStr(.Item("tb_azprofes")) = "S"
                bCeas = NTSCStr(.Item("tb_azceas")) = "S"
                strDtullg = NTSCDate(.Item("tb_azdtullg")).ToShortDateString
                strDtulaca = NTSCDate(.Item("tb_azdtulaca")).ToShortDateString
                strDtulliqi = NTSCDate(.Item("tb_azdtulliqi")).ToShortDateString
            End With
        End If
        bGiroEffettiNoChisCli = Not oCldPnfa.DittaConEmissioneEffettiChiusuraCliente(strDittaCorrente)

        ' The options of the posting program.
        bAlfproRicFromTabnuma = OpzioneSiNo("AlfproRicFromTabnuma")
        bCaDcRaggruppaCorr = OpzioneSiNo("CaDcRaggruppaCorr")
        bCollega_MG_DI = OpzioneSiNo("Collega_MG_DI")
        bDocIntraNumreg2DaTabnuma = OpzioneSiNo("DocIntraNumreg2DaTabnuma")
        bGestDatecomp = OpzioneSiNo("GestDatecomp")
        bGestPVR = OpzioneSiNo("GestPVR")
        bGestStanziamenti = OpzioneSiNo("GestStanziamenti")
        bGirocontoIvaIndedRipartito = OpzioneSiNo("GirocontoIvaIndedRipartito")
        bRegIvaContropRiga1 = OpzioneSiNo("RegIvaContropRiga1")
        bRevChargeNumdocDaPartita = OpzioneSiNo("RevChargeNumdocDaPartita")
        bRidCodClieDebTurnoDest = OpzioneSiNo("RidCodClieDebTurnoDest")
        bRiferimFattureinCG = OpzioneSiNo("RiferimFattureinCG")
        bTestBudget = OpzioneSiNo("TestBudget")
        bUsaAggContropAnagra = OpzioneSiNo("UsaAggContropAnagra")
        bUsaContoFatt = OpzioneSiNo("UsaContoFatt")
        bUsaNumdocPerNumpar = OpzioneSiNo("UsaNumdocPerNumpar")
        strUsaContoFattDoc = oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "UsaContoFattDoc", "0", " ", "0")
        strDataPlafondProposta = oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "DataPlafondProposta", "R", " ", "R")
        strNaturaOperazDaCodiva = oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "NaturaOperazDaCodiva", "", " ", "")
        strOldgesived = oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "Oldgesived", "N", " ", "N")
        strOpz19 = oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "Opz19", "N", " ", "N")
        strRiferimInDescr = oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "RiferimInDescr", ",", " ", ",")

        dsCove = New DataSet
        dsCove.Tables.Add(oCldPnfa.GetTabella(strDittaCorrente, "TABCOVE"))
        dsTabciva = New DataSet
        dsTabciva.Tables.Add(oCldPnfa.GetTabella(strDittaCorrente, "TABCIVA"))
        ' The settings and analytic accounts of the dual analytic accounting.
        oCldPnfa.ValCodiceDb("1", strDittaCorrente, "TABPECX", "N", "", dttPecx)
        dttAnagcaPecx = oCldPnfa.GetTabella(strDittaCorrente, "ANAGCA")
    End Sub

    ''' <summary>A yes/no option of the posting program (BSVEPNFA), off by default.</summary>
    Private Function OpzioneSiNo(ByVal strOpzione As String) As Boolean
        Return CBool(oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", strOpzione, "0", " ", "0"))
    End Function

    ''' <summary>
    ''' Posts the documents of every type in strTiporks with the parameters set by the caller (the
    ''' posting screen, grouped receipts, parcels, or ElaboraSingoloDoc). Returns True when every
    ''' type went through.
    ''' </summary>
    Public Overridable Function Elabora() As Boolean
        Dim bOk As Boolean = True
        Try
            ' What the run reads once: the company's data, the settings of the accounting year and
            ' the posting settings, then the working tables with the columns of their tables.
            LeggiDatiDitta()
            Dim dttEsco As New DataTable
            If Not oCldPnfa.ValCodiceDb(nEscomp.ToString, strDittaCorrente, "TABESCO", "N", "", dttEsco) Then
                LogWrite(oApp.Tr(Me, 0, "Esercizio contabile |" & nEscomp & "| inesistente." & vbCrLf & "Elaborazione non possibile."), True)
                Return False
            End If
            strDtineser = NTSCDate(dttEsco.Rows(0)("tb_dtineser")).ToShortDateString
            strDtfieser = NTSCDate(dttEsco.Rows(0)("tb_dtfieser")).ToShortDateString
            If Not LeggiTabpevePeacPecgConto(0, "") Then Return False
            lContoIVASplitPayment = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttPecg.Rows(0)("tb_contrivasplit")),
                                                                     NTSCInt(dttPecg.Rows(0)("tb_conivasplit")))

            dttPN = oCldPnfa.GetStrutturaTabella("PRINOT")
            dttMO = oCldPnfa.GetStrutturaTabella("MOVIVA")
            dttSC = oCldPnfa.GetStrutturaTabella("SCADEN")
            dttCA = oCldPnfa.GetStrutturaTabella("PRIANA")
            dttCA2 = oCldPnfa.GetStrutturaTabella("PRIANA2")
            dttControp = New DataTable
            For Each strCol As String In {"lControp", "dImporto", "dImpVal", "dIvaInded", "dIvaIndedVal"}
                dttControp.Columns.Add(strCol, If(strCol = "lControp", GetType(Integer), GetType(Decimal)))
            Next
            For Each strCol As String In {"strDtIniz", "strDtFin", "strDtInizOrig", "strDtFinOrig"}
                dttControp.Columns.Add(strCol, GetType(String))
            Next
            dttControp.Columns.Add("lContoIvaInded", GetType(Integer))
            dttControp.Columns.Add("strIvaInded", GetType(String))

            For Each chTipork As Char In strTiporks
                If Not ElaboraTipo(chTipork.ToString) Then bOk = False
            Next
            Return bOk
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The checks before posting notule: the customers' and transit accounts for notule set in
    ''' 'Personalizzazione contabilità', and the notule cause of 'Personalizzazione parcellazione'
    ''' existing and not a VAT cause.
    ''' </summary>
    Public Overridable Function TestPrecontrolliNotule() As Boolean
        Dim dttCau As New DataTable
        Try
            If lConClinot = 0 Or lConTranot = 0 Then
                LogWrite(oApp.Tr(Me, 0, "In 'Personalizzazione contabilità' non sono state impostate le contropartite 'Clienti c/notule' e/o 'Transitorio notule'." & vbCrLf &
                                 "Contabilizzazione notule non possibile."), True)
                Return False
            End If
            If Not oCldPnfa.ValCodiceDb(nCausNotul.ToString, strDittaCorrente, "TABCAUC", "N", "", dttCau) Then
                LogWrite(oApp.Tr(Me, 0, "Causale contabile notule |" & nCausNotul & "| inesistente o non impostata in 'Personalizzazione parcellazione'." & vbCrLf &
                                 "Contabilizzazione notule non possibile."), True)
                Return False
            End If
            If NTSCStr(dttCau.Rows(0)("tb_tipreg")) <> " " Then
                LogWrite(oApp.Tr(Me, 0, "La causale contabile notule |" & nCausNotul & "| non puo' essere una causale di tipo Iva." & vbCrLf &
                                 "Contabilizzazione notule non possibile."), True)
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    Public Overridable Function WriPriana(ByRef dtrTm As DataRow, ByVal lConto As Integer, ByVal strDarave As String, ByVal dImporto As Decimal,
                                          ByVal lControp As Integer, ByVal dImpVal As Decimal, ByVal dIvaInded As Decimal, ByVal dIvaIndedVal As Decimal,
                                          ByVal strDtIniz As String, ByVal strDtFin As String, ByVal bIva As Boolean, ByRef dtrPN As DataRow,
                                          ByRef dttTmOrig As DataTable) As Boolean
        ' The analytic rows (dttCA) of the journal row dtrPN of counterpart lControp on the ledger account
        ' lConto. The counterpart's movement rows whose warehouse cause posts the analytic here (tb_testci
        ' E debit, B credit) go through TrattaSnaCa, each on its own CA account; what they leave uncovered
        ' (all of it when there is none) goes through WriPrianaAcc to the first CA account linked to
        ' lConto, with the document's centre. With bIva the rows carry only the non-deductible VAT.
        ' Rows whose analytic the warehouse records (tb_testci D, A) set bit 1 of nCADoc and rows posted
        ' here bit 2: the caller drops the analytic rows of a document at 1 and refuses it at 3.
        Dim dttConto As New DataTable
        Dim dttMMca As New DataTable
        Dim dttMMcaCg As DataTable
        Dim dTotCa As Decimal = 0
        Dim dTotCav As Decimal = 0
        Dim dValori As Decimal = 0
        Dim dValoriv As Decimal = 0
        Dim dResto As Decimal = 0
        Dim dRestoVal As Decimal = 0

        Try
            ' An account that the analytic accounting does not follow gets no analytic rows.
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dttConto)
            If dttConto.Rows.Count = 0 OrElse NTSCStr(dttConto.Rows(0)("an_flci")).Trim = "" Then Return True

            If Not oCldPnfa.GetMovmagCA(strDittaCorrente, NTSCStr(dtrTm("tm_tipork")), NTSCInt(dtrTm("tm_anno")), NTSCStr(dtrTm("tm_serie")),
                                        NTSCInt(dtrTm("tm_numdoc")), lControp, strDtIniz, strDtFin, dttMMca, NTSCStr(dtrTm("xx_raggr")),
                                        NTSCInt(dtrTm("xx_dtttm")), dttTmOrig) Then Return False

            If dttMMca.Select("tb_testci IN ('D', 'A')").Length > 0 Then nCADoc = nCADoc Or 1
            dttMMcaCg = dttMMca.Clone
            For Each dtrMM As DataRow In dttMMca.Select("tb_testci IN ('E', 'B')")
                dttMMcaCg.ImportRow(dtrMM)
                dValori += NTSCDec(dtrMM("valore"))
                dValoriv += NTSCDec(dtrMM("valorev"))
            Next
            If dttMMcaCg.Rows.Count > 0 Then nCADoc = nCADoc Or 2
            ' The caller will drop or refuse this document's analytic rows: nothing to write.
            If nCADoc = 1 Or nCADoc = 3 Then Return True

            If dttMMcaCg.Rows.Count > 0 Then
                If Not TrattaSnaCa(dtrTm, strDarave, " ", 0, lConto, dImporto, dImpVal, dIvaInded, dIvaIndedVal, strDtIniz, strDtFin, bIva,
                                   dttMMcaCg, dTotCa, dTotCav, dtrPN) Then Return False
            End If

            ' TrattaSnaCa totals each row's value plus its VAT share, whatever bIva says.
            If bIva Then
                dResto = ArrDbl(dIvaInded - (dTotCa - dValori), oCldPnfa.TrovaNdec(0))
                dRestoVal = ArrDbl(dIvaIndedVal - (dTotCav - dValoriv), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            Else
                dResto = ArrDbl(dImporto + dIvaInded - dTotCa, oCldPnfa.TrovaNdec(0))
                dRestoVal = ArrDbl(dImpVal + dIvaIndedVal - dTotCav, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            End If
            If dResto <> 0 Or dRestoVal <> 0 Then
                If Not WriPrianaAcc(lConto, strDarave, dResto, dRestoVal, dtrPN, dtrTm) Then Return False
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        Finally
            dttConto.Clear()
            dttMMca.Clear()
        End Try
    End Function

End Class
