' Writes the cash counterpart postings (row type 25000) for one document row and, when change was
' given, a separate change posting (25002). Amounts are first collected into an in-memory table
' with one entry per account, taken either from the row's own tm_pagato/tm_pagato2 or summed over
' the original rows grouped under it. Each entry with a non-zero amount then becomes a Wripn
' posting, plus an analytic accounting row when the account and bCa2 call for it. The class-level
' line counter lRiga and the other posting fields are shared with Wripn and advance with every
' line written. Any missing account or failed write logs the document and makes the function
' return False.
Imports SytaVan.CLN__STD
Imports SytaVan.NTSEventArgs

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Not assigned in this file; read as the last-resort cash account, both for the account used
    ''' to test change netting and for the change posting itself.
    ''' </summary>
    Public lConcasPeve As Integer

    ''' <summary>
    ''' Returns True when every required line was written, or when bModuliAcquistati is off. Returns
    ''' False after logging when a lookup or write fails. lRiga is left pointing at the last line
    ''' written.
    ''' </summary>
    Public Overridable Function ScriviRiga25000(ByRef dtrTm As DataRow, ByRef dttTmOrig As DataTable) As Boolean

        '*** 25000
        '*** Cassa (controp.)
        '*** Scrivo riga 25000 (Cassa)

        Dim lConto As Integer = 0

        Dim dImponib As Decimal
        Dim dImposta As Decimal

        Dim strCasom As String
        Dim strDactr As String
        Dim strRaggr As String

        Dim dImporto As Decimal
        Dim dImpVal As Decimal

        Dim lControp As Integer

        'Default
        strDactr = " "
        dImporto = 0
        dImpVal = 0
        strCasom = ""
        lControp = 0
        dImponib = 0
        dImposta = 0
        strRaggr = " "

        Dim bRet As Boolean = False
        Dim tb As New DataTable
        Dim dttContropartite As New DataTable
        Dim righeEstratte() As DataRow = Nothing

        ' Account that absorbs the change. If the second payment resolves to this same account,
        ' the change is netted into that line.
        Dim lContoCassa As Integer
        ' Set only when the change was netted into the second payment line. It then suppresses the
        ' separate change posting at the end.
        Dim bConcassType2 As Boolean = False

        '---------------------------------------------------------------------------------
        '*** Occorre determinare il conto/contr.cassa usato per il resto.
        lContoCassa = 0
        '---------------------------------------------------------------------------------
        Try
            Dim oOut As Object = Nothing
            Dim oIn As New ArrayList(New Object() {dtrTm, dttTmOrig})
            ' When a custom implementation handles the call, the possibly modified arguments are
            ' copied back into the ByRef parameters. Its result is returned and none of the
            ' built-in logic runs.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oIn, oOut) Then
                dtrTm = CType(oIn(0), DataRow)
                dttTmOrig = CType(oIn(1), DataTable)
                Return CBool(oOut)
            End If

            ' Without bModuliAcquistati nothing is written, but the caller still sees success.
            If Not bModuliAcquistati Then Return True

            ' The column order importo, impval, conto must match the positional Rows.Add calls
            ' below.
            dttContropartite.Columns.Add("importo", GetType(Decimal))
            dttContropartite.Columns.Add("impval", GetType(Decimal))
            dttContropartite.Columns.Add("conto", GetType(Integer))

            '---------------------------------------------------------------------------------
            'Conto cassa per il resto: preso dal cod.pagamento se di tipo cassa
            '---------------------------------------------------------------------------------
            If Not NTSCDec(dtrTm.Item("tm_resto")) = 0 Then
                ' The change account comes from the first payment code only when that code's
                ' TABPAGA record has tb_tipincecr = "C". tb is reused as a scratch table for these
                ' lookups.
                If NTSCInt(dtrTm.Item("tb_concassp")) > 0 Then
                    Me.oCldPnfa.ValCodiceDb(dtrTm.Item("tm_codpaga").ToString, strDittaCorrente, "TABPAGA", "N", "", tb, "", "", "")
                    If tb.Rows.Count > 0 Then
                        If NTSCStr(tb.Rows(0).Item("tb_tipincecr")) = "C" Then lContoCassa = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTm.Item("tb_concassp")))
                    End If
                End If
                ' The second payment code is tried only if the first produced no account, and only
                ' when the row carries a tb_concassp2 column.
                If dtrTm.Table.Columns.Contains("tb_concassp2") AndAlso NTSCInt(dtrTm.Item("tb_concassp2")) > 0 And lContoCassa = 0 Then
                    Me.oCldPnfa.ValCodiceDb(dtrTm.Item("tm_codpaga2").ToString, strDittaCorrente, "TABPAGA", "N", "", tb, "", "", "")
                    If tb.Rows.Count > 0 Then
                        If NTSCStr(tb.Rows(0).Item("tb_tipincecr")) = "C" Then lContoCassa = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTm.Item("tb_concassp2")))
                    End If
                End If
            End If
            ' If neither payment code yields a cash account, lConcasPeve is used, so a non-zero
            ' change always has a candidate account.
            If lContoCassa = 0 Then lContoCassa = lConcasPeve

            ' Single-row path, used when there is no original table or xx_raggr is "N". Otherwise
            ' the grouped path below sums the original rows.
            If dttTmOrig Is Nothing OrElse NTSCStr(dtrTm.Item("xx_raggr")) = "N" Then
                ' tm_pagato goes through ArrDbl with TrovaNdec(0). tm_pagatov uses TrovaNdec of
                ' the row's currency instead.
                dImporto = ArrDbl(NTSCDec(dtrTm.Item("tm_pagato")), Me.oCldPnfa.TrovaNdec(0))
                dImpVal = ArrDbl(NTSCDec(dtrTm.Item("tm_pagatov")), Me.oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                '---------------------------------------------------------------------------------
                'Tipo riga 25000
                '---------------------------------------------------------------------------------
                'Dal codcontr del conto cassa va ricavato il numero di conto.
                If NTSCInt(dtrTm.Item("tb_concassp")) > 0 Then
                    lConto = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTm.Item("tb_concassp")))
                Else
                    ' With no cash code on the payment, these tm_tipork values post to lAconcas.
                    ' Every other type posts to lConcas.
                    If dtrTm.Item("tm_tipork").ToString = "K" Or
                        dtrTm.Item("tm_tipork").ToString = "J" Or
                        dtrTm.Item("tm_tipork").ToString = "L" Or
                        dtrTm.Item("tm_tipork").ToString = "M" Or
                        dtrTm.Item("tm_tipork").ToString = "(" Then

                        lConto = lAconcas

                    Else
                        lConto = lConcas

                        '---------------------------------------------------------------------------------
                        'Tipo riga 25000 (conto da cod.pagamento)
                        '---------------------------------------------------------------------------------
                        If strPrgParent = "BNPAPNPA" Then
                            ' Only when strPrgParent is "BNPAPNPA" and the payment code has
                            ' tb_codcovg does that code's account replace lConcas.
                            If NTSCInt(dtrTm.Item("tb_codcovg")) > 0 Then
                                lConto = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTm.Item("tb_codcovg")))
                            End If
                        End If
                        '---------------------------------------------------------------------------------
                    End If

                End If
                ' The first payment always adds a row, even with zero amounts. Zero rows are
                ' skipped later at write time.
                dttContropartite.Rows.Add(dImporto, dImpVal, lConto)
                '--------------------------------------------------------------------------------
                'Se tm_pagato2 <> 0
                '--------------------------------------------------------------------------------
                If Not NTSCDec(dtrTm.Item("tm_pagato2")) = 0 Then
                    ' The second payment never carries a foreign-currency amount, so impval is 0.
                    dImporto = ArrDbl(NTSCDec(dtrTm.Item("tm_pagato2")), Me.oCldPnfa.TrovaNdec(0))
                    dImpVal = 0
                    If dtrTm.Table.Columns.Contains("tb_concassp2") AndAlso NTSCInt(dtrTm.Item("tb_concassp2")) > 0 Then
                        lConto = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTm.Item("tb_concassp2")))
                    Else
                        If dtrTm.Item("tm_tipork").ToString = "K" Or
                            dtrTm.Item("tm_tipork").ToString = "J" Or
                            dtrTm.Item("tm_tipork").ToString = "L" Or
                             dtrTm.Item("tm_tipork").ToString = "M" Or
                            dtrTm.Item("tm_tipork").ToString = "(" Then

                            lConto = lAconcas
                        Else
                            lConto = lConcas2
                        End If
                    End If

                    '---------------------------------------------------------------------------------
                    '*** Il resto viene sottratto dall'importo del conto cassa
                    If (NTSCDec(dtrTm.Item("tm_resto")) <> 0) And (lConto = lContoCassa) Then
                        ' Example: tm_pagato2 = 50 and tm_resto = 5 on the cash account produce a
                        ' 45 line, and no separate change line is written.
                        bConcassType2 = True
                        dImporto = dImporto - NTSCDec(dtrTm.Item("tm_resto"))
                    End If
                    '---------------------------------------------------------------------------------
                    dttContropartite.Rows.Add(dImporto, dImpVal, lConto)
                End If
                '--------------------------------------------------------------------------------
            Else
                ' Gathers every original row that shares dtrTm's xx_dtttm and has a non-zero first
                ' payment. The account choice still follows dtrTm's tm_tipork.
                For Each dtrTmOrig As DataRow In dttTmOrig.Select("tm_pagato <> 0 AND xx_dtttm = " & dtrTm.Item("xx_dtttm").ToString)
                    '--------------------------------------------------------------------------------
                    '*** Se tm_pagato <> 0
                    '--------------------------------------------------------------------------------
                    dImporto = NTSCDec(dtrTmOrig.Item("tm_pagato"))
                    dImpVal = 0
                    If NTSCInt(dtrTmOrig.Item("tb_concassp")) > 0 Then
                        lConto = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTmOrig.Item("tb_concassp")))
                    Else
                        If dtrTm.Item("tm_tipork").ToString = "K" Or
                            dtrTm.Item("tm_tipork").ToString = "J" Or
                            dtrTm.Item("tm_tipork").ToString = "L" Or
                            dtrTm.Item("tm_tipork").ToString = "M" Or
                            dtrTm.Item("tm_tipork").ToString = "(" Then
                            lConto = lAconcas
                        Else
                            lConto = lConcas
                        End If
                    End If
                    ' Rows with the same account are merged. Example: two originals paying 30 and
                    ' 20 on the same account become a single 50 entry. The change is never netted
                    ' in this path.
                    righeEstratte = dttContropartite.Select("conto = " & lConto.ToString)
                    If righeEstratte.Length > 0 Then
                        righeEstratte(0).Item("importo") = ArrDbl(NTSCDec(righeEstratte(0).Item("importo")) + dImporto, Me.oCldPnfa.TrovaNdec(0))
                    Else
                        dttContropartite.Rows.Add(dImporto, dImpVal, lConto)
                    End If
                    '--------------------------------------------------------------------------------
                Next
                ' Same merging for second payments, using tb_concassp2 per original row and
                ' lConcas2 as the default.
                For Each dtrTmOrig As DataRow In dttTmOrig.Select("tm_pagato2 <> 0 AND xx_dtttm = " & dtrTm.Item("xx_dtttm").ToString)
                    '--------------------------------------------------------------------------------
                    '*** Se tm_pagato2 <> 0
                    '--------------------------------------------------------------------------------
                    dImporto = NTSCDec(dtrTmOrig.Item("tm_pagato2"))
                    dImpVal = 0
                    If dtrTmOrig.Table.Columns.Contains("tb_concassp2") AndAlso NTSCInt(dtrTmOrig.Item("tb_concassp2")) > 0 Then
                        lConto = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrTmOrig.Item("tb_concassp2")))
                    Else
                        If dtrTm.Item("tm_tipork").ToString = "K" Or
                            dtrTm.Item("tm_tipork").ToString = "J" Or
                            dtrTm.Item("tm_tipork").ToString = "L" Or
                             dtrTm.Item("tm_tipork").ToString = "M" Or
                            dtrTm.Item("tm_tipork").ToString = "(" Then
                            lConto = lAconcas
                        Else
                            lConto = lConcas2
                        End If
                    End If
                    righeEstratte = dttContropartite.Select("conto = " & lConto.ToString)
                    If righeEstratte.Length > 0 Then
                        righeEstratte(0).Item("importo") = ArrDbl(NTSCDec(righeEstratte(0).Item("importo")) + dImporto, Me.oCldPnfa.TrovaNdec(0))
                    Else
                        dttContropartite.Rows.Add(dImporto, dImpVal, lConto)
                    End If
                    '--------------------------------------------------------------------------------
                Next
            End If

            dttContropartite.AcceptChanges()
            '---------------------------------------------------------------------------------
            For Each dtrContropartita As DataRow In dttContropartite.Rows
                '--------------------------------------------------------------------------------
                'Tipo riga 25000
                '--------------------------------------------------------------------------------
                'Scrivo Movimento contabile(codice conto)
                'Esegue tanti 25000 quanti sono i conti diversi
                '--------------------------------------------------------------------------------
                lRiga = lRiga + 1
                ' These values are reset for each account, so nothing from a previous posting
                ' carries over. The counterpart is always the document's own tm_conto.
                strDactr = " "
                strCasom = strDACassainc
                lControp = NTSCInt(dtrTm.Item("tm_conto"))
                dImponib = 0
                dImposta = 0
                lNumprot = 0
                nNregiva = 0
                strRaggr = " "
                nCodIva = 0
                '--------------------------------------------------------------------------------
                '*** Leggo il record di anagrafica conto.
                Me.oCldPnfa.GetContoPerWripn(strDittaCorrente, NTSCInt(dtrContropartita.Item("conto")), tb)
                '--------------------------------------------------------------------------------
                If tb.Rows.Count = 0 Then
                    ' A missing account record aborts the whole document. lRiga has already been
                    ' advanced for this line.
                    LogWrite(oApp.Tr(Me, 128772055468334000, "(25000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto/contropartita cassa indicato in 'Personalizzazione vendite' e/o 'Personalizzazione acquisti' e/o sul cod.pagamento inesistente"), True)
                    ScriviRiga25000 = False
                    Exit Function
                End If
                ' An account other than the document's own is rejected if it is managed with
                ' scadenze (an_scaden = "S").
                If NTSCInt(dtrContropartita.Item("conto")) <> NTSCInt(dtrTm.Item("tm_conto")) Then
                    If tb.Rows(0).Item("an_scaden").ToString = "S" Then
                        LogWrite(oApp.Tr(Me, 128772055417010000, "(25000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & NTSCInt(dtrContropartita.Item("conto")) & "| gestito a partite/scadenze"), True)
                        ScriviRiga25000 = False
                        Exit Function
                    End If
                End If
                ' A posting is written if either amount is non-zero. Otherwise the counter is
                ' rolled back so line numbers stay contiguous.
                If Not NTSCDec(dtrContropartita.Item("importo")) = 0 Or Not NTSCDec(dtrContropartita.Item("impval")) = 0 Then
                    ' Both flags are set immediately before every Wripn call in this method, for
                    ' the 25000 lines and for the change line.
                    Me.nWriPnTipologia = 0
                    Me.bWripnIncassato = True
25000:              bRet = Wripn(25000, dtrTm, strDatreg, lNumreg, lRiga, NTSCInt(dtrContropartita.Item("conto")), tb.Rows(0).Item("an_partite").ToString, tb.Rows(0).Item("an_scaden").ToString, strDactr, nCausale, NTSCDec(dtrContropartita.Item("importo")), strCasom, nNregiva, strRaggr, nCodIva, dImponib, lNumprot, NTSCDec(dtrContropartita.Item("impval")), dImposta, lControp, "", "", " ", lRigaiva)
                    If Not bRet Then
                        LogWrite(oApp.Tr(Me, 128772055368650000, "(25000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                        ScriviRiga25000 = False
                        Exit Function
                    End If
                    '--------------------------------------------------------------------------------
                    'Contabilità analitica
                    '--------------------------------------------------------------------------------
                    If NTSCStr(tb.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                        ' The analytic row is written under the same lNumreg/lRiga as the posting
                        ' it belongs to. It is written only for accounts with a non-blank an_flci
                        ' while bCa2 is on.
                        If Not WriPriana2(25000, dtrTm, lNumreg, lRiga, "9", 0, Nothing, 0) Then
                            LogWrite(oApp.Tr(Me, 129278288495644531, "(25000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                            ScriviRiga25000 = False
                            Exit Function
                        End If
                    End If
                Else
                    lRiga = lRiga - 1
                End If
            Next
            '--------------------------------------------------------------------------------
            'Riga del resto
            '--------------------------------------------------------------------------------
            If Not NTSCDec(dtrTm.Item("tm_resto")) = 0 And Not bConcassType2 Then
                ' The change line is written only when the change was not already netted into the
                ' second payment. It gets its own line number.
                lRiga = lRiga + 1
                dImporto = ArrDbl(NTSCDec(dtrTm.Item("tm_resto")), Me.oCldPnfa.TrovaNdec(0))
                dImpVal = 0

                ' The change account comes from the department's cash account or from lConcasPeve,
                ' and its line takes that account's flags. lContoCassa is never used here; it only
                ' decides whether the change is netted into the second payment line.
                lConto = 0
                If Not NTSCStr(dtrTm.Item("tm_codrepc")).Trim = "" Then
                    'Cerco il conto cassa del reparto
                    lConto = Me.oCldPnfa.GetContoCassaRepcpaga(strDittaCorrente, NTSCStr(dtrTm.Item("tm_codrepc")))
                End If

                If Not lConto = 0 Then
                    ' The department lookup yields a code that must be converted to an account
                    ' number, just like the payment codes above.
                    lConto = Me.oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, lConto)
                End If

                If lConto = 0 Then
                    lConto = lConcasPeve
                End If
                ' tb is reloaded so that the change line takes the change account's an_partite and
                ' an_scaden.
                Me.oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, tb)

                ' The change goes on the opposite side to the last counterpart line. Example: if
                ' strDACassainc is "D" the change is "A", and anything else gives "D". If no
                ' counterpart row existed, strCasom is still "" and the change is "D".
                strCasom = IIf(strCasom = "D", "A", "D").ToString
                Me.nWriPnTipologia = 0
                Me.bWripnIncassato = True
25002:          bRet = Wripn(dtrTm, strDatreg, lNumreg, lRiga, lConto, tb.Rows(0).Item("an_partite").ToString, tb.Rows(0).Item("an_scaden").ToString, strDactr, nCausale, dImporto, strCasom, nNregiva, strRaggr, nCodIva, dImponib, lNumprot, dImpVal, dImposta, lControp, "", "", " ", lRigaiva)
                ' A failed change write is logged under 25002, distinct from the counterpart
                ' lines.
                If Not bRet Then
                    LogWrite(oApp.Tr(Me, 129587373136113281, "(25002) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga25000 = False
                    Exit Function
                End If

                '--------------------------------------------------------------------------------
                'Contabilità analitica
                '--------------------------------------------------------------------------------
                If NTSCStr(tb.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                    ' The change line's analytic row also passes 25000 as its row type and uses
                    ' the change line's lRiga.
                    If Not WriPriana2(25000, dtrTm, lNumreg, lRiga, "9", 0, Nothing, 0) Then
                        LogWrite(oApp.Tr(Me, 129587373157470703, "(25002) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                        ScriviRiga25000 = False
                        Exit Function
                    End If
                End If
            End If
            '---------------------------------------------------------------------------------

            ScriviRiga25000 = True
            Exit Function

        Catch ex As Exception
            ' Errors are either rethrown as NTSException or raised as a remote event. In the
            ' latter case the function ends without assigning a result, so the caller receives
            ' False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit, including the early Exit Function paths.
            tb.Clear()
        End Try

    End Function
End Class
