' Posts the journal line that reverses the non-deductible share of one VAT slot of a document,
' then writes the related analytic-accounting records. ScriviRiga17000 reads the slot's tax and
' taxable amounts from the document row and scales them to the collected share when required. It
' checks the counter-account against the contropartite table and the chart of accounts, then
' fetches the slot's VAT rate row. The computed amount goes to Wripn, then to WriPriana2 and
' WriPriana when their flags are set. The method relies on class-wide state (lRiga, strDAIva,
' lContoiva, dttControp, dttPN, lNumreg, lNewnumprot) and resets several registration fields
' before posting.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEPNFA
	Inherits CLE__BASN
	
    ''' <summary>
    ''' VAT account used in place of lContoiva when ScriviRiga17000 is called with bRegIva2 set; the
    ''' entry side is then the opposite of strDAIva.
    ''' </summary>
    Public lContoiva2 As Integer

	''' <summary>
	''' Writes the reversal for VAT slot i, whose columns end in _1 to _8 in dtrTm. Returns True on
	''' success or when the modules are not purchased. Returns False after logging when a lookup or
	''' write fails, and also when an exception is raised as a remote event instead of thrown.
	''' </summary>
	Public Overridable Function ScriviRiga17000(ByRef dtrTm As DataRow, ByVal i As Integer, ByVal bRegIva2 As Boolean) As Boolean
        '
		'Funzione che inserisce gli storni dell'IVA indeducibile per i documenti intestati a clienti/fornitori 129
        '
        Dim bEsito As Boolean
        Dim dImponibileTemp As Decimal
        Dim dImponibileVTemp As Decimal
        Dim dImpivaTemp As Decimal
        Dim dImpivavTemp As Decimal
        Dim dImpincassatoPerc As Decimal
        Dim dttPianoconti As DataTable '-- tabella del piano dei conti
        Dim dttTabciva As DataTable '-- tabella delle agliquote Iva
        Dim lControp As Integer = 0 '-- codice della contropartita
        Dim lContoivaReg As Integer
        Dim strFlagdare As String
        Dim strCodivaIva As String = " "

        dImpivaTemp = 0
        dImpivavTemp = 0
        strFlagdare = ""
        lContoivaReg = 0
        dImponibileTemp = 0
        dImponibileVTemp = 0
        Dim strNumfattIva As String = " "
        bEsito = False
        dttPianoconti = New DataTable
        dttTabciva = New DataTable
        dImpincassatoPerc = 0

        Try
            ' Without the purchased modules nothing is written and lRiga is not advanced, yet the
            ' caller still sees success.
            If bModuliAcquistati = False Then Return True

            ' The line number is advanced before any check, so an early False still leaves lRiga
            ' incremented.
            lRiga = lRiga + 1

            ' For the second VAT register the side is flipped: D becomes A, and any other value,
            ' including an empty string, becomes D.
            If bRegIva2 = False Then
                strFlagdare = strDAIva
                lContoivaReg = lContoiva
            Else
                If strDAIva = "D" Then
                    strFlagdare = "A"
                Else
                    strFlagdare = "D"
                End If
                lContoivaReg = lContoiva2
            End If

            ' Local amounts are rounded to the decimals of currency 0, and foreign-currency
            ' amounts to those of the document currency tm_valuta.
            dImpivaTemp = ArrDbl(NTSCDec(dtrTm("tm_imposta_" & i.ToString)), oCldPnfa.TrovaNdec(0))
            dImpivavTemp = ArrDbl(NTSCDec(dtrTm("tm_impostav_" & i.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            dImponibileTemp = ArrDbl(NTSCDec(dtrTm("tm_imponib_" & i.ToString)), oCldPnfa.TrovaNdec(0))
            dImponibileVTemp = ArrDbl(NTSCDec(dtrTm("tm_imponibv_" & i.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))

            ' For invoices with services under partial collection, only the collected share is
            ' posted. With 600 collected and 400 not collected the ratio is 0.6, so a slot tax of
            ' 100 becomes 60. The shared fields dTotiva and dTotivav receive the totals of all
            ' eight slots.
            If dtrTm("tm_tipork").ToString = "F" And bParzinc And strPrestserv = "S" Then
                dImpincassatoPerc = dImpincassato / (dImpnotincassato + dImpincassato)
                dTotiva = NTSCDec(dtrTm("tm_imposta_1")) + NTSCDec(dtrTm("tm_imposta_2")) + _
                          NTSCDec(dtrTm("tm_imposta_3")) + NTSCDec(dtrTm("tm_imposta_4")) + _
                          NTSCDec(dtrTm("tm_imposta_5")) + NTSCDec(dtrTm("tm_imposta_6")) + _
                          NTSCDec(dtrTm("tm_imposta_7")) + NTSCDec(dtrTm("tm_imposta_8"))
                dTotivav = NTSCDec(dtrTm("tm_impostav_1")) + NTSCDec(dtrTm("tm_impostav_2")) + _
                           NTSCDec(dtrTm("tm_impostav_3")) + NTSCDec(dtrTm("tm_impostav_4")) + _
                           NTSCDec(dtrTm("tm_impostav_5")) + NTSCDec(dtrTm("tm_impostav_6")) + _
                           NTSCDec(dtrTm("tm_impostav_7")) + NTSCDec(dtrTm("tm_impostav_8"))
                dImpivaTemp = ArrDbl(NTSCDec(dtrTm("tm_imposta_" & i.ToString)) * dImpincassatoPerc, oCldPnfa.TrovaNdec(0))
                dImpivavTemp = ArrDbl(NTSCDec(dtrTm("tm_impostav_" & i.ToString)) * dImpincassatoPerc, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                dImponibileTemp = ArrDbl(NTSCDec(dtrTm("tm_imponib_" & i.ToString)) * dImpincassatoPerc, oCldPnfa.TrovaNdec(0))
                dImponibileVTemp = ArrDbl(NTSCDec(dtrTm("tm_imponibv_" & i.ToString)) * dImpincassatoPerc, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            End If

            '
            ' --- lettura tabella CONTROPARTITE
			'
            Dim strchiave As String

            '
            ' Ogni documento movimenta un solo conto iva 1
            '
            lControp = NTSCInt(dttControp.Rows(1).Item("lControp"))
            strchiave = ""
            ' The code comes from dttControp.Rows(1), the second row, so that table needs at least
            ' two rows. The code is looked up in the TABCOVE table of the current company;
            ' matching rows land in dttPianoconti, and an empty result means the code is unknown.
            oCldPnfa.ValCodiceDb(lControp.ToString(), strDittaCorrente, "TABCOVE", "N", strchiave, dttPianoconti)
			'
            If dttPianoconti.Rows.Count = 0 Then
                ' A counter-account code missing from TABCOVE stops processing of the whole
                ' document.
                LogWrite(oApp.Tr(Me, 128771955670834000, _
                                 "(17000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|. E' indicata una contropartita contabile (|" & _
                                 lControp.ToString() & "|) non presente nella tabella delle contropartite ditta."), _
                                 True)
                Return False
            End If

            'ripristino il vecchio numero al codice della contropartita
            lControp = NTSCInt(dttPianoconti.Rows(0).Item("tb_concove"))

            ' These reset the registration fields passed to Wripn. The posted line carries no VAT
            ' code, register or invoice number, and its taxable amounts are zero, replacing the
            ' values computed above. The protocol number comes from lNewnumprot.
            strCodivaIva = " "
            dImponibileTemp = 0
            dImponibileVTemp = 0
            strNumfattIva = " "
            nCodIva = 0
            nNregiva = 0
            lNumprot = lNewnumprot
            lRigaiva = 0
            ' Reuses dttPianoconti to hold the chart-of-accounts row of the counter-account; its
            ' an_partite, an_scaden and an_flci columns drive the checks and writes below.
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lControp, dttPianoconti) '-- lettura piano lSottoconti contropartita

            If dttPianoconti.Rows.Count = 0 Then
                '
                'Operazione non completata
                'Leggere le descrizione dell'errore
                '*************************************************************************************************
                'La causale contabile (|" & nCausale.ToString & "|) indica una contropartita contabile non presente nella tabella delle contropartite ditta"
                '"Controllare i dati della causale contabile"
                '"Controllare i dati della tabella delle contropartite ditta"
                '*************************************************************************************************
				If bRegIva2 = False Then
					' The two messages differ only in naming VAT account 1 or 2, following
					' bRegIva2.
					LogWrite(oApp.Tr(Me, _
									  128771954856826000, _
									  "(17000) Operazione interrotta elaborando il documento |" & _
									  strEstremidoc & "|. Conto IVA 1 (o conto asssociato alla contropartita IVA 1) indicato nella causale contabile |" & _
									  nCausale.ToString & "| inesistente"), True)
				Else
					LogWrite(oApp.Tr(Me, _
									  128771971344622000, _
									  "(17000) Operazione interrotta elaborando il documento |" & _
									  strEstremidoc & "|. Conto IVA 2 (o conto asssociato alla contropartita IVA 2) indicato nella causale contabile |" & _
									  nCausale.ToString & "| inesistente"), True)
				End If
                Return False
            End If

            '
            ' La condizione IF blocca documenti la cui partita ha lo stesso sottoconto di 
            ' uno dei righi del documento. 
            '
            If lControp <> NTSCInt(dtrTm("tm_conto")) Then
                ' An account managed with due dates is rejected as counter-account, unless it is
                ' the document's own account tm_conto.
                If dttPianoconti.Rows(0).Item("an_scaden").ToString = "S" Then
                    '
                    'Operazione non completata
                    'Leggere le descrizione dell'errore
                    '*************************************************************************************************
                    LogWrite(oApp.Tr(Me, _
                                      128771954837170000, _
                                      "(17000) Operazione interrotta elaborando il documento |" & _
                                      strEstremidoc & "|. Conto di contropartita |" & _
                                      lControp & "| gestito a partite/scadenze"), True)
                    Return False
                End If
            End If

            ' ---------------------------------------------------------
            ' --- lettura tabella delle aliquote
            ' ---------------------------------------------------------
            '
            GetTabcivaRow(NTSCInt(dtrTm("tm_codiva_" & i.ToString)), dttTabciva)
            '
            '
17000:
            ' GetTabcivaRow has filled dttTabciva for the slot's code tm_codiva_i, and its first
            ' row is read here. The posted amount is the non-deductible share of the slot tax: tax
            ' 220 with tb_inded 40 gives 220 * 40 / 100 = 88, rounded by ArrDblEcc. The currency
            ' amount uses the same rate. The line goes on side strFlagdare with VAT account
            ' lContoivaReg.
            bEsito = Wripn(17000, _
                     dtrTm, _
                     strDatreg, _
					  lNumreg, _
					  lRiga, _
					  lControp, _
                     dttPianoconti.Rows(0).Item("an_partite").ToString, _
                     dttPianoconti.Rows(0).Item("an_scaden").ToString, _
                     strCodivaIva, _
                     9999, _
                     ArrDblEcc((dImpivaTemp * NTSCDec(dttTabciva.Rows(0).Item("tb_inded"))) / 100, oCldPnfa.TrovaNdec(0)), _
                     strFlagdare, _
                     nNregiva, _
                     strNumfattIva, _
                     nCodIva, _
                     dImponibileTemp, _
                     lNumprot, _
                     ArrDblEcc((dImpivavTemp * NTSCDec(dttTabciva.Rows(0).Item("tb_inded"))) / 100, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))), _
                     dImponibileVTemp, _
                     lContoivaReg, _
                     "", _
                     "", _
                     strAlfpro, _
                     lRigaiva)
            ' A failed write stops the document, and lines written by earlier steps are not undone
            ' here.
            If bEsito = False Then
                LogWrite(oApp.Tr(Me, _
                                  128771957191054000, _
                                  "(17000) Operazione interrotta inserendo la prima riga relativa allo storno IVA indeducibile del documento |" & _
                                  strEstremidoc & "|."), True)
                Return False
            End If

            '
            ' --- ciclo di scrittura dei dati della contabilità analitica che grava all'ìinterno della registrazione  
            '
            If NTSCStr(dttPianoconti.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then

                ' Analytic rows are written only when the counter-account has a non-blank an_flci
                ' and bCa2 is set. They carry the same non-deductible amount, lNumreg and lRiga.
                ' They are keyed by the contropartita code from dttControp rather than the
                ' tb_concove value.
                If WriPriana2(17000, dtrTm, lNumreg, lRiga, "0", _
                               NTSCInt(dttControp.Rows(1).Item("lControp")), _
                               dttControp.Rows(1), _
                               ArrDblEcc((dImpivaTemp * NTSCDec(dttTabciva.Rows(0).Item("tb_inded"))) / 100, oCldPnfa.TrovaNdec(0))) = False Then
                    LogWrite(oApp.Tr(Me, _
                                                                  129278286191035156, _
                                                                  "(17000) Operazione interrotta elaborando la Contabilità analitica inserendo la prima riga relativa allo storno IVA indeducibile del documento |" & _
                                                                  strEstremidoc & "|."), True)
                    Return False
                End If
            End If
            '
            ' ---- verifica che i documenti gestiti per cassa lavorino gli importi tramite CA
            '
            If bCa = True Then

                ' With bCa set, cost-accounting references are attached to the last row of dttPN.
                ' The amount, currency amount, code and period dates come from the same second row
                ' of dttControp, alongside the non-deductible amounts computed above.
                bEsito = WriPriana(dtrTm, _
                             lControp, _
                             strFlagdare, _
                             NTSCDec(dttControp.Rows(1).Item("dImporto")), _
                             NTSCInt(dttControp.Rows(1).Item("lControp")), _
                             NTSCDec(dttControp.Rows(1).Item("dImpVal")), _
                             ArrDblEcc((dImpivaTemp * NTSCDec(dttTabciva.Rows(0).Item("tb_inded"))) / 100, oCldPnfa.TrovaNdec(0)), _
                             ArrDblEcc((dImpivavTemp * NTSCDec(dttTabciva.Rows(0).Item("tb_inded"))) / 100, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))), _
                             NTSCDate(dttControp.Rows(1).Item("strDtIniz")).ToShortDateString, _
                             NTSCDate(dttControp.Rows(1).Item("strDtFin")).ToShortDateString, _
                             True, _
                             dttPN.Rows(dttPN.Rows.Count - 1), _
                             Nothing)
                If bEsito = False Then
                    LogWrite(oApp.Tr(Me, _
                                      128771960330086000, _
                                      "(17000) Operazione interrotta inserendo i riferimenti di C.A. relativi alla prima riga relativa allo storno IVA indeducibile del documento |" & _
                                      strEstremidoc & "|."), True)
                    Return False
                End If
            End If
			'
            ScriviRiga17000 = True
            '
        Catch Err As Exception
            ' Errors are either rethrown as SOLNONEXException or raised as a remote event; in the
            ' second case the function returns its default value, False.
            If GestErrorCallThrow() = True Then
                Throw New SOLNONEXException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Both tables are emptied on every exit path, including the early returns.
            dttPianoconti.Clear()
            dttTabciva.Clear()
        End Try
	End Function
	
	
End Class
