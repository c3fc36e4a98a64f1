' Computes and posts exchange-rate differences on the down payments linked to a document being
' posted to the general ledger. CalcolaDiffCambio loads those down payments and maps each one to a
' counterpart entry in dttControp. For each row it takes the difference between the amount
' converted at the old rate and at the new rate, and adds it to a running total. When the matched
' counterpart changes, and once more after the last row, the total is written as a pair of
' opposite-side entries: one on an exchange-difference account and one on the account tied to the
' counterpart, with optional analytic-accounting lines. lRiga is shared with the caller and
' advanced for every entry written.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLDPNTAB
Imports SytaVan.CLDPNBPO
Imports SytaVan.CLDPNFOR
Imports SytaVan.CLDPNPTA

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' CalcolaDiffCambio does not read these fields: its parameters of the same names shadow them,
    ''' so only the values passed in are used.
    ''' </summary>
    Public lDiffAttCambi As Integer
    Public lDiffPasCambi As Integer

    ''' <summary>
    ''' Returns True when there are no down payments or when every entry was written. It logs and
    ''' returns False on missing configuration, an unmatched counterpart, an unknown account, a
    ''' deadline-managed account or a failed write. dtrTm supplies the document header fields (type,
    ''' year, series, number, account, currency, date), and dtrPn is handed on to the
    ''' analytic-accounting writer.
    ''' </summary>
    Overridable Function CalcolaDiffCambio(ByRef lRiga As Integer, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal nCausale As Integer, ByVal lDiffAttCambi As Integer, ByVal lDiffPasCambi As Integer, ByRef dtrTm As DataRow, ByRef dtrPn As DataRow) As Boolean

        Dim nI As Integer
        ' Running total of the current group of rows; its sign chooses both the accounts and the
        ' sides of the posted pair.
        Dim decDiffAtt As Decimal
        Dim decCambio1 As Decimal
        Dim decCambio2 As Decimal
        Dim bRes As Boolean
        ' Counterpart of the previous row. It stays 0 until the first row is matched, so the first
        ' row never triggers a flush.
        Dim lControp As Integer
        decDiffAtt = 0
        Dim lConto As Integer = 0
        nI = 0
        bRes = False
        Dim dttAccontiDC As New DataTable
        ' Reused for each account lookup. Each Wripn call reads an_partite and an_scaden from its
        ' first row, so every lookup is followed by an empty check.
        Dim dtt As New DataTable

        Try

            ' A failed lookup aborts with False, while an empty result means there is nothing to
            ' post.
            If Not oCldPnfa.GetAccontiPerDifferenzeDiCambio(strDittaCorrente, dtrTm.Item("tm_tipork").ToString, _
                                                        NTSCInt(dtrTm.Item("tm_anno")), _
                                                        dtrTm.Item("tm_serie").ToString, _
                                                        NTSCInt(dtrTm.Item("tm_numdoc")), _
                                                        dttAccontiDC) Then Return False

            If dttAccontiDC.Rows.Count = 0 Then Return True

            ' Both difference accounts are required up front, even if only one will be used,
            ' because the sign of the total is unknown until the rows are summed.
            If lDiffPasCambi = 0 Then
                LogWrite(oApp.Tr(Me, 128771937512140000, "Non è possibile rilevare la differenza su cambio per il documento |" & _
                    strEstremidoc & "| in quanto in 'Personalizzazione contabilità generale' non è stato indicato il conto differenze passive su cambi." _
                    ), True)
                Return False

            End If

            If lDiffAttCambi = 0 Then
                LogWrite(oApp.Tr(Me, 128771922230966000, "Non è possibile rilevare la differenza su cambio per il documento |" & _
                    strEstremidoc & "| in quanto in 'Personalizzazione contabilità generale' non è stato indicato il conto differenze attive su cambi."), True)

                Return False

            End If

            ' Rows are grouped by matched counterpart only while they are consecutive. A change
            ' flushes the running total, so a counterpart that reappears later produces a second
            ' pair of entries.
            For Each dtrRecord As DataRow In dttAccontiDC.Rows

                ' Scans dttControp from index 1 to nMaxControp. When nothing matches, the loop
                ' leaves nI at nMaxControp + 1, which the next test detects.
                For nI = 1 To nMaxControp
                    If NTSCInt(dttControp.Rows(nI).Item("lControp")) = NTSCInt(dtrRecord.Item("tm_ccontr_1")) Then Exit For
                Next

                ' Without a matching counterpart there is no account for the second entry of the
                ' pair, so the whole calculation stops.
                If nI > nMaxControp Then
                    LogWrite(oApp.Tr(Me, 128771922298670000, "Nel documento |" & strEstremidoc & "| non è stato trovato nessun codice contropartita " & _
                    "uguale a quello utilizzato nell'acconto collegato.Non sarà possibile generare una eventuale registrazione di differenze di cambio."), True)

                    Return False

                Else

                    ' Flushes the previous group only when a previous counterpart exists and its
                    ' total is non-zero. Otherwise the Else branch adds the current row to the
                    ' total.
                    If NTSCInt(dttControp.Rows(nI).Item("lControp")) <> lControp And lControp <> 0 And decDiffAtt <> 0 Then

                        ' lRiga is advanced before each write, so the caller passes in the last
                        ' used row number and gets back the last one written.
                        lRiga = lRiga + 1

                        ' A positive total goes to the passive-difference account on side D, a
                        ' negative one to the active-difference account on side A. The counterpart
                        ' line below uses the opposite side with the same absolute amount.
                        lConto = NTSCInt(IIf(decDiffAtt > 0, lDiffPasCambi, lDiffAttCambi))

                        oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtt)

                        If dtt.Rows.Count = 0 Then

                            LogWrite(oApp.Tr(Me, 128771927491236000, "(27000) Operazione interrotta elaborando il documento |" & _
                            strEstremidoc & "|. Conto di 'Personalizzazione contabilità generale' differenze attive e/o differenze passive su cambi inesistente"), True)
                            Return False

                        End If


                        ' An account managed with deadlines (an_scaden = "S") is rejected unless
                        ' it is the document's own account tm_conto.
                        If lConto <> NTSCInt(dtrTm.Item("tm_conto")) Then

                            If dtt.Rows(0).Item("an_scaden").ToString = "S" Then

                                LogWrite(oApp.Tr(Me, 128771937406632000, "(27000) Operazione interrotta elaborando il documento |" + _
                                strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito  a partite/scadenze"), True)
                                Return False
                            End If

                        End If

27000:                  bRes = Wripn(27000, dtrTm, strDatreg, lNumreg, lRiga, lConto, _
                               dtt.Rows(0).Item("an_partite").ToString, _
                               dtt.Rows(0).Item("an_scaden").ToString, _
                               " ", nCausale, Math.Abs(decDiffAtt), _
                               IIf(decDiffAtt > 0, "D", "A").ToString, _
                               0, " ", 0, 0, 0, 0, 0, 0, "", "", " ", 0)

                        ' The numeric label before each Wripn call is passed as its first argument
                        ' and repeated in the log text, so the four write points can be told
                        ' apart.
                        If Not bRes Then

                            LogWrite(oApp.Tr(Me, 128771923875206000, "(27000) Operazione interrotta elaborando il documento |" & _
                            strEstremidoc & "|."), True)
                            Return False

                        End If

                        ' An extra analytic line is written only when the account has a non-blank
                        ' an_flci and bCa2 is set; And evaluates both operands.
                        If NTSCStr(dtt.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then

                            If Not WriPriana2(27000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) Then

                                LogWrite(oApp.Tr(Me, 129278295362343750, "(27000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                        strEstremidoc & "|."), True)

                                Return False

                            End If

                        End If

                        ' Second entry of the pair. Its account comes from the TABCOVE row of the
                        ' previous counterpart lControp (field tb_concove) and stays 0 when no row
                        ' is found.
                        lRiga = lRiga + 1
                        lConto = 0

                        oCldPnfa.ValCodiceDb(lControp.ToString, strDittaCorrente, "TABCOVE", "N", "", dtt, "", "", "")

                        If dtt.Rows.Count > 0 Then

                            lConto = NTSCInt(dtt.Rows(0).Item("tb_concove"))

                        End If

                        ' An empty result aborts, naming the counterpart lControp in the message.
                        oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtt)

                        If dtt.Rows.Count = 0 Then

                            LogWrite(oApp.Tr(Me, 128771930125608000, "(28000) Operazione interrotta elaborando il documento |" & _
                            strEstremidoc & "|. Conto diassociato alla 'contropartita vendite/acquisti ditta' |" & lControp & "| inesistente"), True)
                            Return False

                        End If

                        If lConto <> NTSCInt(dtrTm.Item("tm_conto")) Then

                            If dtt.Rows(0).Item("an_scaden").ToString = "S" Then

                                LogWrite(oApp.Tr(Me, 128771937422544000, "(28000) Operazione interrotta elaborando il documento |" & _
                                strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito  a partite/scadenze"), True)
                                Return False
                            End If

                        End If

28000:                  bRes = Wripn(28000, dtrTm, strDatreg, lNumreg, lRiga, lConto, _
                               dtt.Rows(0).Item("an_partite").ToString, _
                               dtt.Rows(0).Item("an_scaden").ToString, _
                               " ", nCausale, Math.Abs(decDiffAtt), _
                               IIf(decDiffAtt > 0, "A", "D").ToString, _
                               0, " ", 0, 0, 0, 0, 0, 0, "", "", " ", 0)

                        If Not bRes Then

                            LogWrite(oApp.Tr(Me, 128771923988306000, "(28000) Operazione interrotta elaborando il documento |" & _
                            strEstremidoc & "|."), True)
                            Return False

                        End If

                        If NTSCStr(dtt.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then

                            If Not WriPriana2(28000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) Then

                                LogWrite(oApp.Tr(Me, 129278295616982421, "(28000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                        strEstremidoc & "|."), True)

                                Return False

                            End If

                        End If

                        ' WriPrianaAcc is called only for the counterpart-side line, with that
                        ' line's side and amount.
                        If bCa Then

                            'Gestione contabilità analitica.
                            bRes = WriPrianaAcc(lConto, IIf(decDiffAtt > 0, "A", "D").ToString, _
                                                Math.Abs(decDiffAtt), 0, dtrPn, dtrTm)
                            If Not bRes Then

                                LogWrite(oApp.Tr(Me, 128771931438036000, "(28000) Operazione interrotta elaborando la contabilità analitica per il documento |" & _
                                                strEstremidoc & "|."), True)
                                Return False

                            End If
                        End If


                        ' After the flush, the current row starts a new total. Both conversions
                        ' use the absolute value rounded to TrovaNdec(0) decimals, one at
                        ' CAMBIOOLD and one at CAMBIOnew. Both are negated when mm_valorev is
                        ' negative, so the row keeps its sign.
                        If NTSCDec(dtrRecord.Item("mm_valorev")) < 0 Then
                            decCambio1 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOOLD")), False) * -1

                            decCambio2 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOnew")), False) * -1
                        Else
                            decCambio1 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOOLD")), False)
                            decCambio2 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOnew")), False)

                        End If

                        ' Uses assignment rather than addition because the previous group's total
                        ' has just been posted. Example: the conversions give 90 at the old rate
                        ' and 95 at the new, and mm_valorev is negative, so -95 - (-90) = -5. That
                        ' is later posted as 5 on the active-difference account, side A, and side
                        ' D on the counterpart account.
                        decDiffAtt = ArrDbl(decCambio2 - decCambio1, oCldPnfa.TrovaNdec(0))

                    Else

                        If NTSCDec(dtrRecord.Item("mm_valorev")) < 0 Then
                            decCambio1 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOOLD")), False) * -1

                            decCambio2 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOnew")), False) * -1
                        Else

                            decCambio1 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOOLD")), False)
                            decCambio2 = oCldPnfa.ConvImpValuta(strDittaCorrente, False, ArrDbl(Math.Abs(NTSCDec(dtrRecord.Item("mm_valorev"))), oCldPnfa.TrovaNdec(0)), NTSCInt(dtrTm.Item("tm_valuta")), NTSCDate(dtrTm.Item("tm_datdoc")), NTSCDec(dtrRecord.Item("CAMBIOnew")), False)
                        End If

                        ' Same computation as above, but added to the running total of the current
                        ' group and rounded again after each row.
                        decDiffAtt = ArrDbl(decDiffAtt + decCambio2 - decCambio1, oCldPnfa.TrovaNdec(0))
                    End If


                    ' Remembers the matched counterpart so the next row can tell whether the group
                    ' has changed.
                    lControp = NTSCInt(dttControp.Rows(nI).Item("lControp"))
                End If

            Next dtrRecord

            ' Posts the last group, which the loop never flushes, with the same account rules and
            ' sides as inside the loop. If the final total is zero, nothing more is written.
            If decDiffAtt <> 0 Then

                lRiga = lRiga + 1

                lConto = NTSCInt(IIf(decDiffAtt > 0, lDiffPasCambi, lDiffAttCambi))

                oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtt)

                If dtt.Rows.Count = 0 Then
                    LogWrite(oApp.Tr(Me, 128771936050376000, "(29000) Operazione interrotta elaborando il documento |" & _
                    strEstremidoc & "|. Conto di 'Personalizzazione contabilità generale' differenze attive e/o differenze passive su cambi inesistente"), True)
                    Return False
                End If


                ' Same deadline rule as in the loop: only the document's own account may be
                ' managed with deadlines.
                If lConto <> NTSCInt(dtrTm.Item("tm_conto")) Then

                    If dtt.Rows(0).Item("an_scaden").ToString = "S" Then

                        LogWrite(oApp.Tr(Me, 128771936106380000, "(29000) Operazione interrotta elaborando il documento |" & _
                        strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito  a partite/scadenze"), True)
                        Return False
                    End If

                End If

29000:          bRes = Wripn(29000, dtrTm, strDatreg, lNumreg, lRiga, lConto, _
                       dtt.Rows(0).Item("an_partite").ToString, _
                       dtt.Rows(0).Item("an_scaden").ToString, _
                       " ", nCausale, Math.Abs(decDiffAtt), _
                       IIf(decDiffAtt > 0, "D", "A").ToString, _
                       0, " ", 0, 0, 0, 0, 0, 0, "", "", " ", 0)

                If Not bRes Then

                    LogWrite(oApp.Tr(Me, 128771924163494000, "(29000) Operazione interrotta elaborando il documento |" & _
                    strEstremidoc & "|."), True)
                    Return False

                End If

                If NTSCStr(dtt.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then

                    If Not WriPriana2(29000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) Then

                        LogWrite(oApp.Tr(Me, 129278296058652343, "(29000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                strEstremidoc & "|."), True)

                        Return False

                    End If

                End If

                lRiga = lRiga + 1
                lConto = 0

                ' Here lControp is the counterpart of the last row processed, so the final group's
                ' second entry goes to that counterpart's account.
                oCldPnfa.ValCodiceDb(lControp.ToString, strDittaCorrente, "TABCOVE", "N", "", dtt, "", "", "")

                If dtt.Rows.Count > 0 Then

                    lConto = NTSCInt(dtt.Rows(0).Item("tb_concove"))

                End If

                oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtt)

                If dtt.Rows.Count = 0 Then

                    LogWrite(oApp.Tr(Me, 128771936761424000, "(30000) Operazione interrotta elaborando il documento |" & _
                    strEstremidoc & "|. Conto diassociato alla 'contropartita vendite/acquisti ditta' |" & lControp & "| inesistente"), True)
                    Return False

                End If

                If lConto <> NTSCInt(dtrTm.Item("tm_conto")) Then

                    If dtt.Rows(0).Item("an_scaden").ToString = "S" Then

                        LogWrite(oApp.Tr(Me, 128771936776712000, "(30000) Operazione interrotta elaborando il documento |" & _
                        strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito  a partite/scadenze"), True)
                        Return False
                    End If

                End If


30000:          bRes = Wripn(30000, dtrTm, strDatreg, lNumreg, lRiga, lConto, _
                       dtt.Rows(0).Item("an_partite").ToString, _
                       dtt.Rows(0).Item("an_scaden").ToString, _
                       " ", nCausale, Math.Abs(decDiffAtt), _
                       IIf(decDiffAtt > 0, "A", "D").ToString, _
                       0, " ", 0, 0, 0, 0, 0, 0, "", "", " ", 0)

                If Not bRes Then

                    LogWrite(oApp.Tr(Me, 128771937580780000, "(30000) Operazione interrotta elaborando il documento |" & _
                    strEstremidoc & "|."), True)
                    Return False

                End If

                If NTSCStr(dtt.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then

                    If Not WriPriana2(30000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) Then

                        LogWrite(oApp.Tr(Me, 129278295831220703, "(30000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                strEstremidoc & "|."), True)
                        Return False

                    End If

                End If

                ' As in the loop, the analytic entry follows only the counterpart-side line.
                If bCa Then

                    'Gestione contabilità analitica.
                    bRes = WriPrianaAcc(lConto, IIf(decDiffAtt > 0, "A", "D").ToString, _
                                        Math.Abs(decDiffAtt), 0, dtrPn, dtrTm)
                    If Not bRes Then

                        LogWrite(oApp.Tr(Me, 128771924280026000, "(30000) Operazione interrotta elaborando la contabilità analitica per il documento |" & _
                                        strEstremidoc & "|."), True)
                        Return False

                    End If

                End If


            End If

            ' Also reached when every group summed to zero and no entries were written.
            Return True

        Catch ex As Exception

            ' When the error is not rethrown, it is raised as a remote event and the function
            ' returns the Boolean default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' Runs on every exit path, including the early returns, and empties both work tables.
            dtt.Clear()
            dttAccontiDC.Clear()
        End Try

    End Function

End Class
