' Posts every pending document of one type code as accounting registrations, processing documents
' one at a time. The method first rejects option combinations the run cannot handle, loads the
' candidate documents through oCldPnfa, drops some of them, and remaps payment counter-accounts by
' department. For each document it resets the shared working tables (dttControp, dttPN, dttMO,
' dttSC, dttCA and dttCA2), checks that first posting or reposting is allowed, and chooses the
' causale, IVA register and protocol numbers. It then calls the ScriviRiga methods in a fixed
' order, adds separate registrations for gifts, DDT compensation and collections where needed, and
' hands the tables to CreaRegistrazione. A failure on one document jumps to Prossimo, which clears
' the tables so the loop can move on.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Returns True when the type code is blank or when the loop ends. Returns False when a global
    ''' precondition fails, when no document is selected, when MemPartitaeDatdoc fails, or when
    ''' GetScadenFattura fails during reposting. Problems that belong to a single document are only
    ''' logged, and that document is skipped. If GestErrorCallThrow says not to rethrow, the Catch
    ''' block raises a remote event and the function ends without a Return, so it yields the Boolean
    ''' default False.
    ''' </summary>
    Public Overridable Function ElaboraTipo(ByVal strTipork As String) As Boolean
        Dim dttDoc As New DataTable
        Dim dttCorr As New DataTable
        Dim dttTab As New DataTable
        Dim dttTab2 As New DataTable
        Dim strErr As String = ""
        Dim bOk As Boolean = False
        ' Passed to RitornaContoPrimaRiga and TestrielabAndRielab, and later tested for "S" to
        ' decide whether the partita and its scadenze must be checked. It is declared once,
        ' outside the document loop, and is never reset per document in this method.
        Dim strScaden As String = "S"
        Dim lContoCf As Integer = 0
        Dim i As Integer = 0
        Dim nConta As Integer = 0
        Dim nUltimo As Integer = 0
        Dim dTotImpInded As Decimal = 0
        Dim dTotImpIndedVal As Decimal = 0
        Dim dIvaIndedRip As Decimal = 0
        Dim dIvaIndedValRip As Decimal = 0
        ' Number of IVA code columns scanned when writing IVA lines. It is set again to 4 or 8
        ' from bCeas just before that loop, so this starting value only matters if that branch is
        ' never reached.
        Dim nMaxIva As Integer = 8
        Dim bStornoStanz As Boolean = False
        Dim strStornoStanz As String = ""
        ' Set when register 1 takes a fresh protocol from the "P" numbering. CreaRegistrazione
        ' receives the flag together with strKeyProt and lNumprotNuma. The flag is reset at the
        ' start of each document and cleared whenever an existing protocol is reused or the
        ' document is extra-CEE.
        Dim bAggProt As Boolean = False
        Dim strKeyProt As String = ""
        Dim lNumprotNuma As Integer = 0
        ' Register-2 counterpart of bAggProt, strKeyProt and lNumprotNuma. It is used only for
        ' documents that need a second IVA register (intra or reverse charge).
        Dim bAggProt2 As Boolean = False
        Dim strKeyProt2 As String = ""
        Dim lNumprotNuma2 As Integer = 0
        Dim dttScad As New DataTable
        Dim dTotScad As Decimal = 0
        ' A single grouping helper reused twice: first to list the distinct tm_conto values when
        ' checking for blocked customers, then to total DDT acconti per partita during
        ' compensation.
        Dim oGroupBy As New CLEGROUPBY
        Dim dttGroup As New DataTable
        ' True only when bBnrepnco is set and the type is "C" or "F". It enables the grouped
        ' handling that fills dttCorr through RaggruppaCorrIncassati and reads the IVA register
        ' number from the document.
        Dim bRaggrCorr As Boolean = False
        ' The four *Old values are filled by TestrielabAndRielab with the partita of the previous
        ' posting. They are then passed to GetScadenFattura and CreaRegistrazione, so a reposting
        ' can find and replace what the earlier run wrote.
        Dim lContoOld As Integer = 0
        Dim nAnnparOld As Integer = 0
        Dim strAlfparOld As String = ""
        Dim lNumparOld As Integer = 0
        ' References to the registrations made by the previous posting of the document: the main
        ' entry (Ef), the collection (In) and the gifts (Om). They are read from the document row
        ' only when reposting an already posted document, and stay empty or 0 for a first posting.
        Dim strDatregEf As String = ""
        Dim lNumregEf As Integer = 0
        Dim strDatregIn As String = ""
        Dim lNumregIn As Integer = 0
        Dim strDatregOm As String = ""
        Dim lNumregOm As Integer = 0
        ' Records which numbering series ("A" or "S") supplied lNumdoc for the second register. It
        ' is passed to CreaRegistrazione.
        Dim strTipoNumdoc As String = "A"
        Dim strTmp As String = ""
        ' Series taken from the causale's tb_seriedocem. When it is non-blank, it overrides the
        ' TABNUMA lookup for the second document number.
        Dim strSeriedocem As String = " "
        Dim dttScadSald As New DataTable
        Dim drNregiva() As DataRow = Nothing
        Dim dtDatregIva As Date
        Dim lNumregIva As Integer = 0
        ' Output of CreaFatturaFigurativa. When that call fails, this value separates "already
        ' printed in definitive" (False, logged specifically) from other failures.
        Dim bFattFigOk As Boolean = True
        Try
            ' The type code is compared as upper case from here on. A blank code counts as
            ' "nothing to do" and returns True, not False.
            strTipork = strTipork.ToUpper
            If strTipork.Trim = "" Then Return True

            ' Counters and registration numbers are shared class state, so they are zeroed here.
            ' Values from a previous call would otherwise leak into this run's totals and into the
            ' registrations it creates.
            strTipodoc = TipoDocumento(strTipork)
            lRkfatt = 0
            lRkomag = 0
            lRkincas = 0
            dTdare = 0
            dTavere = 0
            lNumRegCorr = 0
            lNumreg = 0
            lNumregFatt = 0
            lNumregOmaggi = 0
            lNumregIncasso = 0
            lNumregStanziamenti = 0

            ' Type "3" follows its own path (the Notule label) and has extra prechecks. If they
            ' fail, the whole run stops.
            If strTipork = "3" Then
                If Not TestPrecontrolliNotule() Then Return False
            End If

            ' When bModuliAcquistati is False, types J, K, L, M, T and "(" cannot be posted at
            ' all. The logged message ties this to the accounting programs not being among the
            ' purchased modules.
            If Not bModuliAcquistati Then
                If strTipork = "J" Or strTipork = "K" Or strTipork = "L" Or strTipork = "M" Or strTipork = "T" Or strTipork = "(" Then
                    LogWrite(oApp.Tr(Me, 128769428561141000, "Non è possibile contabilizzare i documenti di tipo |'" & strTipodoc & "'| in quanto i programmi di Contabilità non risultano essere tra i moduli acquistati"), True)
                    Return False
                End If
            End If

            ' Types "I" and "F" are accepted only when collections are posted in the same run
            ' (bIncassi), because their posting depends on collection entries.
            If strTipork = "I" Or strTipork = "F" Then
                If Not bIncassi Then
                    LogWrite(oApp.Tr(Me, 128769443096971000, "Quando si chiede la contabilizzazione di ricevute fiscali è necessario contabilizzare anche gli incassi."), True)
                    Return False
                End If
            End If

            ' These four codes are refused unconditionally, before any data is read.
            Select Case strTipork
                Case "M", "Z", "T", "U"
                    LogWrite(oApp.Tr(Me, 128769442453783000, "In questa versione non e' possibile la contabilizzazione del documento di tipo |'" & strTipodoc & "'|."), True)
                    Return False
            End Select

            ' Generating effetti while reposting already posted documents is allowed only if
            ' bDelEffettiNoPres is also on. Otherwise old effetti could remain attached to a
            ' document that is being rewritten.
            If bGenEffetti Then
                If bRielab And Not bDelEffettiNoPres Then
                    LogWrite(oApp.Tr(Me, 130397971390280672, "In rielaborazione documenti già elaborati non è possibile generare gli effetti se non è anche spuntato 'Cancella emiss. effetti collegati a fattura NON pres. banca'"), True)
                    Return False
                End If
            End If

            ' Grouped mode for "C" and "F" requires the full document range, 0 to 999999999, and
            ' tipo bolla/fattura 0. This ensures RaggruppaCorrIncassati sees every document to
            ' group. Collections must also be posted, otherwise the run stops.
            If bBnrepnco And (strTipork = "C" Or strTipork = "F") Then bRaggrCorr = True
            If bRaggrCorr Then
                If nTipobf <> 0 Or lNumdocDa <> 0 Or lNumdocA <> 999999999 Then
                    LogWrite(oApp.Tr(Me, 129592790799941406, "ATTENZIONE: nell'elaborazione di corrispettivi o Ricevute fiscali emesse 'con raggruppamento' i documenti devono essere contabilizzati da numero 0 a numero 999999999 e il tipo bolla/fattura deve essere impostato a 0. Elaborazione interrotta"), True)
                    Return False
                End If
                If Not bIncassi Then
                    LogWrite(oApp.Tr(Me, 129592793228935547, "ATTENZIONE: nell'elaborazione di corrispettivi o Ricevute fiscali emesse 'con raggruppamento' il flag 'Contabilizza anche incassi associati' deve essere spuntato. Elaborazione interrotta"), True)
                    Return False
                End If
            End If

            ' With bCa2 active, "B" documents can be processed only in the collections-only mode
            ' (bContIncDDT).
            If bCa2 And strTipork = "B" And Not bContIncDDT Then
                LogWrite(oApp.Tr(Me, 129276479925387969, "Con la 'Contabilità analitica duplice contabile' attiva non è possibile contabilizzare i DDT emessi (possono essere contabilizzati solo i relativi incassi come 'acconti')."), True)
                Return False
            End If

            ' The parent program decides the loader. BNPAPNPA uses GetDocumentiDaContabParcelle;
            ' every other parent uses GetDocumentiDaContab, which also receives bBnrepnco. Both
            ' fill dttDoc, and a False result ends the run.
            If strPrgParent = "BNPAPNPA" Then
                If Not oCldPnfa.GetDocumentiDaContabParcelle(strDittaCorrente, strTipork, strUsaContoFattDoc, nAnnoDoc, strDatdocDa, strDatdocA, strSeriedocDa, strSeriedocA, lNumdocDa, lNumdocA, bRielab, nTipobf, dttDoc) Then Return False
            Else
                ' For "B" with bContIncDDT, the account mode passed to the loader becomes "2"
                ' whenever strUsaContoFattDoc is not "0" or bUsaContoFatt is set. Example:
                ' strUsaContoFattDoc "1" gives "2"; "0" with bUsaContoFatt False keeps "0".
                strTmp = strUsaContoFattDoc
                If strTipork = "B" And bContIncDDT Then
                    If strUsaContoFattDoc <> "0" Or bUsaContoFatt Then strTmp = "2"
                End If
                If Not oCldPnfa.GetDocumentiDaContab(strDittaCorrente, strTipork, strTmp, nAnnoDoc, strDatdocDa, strDatdocA, strSeriedocDa, strSeriedocA, lNumdocDa, lNumdocA, bRielab, nTipobf, dttDoc, bBnrepnco) Then Return False
                ' For BNREPNCO type "C", documents with tm_scostp "N" and tm_retail "S" are only
                ' reported. They stay in dttDoc and are still posted.
                If strPrgParent = "BNREPNCO" AndAlso strTipork = "C" Then
                    Dim drScontr() As DataRow = dttDoc.Select("tm_scostp = 'N' AND tm_retail = 'S'")
                    For nRiga As Integer = 0 To drScontr.Length - 1
                        LogWrite(oApp.Tr(Me, 130353885442601428, "Non è stato stampato lo scontrino per il corrispettivo |" & NTSCInt(drScontr(nRiga)("tm_anno")) & " " & CStrSQL(drScontr(nRiga)("tm_serie")) & " " & NTSCInt(drScontr(nRiga)("tm_numdoc")) & "|."), True)
                    Next
                End If
            End If

            ' In collections-only DDT mode, a document without either payment amount has nothing
            ' to post, so it is removed. AcceptChanges turns the deletions into real removals, so
            ' Rows.Count and later loops no longer see those rows.
            If strTipork = "B" And bContIncDDT Then
                For Each drDel As DataRow In dttDoc.Select("tm_pagato = 0 AND tm_pagato2 = 0")
                    drDel.Delete()
                Next
                dttDoc.AcceptChanges()
            End If

            ' strTmp is reused here as the text of the blocked-customer log line.
            strTmp = ""
            If dttDoc.Rows.Count > 0 Then
                ' Optional check driven by the SegnalaCreazDocumCliFornBloccati setting, default
                ' "0". Grouping by tm_conto queries ANAGRA once per account instead of once per
                ' document.
                If CBool(oCldPnfa.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "SegnalaCreazDocumCliFornBloccati", "0", " ", "0")) Then
                    oGroupBy = New CLEGROUPBY
                    dttGroup.Clear()
                    If oGroupBy.NTSGroupBy(dttDoc, dttGroup, "tm_conto", "", "tm_conto") Then
                        If dttGroup.Rows.Count > 0 Then
                            For i = 0 To dttGroup.Rows.Count - 1
                                ' Row 0 of dttTab2 is read right after a successful lookup. An
                                ' account whose an_tipo is not "S" and whose an_blocco is "B" has
                                ' all of its documents deleted from dttDoc, so none of them is
                                ' posted.
                                If oCldPnfa.ValCodiceDb(NTSCStr(dttGroup.Rows(i)("tm_conto")), strDittaCorrente, "ANAGRA", "N", "", dttTab2, "", "", "") Then
                                    With dttTab2.Rows(0)
                                        If NTSCStr(.Item("an_tipo")) <> "S" And NTSCStr(.Item("an_blocco")) = "B" Then
                                            strTmp = "    . Cliente: " & NTSCStr(.Item("an_conto")) & IIf(NTSCStr(.Item("an_descr1")).Trim <> "", " - ", "").ToString & NTSCStr(.Item("an_descr1")).Trim & " scartato in quanto con 'Blocco Fisso'" & vbCrLf
                                            LogWrite(strTmp, True)
                                            For Each drDel As DataRow In dttDoc.Select("tm_conto = " & NTSCInt(.Item("an_conto")))
                                                drDel.Delete()
                                            Next
                                            dttDoc.AcceptChanges()
                                        End If
                                    End With
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            ' After filtering, an empty selection is treated as a failure of the run. The user
            ' gets a message instead of a silent success.
            If dttDoc.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128769457274119000, "Non esistono documenti di tipo |'" & strTipodoc & "'| da trattare con queste caratteristiche."), True)
                Return False
            End If

            ' In BNREPNCO mode for "C" and "F", nAnnoDoc is replaced by the lowest tm_anno among
            ' the loaded documents, taken from the first row of the ascending sort. That year is
            ' then used for every TABNUMA and register lookup in the run.
            If bBnrepnco And (strTipork = "C" Or strTipork = "F") Then nAnnoDoc = NTSCInt(dttDoc.Select("", "tm_anno ASC")(0)("tm_anno"))
            If bRaggrCorr Then
                ' Only in grouped mode is dttCorr filled. Otherwise it stays empty, so the dttCorr
                ' remapping loop below does nothing and dttCorr reaches the ScriviRiga methods
                ' with no rows.
                If Not RaggruppaCorrIncassati(strTipork, dttDoc, dttCorr, bBnrepnco) Then Return False
            End If

            ' Outside BNPAPNPA, a document with a department code (tm_codrepc) may carry its own
            ' cash counter-account for each payment code. A non-zero result from
            ' GetContropFromRepcpaga replaces tb_concassp or tb_concassp2; a 0 leaves the value
            ' from the load. The variable i is reused here as a plain holder.
            For Each drDoc As DataRow In dttDoc.Rows
                If strPrgParent <> "BNPAPNPA" AndAlso NTSCStr(drDoc("tm_codrepc")).Trim <> "" Then
                    If NTSCInt(drDoc("tm_codpaga")) <> 0 Then
                        i = oCldPnfa.GetContropFromRepcpaga(strDittaCorrente, NTSCStr(drDoc("tm_codrepc")), NTSCInt(drDoc("tm_codpaga")))
                        If i <> 0 Then drDoc("tb_concassp") = i
                    End If
                    If NTSCInt(drDoc("tm_codpaga2")) <> 0 Then
                        i = oCldPnfa.GetContropFromRepcpaga(strDittaCorrente, NTSCStr(drDoc("tm_codrepc")), NTSCInt(drDoc("tm_codpaga2")))
                        If i <> 0 Then drDoc("tb_concassp2") = i
                    End If
                End If
            Next
            ' Makes the remapped values the rows' current state before the per-document loop reads
            ' them.
            dttDoc.AcceptChanges()

            ' Same remapping as for dttDoc, applied to the grouped rows built by
            ' RaggruppaCorrIncassati. This keeps both tables consistent when grouped lines are
            ' written.
            For Each drCorr As DataRow In dttCorr.Rows
                If strPrgParent <> "BNPAPNPA" AndAlso NTSCStr(drCorr("tm_codrepc")).Trim <> "" Then
                    If NTSCInt(drCorr("tm_codpaga")) <> 0 Then
                        i = oCldPnfa.GetContropFromRepcpaga(strDittaCorrente, NTSCStr(drCorr("tm_codrepc")), NTSCInt(drCorr("tm_codpaga")))
                        If i <> 0 Then drCorr("tb_concassp") = i
                    End If
                    If NTSCInt(drCorr("tm_codpaga2")) <> 0 Then
                        i = oCldPnfa.GetContropFromRepcpaga(strDittaCorrente, NTSCStr(drCorr("tm_codrepc")), NTSCInt(drCorr("tm_codpaga2")))
                        If i <> 0 Then drCorr("tb_concassp2") = i
                    End If
                End If
            Next
            dttCorr.AcceptChanges()

            ' Total shown in the progress label as "n of total". It is also the base of the
            ' discarded count in the final log line.
            lNumRegTot = dttDoc.Rows.Count
            ' Every per-document value is reset first. Many of them are class-level fields read by
            ' the ScriviRiga methods, and values from the previous document must not reach this
            ' one.
            For Each drT As DataRow In dttDoc.Rows
                strIEDDatreg = ""
                lIEDNumreg = 0
                nIEDRigareg = 0
                nCADoc = 0
                bAggProt = False
                bAggProt2 = False
                lNumregFatt = 0
                lNumregOmaggi = 0
                lNumregIncasso = 0
                lNumregStanziamenti = 0
                lContoOld = 0
                nAnnparOld = 0
                strAlfparOld = ""
                lNumparOld = 0
                strDatregEf = ""
                lNumregEf = 0
                strDatregIn = ""
                lNumregIn = 0
                strDatregOm = ""
                lNumregOm = 0
                dTotivaRC = 0
                dTotivavRC = 0
                ' Progress index. It advances even for documents that are later skipped.
                lNumRegCorr += 1
                ' The working tables are emptied and committed so each document starts with no
                ' rows and no pending row states.
                dttControp.Clear()
                dttPN.Clear()
                dttMO.Clear()
                dttSC.Clear()
                dttCA.Clear()
                If bCa2 Then dttCA2.Clear()
                dttControp.AcceptChanges()
                dttPN.AcceptChanges()
                dttMO.AcceptChanges()
                dttSC.AcceptChanges()
                dttCA.AcceptChanges()
                If bCa2 Then dttCA2.AcceptChanges()

                ' Human-readable reference used in every later message. The series is appended
                ' after "/" only when tm_serie is not a single space.
                strEstremidoc = oApp.Tr(Me, 128770982975606000, "di tipo |'" & strTipodoc & "'| n.|" & drT("tm_numdoc").ToString & IIf(drT("tm_serie").ToString <> " ", "/" & drT("tm_serie").ToString, "").ToString & "| del |" & drT("tm_anno").ToString & "|")

                ' A document whose tm_flagiva_1 is "S" is never posted. The message says it must
                ' be regenerated first because documents it contains were changed or deleted.
                If NTSCStr(drT("tm_flagiva_1")).ToUpper = "S" Then
                    LogWrite(oApp.Tr(Me, 129302213191757813, "ATTENZIONE: Il documento |" & strEstremidoc & "| NON CONTABILIZZATO perchè deve essere rielaborato (dopo essere stato generato uno o più documenti in esso contenuti sono stati modificati/cancellati)"), True)
                Else
                    ThrowRemoteEvent(New NTSEventArgs("AGGIOLABEL", oApp.Tr(Me, 128769973837496000, "Registrazione |" & strTipodoc & " " & lNumRegCorr & "| di |" & lNumRegTot & "| in corso (|" & drT("tm_anno").ToString & "/" & drT("tm_serie").ToString & "/" & drT("tm_numdoc").ToString & "|) ...")))
                    nAggControp = 0
                    ' nAggControp starts at 0 for each document. When bUsaAggContropAnagra is on,
                    ' LeggiTabpevePeacPecgConto is called with the document's account and date,
                    ' and nAggControp is later passed to CreaRegistrazione.
                    If bUsaAggContropAnagra Then LeggiTabpevePeacPecgConto(NTSCInt(drT("tm_conto")), NTSCStr(drT("tm_datdoc")))

                    ' Payment status drives which lines are written. The document is fully
                    ' collected when its net total (tm_totdoc minus tm_totomag) is at most pagato
                    ' + pagato2 − resto + abbuono, not collected when both payments are 0, and
                    ' partially collected otherwise. Example: total 100, pagato 60, the rest 0:
                    ' 100 ≤ 60 fails and pagato ≠ 0, so partial. With pagato 0 and abbuono 100,
                    ' the first test already succeeds.
                    If NTSCDec(drT("tm_totdoc")) - NTSCDec(drT("tm_totomag")) <= NTSCDec(drT("tm_pagato")) + NTSCDec(drT("tm_pagato2")) - NTSCDec(drT("tm_resto")) + NTSCDec(drT("tm_abbuono")) Then
                        bTotinc = True
                        bParzinc = False
                        bNotinc = False
                    ElseIf NTSCDec(drT("tm_pagato")) = 0 And NTSCDec(drT("tm_pagato2")) = 0 Then
                        bTotinc = False
                        bParzinc = False
                        bNotinc = True
                    Else
                        bTotinc = False
                        bParzinc = True
                        bNotinc = False
                    End If

                    ' For F, I, P and S the cash accounts come from the (possibly remapped)
                    ' counter-account codes through TrovaContoDaCodcontr. A code of 0 falls back
                    ' to lConcasPeve for that payment.
                    If strTipork = "F" Or strTipork = "I" Or strTipork = "P" Or strTipork = "S" Then
                        If NTSCInt(drT("tb_concassp")) > 0 Then
                            lConcas = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(drT("tb_concassp")))
                        Else
                            lConcas = lConcasPeve
                        End If
                        If NTSCInt(drT("tb_concassp2")) > 0 Then
                            lConcas2 = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(drT("tb_concassp2")))
                        Else
                            lConcas2 = lConcasPeve
                        End If
                    End If

                    ' Amounts used by the collection lines. Example: totdoc 100, totomag 10,
                    ' pagato 50, abbuono 5, pagato2 0, resto 0 gives 55 collected and 100 − 10 −
                    ' 55 = 35 not collected. The currency versions use only pagatov and abbuonov,
                    ' without pagato2 and resto.
                    dImpincassato = NTSCDec(drT("tm_pagato")) + NTSCDec(drT("tm_abbuono")) + NTSCDec(drT("tm_pagato2")) - NTSCDec(drT("tm_resto"))
                    dImpnotincassato = NTSCDec(drT("tm_totdoc")) - NTSCDec(drT("tm_totomag")) - (NTSCDec(drT("tm_pagato")) + NTSCDec(drT("tm_abbuono")) + NTSCDec(drT("tm_pagato2")) - NTSCDec(drT("tm_resto")))
                    dImpincassatov = NTSCDec(drT("tm_pagatov")) + NTSCDec(drT("tm_abbuonov"))
                    dImpnotincassatov = NTSCDec(drT("tm_totdocv")) - NTSCDec(drT("tm_totomagv")) - (NTSCDec(drT("tm_pagatov")) + NTSCDec(drT("tm_abbuonov")))
                    ' The causale from the document's tipo bolla/fattura. When non-zero it
                    ' overrides every causale chosen below.
                    nCausaleTpbf = NTSCInt(drT("tb_codcauc"))

                    ' Row 0 of the TABTPBF lookup supplies strPrestserv and strAutotr. For "F", a
                    ' flresocl of "S" or "F" excludes the document; Continue For moves straight to
                    ' the next document without passing through Prossimo.
                    oCldPnfa.ValCodiceDb(NTSCInt(drT("tm_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", dttTab, "", "", "")
                    strPrestserv = NTSCStr(dttTab.Rows(0)("tb_prestserv"))
                    strAutotr = NTSCStr(dttTab.Rows(0)("tb_autotr"))
                    If strTipork = "F" And (NTSCStr(dttTab.Rows(0)("tb_flresocl")) = "S" Or NTSCStr(dttTab.Rows(0)("tb_flresocl")) = "F") Then
                        LogWrite(oApp.Tr(Me, 129889780776584275, "ATTENZIONE: Il documento |" & strEstremidoc & "| NON CONTABILIZZATO perchè nel tipo bolla/fattura ha impostato 'Segue fattura' o 'Segue fattura ric.fisc'"), True)
                        Continue For
                    End If
                    dttTab.Clear()

                    ' Unlike most checks in the loop, a failure here ends the whole run (Return
                    ' False) rather than only skipping this document.
                    If Not MemPartitaeDatdoc(drT) Then Return False

                    ' Selects the account that owns the partita. Normally it is the first-row
                    ' account from RitornaContoPrimaRiga; type "3" uses lConClinot; without
                    ' purchased modules lConEff is used.
                    If bModuliAcquistati Then
                        If strTipork <> "3" Then
                            lContoCf = RitornaContoPrimaRiga(NTSCInt(drT("tm_conto")), drT, strScaden)
                        Else
                            lContoCf = lConClinot
                        End If
                    Else
                        lContoCf = lConEff
                    End If

                    ' Reposting an already posted document. The previous registration references
                    ' are saved first, because TestrielabAndRielab and later CreaRegistrazione use
                    ' them to locate and replace the earlier entries. strErr receives a code that
                    ' is mapped to a message below.
                    If bRielab And drT("tm_flcont").ToString = "S" Then
                        strDatregEf = NTSCDate(drT("tm_datregef")).ToShortDateString
                        lNumregEf = NTSCInt(drT("tm_numregef"))
                        strDatregIn = NTSCDate(drT("tm_datregin")).ToShortDateString
                        lNumregIn = NTSCInt(drT("tm_numrgin"))
                        strDatregOm = NTSCDate(drT("tm_datregom")).ToShortDateString
                        lNumregOm = NTSCInt(drT("tm_numregom"))
                        bOk = oCldPnfa.TestrielabAndRielab(strDittaCorrente, drT, lContoCf, strScaden, nAnnpar, strAlfpar, lNumpar, bInt, bGestStanziamenti, lContoOld, nAnnparOld, strAlfparOld, lNumparOld, strErr, bContIncDDT, bGiroEffettiNoChisCli, bProfes)
                        ' Codes "3" and "8" can be overridden when scadenze are managed and one of
                        ' the two options allows it. The old partita's scadenze are reloaded into
                        ' dttScadSald so CheckForzaContabConScadenUpd can judge them. A lookup
                        ' failure here ends the whole run.
                        If Not bOk And strScaden = "S" And (bDelEffettiNoPres Or bContabAncheConScadSald) And (strErr = "3" Or strErr = "8") Then
                            If Not oCldPnfa.GetScadenFattura(strDittaCorrente, lContoOld, nAnnparOld, strAlfparOld, lNumparOld, False, IIf(bInt, "S", "N").ToString, -1, dttScadSald, "", 0, 0) Then Return False
                            ' In these two modes the override is only reported as ignored. bOk
                            ' stays False, so the document is still refused with the message for
                            ' its original code.
                            If strTipork = "B" And bContIncDDT Then
                                LogWrite(oApp.Tr(Me, 130378952003276378, "Flag 'Contabilizza anche documenti con scadenze saldate' ignorato in fase di contabilizzazione SOLO incassi su DDT emessi"), True)
                            ElseIf strTipork = "N" And bContCompensNoteAcc Then
                                LogWrite(oApp.Tr(Me, 130379719662761102, "Flag 'Contabilizza anche documenti con scadenze saldate' ignorato in fase di contabilizzazione Note Accredito emesse CON COMPENSAZIONE CON FATTURE EMESSE"), True)
                            ElseIf lContoOld = lContoCf Or (lContoOld = 0 And dttScadSald.Rows.Count > 0) Then
                                If CheckForzaContabConScadenUpd(drT, dttScadSald, bDelEffettiNoPres, bContabAncheConScadSald, strErr) Then
                                    strErr = ""
                                    bOk = True
                                End If
                            Else
                                strErr = "9"
                            End If
                        End If
                    Else
                        ' For a first posting, TestNewDoc checks the partita only when scadenze
                        ' are managed, or for BNPAPNPA types other than "3". Otherwise the
                        ' document passes directly.
                        strErr = ""
                        If strScaden = "S" Or (strPrgParent = "BNPAPNPA" And strTipork <> "3") Then
                            bOk = oCldPnfa.TestNewDoc(strDittaCorrente, lContoCf, bInt, nAnnpar, strAlfpar, lNumpar)
                        Else
                            bOk = True
                        End If
                    End If

                    ' Each strErr code has its own message. An unknown or empty code falls to the
                    ' generic text, which BNPAPNPA extends with a note about professional invoices
                    ' already collected.
                    If Not bOk Then
                        Select Case strErr
                            Case "1"
                                LogWrite(oApp.Tr(Me, 128770110498460000, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Registrazione contabile già esistente su registro Iva."), True)
                            Case "2"
                                LogWrite(oApp.Tr(Me, 128770111739686000, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Registrazione contabile già esistente su Libro Giornale."), True)
                            Case "3"
                                LogWrite(oApp.Tr(Me, 129440538790566406, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Esistono scadenze ATTIVE non saldate di tipo RB o TRATTA con flag 'Autorizzato' spuntato e Numero Distinta = 0: Probabilmente sulla scadenza sono stati emessi degli effetti attivi."), True)
                            Case "4"
                                LogWrite(oApp.Tr(Me, 129651548014140625, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Nella gestione professionisti la fattura risulta già essere saldata."), True)
                            Case "5"
                                LogWrite(oApp.Tr(Me, 129651550884746094, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Il documento risulta essere già stampato in definitivo sul registro cronologico professionisti"), True)
                            Case "6"
                                LogWrite(oApp.Tr(Me, 129651551195302734, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Il documento risulta essere già stampato in definitivo sul registro incassi/pagamenti professionisti"), True)
                            Case "7"
                                LogWrite(oApp.Tr(Me, 129651551316982422, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Il documento risulta essere già stampato in definitivo sul registro pagamenti professionisti"), True)
                            Case "8"
                                LogWrite(oApp.Tr(Me, 130375745609276895, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Sono già presenti scadenze SALDATE in CG e/o è cambiato l'intestatario del documento dall'ultima contabilizzazione"), True)
                            Case "9"
                                LogWrite(oApp.Tr(Me, 130375745645117107, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Sono già presenti scadenze SALDATE in CG non generate dalla precedente contabilizzazione del documento"), True)
                            Case "10"
                                LogWrite(oApp.Tr(Me, 130375742707012705, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Sono già presenti scadenze SALDATE in CG di importo superiore al residuo da incassare/pagare del documento (esclusi gli incassi/pagamenti/abbuoni indicati nel piede del documento)"), True)
                            Case Else
                                LogWrite(oApp.Tr(Me, 128770052335482000, "Documento |" & strEstremidoc & "| non elaborabile/rielaborabile. Sono già esistenti scadenze e/o saldi di scadenze sulla relativa partita.") & IIf(strPrgParent <> "BNPAPNPA", "", oApp.Tr(Me, 129648798600263672, ", oppure fattura già incassata nell'archivio professionisti")).ToString, True)
                        End Select
                    Else
                        ' Registration date defaults to the document date. A date typed on the
                        ' form (strDatregForm) overrides it. When bRiferimFattureinCG is set, L
                        ' and J documents that already have tm_datregef keep that earlier date
                        ' instead.
                        strDatreg = NTSCDate(drT("tm_datdoc")).ToShortDateString
                        If strDatregForm <> "" Then strDatreg = strDatregForm
                        If bRiferimFattureinCG And NTSCStr(drT("tm_datregef")) <> "" And (NTSCStr(drT("tm_tipork")) = "L" Or NTSCStr(drT("tm_tipork")) = "J") Then
                            strDatreg = NTSCDate(drT("tm_datregef")).ToShortDateString
                        End If
                        ' The registration date must pass TestDataRegistrazioneSuLgoRi, otherwise
                        ' only this document is skipped.
                        If Not TestDataRegistrazioneSuLgoRi(strDatreg, drT) Then GoTo Prossimo

                        If Not (strTipork = "M" Or strTipork = "Z") Then
                            If strTipork = "3" Then GoTo Notule

                            ' Each registration gets its own number from LegAggRegcDitt for the
                            ' chosen date. lNumregFatt keeps the main entry's number, because
                            ' lNumreg is later reused for gift and collection entries.
                            lNumreg = oCldPnfa.LegAggRegcDitt(strDittaCorrente, strDatreg)
                            lNumregFatt = lNumreg
                            ' lRiga numbers the lines of the current registration. dTdare and
                            ' dTavere accumulate the debit and credit totals that are compared
                            ' after the lines are written.
                            lRiga = 1
                            lRigaivanew = 0
                            dTdare = 0
                            dTavere = 0
                            If Not DeterminaCampiVari(strTipork) Then GoTo Prossimo

                            ' Defaults of "N" apply when TABTPBF has no row for the document's
                            ' tipo bolla/fattura.
                            strFattsosp = "N"
                            strFattXtracee = "N"
                            strFattRevCharge = "N"
                            oCldPnfa.ValCodiceDb(NTSCInt(drT("tm_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", dttTab, "", "", "")
                            If dttTab.Rows.Count > 0 Then
                                strFattsosp = NTSCStr(dttTab.Rows(0)("tb_fattsosp"))
                                strFattXtracee = NTSCStr(dttTab.Rows(0)("tb_fattextrc"))
                                strFattRevCharge = NTSCStr(dttTab.Rows(0)("tb_fattrevch"))
                            End If
                            dttTab.Clear()

                            ' Resolves the IVA register number. In BNREPNCO C/F mode it comes from
                            ' the document, with type "C". Otherwise, or when that value is 0,
                            ' TABNUMA is read by strTiponuma, series and year. A missing numbering
                            ' is tolerated only for collections-only DDT and extra-CEE documents.
                            ' With strOpz19 "S", K/J/L/( documents use their own tm_nregiva.
                            nMemnregiva = 0
                            If bBnrepnco And (strTipork = "C" Or strTipork = "F") Then
                                nMemnregiva = NTSCInt(drT("tb_numregi"))
                                strTmptregiva = "C"
                            End If
                            If Not bRaggrCorr Or nMemnregiva = 0 Then
                                If Not oCldPnfa.GetNumregivaFromTabnuma(strDittaCorrente, strTiponuma, drT("tm_serie").ToString, nAnnoDoc, nMemnregiva, strTmptregiva) Then
                                    If Not ((bContIncDDT And strTipork = "B") Or strFattXtracee = "S") Then
                                        LogWrite(oApp.Tr(Me, 128770252238590000, "Manca numerazione |" & strTiponuma & drT("tm_serie").ToString & nAnnoDoc.ToString & "|." & vbCrLf & "Per il documento |" & strEstremidoc & "|."), True)
                                        GoTo Prossimo
                                    End If
                                End If
                                If strTipork = "K" Or strTipork = "J" Or strTipork = "L" Or strTipork = "(" Then
                                    If strOpz19 = "S" Then nMemnregiva = NTSCInt(drT("tm_nregiva"))
                                End If
                            End If
                            ' A register number of 0 is forced to 1, so every later lookup and
                            ' protocol key has a valid register.
                            If nMemnregiva = 0 Then nMemnregiva = 1

                            ' With deferred IVA (strFattsosp "S"), the causale and register type
                            ' come from the type code: N and £ use nCaunoaf on "V"; K, L, J, T and
                            ' ( use nCaurffs on "A"; the rest use nCauemfs on "V".
                            If (strTipork = "D" Or strTipork = "A" Or strTipork = "N" Or strTipork = "E" Or strTipork = "P" Or strTipork = "S" Or strTipork = "£" Or strTipork = "J" Or strTipork = "K" Or strTipork = "L" Or strTipork = "T" Or strTipork = "(") And strFattsosp = "S" Then
                                If strTipork = "N" Or strTipork = "£" Then
                                    nCausale = nCaunoaf
                                    strMemtregiva = "V"
                                ElseIf strTipork = "K" Or strTipork = "L" Or strTipork = "J" Or strTipork = "T" Or strTipork = "(" Then
                                    nCausale = nCaurffs
                                    strMemtregiva = "A"
                                Else
                                    nCausale = nCauemfs
                                    strMemtregiva = "V"
                                End If
                            ElseIf strPrgParent = "BNPAPNPA" Then
                                If (strTipork = "1" Or strTipork = "2" Or strTipork = "4") And strFattsosp = "S" Then
                                    If strTipork = "2" Then
                                        nCausale = nCaunoaf
                                    ElseIf strTipork = "1" Then
                                        nCausale = nCauemfs
                                    End If
                                    strMemtregiva = "V"
                                ElseIf strMemtregiva = "V" And (strTmptregiva = "S" Or strTmptregiva = "V") Then
                                ElseIf strTmptregiva <> strMemtregiva Then
                                    LogWrite(oApp.Tr(Me, 129649010805214843, "Tipo registro in numerazione |" & TipoDocumento(strTiponuma) & "| Serie |'" & drT("tm_serie").ToString & "'| anno |" & nAnnoDoc.ToString & "| errato!" & vbCrLf & "Non coerente con documento |" & strEstremidoc & "|."), True)
                                    GoTo Prossimo
                                End If
                            Else
                                If strMemtregiva = "V" And (strTmptregiva = "S" Or strTmptregiva = "V") Then
                                ElseIf strMemtregiva = "V" And (strTipork = "S" Or strTipork = "P") And strTmptregiva = "C" Then
                                    strMemtregiva = "C"
                                ElseIf strTmptregiva <> strMemtregiva And Not ((strTipork = "I" And strPrestserv <> "S") Or (strTipork = "F" And strPrestserv = "S" And bNotinc)) Then
                                    If Not (bContIncDDT And strTipork = "B") Then
                                        LogWrite(oApp.Tr(Me, 128770259893646000, "Tipo registro in numerazione |" & TipoDocumento(strTiponuma) & "| Serie |'" & drT("tm_serie").ToString & "'| anno |" & nAnnoDoc.ToString & "| errato!" & vbCrLf & "Non coerente con documento |" & strEstremidoc & "|."), True)
                                        GoTo Prossimo
                                    End If
                                End If
                            End If

                            ' Causale overrides applied in sequence, so the last matching one
                            ' wins: reverse charge, then intra (tm_codntra non-zero), then
                            ' extra-CEE, then the tipo bolla/fattura causale. Example: K with
                            ' codntra 5 and extra-CEE "S" ends on nCaurcftXcee, unless
                            ' nCausaleTpbf is non-zero.
                            If strFattRevCharge <> "N" Then
                                If strTipork = "K" Or strTipork = "L" Then nCausale = nCaurcfrc
                                If strTipork = "J" Or strTipork = "(" Then nCausale = nCaurcarc
                            End If
                            nCodntra = NTSCInt(drT("tm_codntra"))
                            If (strTipork = "K" Or strTipork = "L") And nCodntra <> 0 Then nCausale = nCaurcftcee
                            If (strTipork = "J" Or strTipork = "(") And nCodntra <> 0 Then nCausale = nCaurcnacee
                            If (strTipork = "K" Or strTipork = "L") And strFattXtracee = "S" Then nCausale = nCaurcftXcee
                            If (strTipork = "J" Or strTipork = "(") And strFattXtracee = "S" Then nCausale = nCaurcnaXcee
                            If nCausaleTpbf <> 0 Then nCausale = nCausaleTpbf

                            ' The final causale must exist in TABCAUC, otherwise the document is
                            ' skipped with a message.
                            oCldPnfa.ValCodiceDb(nCausale.ToString, strDittaCorrente, "TABCAUC", "N", "", dttTab, "", "", "")
                            If dttTab.Rows.Count = 0 Then
                                LogWrite(oApp.Tr(Me, 128770262829096000, "Causale contabile |" & nCausale & "| inesistente o non impostata in 'Personalizzazione acquisti' e/o 'Personalizzazione vendite' e/o Tabella tipi bolle/fatture per il tipo |" & drT("tm_tipobf").ToString & "|."), True)
                                GoTo Prossimo
                            End If
                            ' The deferred-IVA flag and the causale must agree. Deferred IVA
                            ' requires tb_tipmov "O" or "Q", and a non-deferred document must not
                            ' use either of them.
                            If strFattsosp = "S" Then
                                If NTSCStr(dttTab.Rows(0)("tb_tipmov")) <> "O" And NTSCStr(dttTab.Rows(0)("tb_tipmov")) <> "Q" Then
                                    LogWrite(oApp.Tr(Me, 130633007466086315, "ATTENZIONE: Causale contabile |" & nCausale & "| non coerente con tipo bolla/fattura |" & drT("tm_tipobf").ToString & "| per quanto riguarda il flag 'Iva differita'."), True)
                                    GoTo Prossimo
                                End If
                            ElseIf NTSCStr(dttTab.Rows(0)("tb_tipmov")) = "O" Or NTSCStr(dttTab.Rows(0)("tb_tipmov")) = "Q" Then
                                LogWrite(oApp.Tr(Me, 130633008136465154, "ATTENZIONE: Causale contabile |" & nCausale & "| non coerente con tipo bolla/fattura |" & drT("tm_tipobf").ToString & "| per quanto riguarda il flag 'Iva differita'."), True)
                                GoTo Prossimo
                            End If
                            ' With strOldgesived "N", deferred credit-note-like types (N, J, £, ()
                            ' on a "Q" causale must also pass CheckIvaDiffNostaStornoFt.
                            If strOldgesived = "N" And strFattsosp = "S" And (strTipork = "N" Or strTipork = "J" Or strTipork = "£" Or strTipork = "(") Then
                                If NTSCStr(dttTab.Rows(0)("tb_tipmov")) = "Q" Then
                                    If Not CheckIvaDiffNostaStornoFt(drT) Then GoTo Prossimo
                                End If
                            End If

                            With dttTab.Rows(0)
                                ' Extra-CEE documents always post on register type "A", whatever
                                ' the causale says. The IVA accounts are resolved from the
                                ' causale's counter-account code and account fields.
                                strCautregiva = .Item("tb_tipreg").ToString
                                If strFattXtracee = "S" Then strCautregiva = "A"
                                lContoiva = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(.Item("tb_ccontriva")), NTSCInt(.Item("tb_contiva")))
                                lContoiva2 = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(.Item("tb_ccontriva2")), NTSCInt(.Item("tb_contiva2")))
                                strCautregiva2 = .Item("tb_tipreg2").ToString
                                ' When bDocIntraNumreg2DaTabnuma is on, the second register number
                                ' is read from TABNUMA series "A". The causale's tb_numregi2 is
                                ' used if that lookup fails or returns 0, and always when the
                                ' option is off.
                                If bDocIntraNumreg2DaTabnuma Then
                                    If oCldPnfa.GetNumregivaFromTabnuma(strDittaCorrente, "A", NTSCStr(drT("tm_serie")), nAnnoDoc, nCaunumregi2, strCautregiva2) Then
                                        If nCaunumregi2 = 0 Then nCaunumregi2 = NTSCInt(.Item("tb_numregi2"))
                                    Else
                                        nCaunumregi2 = NTSCInt(.Item("tb_numregi2"))
                                    End If
                                Else
                                    nCaunumregi2 = NTSCInt(.Item("tb_numregi2"))
                                End If
                                strGestdtciva = .Item("tb_gestdtciva").ToString
                                strDescauc = .Item("tb_descauc").ToString
                                strTdociva = .Item("tb_tdociva").ToString
                                strSeriedocem = NTSCStr(.Item("tb_seriedocem"))
                                ' Only warnings. A register flagged tb_subforn "S" paired with a
                                ' non-"C" causale (when no second register is set), or a
                                ' non-subforn register paired with a "C" causale, is logged but
                                ' still posted. bAutotrasportatore is only ever set to True here,
                                ' never cleared.
                                If bModuliAcquistati Then
                                    oCldPnfa.GetTabduriTabatti(strDittaCorrente, strCautregiva, NTSCInt(.Item("tb_numregi")), nAnnoDoc, dttTab2)
                                    If dttTab2.Rows.Count > 0 Then
                                        If NTSCStr(dttTab2.Rows(0)("tb_regautotr")).ToUpper = "S" Then bAutotrasportatore = True
                                        If NTSCStr(dttTab2.Rows(0)("tb_subforn")) = "S" Then
                                            If nCaunumregi2 = 0 Then
                                                If .Item("tb_tipmov").ToString <> "C" Then
                                                    LogWrite(oApp.Tr(Me, 129971821433368753, "Documento |" & strEstremidoc & "|: si sta creando una nuova registrazione con causale NON di tipo 'Iva per cassa' (|" & nCausale & "|) mentre l'attività iva selezionata è 'Iva per cassa'."), True)
                                                End If
                                            End If
                                        ElseIf .Item("tb_tipmov").ToString = "C" Then
                                            LogWrite(oApp.Tr(Me, 129971824096156122, "Documento |" & strEstremidoc & "|: si sta creando una nuova registrazione con causale di tipo 'Iva per cassa' (|" & nCausale & "|) mentre l'attività iva selezionata NON è 'Iva per cassa'."), True)
                                        End If
                                    End If
                                    dttTab2.Clear()
                                End If
                            End With
                            dttTab.Clear()

                            ' The causale's register type must equal the chosen register type.
                            ' Only collections-only DDT are exempt.
                            If strCautregiva <> strMemtregiva Then
                                If Not (strTipork = "B" And bContIncDDT) Then
                                    LogWrite(oApp.Tr(Me, 128770261562618000, "Causale contabile (rilevata dal tipo bolla/fattura o da personalizzaz. acquisti/vendite) |" & nCausale & "| NON COMPATIBILE con tipo registro IVA" & vbCrLf & "col documento |" & strEstremidoc & "|."), True)
                                    GoTo Prossimo
                                End If
                            End If

                            ' Intra or reverse-charge K/L/J/( documents that are not extra-CEE
                            ' need a second document number. Its series comes from tb_seriedocem,
                            ' else from TABNUMA. LegNuma is tried on "A", then "S", both with a
                            ' final False, and finally "A" with True if both returned 0.
                            ' strTipoNumdoc records the series that answered.
                            If (strTipork = "K" Or strTipork = "L" Or strTipork = "J" Or strTipork = "(") And strFattXtracee <> "S" And (nCodntra <> 0 Or strFattRevCharge <> "N") Then
                                If strSeriedocem.Trim <> "" Then
                                    strAlfdoc = strSeriedocem
                                Else
                                    oCldPnfa.GetSerieFromTabnuma(strDittaCorrente, strCautregiva2, nCaunumregi2, NTSCInt(drT("tm_anno")), strAlfdoc)
                                End If
                                If strAlfdoc = "" Then strAlfdoc = " "
                                strErr = ""
                                strTipoNumdoc = "A"
                                lNumdoc = oCldPnfa.LegNuma(strDittaCorrente, "A", strAlfdoc, NTSCInt(drT("tm_anno")), False)
                                If lNumdoc = 0 Then
                                    lNumdoc = oCldPnfa.LegNuma(strDittaCorrente, "S", strAlfdoc, NTSCInt(drT("tm_anno")), False)
                                    If lNumdoc > 0 Then strTipoNumdoc = "S"
                                End If
                                If lNumdoc = 0 Then
                                    strTipoNumdoc = "A"
                                    lNumdoc = oCldPnfa.LegNuma(strDittaCorrente, "A", strAlfdoc, NTSCInt(drT("tm_anno")), True)
                                End If
                                If strErr <> "" Then LogWrite(strErr, True)

                                ' Register-2 header data. When it is missing, fixed defaults are
                                ' used and a message is logged only with purchased modules. A
                                ' register-2 header flagged tb_ftfig "S" excludes the document.
                                If Not (bContIncDDT And strTipork = "B") Then
                                    oCldPnfa.GetTabduriTabatti(strDittaCorrente, strCautregiva2, nCaunumregi2, nAnnoDoc, dttTab)
                                    If dttTab.Rows.Count = 0 Then
                                        If bModuliAcquistati Then
                                            LogWrite(oApp.Tr(Me, 128770272733744000, "Dati generali ultimi registri Iva per il registro |" & strCautregiva2 & "| n. |" & nCaunumregi2 & "| relativi all'anno |" & nAnnoDoc.ToString & "|, ditta |'" & strDittaCorrente & "'| inesistenti." & vbCrLf & "per il documento |" & strEstremidoc & "|."), True)
                                        End If
                                        strTipoprot2 = "1"
                                        strSerfatt2 = " "
                                        strSernoac2 = " "
                                        strSernoad2 = " "
                                        strTiponume2 = "0"
                                    Else
                                        If NTSCStr(dttTab.Rows(0)("tb_ftfig")) = "S" Then
                                            LogWrite(oApp.Tr(Me, 130580319538711852, "Documento |" & strEstremidoc & "| scartato: il documento è collegato ad un registro IVA 2 di tipo 'fattura figurativa'"), True)
                                            GoTo Prossimo
                                        End If
                                        strTipoprot2 = NTSCStr(dttTab.Rows(0)("tb_tipoprot"))
                                        strSerfatt2 = NTSCStr(dttTab.Rows(0)("tb_serfatt"))
                                        strSernoac2 = NTSCStr(dttTab.Rows(0)("tb_sernoac"))
                                        strSernoad2 = NTSCStr(dttTab.Rows(0)("tb_sernoad"))
                                        strTiponume2 = NTSCStr(dttTab.Rows(0)("tb_tiponume"))
                                    End If
                                    dttTab.Clear()
                                End If

                                ' When register 2 has tipoprot "1", its protocol is the document
                                ' number. Otherwise the series follows tb_tdociva (1 fatt, 2 noac,
                                ' 3 noad, anything else fatt) and a new number is taken from
                                ' numbering "P". The key is register type + series + three-digit
                                ' register number; for example "V", " " and 2 give "V 002".
                                If strTipoprot2 = "1" Then
                                    strAlfpro2 = strAlfdoc
                                    lNewnumprot2 = lNumdoc
                                Else
                                    ' With bRevChargeNumdocDaPartita, the document number and
                                    ' series for register 2 are taken from the document's partita
                                    ' when one is set.
                                    If bRevChargeNumdocDaPartita And NTSCInt(drT("tm_numpar")) <> 0 Then
                                        strAlfdoc = NTSCStr(drT("tm_alfpar"))
                                        lNumdoc = NTSCInt(drT("tm_numpar"))
                                    End If
                                    Select Case strTdociva
                                        Case "1"
                                            strAlfpro2 = strSerfatt2
                                        Case "2"
                                            strAlfpro2 = strSernoac2
                                        Case "3"
                                            strAlfpro2 = strSernoad2
                                        Case Else
                                            strAlfpro2 = strSerfatt2
                                    End Select
                                    strErr = ""
                                    lNewnumprot2 = oCldPnfa.LegNuma(strDittaCorrente, "P", strCautregiva2 & strAlfpro2 & nCaunumregi2.ToString("000"), nAnnoDoc, True)
                                    bAggProt2 = True
                                    strKeyProt2 = strCautregiva2 & strAlfpro2 & nCaunumregi2.ToString("000")
                                    lNumprotNuma2 = lNewnumprot2
                                    If strErr <> "" Then LogWrite(strErr, True)
                                End If

                                ' When reposting, the stored tm_numdoc2 and tm_numpro2 are reused
                                ' if both are non-zero. bAggProt2 is cleared so the counter is not
                                ' advanced a second time. Otherwise the values are read back from
                                ' the previous entry through RielabGetNumpro2FromPrinot.
                                If bRielab And drT("tm_flcont").ToString = "S" Then
                                    If NTSCInt(drT("tm_numdoc2")) <> 0 And NTSCInt(drT("tm_numpro2")) <> 0 Then
                                        bAggProt2 = False
                                        ' Keeps the partita-derived document number only in
                                        ' exactly the case where it was assigned above; in every
                                        ' other case the stored tm_numdoc2 replaces it.
                                        If Not (bRevChargeNumdocDaPartita And NTSCInt(drT("tm_numpar")) <> 0 And strTipoprot2 = "0" And (strTipork = "K" Or strTipork = "L" Or strTipork = "J" Or strTipork = "(") And strFattXtracee <> "S" And (nCodntra <> 0 Or strFattRevCharge <> "N")) Then
                                            lNumdoc = NTSCInt(drT("tm_numdoc2"))
                                        End If
                                        lNewnumprot2 = NTSCInt(drT("tm_numpro2"))
                                    ElseIf oCldPnfa.RielabGetNumpro2FromPrinot(strDittaCorrente, strDatregEf, lNumregEf, strCautregiva2, nCaunumregi2, dttTab) Then
                                        If dttTab.Rows.Count > 0 Then
                                            bAggProt2 = False
                                            lNumdoc = NTSCInt(dttTab.Rows(0)("pn_numdoc"))
                                            lNewnumprot2 = NTSCInt(dttTab.Rows(0)("pn_numpro"))
                                        End If
                                    End If
                                End If
                            Else
                                ' Documents that need no second register carry protocol 0 and a
                                ' blank series.
                                lNewnumprot2 = 0
                                strAlfpro2 = " "
                            End If

                            ' Main register header. When it is missing, defaults apply, with
                            ' tipoprot "0" for K/J/L/( and "1" otherwise. A figurative-invoice
                            ' register excludes the document, except that an "A" document for
                            ' which CreaFatturaFigurativa succeeds is counted in lRkfatt and then
                            ' skipped without a normal registration.
                            If Not (bContIncDDT And strTipork = "B") Then
                                oCldPnfa.GetTabduriTabatti(strDittaCorrente, strMemtregiva, nMemnregiva, nAnnoDoc, dttTab)
                                If dttTab.Rows.Count = 0 Then
                                    If bModuliAcquistati And strMemtregiva <> " " Then
                                        LogWrite(oApp.Tr(Me, 128770279887102000, "Dati generali ultimi registri Iva per il registro |" & strMemtregiva & "| n. |" & nMemnregiva & "| relativi all'anno |" & nAnnoDoc.ToString & "|, ditta |'" & strDittaCorrente & "'| inesistenti." & vbCrLf & "per il documento |" & strEstremidoc & "|."), True)
                                    End If
                                    If strTipork = "K" Or strTipork = "J" Or strTipork = "L" Or strTipork = "(" Then
                                        strTipoprot = "0"
                                    Else
                                        strTipoprot = "1"
                                    End If
                                    strSerfatt = " "
                                    strSernoac = " "
                                    strSernoad = " "
                                    strTiponume = "0"
                                Else
                                    If NTSCStr(dttTab.Rows(0)("tb_ftfig")) = "S" Then
                                        If strTipork = "A" Then
                                            If Not oCldPnfa.CreaFatturaFigurativa(strDittaCorrente, strDatreg, strMemtregiva, nMemnregiva, lContoiva, nCausale, lContoCf, drT, bFattFigOk) Then
                                                ' When CreaFatturaFigurativa fails with bFattFigOk
                                                ' still True, the specific message is not written.
                                                ' Execution falls to the generic figurative-register
                                                ' message and the document is skipped.
                                                If Not bFattFigOk Then
                                                    LogWrite(oApp.Tr(Me, 130606926967552178, "Documento |" & strEstremidoc & "| scartato: il documento è collegato ad una Fattura Figurativa già stampata in 'Definitivo'."), True)
                                                    GoTo Prossimo
                                                End If
                                            Else
                                                lRkfatt += 1
                                                GoTo Prossimo
                                            End If
                                        End If
                                        LogWrite(oApp.Tr(Me, 130580319538711851, "Documento |" & strEstremidoc & "| scartato: il documento è collegato ad un registro IVA di tipo 'fattura figurativa'"), True)
                                        GoTo Prossimo
                                    End If
                                    strTipoprot = NTSCStr(dttTab.Rows(0)("tb_tipoprot"))
                                    strSerfatt = NTSCStr(dttTab.Rows(0)("tb_serfatt"))
                                    strSernoac = NTSCStr(dttTab.Rows(0)("tb_sernoac"))
                                    strSernoad = NTSCStr(dttTab.Rows(0)("tb_sernoad"))
                                    strTiponume = NTSCStr(dttTab.Rows(0)("tb_tiponume"))
                                End If
                                dttTab.Clear()
                            Else
                                ' Collections-only DDT use no IVA register, so fixed defaults are
                                ' set without a lookup.
                                strTipoprot = "1"
                                strSerfatt = " "
                                strSernoac = " "
                                strSernoad = " "
                                strTiponume = "0"
                            End If

                            ' Main protocol. With strOpz19, K/J/L/( keep the document's own
                            ' protocol; extra-CEE gets none and register 0; tipoprot "1" reuses
                            ' the document number. Otherwise a new number comes from numbering "P"
                            ' for the year of strDatreg, whereas register 2 uses nAnnoDoc.
                            If (strTipork = "K" Or strTipork = "J" Or strTipork = "L" Or strTipork = "(") And strOpz19 = "S" Then
                                lNewnumprot = NTSCInt(drT("tm_numprot"))
                                strAlfpro = NTSCStr(drT("tm_alfpro"))
                                If strAlfpro = "" Then strAlfpro = " "
                            ElseIf (strTipork = "K" Or strTipork = "J" Or strTipork = "L" Or strTipork = "(") And strFattXtracee = "S" Then
                                nMemnregiva = 0
                                lNewnumprot = 0
                                strAlfpro = " "
                            ElseIf strTipoprot = "1" Then
                                strAlfpro = strAlfdoc
                                lNewnumprot = lNumdoc
                            Else
                                ' With bAlfproRicFromTabnuma, the series for K/J/L/( is first read
                                ' from TABNUMA type "L". The tb_tdociva choice is used only when
                                ' that returns empty.
                                If bAlfproRicFromTabnuma And (strTipork = "K" Or strTipork = "J" Or strTipork = "L" Or strTipork = "(") Then
                                    strAlfpro = oCldPnfa.GetAlfproFromTabnuma(strDittaCorrente, "L", NTSCStr(drT("tm_serie")), nAnnoDoc)
                                    If strAlfpro = "" Then
                                        Select Case strTdociva
                                            Case "1"
                                                strAlfpro = strSerfatt
                                            Case "2"
                                                strAlfpro = strSernoac
                                            Case "3"
                                                strAlfpro = strSernoad
                                            Case Else
                                                strAlfpro = strSerfatt
                                        End Select
                                    End If
                                Else
                                    Select Case strTdociva
                                        Case "1"
                                            strAlfpro = strSerfatt
                                        Case "2"
                                            strAlfpro = strSernoac
                                        Case "3"
                                            strAlfpro = strSernoad
                                        Case Else
                                            strAlfpro = strSerfatt
                                    End Select
                                End If
                                strErr = ""
                                lNewnumprot = oCldPnfa.LegNuma(strDittaCorrente, "P", strMemtregiva & strAlfpro & nMemnregiva.ToString("000"), NTSCDate(strDatreg).Year, True)
                                bAggProt = True
                                strKeyProt = strCautregiva & strAlfpro & nMemnregiva.ToString("000")
                                lNumprotNuma = lNewnumprot
                            End If

                            With drT
                                ' Total tax is the sum of the eight tax columns, rounded to
                                ' TrovaNdec(0) decimals; the currency total uses the document
                                ' currency's decimals. With mixed reverse charge ("M") and no
                                ' intra code, dTotivaRC collects only the rates whose tb_revcharge
                                ' is not "N". This runs only if TABCIVA has that column.
                                dTotiva = ArrDbl(NTSCDec(.Item("tm_imposta_1")) + NTSCDec(.Item("tm_imposta_2")) + NTSCDec(.Item("tm_imposta_3")) + NTSCDec(.Item("tm_imposta_4")) + NTSCDec(.Item("tm_imposta_5")) + NTSCDec(.Item("tm_imposta_6")) + NTSCDec(.Item("tm_imposta_7")) + NTSCDec(.Item("tm_imposta_8")), oCldPnfa.TrovaNdec(0))
                                dTotivav = ArrDbl(NTSCDec(.Item("tm_impostav_1")) + NTSCDec(.Item("tm_impostav_2")) + NTSCDec(.Item("tm_impostav_3")) + NTSCDec(.Item("tm_impostav_4")) + NTSCDec(.Item("tm_impostav_5")) + NTSCDec(.Item("tm_impostav_6")) + NTSCDec(.Item("tm_impostav_7")) + NTSCDec(.Item("tm_impostav_8")), oCldPnfa.TrovaNdec(NTSCInt(.Item("tm_valuta"))))
                                If dsTabciva.Tables("TABCIVA").Columns.Contains("tb_revcharge") And strFattRevCharge = "M" And nCodntra = 0 Then
                                    For i = 1 To 8
                                        If NTSCInt(drT("tm_codiva_" & i.ToString)) <> 0 Then
                                            GetTabcivaRow(NTSCInt(drT("tm_codiva_" & i.ToString)), dttTab)
                                            If NTSCStr(dttTab.Rows(0)("tb_revcharge")) <> "N" Then
                                                dTotivaRC = dTotivaRC + NTSCDec(drT("tm_imposta_" & i.ToString))
                                                dTotivavRC = dTotivavRC + NTSCDec(drT("tm_impostav_" & i.ToString))
                                            End If
                                        End If
                                    Next
                                End If
                            End With

                            ' With bGirocontoIvaIndedRipartito, the non-deductible IVA is computed
                            ' by CalcolaIvaInded and later spread over the counterpart rows. A
                            ' failure skips the document.
                            If bGirocontoIvaIndedRipartito Then
                                If Not CalcolaIvaInded(drT, dIvaInded, dIvaIndedVal) Then GoTo Prossimo
                            Else
                                dIvaInded = 0
                                dIvaIndedVal = 0
                            End If

                            ' Extra-CEE documents post no IVA and take no protocols, so all tax
                            ' amounts and protocol flags are cleared here, after they were
                            ' computed.
                            If strFattXtracee = "S" Then
                                dTotiva = 0
                                dTotivav = 0
                                dIvaInded = 0
                                dIvaIndedVal = 0
                                lNewnumprot = 0
                                lNewnumprot2 = 0
                                bAggProt = False
                                bAggProt2 = False
                            End If

                            ' With bCa2, a document whose tm_flscdb is "S" is refused; the message
                            ' says corrections must be made in the document body.
                            If bCa2 Then
                                If NTSCStr(drT("tm_flscdb")) = "S" Then
                                    LogWrite(oApp.Tr(Me, 129278911116142578, "Operazione interrotta in fase di determinazione castelletto contropartite per il documento |" & strEstremidoc & "|: con la 'Contabilità analitica duplice contabile' attiva la spunta 'Sblocca castelletti' deve essere deselezionata. Eventuali correzioni/rettifiche dovranno essere eseguite nel corpo del documento"), True)
                                    GoTo Prossimo
                                End If
                            End If

                            ' Calcolacontropartite fills dttControp. The loops below read it from
                            ' index 1 up to the first row whose lControp is 0.
                            bOk = Calcolacontropartite(drT, dttCorr)
                            If Not bOk Then
                                LogWrite(oApp.Tr(Me, 128770322209202000, "Operazione interrotta in fase di determinazione castelletto contropartite per il documento |" & strEstremidoc & "|."), True)
                                GoTo Prossimo
                            End If

                            ' Spreads dIvaInded over the counterpart rows flagged strIvaInded "S",
                            ' in proportion to dImporto. The last flagged row receives the
                            ' remainder, so the parts add up to the exact total. Example with two
                            ' decimals: 10.00 over 100 and 200 gives 3.33 to the first row and
                            ' 10.00 − 3.33 = 6.67 to the last.
                            If dIvaInded <> 0 Then
                                i = 1
                                nConta = 0
                                nUltimo = 0
                                dTotImpInded = 0
                                dTotImpIndedVal = 0
                                dIvaIndedRip = 0
                                dIvaIndedValRip = 0
                                Do While NTSCInt(dttControp.Rows(i)("lControp")) <> 0
                                    If NTSCStr(dttControp.Rows(i)("strIvaInded")) = "S" Then
                                        dTotImpInded = dTotImpInded + NTSCDec(dttControp.Rows(i)("dImporto"))
                                        dTotImpIndedVal = dTotImpIndedVal + NTSCDec(dttControp.Rows(i)("dImpVal"))
                                        nUltimo = i
                                        nConta += 1
                                    End If
                                    i += 1
                                Loop
                                ' With a single flagged row there is nothing to split, so that row
                                ' takes the whole amount.
                                If nConta = 1 Then
                                    dttControp.Rows(nUltimo)("dIvaInded") = dIvaInded
                                    dttControp.Rows(nUltimo)("dIvaIndedVal") = dIvaIndedVal
                                Else
                                    For nConta = 1 To i
                                        If nConta = nUltimo Then Exit For
                                        If NTSCStr(dttControp.Rows(nConta)("strIvaInded")) = "S" Then
                                            dttControp.Rows(nConta)("dIvaInded") = ArrDbl(dIvaInded * NTSCDec(dttControp.Rows(nConta)("dImporto")) / dTotImpInded, oCldPnfa.TrovaNdec(0))
                                            ' The currency share is computed only when there is a
                                            ' currency amount, which also avoids dividing by a
                                            ' zero currency total.
                                            If dIvaIndedVal <> 0 Then dttControp.Rows(nConta)("dIvaIndedVal") = ArrDbl(dIvaIndedVal * NTSCDec(dttControp.Rows(nConta)("dImpVal")) / dTotImpIndedVal, oCldPnfa.TrovaNdec(NTSCInt(drT("tm_valuta"))))
                                            dIvaIndedRip = dIvaIndedRip + NTSCDec(dttControp.Rows(nConta)("dIvaInded"))
                                            dIvaIndedValRip = dIvaIndedValRip + NTSCDec(dttControp.Rows(nConta)("dIvaIndedVal"))
                                        End If
                                    Next
                                    dttControp.Rows(nUltimo)("dIvaInded") = ArrDbl(dIvaInded - dIvaIndedRip, oCldPnfa.TrovaNdec(0))
                                    dttControp.Rows(nUltimo)("dIvaIndedVal") = ArrDbl(dIvaIndedVal - dIvaIndedValRip, oCldPnfa.TrovaNdec(NTSCInt(drT("tm_valuta"))))
                                End If
                                dttControp.AcceptChanges()
                            End If

                            ' Collections-only DDT write no invoice lines. They jump straight to
                            ' the collection section, with the document account acting as the
                            ' first-row account.
                            If strTipork = "B" And bContIncDDT Then
                                lContoPrimaRiga = NTSCInt(drT("tm_conto"))
                                GoTo Incassi
                            End If

                            ' Only a warning. A registration date earlier than the document date
                            ' is still posted.
                            If NTSCStr(strDatdoc).Trim <> "" AndAlso NTSCDate(strDatreg) < NTSCDate(strDatdoc) Then
                                LogWrite(oApp.Tr(Me, 130220045080324629, "ATTENZIONE: Nel documento |" & strEstremidoc & "| la data di registrazione è antecedente alla data del documento"), True)
                            End If

1000:                           If Not ScriviRiga1000(drT, dttCorr) Then GoTo Prossimo
                            ' Lines are appended in a fixed order: the 1000 line first, then
                            ' split-payment lines when the tipo bolla/fattura's causale requires
                            ' them, then partial-collection lines for "F".
                            If oCldPnfa.CheckCausaleSplitPaymentFromTpbf(strDittaCorrente, NTSCInt(drT("tm_tipobf"))) Then
1100:                               If Not ScriviRiga1100(drT) Then GoTo Prossimo
1110:                               If Not ScriviRiga1110(drT) Then GoTo Prossimo
                            End If
                            If strTipork = "F" And bParzinc And strPrestserv <> "S" And bModuliAcquistati Then
2000:                               If Not ScriviRiga2000(drT) Then GoTo Prossimo
                            End If
                            If strTipork = "F" And bParzinc And strPrestserv = "S" And bModuliAcquistati Then
3000:                               If Not ScriviRiga3000(drT) Then GoTo Prossimo
4000:                               If Not ScriviRiga4000(drT) Then GoTo Prossimo
                            End If

                            ' "I" documents write no counterpart or expense lines here. Every
                            ' other type writes one 5000 line per counterpart row, at most
                            ' nMaxControp and stopping at the first row with lControp 0, then a
                            ' 6000 line when tm_diffda is non-zero.
                            If strTipork = "I" And strPrestserv <> "S" Then
                            ElseIf strTipork = "I" And strPrestserv = "S" Then
                            Else
                                For i = 1 To nMaxControp
                                    If NTSCInt(dttControp.Rows(i)("lControp")) <> 0 Then
5000:                                       If Not ScriviRiga5000(drT, dttControp.Rows(i), dttCorr) Then GoTo Prossimo
                                    Else
                                        Exit For
                                    End If
                                Next
                                If NTSCDec(drT("tm_diffda")) <> 0 Then
6000:                                   If Not ScriviRiga6000(drT) Then GoTo Prossimo
                                End If
                                If strTipork = "I" And strPrestserv <> "S" Then
                                ElseIf strTipork = "I" And strPrestserv = "S" Then
                                Else
                                    ' BNPAPNPA documents add paired lines for each non-zero
                                    ' tm_ritenut and tm_altriprev, and single lines for tm_spegen
                                    ' and tm_nonsoggiva.
                                    If strPrgParent = "BNPAPNPA" Then
                                        If NTSCDec(drT("tm_ritenut")) <> 0 Then
6200:                                           If Not ScriviRiga6200(drT) Then GoTo Prossimo
                                            If Not ScriviRiga6250(drT) Then GoTo Prossimo
                                        End If
                                        If NTSCDec(drT("tm_altriprev")) <> 0 Then
6300:                                           If Not ScriviRiga6300(drT) Then GoTo Prossimo
                                            If Not ScriviRiga6350(drT) Then GoTo Prossimo
                                        End If
                                        If NTSCDec(drT("tm_spegen")) <> 0 Then
6500:                                           If Not ScriviRiga6500(drT) Then GoTo Prossimo
                                        End If
                                        If NTSCDec(drT("tm_nonsoggiva")) <> 0 Then
6600:                                           If Not ScriviRiga6600(drT) Then GoTo Prossimo
                                        End If
                                    End If
                                    ' Each non-zero expense field (tm_bolli, tm_speinc, tm_speacc,
                                    ' tm_speimb) gets its own line.
                                    If NTSCDec(drT("tm_bolli")) <> 0 Then
7000:                                       If Not ScriviRiga7000(drT) Then GoTo Prossimo
                                    End If
                                    If NTSCDec(drT("tm_speinc")) <> 0 Then
8000:                                       If Not ScriviRiga8000(drT) Then GoTo Prossimo
                                    End If
                                    If NTSCDec(drT("tm_speacc")) <> 0 Then
9000:                                       If Not ScriviRiga9000(drT) Then GoTo Prossimo
                                    End If
                                    If NTSCDec(drT("tm_speimb")) <> 0 Then
10000:                                      If Not ScriviRiga10000(drT) Then GoTo Prossimo
                                    End If
                                End If
                            End If

                            ' "F" with service and nothing collected writes only the 11000 line
                            ' and skips the rest of this section. "I" without service writes only
                            ' the 12000 line.
                            If drT("tm_tipork").ToString = "F" And bNotinc And strPrestserv = "S" Then
11000:                              If Not ScriviRiga11000(drT) Then GoTo Prossimo
                            End If
                            If drT("tm_tipork").ToString = "F" And bNotinc And strPrestserv = "S" Then
                            Else
                                If drT("tm_tipork").ToString = "I" And strPrestserv <> "S" Then
12000:                                  If Not ScriviRiga12000(drT) Then GoTo Prossimo
                                End If
                                If drT("tm_tipork").ToString = "I" And strPrestserv <> "S" Then
                                Else
                                    ' "I" with service writes two lines before continuing with the
                                    ' shared non-deductible IVA, exchange-difference, compensation
                                    ' and IVA lines.
                                    If drT("tm_tipork").ToString = "I" And strPrestserv = "S" Then
13000:                                      If Not ScriviRiga13000(drT) Then GoTo Prossimo
14000:                                      If Not ScriviRiga14000(drT) Then GoTo Prossimo
                                    End If
                                    If dIvaInded <> 0 Then
15000:                                      If Not ScriviRiga15000(drT) Then GoTo Prossimo
                                    End If
                                    ' For a currency document whose tb_flacconto is "E",
                                    ' CalcolaDiffCambio works on the last dttPN row written so
                                    ' far, so it must run after all the preceding lines.
                                    If bModuliAcquistati Then
                                        If NTSCInt(drT("tm_valuta")) <> 0 And drT("tb_flacconto").ToString = "E" Then
                                            If Not CalcolaDiffCambio(lRiga, strDatreg, lNumreg, nCausale, lDiffAttCambi, lDiffPasCambi, drT, dttPN.Rows(dttPN.Rows.Count - 1)) Then GoTo Prossimo
                                        End If
                                    End If
                                    ' Credit note compensation. With bContCompensNoteAcc, a type
                                    ' "N" document that points at a partita loads that invoice's
                                    ' scadenze and sums sc_importo. It compensates only with a
                                    ' single rate, no payments, abbuono, gifts or currency, a
                                    ' non-zero total, and open scadenze of at least the total.
                                    ' Example: total 100 with open 120 compensates; with 80 it
                                    ' only warns.
                                    If strTipork = "N" And bContCompensNoteAcc And NTSCInt(drT("tm_numpar")) <> 0 And NTSCInt(drT("tm_annpar")) <> 0 Then
                                        If oCldPnfa.GetScadenFattura(strDittaCorrente, lContoPrimaRiga, NTSCInt(drT("tm_annpar")), NTSCStr(drT("tm_alfpar")), NTSCInt(drT("tm_numpar")), True, IIf(bInt, "S", "N").ToString, NTSCInt(drT("tm_valuta")), dttScad, NTSCDate(drT("tm_datregef")).ToShortDateString, NTSCInt(drT("tm_numregef")), 0) Then
                                            If dttScad.Rows.Count > 0 Then
                                                dTotScad = 0
                                                For i = 0 To dttScad.Rows.Count - 1
                                                    dTotScad = dTotScad + NTSCDec(dttScad.Rows(i)("sc_importo"))
                                                Next
                                                If NTSCDec(drT("tm_impsca_1")) <> 0 And NTSCDec(drT("tm_impsca_2")) = 0 And NTSCDec(drT("tm_pagato")) = 0 And NTSCDec(drT("tm_abbuono")) = 0 And NTSCDec(drT("tm_totomag")) = 0 And NTSCInt(drT("tm_valuta")) = 0 And NTSCDec(drT("tm_totdoc")) <> 0 And dTotScad >= NTSCDec(drT("tm_totdoc")) And NTSCDec(drT("tm_pagato2")) = 0 Then
15100:                                                  If Not ScriviRiga15100(drT) Then GoTo Prossimo
15300:                                                  If Not ScriviRiga15300(drT, dttScad) Then GoTo Prossimo
                                                Else
                                                    LogWrite(oApp.Tr(Me, 129203696378410390, "ATTENZIONE: Il documento |" & strEstremidoc & "| dovrebbe compensare una fattura emessa (in base a quanto indicato negli estremi partita della nota di accredito). Non verrà fatto perchè non sussistono i requisiti:" & vbCrLf & "Nota di accredito con scadenza di importo superiore alle scadenze non ancora saldate della fattura" & vbCrLf & "Nota di accredito avente scadenza con numero di rate superiore ad 1" & vbCrLf & "Nota di accredito con importo pagato e/o abbuono e/o omaggi divesi da 0" & vbCrLf & "Nota di accredito con valuta diversa da 0 e/o totale documento uguale a 0" & vbCrLf), True)
                                                End If
                                            Else
                                                LogWrite(oApp.Tr(Me, 130633900045339824, "Nota di accredito a storno fattura: Dalla partita indicata sulla nota di accredito non è stato possibile ottenere la registrazione contabile della fattura, oppure il cliente non gestisce le scadenze, oppure le scadenze risultano essere tutte saldate." & vbCrLf & "Vedi documento |" & strEstremidoc & "|."), True)
                                            End If
                                        End If
                                    End If
                                    ' IVA lines are skipped for extra-CEE documents. Only 4 rates
                                    ' are scanned with bCeas, 8 otherwise. A document without a
                                    ' first IVA code is refused.
                                    If strFattXtracee <> "S" Then
                                        If bCeas Then nMaxIva = 4 Else nMaxIva = 8
                                        If NTSCInt(drT("tm_codiva_1")) = 0 Then
                                            LogWrite(oApp.Tr(Me, 128771944790498000, "Operazione interrotta. Il documento |" & strEstremidoc & "| è privo di almeno un codice IVA."), True)
                                            GoTo Prossimo
                                        End If
                                        For i = 1 To nMaxIva
                                            If NTSCInt(drT("tm_codiva_" & i.ToString)) <> 0 Then
16000:                                              If Not ScriviRiga16000(drT, i) Then GoTo Prossimo
                                                GetTabcivaRow(NTSCInt(drT("tm_codiva_" & i.ToString)), dttTab)
                                                ' When non-deductible IVA is not spread, every rate
                                                ' with tb_inded on a purchase register ("A") gets
                                                ' its own pair of lines, provided modules are
                                                ' purchased.
                                                If Not bGirocontoIvaIndedRipartito And NTSCDec(dttTab.Rows(0)("tb_inded")) <> 0 And strCautregiva = "A" And bModuliAcquistati Then
17000:                                                  If Not ScriviRiga17000(drT, i, False) Then GoTo Prossimo
18000:                                                  If Not ScriviRiga18000(drT, i, False) Then GoTo Prossimo
                                                End If
                                                ' Intra or reverse-charge K/L/J/( documents get a
                                                ' 19000 line per rate. With mixed reverse charge and
                                                ' no intra code, rates whose tb_revcharge is "N" are
                                                ' excluded.
                                                If (drT("tm_tipork").ToString = "K" Or drT("tm_tipork").ToString = "L" Or drT("tm_tipork").ToString = "J" Or drT("tm_tipork").ToString = "(") And (nCodntra <> 0 Or strFattRevCharge <> "N") Then
                                                    bOk = True
                                                    If strFattRevCharge = "M" And nCodntra = 0 Then
                                                        If dttTab.Columns.Contains("tb_revcharge") Then
                                                            If NTSCStr(dttTab.Rows(0)("tb_revcharge")) = "N" Then bOk = False
                                                        End If
                                                    End If
                                                    If bOk Then
19000:                                                      If Not ScriviRiga19000(drT, i) Then GoTo Prossimo
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            ' The document row records the main posting. Collection and gift
                            ' references are blanked here and set again only if those entries are
                            ' written below. tm_numdoc2 and tm_numpro2 are kept only for K, L and
                            ' J with an intra code.
                            drT("tm_flcont") = "S"
                            drT("tm_datregef") = NTSCDate(strDatreg)
                            drT("tm_numregef") = lNumreg
                            drT("tm_datregin") = DBNull.Value
                            drT("tm_numrgin") = 0
                            drT("tm_datregom") = DBNull.Value
                            drT("tm_numregom") = 0
                            drT("tm_numprot") = lNewnumprot
                            If strPrgParent <> "BNPAPNPA" Then drT("tm_alfpro") = IIf(strAlfpro = "", " ", strAlfpro)
                            drT("tm_nregiva") = nMemnregiva
                            If (drT("tm_tipork").ToString = "K" Or drT("tm_tipork").ToString = "L" Or drT("tm_tipork").ToString = "J") And NTSCInt(drT("tm_codntra")) <> 0 Then
                                drT("tm_numdoc2") = lNumdoc
                                drT("tm_numpro2") = lNewnumprot2
                            Else
                                drT("tm_numdoc2") = 0
                                drT("tm_numpro2") = 0
                            End If
                            drT("tm_ultagg") = Now
                            ' An unbalanced main entry is logged but still saved.
                            If dTdare <> dTavere Then
                                LogWrite(oApp.Tr(Me, 128771978151036000, "Attenzione! Manca quadratura dare/avere nella registrazione del |" & strDatreg & "| n. |" & lNumreg & "| generata dal documento |" & strEstremidoc & "|. Ugualmente registrata."), True)
                            End If

                            ' Gifts. With xx_raggr "S" the lines continue the current
                            ' registration. Otherwise a new registration number is taken, the
                            ' causale and debit/credit sides are chosen by type, and the causale
                            ' must exist and must not be an IVA causale (tb_tipreg " ").
                            If NTSCDec(drT("tm_totomag")) <> 0 Then
                                If NTSCStr(drT("xx_raggr")) = "S" Then
                                    lRiga += 1
                                    strDAContoom = "A"
                                    strDAOmagom = "D"
                                Else
                                    lNumreg = oCldPnfa.LegAggRegcDitt(strDittaCorrente, strDatreg)
                                    lNumregOmaggi = lNumreg
                                    dTdare = 0
                                    dTavere = 0
                                    lRiga = 1
                                    Select Case strTipork
                                        Case "A", "F", "I", "P", "S"
                                            nCausale = nCaustom
                                            strDAContoom = "A"
                                            strDAOmagom = "D"
                                        Case "N", "£"
                                            nCausale = nCaustom
                                            strDAContoom = "D"
                                            strDAOmagom = "A"
                                        Case "D"
                                            nCausale = nCaustom
                                            strDAContoom = "A"
                                            strDAOmagom = "D"
                                        Case "E"
                                            nCausale = nCaustom
                                            strDAContoom = "A"
                                            strDAOmagom = "D"
                                        Case "C"
                                            nCausale = nCaustom
                                            strDAContoom = "A"
                                            strDAOmagom = "D"
                                        Case "L"
                                            nCausale = nCaustomac
                                            strDAContoom = "D"
                                            strDAOmagom = "A"
                                        Case "K"
                                            nCausale = nCaustomac
                                            strDAContoom = "D"
                                            strDAOmagom = "A"
                                        Case "J", "("
                                            nCausale = nCaustomac
                                            strDAContoom = "A"
                                            strDAOmagom = "D"
                                        Case "B"
                                            nCausale = nCaustom
                                            strDAContoom = "A"
                                            strDAOmagom = "D"
                                    End Select
                                    oCldPnfa.ValCodiceDb(nCausale.ToString, strDittaCorrente, "TABCAUC", "N", "", dttTab, "", "", "")
                                    If dttTab.Rows.Count = 0 Then
                                        LogWrite(oApp.Tr(Me, 128774657968088000, "Causale contabile (|" & nCausale & "|) per la registrazione degli omaggi nel documento |" & strEstremidoc & "| inesistente. Verificarla in 'Personalizzazione vendite' e in 'Personalizzazione acquisti')"), True)
                                        GoTo Prossimo
                                    End If
                                    strCautregiva = dttTab.Rows(0)("tb_tipreg").ToString
                                    lContoiva = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttTab.Rows(0)("tb_ccontriva")), NTSCInt(dttTab.Rows(0)("tb_contiva")))
                                    strGestdtciva = dttTab.Rows(0)("tb_gestdtciva").ToString
                                    If strCautregiva <> " " Then
                                        LogWrite(oApp.Tr(Me, 128771983169930000, "Per il documento |" & strEstremidoc & "| la causale '|" & nCausale & "|' per storno omaggi non puo' essere una causale di tipo Iva."), True)
                                        GoTo Prossimo
                                    End If
                                End If
22000:                              If Not ScriviRiga22000(drT) Then GoTo Prossimo
23000:                              If Not ScriviRiga23000(drT) Then GoTo Prossimo
                                ' Gift references are recorded on the document. When gifts were
                                ' appended to the main entry, these are the main entry's date and
                                ' number.
                                drT("tm_datregom") = NTSCDate(strDatreg)
                                drT("tm_numregom") = lNumreg
                                ' Unlike the main-entry check, both totals are rounded before
                                ' being compared. Only a warning is written.
                                If ArrDbl(dTdare, oCldPnfa.TrovaNdec(0)) <> ArrDbl(dTavere, oCldPnfa.TrovaNdec(0)) Then
                                    LogWrite(oApp.Tr(Me, 128774657751092000, "Attenzione! Manca quadratura dare/avere nella registrazione del |" & strDatreg & "| n. |" & lNumreg & "| generata dal documento |" & strEstremidoc & "|. Ugualmente registrata."), True)
                                End If
                            End If
                        End If

                        ' DDT acconti compensation, for "D" documents with a payment and currency
                        ' 0. The acconti scadenze of the included DDTs are loaded, the nCaustib
                        ' causale must exist, and each row's tm_abbuono is removed from the
                        ' document's abbuono.
                        If bContCompensDDT And strTipork = "D" And (NTSCDec(drT("tm_pagato")) <> 0 Or NTSCDec(drT("tm_pagato2")) <> 0) And NTSCDec(drT("tm_valuta")) = 0 Then
                            If Not oCldPnfa.GetScadenFromDDTsFattDiffEm(strDittaCorrente, "D", NTSCInt(drT("tm_anno")), drT("tm_serie").ToString, NTSCInt(drT("tm_numdoc")), dttScad, NTSCDate(strDatregIn).ToShortDateString, lNumregIn, IIf(bInt, "S", "N").ToString, NTSCInt(drT("tm_valuta")), strUsaContoFattDoc, bUsaContoFatt) Then GoTo Prossimo
                            If dttScad.Rows.Count > 0 Then
                                oCldPnfa.ValCodiceDb(nCaustib.ToString, strDittaCorrente, "TABCAUC", "N", "", dttTab, "", "", "")
                                If dttTab.Rows.Count = 0 Then
                                    LogWrite(oApp.Tr(Me, 129205529275810547, "Causale contabile (|" & nCaustib & "|) per la registrazione della compensazione acconti su DDT emessi con documento |" & strEstremidoc & "| inesistente. Verificarla in 'Personalizzazione vendite')"), True)
                                    GoTo Prossimo
                                End If
                                nCausale = nCaustib
                                dTotScad = 0
                                For i = 0 To dttScad.Rows.Count - 1
                                    dTotScad = dTotScad + NTSCDec(dttScad.Rows(i)("sc_importo"))
                                    drT("tm_abbuono") = NTSCDec(drT("tm_abbuono")) - NTSCDec(dttScad.Rows(i)("tm_abbuono"))
                                Next
                                ' Each first rate of the new scadenze must equal the acconti total
                                ' with its sign reversed, after abbuono. Example: acconti −30 and
                                ' −20 give −50, and a first rate of 50 with abbuono 0 matches. On
                                ' a mismatch only the compensation is skipped; collections still
                                ' follow.
                                For Each drScad As DataRow In dttSC.Select("sc_numrata = 1")
                                    If NTSCDec(drScad("sc_importo")) - NTSCDec(drT("tm_abbuono")) <> dTotScad * -1 Then
                                        LogWrite(oApp.Tr(Me, 129822421128316328, "ATTENZIONE: Per la Fattura n. |" & drT("tm_numdoc").ToString & "| andrebbe rilevata la compensazione tra partita della fattura e acconti contabilizzati sui DDT, ma l'importo degli acconti letto dalle scadenze (|" & (dTotScad * -1).ToString(oApp.FormatImporti) & "|) è diverso dal totale incassato indicato sulla fattura (|" & (NTSCDec(drScad("sc_importo")) - NTSCDec(drT("tm_abbuono"))).ToString(oApp.FormatImporti) & "|). Compensazione tra partite non eseguita!"), True)
                                        GoTo FineCompens
                                    End If
                                    ' The compensation gets its own registration number, and the
                                    ' matched rates are marked settled by it.
                                    lNumreg = oCldPnfa.LegAggRegcDitt(strDittaCorrente, strDatreg)
                                    lNumregIncasso = lNumreg
                                    dTdare = 0
                                    dTavere = 0
                                    lRiga = 1
                                    drScad("sc_flsaldato") = "S"
                                    drScad("sc_dtsaldato") = NTSCDate(strDatreg)
                                    drScad("sc_rgsaldato") = lNumreg
                                Next
23500:                              If Not ScriviRiga23500(drT, dTotScad + NTSCDec(drT("tm_abbuono")) * -1) Then GoTo Prossimo
                                ' One 23600 line per partita of the acconti, each stamped with
                                ' that partita's year, series and number on the dttPN row just
                                ' added.
                                oGroupBy.NTSGroupBy(dttScad, dttGroup, "sc_conto, sc_annpar, sc_alfpar, sc_numpar, sum(sc_importo) as xx_importo, sum(tm_abbuono) as tm_abbuono", "", "sc_conto, sc_annpar, sc_alfpar, sc_numpar")
                                For Each drGrp As DataRow In dttGroup.Rows
23600:                                  If Not ScriviRiga23600(drT, NTSCDec(drGrp("xx_importo"))) Then GoTo Prossimo
                                    With dttPN.Rows(dttPN.Rows.Count - 1)
                                        .Item("pn_annpar") = NTSCInt(drGrp("sc_annpar"))
                                        .Item("pn_alfpar") = NTSCStr(drGrp("sc_alfpar"))
                                        .Item("pn_numpar") = NTSCInt(drGrp("sc_numpar"))
                                    End With
                                Next
                                ' The old acconti scadenze are copied into dttSC as settled.
                                ' Forcing the Modified state ensures the copied rows are treated
                                ' as updates of existing scadenze.
                                For Each drScadOld As DataRow In dttScad.Rows
                                    drScadOld("sc_flsaldato") = "S"
                                    drScadOld("sc_dtsaldato") = NTSCDate(strDatreg)
                                    drScadOld("sc_rgsaldato") = lNumreg
                                    dttSC.ImportRow(drScadOld)
                                    If dttSC.Rows(dttSC.Rows.Count - 1).RowState <> DataRowState.Modified Then dttSC.Rows(dttSC.Rows.Count - 1).SetModified()
                                Next
                                If NTSCDec(drT("tm_abbuono")) <> 0 Then
63393:                                  If Not ScriviRiga26000(drT) Then GoTo Prossimo
                                End If
                                ' The compensation entry becomes the document's collection
                                ' reference.
                                drT("tm_datregin") = NTSCDate(strDatreg)
                                drT("tm_numrgin") = lNumreg
                            End If
FineCompens:
                        End If

                        ' Without bIncassi the collection section is skipped entirely. The Incassi
                        ' label is also entered directly from the collections-only DDT path.
                        If Not bIncassi Then GoTo Aggiorna
Incassi:
                        ' A collections-only DDT with no payment is skipped without reaching
                        ' Aggiorna, so nothing is saved for it.
                        If strTipork = "B" And bContIncDDT Then
                            If NTSCDec(drT("tm_pagato")) = 0 And NTSCDec(drT("tm_pagato2")) = 0 Then GoTo Prossimo
                        End If
                        ' With nothing paid and no abbuono there is no collection entry, but the
                        ' document still goes on to be saved. Types 2 and 4 are skipped here.
                        If NTSCDec(drT("tm_pagato")) = 0 And NTSCDec(drT("tm_pagato2")) = 0 And NTSCDec(drT("tm_abbuono")) = 0 Then GoTo Aggiorna
                        If strTipork = "2" Or strTipork = "4" Then GoTo Prossimo

                        ' With xx_raggr "S" the collection lines continue the current
                        ' registration. Otherwise a new number is taken, the causale and sides
                        ' come from the type (types 1 and 5 also set strDAControp), and the
                        ' causale must exist and must not be an IVA causale.
                        If NTSCStr(drT("xx_raggr")) = "S" Then
                            lRiga += 1
                            strDAContoinc = "A"
                            strDACassainc = "D"
                        Else
                            lNumreg = oCldPnfa.LegAggRegcDitt(strDittaCorrente, strDatreg)
                            lNumregIncasso = lNumreg
                            dTdare = 0
                            dTavere = 0
                            lRiga = 1
                            Select Case strTipork
                                Case "A", "F", "P", "S", "I"
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                Case "N", "£"
                                    nCausale = nCaupag
                                    strDAContoinc = "D"
                                    strDACassainc = "A"
                                Case "D"
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                Case "E"
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                Case "C"
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                Case "L"
                                    nCausale = nCaupag
                                    strDAContoinc = "D"
                                    strDACassainc = "A"
                                Case "K"
                                    nCausale = nCaupag
                                    strDAContoinc = "D"
                                    strDACassainc = "A"
                                Case "J", "("
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                Case "B"
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                Case "1", "5"
                                    nCausale = nCauinc
                                    strDAContoinc = "A"
                                    strDACassainc = "D"
                                    strDAControp = "A"
                            End Select
                            oCldPnfa.ValCodiceDb(nCausale.ToString, strDittaCorrente, "TABCAUC", "N", "", dttTab, "", "", "")
                            If dttTab.Rows.Count = 0 Then
                                LogWrite(oApp.Tr(Me, 128771981494888000, "Causale contabile (|" & nCausale & "|) per la registrazione degli incassi nel documento |" & strEstremidoc & "| inesistente. Verificarla in 'Personalizzazione vendite' e in 'Personalizzazione acquisti')"), True)
                                GoTo Prossimo
                            End If
                            strCautregiva = dttTab.Rows(0)("tb_tipreg").ToString
                            lContoiva = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dttTab.Rows(0)("tb_ccontriva")), NTSCInt(dttTab.Rows(0)("tb_contiva")))
                            strGestdtciva = dttTab.Rows(0)("tb_gestdtciva").ToString
                            If strCautregiva <> " " Then
                                LogWrite(oApp.Tr(Me, 128774657868404000, "Per il documento |" & strEstremidoc & "| la causale '|" & nCausale & "|' per incasso/pagamento non puo' essere una causale di tipo Iva."), True)
                                GoTo Prossimo
                            End If
                        End If

24000:                      If Not ScriviRiga24000(drT) Then GoTo Prossimo
                        ' The counter line is written when there is any payment, except for "F"
                        ' documents whose tm_conto differs from the first-row account.
                        If Not ((NTSCDec(drT("tm_pagato")) = 0 And NTSCDec(drT("tm_pagato2")) = 0) Or (drT("tm_tipork").ToString = "F" And NTSCInt(drT("tm_conto")) <> lContoPrimaRiga)) Then
25000:                          If Not ScriviRiga25000(drT, dttCorr) Then GoTo Prossimo
                        End If
                        If NTSCDec(drT("tm_abbuono")) <> 0 Then
26000:                          If Not ScriviRiga26000(drT) Then GoTo Prossimo
                        End If
                        ' Collection references point to lNumreg, which is the main entry's number
                        ' when the lines were appended to it.
                        drT("tm_datregin") = NTSCDate(strDatreg)
                        drT("tm_numrgin") = lNumreg

                        ' For BNPAPNPA professionals, a payment or abbuono with lConRicSosp set
                        ' writes a 28000 line for each counterpart row.
                        If strPrgParent = "BNPAPNPA" And bProfes Then
                            If (NTSCDec(drT("tm_pagato")) <> 0 Or NTSCDec(drT("tm_abbuono")) <> 0) And lConRicSosp <> 0 Then
                                For i = 1 To nMaxControp
                                    If NTSCInt(dttControp.Rows(i)("lControp")) <> 0 Then
28000:                                      If Not ScriviRiga28000(drT, dttControp.Rows(i), dttCorr) Then GoTo Prossimo
                                    Else
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' An unbalanced collection entry is only reported.
                        If dTdare <> dTavere Then
                            LogWrite(oApp.Tr(Me, 128771998718978000, "Attenzione! Manca quadratura dare/avere nella registrazione del |" & strDatreg & "| n. |" & lNumreg & "| generata dal documento |" & strEstremidoc & "|."), True)
                        End If
                        ' Jumps over the Notule block, which is reached only by type "3".
                        GoTo Aggiorna

Notule:
                        ' Type "3" takes a single registration number, marks the document as
                        ' posted and fixes the debit/credit sides before its single 40000 line.
                        lNumreg = oCldPnfa.LegAggRegcDitt(strDittaCorrente, strDatreg)
                        drT("tm_flcont") = "S"
                        drT("tm_datregef") = NTSCDate(strDatreg)
                        drT("tm_numregef") = lNumreg
                        strDAConto = "D"
                        strDAControp = "A"
                        strDAIva = "A"
                        strDAContoinc = "A"
                        strDACassainc = "D"
40000:                      If Not ScriviRiga40000(drT) Then GoTo Prossimo

Aggiorna:
                        ' Common closing steps, in this order: update the references, generate
                        ' storno stanziamenti, validate the entry through PrinotOk, and handle
                        ' scadenze that were already settled. Any failure skips the document
                        ' before lRkfatt is counted.
                        AggiornaPrinotScaden(drT)
                        bStornoStanz = False
                        If Not GeneraStornoStanziamenti(drT, bStornoStanz, strStornoStanz) Then GoTo Prossimo
                        If Not PrinotOk() Then GoTo Prossimo
                        If Not ElaboraTipo_TrattaScadenzeSaldate(drT, dttSC, dttScadSald, strDatregEf, lNumregEf, strDatregIn, lNumregIn, strDatregOm, lNumregOm) Then GoTo Prossimo
                        lRkfatt += 1

                        ' Only when module bit &H200000 is on and bCollega_MG_DI is set: the dttPN
                        ' rows of the first registration carrying an IVA register receive the
                        ' document's tm_dianno and tm_dinumero. Those rows are then reset to
                        ' Unchanged.
                        If CBool(ModuliSupDittaDitt(strDittaCorrente) And &H200000) And bCollega_MG_DI Then
                            drNregiva = dttPN.Select("pn_nregiva <> 0")
                            If drNregiva.Length > 0 Then
                                dtDatregIva = NTSCDate(drNregiva(0)("pn_datreg"))
                                lNumregIva = NTSCInt(drNregiva(0)("pn_numreg"))
                                For Each drPn As DataRow In dttPN.Select("pn_datreg = " & CDataSQL(dtDatregIva) & " And pn_numreg = " & lNumregIva)
                                    drPn("pn_dianno") = NTSCInt(drT("tm_dianno"))
                                    drPn("pn_dinumero") = NTSCInt(drT("tm_dinumero"))
                                    drPn.AcceptChanges()
                                Next
                            End If
                        End If

                        ' nCADoc 3 means the document mixes CG and MG rows, which the message says
                        ' cannot be posted. Its CA rows are discarded, the count is reversed, and
                        ' no registration is created. With nCADoc 1 only the CA rows are dropped,
                        ' and the posting continues.
                        If bCa And nCADoc = 3 Then
                            dttCA.Clear()
                            dttCA.AcceptChanges()
                            lRkfatt -= 1
                            LogWrite(oApp.Tr(Me, 128771998718978001, "Attenzione! Nel documento |" & strEstremidoc & "| sono presenti righe con causale impostata su DARE/AVERE CG ed altre con DARE/AVERE MG. La registrazione non può essere generata per incongruenze legate alla Contabilità analitica "), True)
                        Else
                            If bCa And nCADoc = 1 Then
                                dttCA.Clear()
                                dttCA.AcceptChanges()
                            End If
                            ' CreaRegistrazione receives all the working tables plus the protocol
                            ' and reposting state collected above. It runs only if there are dttPN
                            ' or dttSC rows, and any error it returns in strErr is logged.
                            If dttPN.Rows.Count > 0 Or dttSC.Rows.Count > 0 Then
                                oCldPnfa.CreaRegistrazione(strDittaCorrente, dttPN, dttMO, dttSC, dttCA, strDatreg, drT, IIf(bInt, "S", "N").ToString, strDatregEf, lNumregEf, strDatregIn, lNumregIn, strDatregOm, lNumregOm, bGestStanziamenti, lContoOld, nAnnparOld, strAlfparOld, lNumparOld, bStornoStanz, lNumregStanziamenti, nCauststanz, strStornoStanz, strErr, nAnnoDoc, strAlfdoc, lNumdoc, bAggProt, strKeyProt, lNumprotNuma, bAggProt2, strKeyProt2, lNumprotNuma2, strTipoNumdoc, dttCA2, bCa2, dttCorr, bProfes, strFattRevCharge, dttScadSald, bGiroEffettiNoChisCli, lConEff, CBool(ModuliSupDittaDitt(strDittaCorrente) And &H200000), bCollega_MG_DI, dsCove, nAggControp, bRevChargeNumdocDaPartita)
                                If strErr <> "" Then LogWrite(strErr, True)
                            End If
                            ' Effetti are generated for "A" and "D", and for "B" in
                            ' collections-only mode, when bGenEffetti is on and modules are
                            ' purchased. Provvigioni follow bAggProvvig for a wider list of types.
                            If bGenEffetti And bModuliAcquistati And (NTSCStr(drT("tm_tipork")) = "A" Or NTSCStr(drT("tm_tipork")) = "D" Or (NTSCStr(drT("tm_tipork")) = "B" And bContIncDDT)) Then
                                GeneraEffetti(drT, dttPN, dttSC, strEstremidoc)
                            End If
                            If bAggProvvig And (NTSCStr(drT("tm_tipork")) = "A" Or NTSCStr(drT("tm_tipork")) = "D" Or (NTSCStr(drT("tm_tipork")) = "B" And bContIncDDT) Or NTSCStr(drT("tm_tipork")) = "E" Or NTSCStr(drT("tm_tipork")) = "N" Or NTSCStr(drT("tm_tipork")) = "£" Or NTSCStr(drT("tm_tipork")) = "C" Or NTSCStr(drT("tm_tipork")) = "F" Or NTSCStr(drT("tm_tipork")) = "S" Or NTSCStr(drT("tm_tipork")) = "P") Then
                                GeneraProvvigioni(drT, dttPN, dttSC, strEstremidoc)
                            End If
                        End If
                    End If
                End If

Prossimo:
                ' Reached after every document, posted or skipped. It clears the working tables so
                ' nothing carries over. A date typed on the form also invalidates the IVA
                ' settlement for that date on every pass.
                dttScadSald.Clear()
                dttControp.Clear()
                dttPN.Clear()
                dttMO.Clear()
                dttSC.Clear()
                dttCA.Clear()
                If bCa2 Then dttCA2.Clear()
                dttScadSald.AcceptChanges()
                dttControp.AcceptChanges()
                dttPN.AcceptChanges()
                dttMO.AcceptChanges()
                dttSC.AcceptChanges()
                dttCA.AcceptChanges()
                If bCa2 Then dttCA2.AcceptChanges()
                If strDatregForm <> "" Then oCldPnfa.InvalidaLiqIVA(strDittaCorrente, strDatregForm, Nothing)
            Next

            ' Discarded count is the number of rows loaded minus lRkfatt. Documents excluded
            ' before the loop (blocked customers, unpaid DDT) are not part of either number.
            LogWrite(oApp.Tr(Me, 128775455413306000, "Elaborazione completata regolarmente. Trattati/registrati |" & lRkfatt.ToString & "| documenti di tipo |'" & strTipodoc & "'|, scartati |" & (dttDoc.Rows.Count - lRkfatt).ToString & "|"), False)
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or only
            ' reported through a remote event. In the second case the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Clears local and shared tables on every exit, including early Returns and
            ' exceptions, so no rows stay in memory for the next call.
            dttTab.Clear()
            dttDoc.Clear()
            dttCorr.Clear()
            dttControp.Clear()
            dttPN.Clear()
            dttMO.Clear()
            dttSC.Clear()
            dttCA.Clear()
            If bCa2 Then dttCA2.Clear()
            dttScad.Clear()
            dttGroup.Clear()
            dttScadSald.Clear()
        End Try
    End Function

End Class
