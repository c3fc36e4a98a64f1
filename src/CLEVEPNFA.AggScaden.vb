' Builds the due-date rows for one document header row and appends them to the shared dttSC table.
' It first looks up the account and payment code, then picks bank, IBAN and mandate data and the
' sequence type. It can add three kinds of row, in this order, all numbered by one running
' instalment counter: one for amounts already collected on the document, one for a down payment,
' and one per instalment. The instalments are either read from the document or computed by
' CalcolaScad. Class members such as strPrgParent, bModuliAcquistati, bIncassi, bInt, lConEff and
' the VAT totals steer the result, so they must already hold their values when this is called.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLU__STR
Imports SytaVan.CLA__DB
Imports SytaVan.CLN__CONSTS
Imports System.Data.Common

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Returns False when the account or the payment code cannot be found, or when an exception is
    ''' raised as a remote event instead of being thrown. Every other exit returns True, including
    ''' exits that add no row. strDarave "A" makes sc_importo and sc_impval negative, while
    ''' sc_importoda and sc_impvalda keep the sign of the computed value. Every row created gets the
    ''' same registration date and number, causale, document keys and partita keys (nAnnpar,
    ''' strAlfpar, lNumpar).
    ''' </summary>
    Public Overridable Function AggScaden(ByRef dtrTm As DataRow, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                           ByVal nCausale As Integer, ByVal strDatdoc As String, ByVal lNumdoc As Integer, _
                           ByVal strAlfdoc As String, ByVal nAnnpar As Integer, ByVal strAlfpar As String, _
                           ByVal lNumpar As Integer, ByVal strDarave As String _
                        ) As Boolean
        Dim dtrSCNew As DataRow
        Dim strRifRiga As String = ""
        Dim dttAnagra As DataTable = New DataTable
        Dim dttTabpaga As DataTable = New DataTable
        Dim lConto As Integer
        Dim nCodpaga As Integer = 0
        Dim nCodbanc As Integer = 0
        Dim strTippaga As String = ""
        Dim nDecpaga As Integer = 0
        Dim nCodagen As Integer = 0
        Dim nABIb As Integer = 0
        Dim nCABb As Integer = 0
        Dim strBanc1 As String = ""
        Dim strBanc2 As String = ""
        Dim strRifriba As String = ""
        Dim strPrefiban As String = ""
        Dim strCIN As String = ""
        Dim strIBAN As String = ""
        Dim strSWIFT As String = ""
        Dim strTipoRid As String = ""
        Dim strDtMandato As String = ""
        Dim strIdMandato As String = ""
        ' Read before the Try, with "RCUR" as the default, and upper-cased so that the Select
        ' below can match it.
        Dim strTiposeqrid As String = oCldPnfa.GetSettingBus("OPZIONI", ".", ".", "Tipo_scadenza_RID", "RCUR", " ", "RCUR").ToUpper
        Dim nQtaRate As Integer = 0
        ' Carries the reference date, totals, VAT and expenses into CalcolaScad and gets back the
        ' per-instalment dates and amounts in strDatsca, dImpsca and dImpscaval, which this method
        ' reads from index 1.
        Dim myrwParamCalcScad As CLELBMENU.ParamCalcScad = New CLELBMENU.ParamCalcScad
        ' Holds indexes 0 to 60; the instalment types are stored from index 1, in step with the
        ' arrays in myrwParamCalcScad.
        Dim nTippaga() As Integer = New Integer(60) {}
        Dim nQtaScad As Integer = 0
        Dim strErrore As String = ""
        Dim nI As Integer = 0
        Dim lNeff As Integer = 0
        Dim strDescr As String = ""
        Dim nCodstpg As Integer = 0
        Dim bTipoInvio As Boolean
        Dim dtrSc As DataRow

        Try
            ' Turns the setting into the letter stored in sc_tiposeqrid: FIRST gives "P", RCUR
            ' "R", FINAL "U" and OOFF a single space. Any other text falls back to "R". When
            ' RIDSepaTipoInvio is on, ImpostaTiposeqrid replaces this value further down.
            Select Case strTiposeqrid
                Case "FIRST"
                    strTiposeqrid = "P"
                Case "RCUR"
                    strTiposeqrid = "R"
                Case "FINAL"
                    strTiposeqrid = "U"
                Case "OOFF"
                    strTiposeqrid = " "
                Case Else
                    strTiposeqrid = "R"
            End Select

            ' The account returned by RitornaContoPrimaRiga is used for the customer lookup, the
            ' message text and ImpostaTiposeqrid. The rows written below still take sc_conto
            ' straight from tm_conto, or from lConEff or lConClinot.
            lConto = RitornaContoPrimaRiga(NTSCInt(dtrTm("tm_conto")), dtrTm, strRifRiga)

            'Seleziona restrizione dell'anagrafica fornitore
            oCldPnfa.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnagra, "", "", "")
            ' Without a customer record nothing can be scheduled. The failure is logged and False
            ' is returned before any row reaches dttSC.
            If dttAnagra.Rows.Count = 0 Then
                'Codice cliente inesistente
                '128771109709410000
                LogWrite(oApp.Tr(Me, 128771109709410000, _
                             "Codice cliente '|" & NTSCInt(dtrTm.Item("tm_conto")).ToString & _
                             "|' inesistente sul documento |" & strEstremidoc & "|. Generazione effetti non possibile." _
                        ), True)
                Return False
            ElseIf dttAnagra.Rows(0).Item("an_scaden").ToString <> "S" Then
                If bModuliAcquistati Then
                Else    'Se non si dispone di moduli acquistati avvisa che il cliente non è gestito a partite

                    'Il cliente |xxx (1)|
                    'sul documento |yyy| non può registrare la contabilizzazione in quanto il conto è gestito a partite.|
                    'Regolarizzare manualmente partite e scadenze.
                    '128771058913034000
                    LogWrite(oApp.Tr(Me, 128771058913034000, _
                                     "Per il cliente |" & dttAnagra.Rows(0).Item("an_descr1").ToString & " " & _
                              "(" & lConto & ")" & "|" & vbCrLf & _
                              "sul documento |" & strEstremidoc & "| non è possibile generare gli effetti in quanto il conto non è gestito a partite e scadenze." _
                     ), True)
                    lRkfatt -= 1
                End If
                Return True
            End If

            ' The payment code comes from the document and the fallback bank code from the
            ' customer. nCodbanc is used only when tm_codbanc is zero.
            nCodpaga = NTSCInt(dtrTm.Item("tm_codpaga"))
            nCodbanc = NTSCInt(dttAnagra.Rows(0).Item("an_codbanc"))

            'Apre tabella dei pagamenti
            oCldPnfa.ValCodiceDb(nCodpaga.ToString, strDittaCorrente, "TABPAGA", "N", "", dttTabpaga, "", "", "")
            ' Handled like a missing customer: the problem is logged, False is returned and no row
            ' is added.
            If dttTabpaga.Rows.Count = 0 Then
                'Codice pagamento inesistente
                '128771054825210000
                LogWrite(oApp.Tr(Me, 128771054825210000, _
                                    "Codice pagamento '|" & nCodpaga.ToString & "|' " & _
                                    "inesistente sul documento |" & strEstremidoc & "|. Generazione effetti non possibile." _
                        ), True)
                Return False
            End If
            ' tb_tippaga feeds the PVR test below and the "EA" call for effect numbers. tb_decpaga
            ' chooses the reference date: 3 or 4 means the payment date is used. tb_codstpg is
            ' copied to every row.
            strTippaga = dttTabpaga.Rows(0).Item("tb_tippaga").ToString
            nDecpaga = NTSCInt(dttTabpaga.Rows(0).Item("tb_decpaga"))
            nCodstpg = NTSCInt(dttTabpaga.Rows(0).Item("tb_codstpg"))
            ' Emptied so that the same table can take the customer-bank row from
            ' GetRifribaFromClibanc further down.
            dttTabpaga.Clear()

            'Seleziona i dati della banca
            If strPrgParent <> "BNPAPNPA" Then nCodagen = NTSCInt(dtrTm.Item("tm_codagen"))
            ' The document's own ABI and CAB are written on every row. They are also compared with
            ' the customer's codes to choose where the IBAN data comes from. nCodagen stays 0 when
            ' strPrgParent is BNPAPNPA.
            nABIb = NTSCInt(dtrTm.Item("tm_abi"))
            nCABb = NTSCInt(dtrTm.Item("tm_cab"))
            strBanc1 = NTSCStr(dtrTm.Item("tm_banc1"))
            strBanc2 = NTSCStr(dtrTm.Item("tm_banc2"))
            ' sc_descr stays blank unless bRidCodClieDebTurnoDest is set. In that case
            ' DescrizioneScadenza builds it from tm_coddest and tm_conto.
            If Not bRidCodClieDebTurnoDest Then
                strDescr = ""
            Else
                strDescr = oCldPnfa.DescrizioneScadenza(strDittaCorrente, NTSCInt(dtrTm.Item("tm_coddest")), NTSCInt(dtrTm.Item("tm_conto")))
            End If

            ' Bank data comes from one of three places. In the PVR case (bGestPVR on, tm_andescr2
            ' filled, payment type "4", tipork K, L, A or D), the account reference is tm_andescr2
            ' followed by tm_anindir, and the IBAN parts come from the customer. If none of the
            ' three sources applies, all five fields stay empty strings.
            If bGestPVR And NTSCStr(dtrTm.Item("tm_andescr2")) <> "" _
                And strTippaga = "4" _
                And (dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" _
                    Or dtrTm.Item("tm_tipork").ToString = "A" Or dtrTm.Item("tm_tipork").ToString = "D") Then
                'Prende i dati bancari da quelli letti dall'anagrafica documento
                strRifriba = NTSCStr(dtrTm.Item("tm_andescr2")) + NTSCStr(dtrTm.Item("tm_anindir"))
                strPrefiban = NTSCStr(dttAnagra.Rows(0).Item("an_prefiban"))
                strCIN = NTSCStr(dttAnagra.Rows(0).Item("an_cin"))
                strIBAN = NTSCStr(dttAnagra.Rows(0).Item("an_iban"))
                strSWIFT = NTSCStr(dttAnagra.Rows(0).Item("an_swift"))
            Else
                ' Both codes must match. For example, document ABI 1000 and CAB 2000 against
                ' customer ABI 1000 and CAB 3000 falls through to GetRifribaFromClibanc, which
                ' fills the fields from the cba_ columns.
                If nABIb = NTSCInt(dttAnagra.Rows(0).Item("an_abi")) And nCABb = NTSCInt(dttAnagra.Rows(0).Item("an_cab")) Then
                    strRifriba = NTSCStr(dttAnagra.Rows(0).Item("an_rifriba"))
                    strPrefiban = NTSCStr(dttAnagra.Rows(0).Item("an_prefiban"))
                    strCIN = NTSCStr(dttAnagra.Rows(0).Item("an_cin"))
                    strIBAN = NTSCStr(dttAnagra.Rows(0).Item("an_iban"))
                    strSWIFT = NTSCStr(dttAnagra.Rows(0).Item("an_swift"))
                ElseIf oCldPnfa.GetRifribaFromClibanc(strDittaCorrente, NTSCInt(dtrTm.Item("tm_conto")), nABIb, nCABb, dttTabpaga) Then
                    ' A True return that brings back no row leaves all the bank fields empty.
                    If dttTabpaga.Rows.Count > 0 Then
                        strRifriba = NTSCStr(dttTabpaga.Rows(0).Item("cba_rifriba"))
                        strPrefiban = NTSCStr(dttTabpaga.Rows(0).Item("cba_prefiban"))
                        strCIN = NTSCStr(dttTabpaga.Rows(0).Item("cba_cin"))
                        strIBAN = NTSCStr(dttTabpaga.Rows(0).Item("cba_iban"))
                        strSWIFT = NTSCStr(dttTabpaga.Rows(0).Item("cba_swift"))
                        dttTabpaga.Clear()
                    End If
                End If
            End If

            ' Mandate data always comes from the customer, whatever the source of the bank data
            ' above.
            strTipoRid = NTSCStr(dttAnagra.Rows(0).Item("an_tiporid"))
            strDtMandato = NTSCStr(dttAnagra.Rows(0).Item("an_dtmandrid"))
            strIdMandato = NTSCStr(dttAnagra.Rows(0).Item("an_idmandrid"))

            ' CBool is applied to the setting text. With the default "0" the result is False, and
            ' the letter chosen by the Select stays in use for every row.
            bTipoInvio = CBool(oCldPnfa.GetSettingBus("OPZIONI", ".", ".", "RIDSepaTipoInvio", "0", " ", "0"))
            If bTipoInvio Then
                ' Only the first row written after this point gets the ImpostaTiposeqrid value,
                ' because each row block resets the value to "R" after storing it. For example, if
                ' it returns "P", a collected row followed by two instalments gets "P", "R", "R".
                strTiposeqrid = oCldPnfa.ImpostaTiposeqrid(strDittaCorrente, lConto, nABIb, strIdMandato)
            End If

            ' nQtaRate numbers the rows across all three blocks. For example, a collected row, a
            ' down payment and two instalments get sc_numrata 1, 2, 3, 4.
            nQtaRate = 0
            ' A collected-amount row is added when any of tm_pagato, tm_pagato2, tm_abbuono or
            ' tm_resto is non-zero, except for tipork "3". Its due date is the registration date.
            If (NTSCDec(dtrTm.Item("tm_pagato")) <> 0 Or NTSCDec(dtrTm.Item("tm_pagato2")) <> 0 _
                    Or NTSCDec(dtrTm.Item("tm_abbuono")) <> 0 Or NTSCDec(dtrTm.Item("tm_resto")) <> 0) _
                        And NTSCStr(dtrTm.Item("tm_tipork")) <> "3" Then     'Non si tratta di distinta
                nQtaRate += 1
                'Non ci sono incassi in acconto
                dttSC.Rows.Add(dttSC.NewRow())
                ' The row just added is the last one in dttSC, so it is taken back by index to
                ' fill its columns.
                dtrSCNew = dttSC.Rows(dttSC.Rows.Count - 1)
                'Aggiorna i dati dello scadenzario
                dtrSCNew.Item("codditt") = strDittaCorrente
                dtrSCNew.Item("sc_conto") = dtrTm.Item("tm_conto")
                dtrSCNew.Item("sc_annpar") = nAnnpar
                dtrSCNew.Item("sc_alfpar") = strAlfpar
                dtrSCNew.Item("sc_numpar") = lNumpar
                dtrSCNew.Item("sc_numrata") = nQtaRate
                dtrSCNew.Item("sc_causale") = nCausale
                dtrSCNew.Item("sc_datdoc") = NTSCDate(strDatdoc)
                dtrSCNew.Item("sc_numdoc") = lNumdoc
                dtrSCNew.Item("sc_alfdoc") = strAlfdoc
                dtrSCNew.Item("sc_datsca") = NTSCDate(strDatreg)
                ' The collected amount is pagato + pagato2 + abbuono - resto, for example 100 + 20
                ' + 5 - 10 = 115, rounded by ArrDbl to the decimals TrovaNdec gives for currency
                ' 0. With strDarave "A", sc_importo becomes -115 while sc_importoda stays 115.
                dtrSCNew.Item("sc_importoda") = ArrDbl(NTSCDec(dtrTm.Item("tm_pagato")) + NTSCDec(dtrTm.Item("tm_pagato2")) + NTSCDec(dtrTm.Item("tm_abbuono")) - NTSCDec(dtrTm.Item("tm_resto")), oCldPnfa.TrovaNdec(0))
                ' The currency amount adds only tm_pagatov and tm_abbuonov; pagato2 and resto have
                ' no currency field in this sum.
                dtrSCNew.Item("sc_impvalda") = ArrDbl(NTSCDec(dtrTm.Item("tm_pagatov")) + NTSCDec(dtrTm.Item("tm_abbuonov")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                If strDarave = "A" Then
                    dtrSCNew.Item("sc_impval") = ArrDbl((NTSCDec(dtrTm.Item("tm_pagatov")) + NTSCDec(dtrTm.Item("tm_abbuonov"))) * -1, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    dtrSCNew.Item("sc_importo") = ArrDbl((NTSCDec(dtrTm.Item("tm_pagato")) + NTSCDec(dtrTm.Item("tm_pagato2")) + NTSCDec(dtrTm.Item("tm_abbuono")) - NTSCDec(dtrTm.Item("tm_resto"))) * -1, oCldPnfa.TrovaNdec(0))
                Else
                    dtrSCNew.Item("sc_impval") = ArrDbl(NTSCDec(dtrTm.Item("tm_pagatov")) + NTSCDec(dtrTm.Item("tm_abbuonov")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    dtrSCNew.Item("sc_importo") = ArrDbl(NTSCDec(dtrTm.Item("tm_pagato")) + NTSCDec(dtrTm.Item("tm_pagato2")) + NTSCDec(dtrTm.Item("tm_abbuono")) - NTSCDec(dtrTm.Item("tm_resto")), oCldPnfa.TrovaNdec(0))
                End If
                dtrSCNew.Item("sc_descr") = strDescr
                ' The counterparty starts at "0" and is replaced by tm_conto only when
                ' bModuliAcquistati is off.
                dtrSCNew.Item("sc_controp") = "0"
                dtrSCNew.Item("sc_abi") = nABIb
                dtrSCNew.Item("sc_cab") = nCABb
                dtrSCNew.Item("sc_codcage") = nCodagen
                dtrSCNew.Item("sc_numcc") = strRifriba
                dtrSCNew.Item("sc_cin") = strCIN
                dtrSCNew.Item("sc_prefiban") = strPrefiban
                dtrSCNew.Item("sc_iban") = strIBAN
                dtrSCNew.Item("sc_swift") = strSWIFT
                dtrSCNew.Item("sc_tiporid") = strTipoRid
                ' When the customer has no mandate date, sc_dtmandrid is not assigned and keeps
                ' the value a new dttSC row starts with.
                If strDtMandato <> "" Then dtrSCNew.Item("sc_dtmandrid") = NTSCDate(strDtMandato)
                dtrSCNew.Item("sc_idmandrid") = strIdMandato
                dtrSCNew.Item("sc_tiposeqrid") = strTiposeqrid
                ' Once this row has stored the sequence type, any later rows fall back to "R".
                If bTipoInvio Then strTiposeqrid = "R"
                ' Outside BNPAPNPA, the distinta flag copies tm_autpag only when bAutorizzato is
                ' off and tipork is L or K. Every other case, and BNPAPNPA itself, gives "N".
                If strPrgParent <> "BNPAPNPA" Then dtrSCNew.Item("sc_fldis") = IIf(Not bAutorizzato And (dtrTm.Item("tm_tipork").ToString = "L" _
                        Or dtrTm.Item("tm_tipork").ToString = "K"), dtrTm.Item("tm_autpag"), "N").ToString Else dtrSCNew.Item("sc_fldis") = "N"
                dtrSCNew.Item("sc_dtdist") = System.DBNull.Value

                ' With bIncassi the collected row is created already settled on the registration
                ' date. The down-payment row uses lNumreg + 1. This row uses lNumreg + 2 when
                ' tm_totomag is positive and lNumreg + 1 otherwise, so with lNumreg 50 that is 52
                ' or 51.
                If bIncassi Then
                    'Se l'utente imposta la contabilizzazione con modalità incassi
                    'ed esistono incassi in acconto imposta il flag di scadenza saldata
                    dtrSCNew.Item("sc_flsaldato") = "S"
                    dtrSCNew.Item("sc_dtsaldato") = NTSCDate(strDatreg)
                    'Aggiorna la linea dello scadenzario con le informazioni della saldatura
                    If NTSCDec(dtrTm.Item("tm_totomag")) > 0 Then
                        dtrSCNew.Item("sc_rgsaldato") = lNumreg + 2
                    Else
                        dtrSCNew.Item("sc_rgsaldato") = lNumreg + 1
                    End If
                Else
                    ' Without bIncassi the row stays open: it has no settle date and its settle
                    ' registration is 0.
                    dtrSCNew.Item("sc_flsaldato") = "N"
                    dtrSCNew.Item("sc_dtsaldato") = System.DBNull.Value
                    dtrSCNew.Item("sc_rgsaldato") = 0
                End If
                dtrSCNew.Item("sc_datreg") = NTSCDate(strDatreg)
                dtrSCNew.Item("sc_numreg") = lNumreg
                dtrSCNew.Item("sc_opdist") = ""
                ' The document's bank takes precedence; the customer's an_codbanc is used only
                ' when tm_codbanc is zero.
                dtrSCNew.Item("sc_codbanc") = IIf(NTSCInt(dtrTm.Item("tm_codbanc")) <> 0, dtrTm.Item("tm_codbanc"), nCodbanc)
                dtrSCNew.Item("sc_codpaga") = dtrTm.Item("tm_codpaga")
                dtrSCNew.Item("sc_codvalu") = NTSCInt(dtrTm.Item("tm_valuta"))
                dtrSCNew.Item("sc_cambio") = dtrTm.Item("tm_cambio")
                ' Under BNPAPNPA the invoice amount leaves out tm_ritenut; elsewhere it is the
                ' full tm_totdoc.
                If strPrgParent = "BNPAPNPA" Then
                    dtrSCNew.Item("sc_impfat") = NTSCDec(dtrTm.Item("tm_totdoc")) - NTSCDec(dtrTm.Item("tm_ritenut"))
                Else
                    dtrSCNew.Item("sc_impfat") = dtrTm.Item("tm_totdoc")
                End If
                ' Collected-amount rows and down-payment rows are typed "4" whatever type the
                ' payment code has.
                dtrSCNew.Item("sc_tippaga") = "4"
                dtrSCNew.Item("sc_darave") = strDarave
                dtrSCNew.Item("sc_coddest") = 0
                dtrSCNew.Item("sc_insolu") = "N"
                dtrSCNew.Item("sc_sollec") = 0
                dtrSCNew.Item("sc_flsta") = "N"
                ' This block never runs for tipork "3", so the value stored here is always a
                ' space.
                dtrSCNew.Item("sc_salcon") = IIf(NTSCStr(dtrTm.Item("tm_tipork")) = "3", "S", " ")
                dtrSCNew.Item("sc_banc1") = strBanc1
                dtrSCNew.Item("sc_banc2") = strBanc2
                dtrSCNew.Item("sc_bolli") = "0"
                dtrSCNew.Item("sc_speins") = "0"
                dtrSCNew.Item("sc_anneff") = "0"
                dtrSCNew.Item("sc_numeff") = "0"
                dtrSCNew.Item("sc_anndist") = "0"
                dtrSCNew.Item("sc_numdist") = "0"
                ' lNewnumprot and strAlfpro are class members, copied unchanged onto every row
                ' this method creates.
                dtrSCNew.Item("sc_integr") = IIf(bInt, "S", "N").ToString
                dtrSCNew.Item("sc_numprot") = lNewnumprot
                dtrSCNew.Item("sc_alfpro") = strAlfpro

                ' With bModuliAcquistati off, the row is moved to lConEff and the document account
                ' becomes the counterparty.
                If bModuliAcquistati Then
                Else
                    dtrSCNew.Item("sc_controp") = dtrTm.Item("tm_conto")
                    dtrSCNew.Item("sc_conto") = lConEff
                End If

                dtrSCNew.Item("sc_commeca") = dtrTm.Item("tm_commeca")
                dtrSCNew.Item("sc_subcommeca") = dtrTm.Item("tm_subcommeca")
                dtrSCNew.Item("sc_tipcvs") = " "
                dtrSCNew.Item("sc_codstpg") = nCodstpg
                ' The expected-payment date and the original due date both start equal to the due
                ' date.
                dtrSCNew.Item("sc_dtprevip") = dtrSCNew.Item("sc_datsca")
                dtrSCNew.Item("sc_datscadorig") = dtrSCNew.Item("sc_datsca")

                ' tm_cup, tm_cig and tm_riferimpa pass through unchanged to every row.
                dtrSCNew.Item("sc_cup") = dtrTm.Item("tm_cup")
                dtrSCNew.Item("sc_cig") = dtrTm.Item("tm_cig")
                dtrSCNew.Item("sc_riferimpa") = dtrTm.Item("tm_riferimpa")
            End If

            ' For tipork "B" with bContIncDDT, everything in this block is skipped. That means no
            ' down-payment row and no instalments, so at most the collected row exists.
            If NTSCStr(dtrTm.Item("tm_tipork")) = "B" And bContIncDDT Then    'Presa di bolla con incasso in acconto
            Else
                ' The down-payment row needs a positive tm_totomag and a tipork other than "I".
                If (NTSCDec(dtrTm.Item("tm_totomag")) > 0 And dtrTm.Item("tm_tipork").ToString() <> "I") Then
                    nQtaRate += 1
                    'Sono presenti incassi in acconto
                    dttSC.Rows.Add(dttSC.NewRow())
                    'Prende il puntatore all'ultima riga
                    dtrSCNew = dttSC.Rows(dttSC.Rows.Count - 1)
                    'Aggiorna i dati dello scadenzario
                    dtrSCNew.Item("codditt") = strDittaCorrente
                    dtrSCNew.Item("sc_conto") = dtrTm.Item("tm_conto")
                    dtrSCNew.Item("sc_annpar") = nAnnpar
                    dtrSCNew.Item("sc_alfpar") = strAlfpar
                    dtrSCNew.Item("sc_numpar") = lNumpar
                    dtrSCNew.Item("sc_numrata") = nQtaRate
                    dtrSCNew.Item("sc_causale") = nCausale
                    dtrSCNew.Item("sc_datdoc") = NTSCDate(strDatdoc)
                    dtrSCNew.Item("sc_numdoc") = lNumdoc
                    dtrSCNew.Item("sc_alfdoc") = strAlfdoc
                    dtrSCNew.Item("sc_datsca") = NTSCDate(strDatreg)
                    ' sc_importoda takes tm_totomag without rounding, while the currency amount is
                    ' rounded to the decimals of the currency.
                    dtrSCNew.Item("sc_importoda") = dtrTm.Item("tm_totomag")
                    dtrSCNew.Item("sc_impvalda") = ArrDbl(NTSCDec(dtrTm.Item("tm_totomagv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    If strDarave = "A" Then
                        dtrSCNew.Item("sc_impval") = ArrDbl(NTSCDec(dtrTm.Item("tm_totomagv")) * -1, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                        ' With "A" the down payment is stored negative: tm_totomag 200 gives
                        ' sc_importo -200, while sc_importoda stays 200.
                        dtrSCNew.Item("sc_importo") = ArrDbl(NTSCDec(dtrTm.Item("tm_totomag")) * -1, oCldPnfa.TrovaNdec(0))
                    Else
                        dtrSCNew.Item("sc_impval") = ArrDbl(NTSCDec(dtrTm.Item("tm_totomagv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                        dtrSCNew.Item("sc_importo") = dtrTm.Item("tm_totomag")
                    End If
                    dtrSCNew.Item("sc_descr") = strDescr
                    dtrSCNew.Item("sc_controp") = "0"
                    dtrSCNew.Item("sc_abi") = nABIb
                    dtrSCNew.Item("sc_cab") = nCABb
                    dtrSCNew.Item("sc_codcage") = nCodagen
                    dtrSCNew.Item("sc_numcc") = strRifriba
                    dtrSCNew.Item("sc_cin") = strCIN
                    dtrSCNew.Item("sc_prefiban") = strPrefiban
                    dtrSCNew.Item("sc_iban") = strIBAN
                    dtrSCNew.Item("sc_swift") = strSWIFT
                    dtrSCNew.Item("sc_tiporid") = strTipoRid
                    If strDtMandato <> "" Then dtrSCNew.Item("sc_dtmandrid") = NTSCDate(strDtMandato)
                    dtrSCNew.Item("sc_idmandrid") = strIdMandato
                    dtrSCNew.Item("sc_tiposeqrid") = strTiposeqrid
                    If bTipoInvio Then strTiposeqrid = "R"
                    ' The down payment is recorded already settled, on the registration date with
                    ' settle registration lNumreg + 1, whatever bIncassi says.
                    dtrSCNew.Item("sc_flsaldato") = "S"
                    If strPrgParent <> "BNPAPNPA" Then dtrSCNew.Item("sc_fldis") = IIf(Not bAutorizzato And (dtrTm.Item("tm_tipork").ToString = "L" _
                            Or dtrTm.Item("tm_tipork").ToString = "K"), dtrTm.Item("tm_autpag"), "N").ToString Else dtrSCNew.Item("sc_fldis") = "N"
                    dtrSCNew.Item("sc_dtdist") = System.DBNull.Value
                    dtrSCNew.Item("sc_dtsaldato") = NTSCDate(strDatreg)
                    dtrSCNew.Item("sc_rgsaldato") = lNumreg + 1
                    dtrSCNew.Item("sc_datreg") = NTSCDate(strDatreg)
                    dtrSCNew.Item("sc_numreg") = lNumreg
                    dtrSCNew.Item("sc_opdist") = ""
                    dtrSCNew.Item("sc_codbanc") = IIf(NTSCInt(dtrTm.Item("tm_codbanc")) <> 0, dtrTm.Item("tm_codbanc"), nCodbanc)
                    ' Unlike the collected-amount and instalment rows, this row keeps the payment
                    ' code at 0.
                    dtrSCNew.Item("sc_codpaga") = 0
                    dtrSCNew.Item("sc_codvalu") = NTSCInt(dtrTm.Item("tm_valuta"))
                    dtrSCNew.Item("sc_cambio") = dtrTm.Item("tm_cambio")
                    If strPrgParent = "BNPAPNPA" Then
                        dtrSCNew.Item("sc_impfat") = NTSCDec(dtrTm.Item("tm_totdoc")) - NTSCDec(dtrTm.Item("tm_ritenut"))
                    Else
                        dtrSCNew.Item("sc_impfat") = dtrTm.Item("tm_totdoc")
                    End If
                    dtrSCNew.Item("sc_tippaga") = "4"
                    dtrSCNew.Item("sc_darave") = strDarave
                    dtrSCNew.Item("sc_coddest") = 0
                    dtrSCNew.Item("sc_insolu") = "N"
                    dtrSCNew.Item("sc_sollec") = 0
                    dtrSCNew.Item("sc_flsta") = "N"

                    dtrSCNew.Item("sc_salcon") = " "         'Rende visibile movimento di incasso in acconto

                    dtrSCNew.Item("sc_banc1") = strBanc1
                    dtrSCNew.Item("sc_banc2") = strBanc2
                    dtrSCNew.Item("sc_bolli") = "0"
                    dtrSCNew.Item("sc_speins") = "0"
                    dtrSCNew.Item("sc_anneff") = "0"
                    dtrSCNew.Item("sc_numeff") = "0"
                    dtrSCNew.Item("sc_anndist") = "0"
                    dtrSCNew.Item("sc_numdist") = "0"
                    dtrSCNew.Item("sc_integr") = IIf(bInt, "S", "N").ToString
                    dtrSCNew.Item("sc_numprot") = lNewnumprot
                    dtrSCNew.Item("sc_alfpro") = strAlfpro
                    If bModuliAcquistati Then
                    Else
                        dtrSCNew.Item("sc_controp") = dtrTm.Item("tm_conto")
                        dtrSCNew.Item("sc_conto") = lConEff
                    End If

                    dtrSCNew.Item("sc_commeca") = dtrTm.Item("tm_commeca")
                    dtrSCNew.Item("sc_subcommeca") = dtrTm.Item("tm_subcommeca")
                    dtrSCNew.Item("sc_tipcvs") = " "
                    dtrSCNew.Item("sc_codstpg") = nCodstpg
                    dtrSCNew.Item("sc_dtprevip") = dtrSCNew.Item("sc_datsca")
                    dtrSCNew.Item("sc_datscadorig") = dtrSCNew.Item("sc_datsca")

                    dtrSCNew.Item("sc_cup") = dtrTm.Item("tm_cup")
                    dtrSCNew.Item("sc_cig") = dtrTm.Item("tm_cig")
                    dtrSCNew.Item("sc_riferimpa") = dtrTm.Item("tm_riferimpa")
                End If

                'Se il pagamento è aperto deve saltare la generazione
                'delle scadenze in quanto compaiono già dalla 'Data documento'
                'Il documento non deve avere ancora residuo
                If dtrTm("tm_tipork").ToString = "F" And bParzinc Then GoTo USCITA

                'Imposta riferimento per calcolo scadenze iniziato-------------
                myrwParamCalcScad.nCodpaga = NTSCInt(dtrTm.Item("tm_codpaga"))
                ' Picks the reference date for CalcolaScad. Payment codes with tb_decpaga 3 or 4
                ' use tm_datapag, or tm_datdoc with a logged warning when it is empty. Otherwise
                ' tipork K, L, J or "(" with tm_datpar filled use tm_datpar, and all other cases
                ' use tm_datdoc. The date is passed on as a short date string.
                If nDecpaga = 3 Or nDecpaga = 4 Then
                    'Codice pagamento a '30 giorni d.b.' oppure a '30 giorni d.f.'
                    'Analizza che sia indicata la 'Data pagamento', se non c'è prende la data documento
                    If NTSCStr(dtrTm.Item("tm_datapag")) = "" Then
                        'Il |.
                        'possiede un codice pagamento con 'Tipo scadenza' uguale a 'Data bolla' o 'Data diversa' e
                        'non è indicata sul documento la 'Data pagamento' di riferimento.
                        'Si procede al calcolo della scadenza con la data documento.
                        LogWrite(oApp.Tr(Me, 128771088029698000, _
                                 "Il documento |" & strEstremidoc & "|. possiede un " & _
                                 "codice pagamento con 'Tipo scadenza' uguale a 'Data bolla' o 'Data diversa' e " & _
                                 "non è indicata sul documento la 'Data pagamento' di riferimento." & _
                                 "Si procede al calcolo della scadenza con la data documento." _
                                ), True)
                        'Ritorna la data documento del documento separata per rate
                        myrwParamCalcScad.strDatrif = NTSCDate(dtrTm.Item("tm_datdoc")).ToShortDateString
                    Else
                        'Ritorna la data pagamento del documento separata per rate
                        myrwParamCalcScad.strDatrif = NTSCDate(dtrTm.Item("tm_datapag")).ToShortDateString
                    End If
                ElseIf (dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" Or dtrTm.Item("tm_tipork").ToString = "J" Or dtrTm.Item("tm_tipork").ToString = "(") _
                        And NTSCStr(dtrTm.Item("tm_datpar")) <> "" Then
                    'Note di credito differente
                    myrwParamCalcScad.strDatrif = NTSCDate(dtrTm.Item("tm_datpar")).ToShortDateString
                Else
                    'Ritorna la data documento del documento separata per rate
                    myrwParamCalcScad.strDatrif = NTSCDate(dtrTm.Item("tm_datdoc")).ToShortDateString
                End If

                'Imposta l'ammontare del totale fattura. ---------------------------
                If strPrgParent = "BNPAPNPA" Then
                    'TotdocnoRIT - IMPnoRITnoPREV
                    myrwParamCalcScad.dTotfat = ArrDbl(NTSCDec(dtrTm.Item("tm_totdoc")) - NTSCDec(dtrTm.Item("tm_ritenut")) - _
                                            NTSCDec(dtrTm.Item("tm_altriprev")), oCldPnfa.TrovaNdec(0))

                    'In presenza di pagamenti pre pagati ed abbuoni
                    'toglie in automatico anche l'importo del pagato e dell'abbuono per calcolare
                    'correttamente i residui
                    If NTSCDec(dtrTm.Item("tm_pagato")) <> 0 Or NTSCDec(dtrTm.Item("tm_abbuono")) <> 0 Then
                        ' Under BNPAPNPA the total is totdoc - ritenut - altriprev. When pagato or
                        ' abbuono is non-zero, those come off too: 1000 - 100 - 0 with pagato 200
                        ' gives 700. This branch does not subtract tm_pagato2, tm_resto or
                        ' tm_totomag.
                        myrwParamCalcScad.dTotfat = ArrDbl(NTSCDec(dtrTm.Item("tm_totdoc")) - NTSCDec(dtrTm.Item("tm_pagato")) - _
                                 NTSCDec(dtrTm.Item("tm_abbuono")) - NTSCDec(dtrTm.Item("tm_ritenut")) - _
                                 NTSCDec(dtrTm.Item("tm_altriprev")), oCldPnfa.TrovaNdec(0))
                    End If
                    ' Under BNPAPNPA the expenses are only tm_bolli and tm_speinc, and dTotfatval,
                    ' dIvaval and dSpeseval are never assigned. They keep the values a new
                    ' ParamCalcScad starts with.
                    myrwParamCalcScad.dSpese = ArrDbl(NTSCDec(dtrTm.Item("tm_bolli")) + _
                                    NTSCDec(dtrTm.Item("tm_speinc")), oCldPnfa.TrovaNdec(0))
                Else
                    ' In all other cases the total starts as tm_totdoc - tm_totomag, so the down
                    ' payment already recorded is not scheduled again.
                    myrwParamCalcScad.dTotfat = ArrDbl(NTSCDec(dtrTm.Item("tm_totdoc")) - NTSCDec(dtrTm.Item("tm_totomag")), oCldPnfa.TrovaNdec(0))

                    'In presenza di pagamenti pre pagati ed abbuoni
                    'toglie in automatico anche l'importo del pagato e dell'abbuono per calcolare
                    'correttamente i residui
                    If NTSCDec(dtrTm.Item("tm_pagato")) <> 0 Or NTSCDec(dtrTm.Item("tm_pagato2")) <> 0 _
                            Or NTSCDec(dtrTm.Item("tm_abbuono")) <> 0 Then
                        ' When something was collected, the residual is totdoc - totomag - pagato
                        ' - pagato2 - abbuono + resto. For example, 1000 - 200 - 100 - 20 - 5 + 10
                        ' = 685, which added to the 115 collected row and the 200 down payment
                        ' gives 1000.
                        myrwParamCalcScad.dTotfat = ArrDbl((NTSCDec(dtrTm.Item("tm_totdoc")) - _
                                                NTSCDec(dtrTm.Item("tm_totomag")) - _
                                                NTSCDec(dtrTm.Item("tm_pagato")) - _
                                                NTSCDec(dtrTm.Item("tm_pagato2")) - _
                                                NTSCDec(dtrTm.Item("tm_abbuono")) + _
                                                NTSCDec(dtrTm.Item("tm_resto"))), oCldPnfa.TrovaNdec(0))
                    End If

                    ' The currency total mirrors the local one but subtracts only tm_totomagv,
                    ' tm_pagatov and tm_abbuonov.
                    myrwParamCalcScad.dTotfatval = ArrDbl(NTSCDec(dtrTm.Item("tm_totdocv")) - NTSCDec(dtrTm.Item("tm_totomagv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))

                    'In presenza di pagamenti pre pagati ed abbuoni
                    'toglie in automatico anche l'importo del pagato e dell'abbuono per calcolare
                    'correttamente i residui
                    If NTSCDec(dtrTm.Item("tm_pagatov")) <> 0 Or NTSCDec(dtrTm.Item("tm_abbuonov")) <> 0 Then

                        myrwParamCalcScad.dTotfatval = ArrDbl(NTSCDec(dtrTm.Item("tm_totdocv")) - NTSCDec(dtrTm.Item("tm_totomagv")) - _
                                                              NTSCDec(dtrTm.Item("tm_pagatov")) - _
                                                              NTSCDec(dtrTm.Item("tm_abbuonov")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    End If
                    ' For tipork K, L, J or "(" with nCodntra set or strFattRevCharge other than
                    ' "N", VAT is taken off the currency total. dTotivavRC is used when TABCIVA
                    ' has tb_revcharge, strFattRevCharge is "M" and nCodntra is 0; dTotivav is
                    ' used otherwise.
                    If (dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" Or dtrTm.Item("tm_tipork").ToString = "J" Or dtrTm.Item("tm_tipork").ToString = "(") _
                                And (nCodntra <> 0 Or strFattRevCharge <> "N") Then
                        'Se fattura intracomunitaria elimina l'ammontare dell'iva intra dal totale fattura
                        If dsTabciva.Tables("TABCIVA").Columns.Contains("tb_revcharge") And strFattRevCharge = "M" And nCodntra = 0 Then
                            myrwParamCalcScad.dTotfatval = myrwParamCalcScad.dTotfatval - dTotivavRC
                        Else
                            myrwParamCalcScad.dTotfatval = myrwParamCalcScad.dTotfatval - dTotivav
                        End If
                    End If
                    ' The currency VAT is the sum of the eight tm_impostav slots, rounded to the
                    ' decimals of the currency.
                    myrwParamCalcScad.dIvaval = ArrDbl(NTSCDec(dtrTm.Item("tm_impostav_1")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_2")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_3")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_4")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_5")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_6")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_7")) + _
                                            NTSCDec(dtrTm.Item("tm_impostav_8")), _
                                            oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    ' Local expenses here also count tm_speacc and tm_speimb besides stamp duty
                    ' and collection costs. dSpeseval adds the four currency counterparts without
                    ' rounding.
                    myrwParamCalcScad.dSpese = ArrDbl(NTSCDec(dtrTm.Item("tm_bolli")) + _
                                    NTSCDec(dtrTm.Item("tm_speinc")) + NTSCDec(dtrTm.Item("tm_speacc")) + _
                                    NTSCDec(dtrTm.Item("tm_speimb")), oCldPnfa.TrovaNdec(0))
                    myrwParamCalcScad.dSpeseval = NTSCDec(dtrTm.Item("tm_speaccv")) + NTSCDec(dtrTm.Item("tm_speimbv")) + _
                                    NTSCDec(dtrTm.Item("tm_speincv")) + NTSCDec(dtrTm.Item("tm_bolliv"))
                End If

                ' The same VAT reduction hits the local total in both branches, using dTotivaRC or
                ' dTotiva under the same test as the currency total.
                If (dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" Or dtrTm.Item("tm_tipork").ToString = "J" Or dtrTm.Item("tm_tipork").ToString = "(") _
                        And (nCodntra <> 0 Or strFattRevCharge <> "N") Then
                    'Se fattura intracomunitaria elimina l'ammontare dell'iva intra dal totale fattura
                    If dsTabciva.Tables("TABCIVA").Columns.Contains("tb_revcharge") And strFattRevCharge = "M" And nCodntra = 0 Then
                        myrwParamCalcScad.dTotfat = myrwParamCalcScad.dTotfat - dTotivaRC
                    Else
                        myrwParamCalcScad.dTotfat = myrwParamCalcScad.dTotfat - dTotiva
                    End If
                End If

                'Legge il pagamento --------------------------------------------------------------
                If myrwParamCalcScad.dTotfat = 0 Then
                    ' A residual of exactly zero leaves nothing to schedule. True is returned, and
                    ' any collected or down-payment rows already added stay in dttSC. A negative
                    ' total does not stop here.
                    Return True
                End If

                ' The local VAT is the sum of the eight tm_imposta slots, rounded to the decimals
                ' for currency 0.
                myrwParamCalcScad.dIva = ArrDbl(NTSCDec(dtrTm.Item("tm_imposta_1")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_2")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_3")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_4")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_5")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_6")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_7")) + _
                                                NTSCDec(dtrTm.Item("tm_imposta_8")), _
                                                oCldPnfa.TrovaNdec(0))
                ' With bCeas, slots 5 to 8 are taken back out of the VAT passed to CalcolaScad.
                If bCeas Then
                    myrwParamCalcScad.dIva = ArrDbl(myrwParamCalcScad.dIva - NTSCDec(dtrTm.Item("tm_imposta_5")) - _
                                                NTSCDec(dtrTm.Item("tm_imposta_6")) - NTSCDec(dtrTm.Item("tm_imposta_7")) - _
                                                NTSCDec(dtrTm.Item("tm_imposta_8")), oCldPnfa.TrovaNdec(0))
                End If

                ' For a document type that CheckCausaleSplitPaymentFromTpbf accepts, the VAT is
                ' removed from the total and dIva becomes 0. This runs after the zero check, so a
                ' total that drops to zero here still reaches CalcolaScad.
                If oCldPnfa.CheckCausaleSplitPaymentFromTpbf(strDittaCorrente, NTSCInt(dtrTm.Item("tm_tipobf"))) Then
                    myrwParamCalcScad.dTotfat -= myrwParamCalcScad.dIva
                    myrwParamCalcScad.dIva = 0
                End If

                ' When the lowest bit of tm_ccambiati is set, the instalments stored on the
                ' document are used instead of being computed. Up to eight slots are read in
                ' order, stopping at the first tm_tippaga_n equal to 0: types 1, 2, 0 give
                ' nQtaScad 2. The stored amounts are used as they are, and the totals prepared
                ' above are ignored.
                If NTSCInt(dtrTm.Item("tm_ccambiati")) And 1 Then
                    If NTSCInt(dtrTm.Item("tm_tippaga_1")) <> 0 Then
                        nQtaScad = 1
                        myrwParamCalcScad.strDatsca(1) = NTSCStr(dtrTm.Item("tm_datsca_1"))
                        myrwParamCalcScad.dImpsca(1) = NTSCDec(dtrTm.Item("tm_impsca_1"))
                        myrwParamCalcScad.dImpscaval(1) = NTSCDec(dtrTm.Item("tm_impscav_1"))
                        nTippaga(1) = NTSCInt(dtrTm.Item("tm_tippaga_1"))
                    Else
                        ' A zero first type leaves nQtaScad at 0, so the method returns True
                        ' without instalment rows.
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_2")) <> 0 Then
                        nQtaScad = 2
                        myrwParamCalcScad.strDatsca(2) = NTSCStr(dtrTm.Item("tm_datsca_2"))
                        myrwParamCalcScad.dImpsca(2) = NTSCDec(dtrTm.Item("tm_impsca_2"))
                        myrwParamCalcScad.dImpscaval(2) = NTSCDec(dtrTm.Item("tm_impscav_2"))
                        nTippaga(2) = NTSCInt(dtrTm.Item("tm_tippaga_2"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_3")) <> 0 Then
                        nQtaScad = 3
                        myrwParamCalcScad.strDatsca(3) = NTSCStr(dtrTm.Item("tm_datsca_3"))
                        myrwParamCalcScad.dImpsca(3) = NTSCDec(dtrTm.Item("tm_impsca_3"))
                        myrwParamCalcScad.dImpscaval(3) = NTSCDec(dtrTm.Item("tm_impscav_3"))
                        nTippaga(3) = NTSCInt(dtrTm.Item("tm_tippaga_3"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_4")) <> 0 Then
                        nQtaScad = 4
                        myrwParamCalcScad.strDatsca(4) = NTSCStr(dtrTm.Item("tm_datsca_4"))
                        myrwParamCalcScad.dImpsca(4) = NTSCDec(dtrTm.Item("tm_impsca_4"))
                        myrwParamCalcScad.dImpscaval(4) = NTSCDec(dtrTm.Item("tm_impscav_4"))
                        nTippaga(4) = NTSCInt(dtrTm.Item("tm_tippaga_4"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_5")) <> 0 Then
                        nQtaScad = 5
                        myrwParamCalcScad.strDatsca(5) = NTSCStr(dtrTm.Item("tm_datsca_5"))
                        myrwParamCalcScad.dImpsca(5) = NTSCDec(dtrTm.Item("tm_impsca_5"))
                        myrwParamCalcScad.dImpscaval(5) = NTSCDec(dtrTm.Item("tm_impscav_5"))
                        nTippaga(5) = NTSCInt(dtrTm.Item("tm_tippaga_5"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_6")) <> 0 Then
                        nQtaScad = 6
                        myrwParamCalcScad.strDatsca(6) = NTSCStr(dtrTm.Item("tm_datsca_6"))
                        myrwParamCalcScad.dImpsca(6) = NTSCDec(dtrTm.Item("tm_impsca_6"))
                        myrwParamCalcScad.dImpscaval(6) = NTSCDec(dtrTm.Item("tm_impscav_6"))
                        nTippaga(6) = NTSCInt(dtrTm.Item("tm_tippaga_6"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_7")) <> 0 Then
                        nQtaScad = 7
                        myrwParamCalcScad.strDatsca(7) = NTSCStr(dtrTm.Item("tm_datsca_7"))
                        myrwParamCalcScad.dImpsca(7) = NTSCDec(dtrTm.Item("tm_impsca_7"))
                        myrwParamCalcScad.dImpscaval(7) = NTSCDec(dtrTm.Item("tm_impscav_7"))
                        nTippaga(7) = NTSCInt(dtrTm.Item("tm_tippaga_7"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                    If NTSCInt(dtrTm.Item("tm_tippaga_8")) <> 0 Then
                        nQtaScad = 8
                        myrwParamCalcScad.strDatsca(8) = NTSCStr(dtrTm.Item("tm_datsca_8"))
                        myrwParamCalcScad.dImpsca(8) = NTSCDec(dtrTm.Item("tm_impsca_8"))
                        myrwParamCalcScad.dImpscaval(8) = NTSCDec(dtrTm.Item("tm_impscav_8"))
                        nTippaga(8) = NTSCInt(dtrTm.Item("tm_tippaga_8"))
                    Else
                        GoTo EseguiCalcScad1
                    End If
                Else
                    strErrore = ""
                    ' CalcolaScad fills the date, amount and currency-amount arrays from index 1
                    ' and puts each instalment type in nTippaga. It returns how many instalments it
                    ' produced. An error text is only logged: rows are still created for whatever
                    ' count comes back.
                    nQtaScad = CType(oCleComm, CLELBMENU).CalcolaScad(strDittaCorrente, myrwParamCalcScad.nCodpaga, myrwParamCalcScad.strDatrif, _
                                myrwParamCalcScad.dTotfat, myrwParamCalcScad.dTotfatval, _
                                myrwParamCalcScad.dIva, myrwParamCalcScad.dIvaval, myrwParamCalcScad.dSpese, _
                                myrwParamCalcScad.dSpeseval, myrwParamCalcScad.strDatsca, myrwParamCalcScad.dImpsca, _
                                myrwParamCalcScad.dImpscaval, nTippaga, strErrore, NTSCInt(dtrTm.Item("tm_valuta")), _
                                NTSCInt(dtrTm.Item("tm_conto")))
                    If strErrore <> "" Then
                        LogWrite(strErrore, True)
                    End If
                End If
EseguiCalcScad1:

                ' Without instalments, True is returned and the earlier rows stay in dttSC.
                If nQtaScad < 1 Then
                    Return True
                End If

                ' Adds one row per instalment, reading the arrays from index 1, and continues the
                ' sc_numrata numbering after any collected or down-payment rows.
                For nI = 1 To nQtaScad
                    nQtaRate += 1
                    dttSC.Rows.Add(dttSC.NewRow())
                    dtrSc = dttSC.Rows(dttSC.Rows.Count - 1)
                    dtrSc.Item("codditt") = strDittaCorrente
                    ' Rows for tipork "3" go to lConClinot instead of tm_conto, and their
                    ' sc_salcon is "S".
                    dtrSc.Item("sc_conto") = IIf(NTSCStr(dtrTm.Item("tm_tipork")) = "3", lConClinot, dtrTm.Item("tm_conto"))
                    dtrSc.Item("sc_annpar") = nAnnpar
                    dtrSc.Item("sc_alfpar") = strAlfpar
                    dtrSc.Item("sc_numpar") = lNumpar
                    dtrSc.Item("sc_numrata") = nQtaRate
                    dtrSc.Item("sc_causale") = nCausale
                    dtrSc.Item("sc_datdoc") = NTSCDate(strDatdoc)
                    dtrSc.Item("sc_numdoc") = lNumdoc
                    dtrSc.Item("sc_alfdoc") = strAlfdoc
                    ' The due date and amounts come from the instalment arrays, with the sign
                    ' flipped for "A" as in the other rows. No further rounding is applied here.
                    dtrSc.Item("sc_datsca") = NTSCDate(myrwParamCalcScad.strDatsca(nI))
                    dtrSc.Item("sc_importoda") = myrwParamCalcScad.dImpsca(nI)
                    dtrSc.Item("sc_impvalda") = myrwParamCalcScad.dImpscaval(nI)

                    If strDarave = "A" Then
                        dtrSc.Item("sc_impval") = myrwParamCalcScad.dImpscaval(nI) * -1
                        dtrSc.Item("sc_importo") = myrwParamCalcScad.dImpsca(nI) * -1
                    Else
                        dtrSc.Item("sc_impval") = myrwParamCalcScad.dImpscaval(nI)
                        dtrSc.Item("sc_importo") = myrwParamCalcScad.dImpsca(nI)
                    End If

                    dtrSc.Item("sc_descr") = strDescr
                    ' The counterparty starts at 0. BNPAPNPA sets it to tm_conto, and so does the
                    ' block below when bModuliAcquistati is off.
                    dtrSc.Item("sc_controp") = 0             'Provvisorio
                    'Imposta il conto del cliente effetti
                    If strPrgParent = "BNPAPNPA" Then dtrSc.Item("sc_controp") = dtrTm.Item("tm_conto")

                    dtrSc.Item("sc_abi") = nABIb
                    dtrSc.Item("sc_cab") = nCABb
                    dtrSc.Item("sc_codcage") = nCodagen
                    dtrSc.Item("sc_numcc") = strRifriba
                    dtrSc.Item("sc_cin") = strCIN
                    dtrSc.Item("sc_prefiban") = strPrefiban
                    dtrSc.Item("sc_iban") = strIBAN
                    dtrSc.Item("sc_swift") = strSWIFT
                    dtrSc.Item("sc_tiporid") = strTipoRid
                    If strDtMandato <> "" Then dtrSc.Item("sc_dtmandrid") = NTSCDate(strDtMandato)
                    dtrSc.Item("sc_idmandrid") = strIdMandato
                    dtrSc.Item("sc_tiposeqrid") = strTiposeqrid
                    If bTipoInvio Then strTiposeqrid = "R"
                    ' Instalments are created open: not settled, with no distinta date and settle
                    ' registration "0".
                    dtrSc.Item("sc_flsaldato") = "N"
                    If strPrgParent <> "BNPAPNPA" Then dtrSc.Item("sc_fldis") = IIf(Not bAutorizzato And (dtrTm.Item("tm_tipork").ToString = "L" _
                                Or dtrTm.Item("tm_tipork").ToString = "K"), dtrTm.Item("tm_autpag"), "N").ToString Else dtrSc.Item("sc_fldis") = "N"
                    dtrSc.Item("sc_dtdist") = System.DBNull.Value
                    dtrSc.Item("sc_dtsaldato") = System.DBNull.Value
                    dtrSc.Item("sc_rgsaldato") = "0"
                    dtrSc.Item("sc_datreg") = NTSCDate(strDatreg)
                    dtrSc.Item("sc_numreg") = lNumreg
                    dtrSc.Item("sc_opdist") = ""
                    dtrSc.Item("sc_codbanc") = IIf(NTSCInt(dtrTm.Item("tm_codbanc")) <> 0, dtrTm.Item("tm_codbanc"), nCodbanc)
                    dtrSc.Item("sc_codpaga") = dtrTm.Item("tm_codpaga")
                    dtrSc.Item("sc_codvalu") = NTSCInt(dtrTm.Item("tm_valuta"))
                    dtrSc.Item("sc_cambio") = dtrTm.Item("tm_cambio")
                    If strPrgParent = "BNPAPNPA" Then
                        dtrSc.Item("sc_impfat") = NTSCDec(dtrTm.Item("tm_totdoc")) - NTSCDec(dtrTm.Item("tm_ritenut"))
                    Else
                        dtrSc.Item("sc_impfat") = dtrTm.Item("tm_totdoc")
                    End If
                    ' Each instalment keeps its own payment type from nTippaga. The
                    ' collected-amount and down-payment rows always use "4".
                    dtrSc.Item("sc_tippaga") = nTippaga(nI)
                    dtrSc.Item("sc_darave") = strDarave
                    dtrSc.Item("sc_coddest") = 0
                    dtrSc.Item("sc_insolu") = "N"
                    dtrSc.Item("sc_sollec") = 0
                    dtrSc.Item("sc_flsta") = "N"
                    dtrSc.Item("sc_salcon") = IIf(NTSCStr(dtrTm.Item("tm_tipork")) = "3", "S", " ")
                    dtrSc.Item("sc_banc1") = strBanc1
                    dtrSc.Item("sc_banc2") = strBanc2
                    dtrSc.Item("sc_bolli") = "0"
                    dtrSc.Item("sc_speins") = "0"
                    dtrSc.Item("sc_anneff") = "0"
                    dtrSc.Item("sc_numeff") = "0"
                    dtrSc.Item("sc_anndist") = "0"
                    dtrSc.Item("sc_numdist") = "0"
                    dtrSc.Item("sc_numprot") = lNewnumprot
                    dtrSc.Item("sc_alfpro") = strAlfpro
                    dtrSc.Item("sc_integr") = IIf(bInt, "S", "N").ToString
                    ' With bModuliAcquistati off, each instalment moves to lConEff. Its effect
                    ' number comes from LegNuma and then AggNuma, called with "EA", strTippaga
                    ' from the payment table rather than nTippaga(nI), and nEscomp. The number
                    ' AggNuma returns becomes sc_numeff, with nEscomp as sc_anneff. An error text
                    ' is only logged. Collected-amount and down-payment rows keep "0" in these
                    ' fields.
                    If bModuliAcquistati Then
                    Else
                        dtrSc.Item("sc_controp") = dtrTm.Item("tm_conto")
                        dtrSc.Item("sc_conto") = lConEff
                        strErrore = ""
                        lNeff = oCldPnfa.LegNuma(strDittaCorrente, "EA", strTippaga, nEscomp, True)
                        lNeff = oCldPnfa.AggNuma(strDittaCorrente, "EA", strTippaga, nEscomp, lNeff, True, True, strErrore, Nothing)
                        If strErrore <> "" Then
                            LogWrite(strErrore, True)
                        End If
                        dtrSc.Item("sc_anneff") = nEscomp
                        dtrSc.Item("sc_numeff") = lNeff
                    End If

                    dtrSc.Item("sc_commeca") = dtrTm.Item("tm_commeca")
                    dtrSc.Item("sc_subcommeca") = dtrTm.Item("tm_subcommeca")
                    dtrSc.Item("sc_tipcvs") = " "
                    dtrSc.Item("sc_codstpg") = nCodstpg
                    dtrSc.Item("sc_dtprevip") = dtrSc.Item("sc_datsca")
                    dtrSc.Item("sc_datscadorig") = dtrSc.Item("sc_datsca")

                    dtrSc.Item("sc_cup") = dtrTm.Item("tm_cup")
                    dtrSc.Item("sc_cig") = dtrTm.Item("tm_cig")
                    dtrSc.Item("sc_riferimpa") = dtrTm.Item("tm_riferimpa")
                Next
            End If

' Reached by the GoTo for tipork "F" with bParzinc, which skips the instalments but keeps any
' collected or down-payment rows. It is also reached when the instalment block ends normally or is
' skipped.
USCITA:

            Return True
        Catch ex As Exception
            ' When GestErrorCallThrow is true the error is rethrown as NTSException. Otherwise it
            ' is raised as a remote event and the function ends without a Return, so it yields
            ' False. Rows added before the error stay in dttSC.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Both lookup tables are emptied on every exit, including the early returns.
            dttTabpaga.Clear()
            dttAnagra.Clear()
        End Try
    End Function


End Class
