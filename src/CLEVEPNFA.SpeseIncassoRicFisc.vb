Imports SytaVan.CLN__STD

Partial Public Class CLEVEPNFA
	Inherits CLE__BASN

#Region " Field e properties "

	Public lConriac As Integer
	Public lConriin As Integer
	Public lConimba As Integer
	Public nPeveIvainc As Integer
	Public nPeacIvainc As Integer
	Public lAconriac As Integer
	Public lAconriin As Integer
	Public lAconimba As Integer

#End Region

#Region " Scrive le righe di 'spese varie' "

	''' <summary>
	''' Scrive una riga 8000, 9000, 10000 che contiene o le spese incasso, o le spese accessorie, o le spese imballi
	''' </summary>
	''' <param name="dtrTm">Riga da elaborare</param>
	''' <returns>TRUE/FALSE</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	20/11/2006	Corrette richiami allo scorporo delle spese varie
	''' 	20/11/2006	Tolti i parametri bNoAggPArc, bNoAggSArc, bNoRegSave e bPerParc dalle chiamate a wripn
	''' 	05/02/2007	Se la fattura è triangolare, ma si importano solo i fornitori (non i clienti)
	'''					non bisogna importare lo scorporo dell'IVA delle spese varia fatturate dal fornitore
	''' 	21/02/2007	Se i movimenti di magazzino non vengono importati, non viene allineato il conto dei beni
	'''					tra prima nota e scadenzario/cespiti
	''' </history>
	Public Overridable Function ScriviRiga8000(ByRef dtrTm As DataRow) As Boolean
		Dim nIntDoc As Integer = 0
		Dim strControp As String
		Dim strDes As String = " "
		Dim dSpeinc As Decimal = 0.0R
		Dim dSpeincv As Decimal = 0.0R

		Try
			' Prende in considerazione 2 conti diversi se è una fatture di acquisto o di vendita
			If dtrTm.Item("tm_tipork").ToString = "K" _
			Or dtrTm.Item("tm_tipork").ToString = "J" _
			Or dtrTm.Item("tm_tipork").ToString = "L" _
			Or dtrTm.Item("tm_tipork").ToString = "(" Then
				' Document types K, J, L and "(" take the purchase-side account (lA*). Every other
				' type takes the sales-side account. The same split picks the VAT code further
				' down.
				nIntDoc = lAconriin
			Else
				nIntDoc = lConriin
			End If
			' Prende gli importi da registrare
			dSpeinc = ArrDbl(NTSCDec(dtrTm.Item("tm_speinc")), oCldPnfa.TrovaNdec(0))
			dSpeincv = ArrDbl(NTSCDec(dtrTm.Item("tm_speincv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
			' Scorpora le spese a seocnda delle impostazioni
			If dtrTm.Item("tm_scorpo").ToString.ToUpper = "S" AndAlso oApp.oGvar.bSpesePiedeIvateDocScorporo Then
				Dim wDaRegist As Decimal = 0
				Dim wConIva As Integer = 0
				wDaRegist = 0
				' VAT code order: the sales default, then the purchase default for purchase types,
				' then a non-zero tm_codese on the document. When the setting below is on, its
				' result replaces all three.
				wConIva = nPeveIvainc
				If NTSCStr(dtrTm.Item("tm_tipork")) = "L" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "K" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "J" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "(" Then
					wConIva = nPeacIvainc
				End If
				If NTSCInt(dtrTm.Item("tm_codese")) <> 0 Then
					wConIva = NTSCInt(dtrTm.Item("tm_codese"))
				End If
				'Aginto il check sulla nuova impostazione 
				If oApp.oGvar.bIvaSpeseIncassoDaImponibMaggiore Then
					'Nel caso il parametro di calcolo dell'iva sul documento non sia 0 
					'e che la riga abbia un codice IVA=0 e nello stesso documento ci sia
					'un movimento di vendita (tm_tipork = F) con codice iva che dia
					'l'imponibile maggiore, tale codice puo' essere utilizato 
					'al posto di quello inserito nella tabella dati generali.
					wConIva = oCldPnfa.GetMaxCodivaMovmag(strDittaCorrente, NTSCStr(dtrTm.Item("tm_tipork")),
														  NTSCInt(dtrTm.Item("tm_anno")), NTSCStr(dtrTm.Item("tm_serie")),
														  NTSCInt(dtrTm.Item("tm_numdoc")))
				End If
				If wConIva <> 0 Then
					' dSpeinc is passed as both the amount and the result, so from here on it
					' holds the amount net of VAT for code wConIva. Only the local-currency amount
					' is split; dSpeincv is left as read. With a code of 0 nothing is split and
					' the full amount is posted.
					oCldPnfa.Scorporo(dSpeinc, wConIva, dSpeinc, wDaRegist, oCldPnfa.TrovaNdec(0))
				End If
			End If
			' Scrive la riga di primanota
			strControp = strDAControp
			strDes = oApp.Tr(Me, 128771763423460000, "Conto 'Spese incasso' in 'Personalizzazione acquisti' e/o 'Ricavi spese incasso' in 'Personalizzazione vendite' inesistente")
			' These are instance fields, set just before the line is written. ScriviRiga9000 and
			' ScriviRiga10000 do not assign them.
			nWriPnTipologia = 1
			bWripnIncassato = False
8000:		If Not ScriviRigaSpeseVarie(dtrTm, 8000, strDes, strControp, nIntDoc, dSpeinc, dSpeincv) Then Return False

			' Primanota a partite
			If Not ParcellazAddControp(nIntDoc, dSpeinc, dSpeincv, strDatreg, strDatreg, strDatreg, strDatreg) Then Return False

			Return True

		Catch ex As Exception
			' When the error is not rethrown it is only raised as an event. The function then ends
			' without a Return, so it gives the default False.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function

	''' <summary>
	''' Scrive una riga 9000, 10000 che contiene o le spese accessorie, o le spese imballi
	''' </summary>
	''' <param name="dtrTm">Riga da elaborare</param>
	''' <returns>TRUE/FALSE</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	20/11/2006	Corrette richiami allo scorporo delle spese varie
	''' 	05/02/2007	Se la fattura è triangolare, ma si importano solo i fornitori (non i clienti)
	'''					non bisogna importare lo scorporo dell'IVA delle spese varia fatturate dal fornitore 
	''' </history>
	Public Overridable Function ScriviRiga9000(ByRef dtrTm As DataRow) As Boolean
		Dim nIntDoc As Integer = 0
		Dim strControp As String
		Dim strDes As String = " "

		Dim dSpeacc As Decimal = 0.0R
		Dim dSpeaccv As Decimal = 0.0R
		Try
			' Prende in considerazione 2 conti diversi se è una fatture di acquisto o di vendita
			If dtrTm.Item("tm_tipork").ToString = "K" _
			Or dtrTm.Item("tm_tipork").ToString = "J" _
			Or dtrTm.Item("tm_tipork").ToString = "L" _
			Or dtrTm.Item("tm_tipork").ToString = "(" Then
				' Purchase types use the purchase accessory-expense account. All others use the
				' sales account.
				nIntDoc = lAconriac
			Else
				nIntDoc = lConriac
			End If
			' Prende gli importi da registrare
			dSpeacc = ArrDbl(NTSCDec(dtrTm.Item("tm_speacc")), oCldPnfa.TrovaNdec(0))
			dSpeaccv = ArrDbl(NTSCDec(dtrTm.Item("tm_speaccv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
			' Scorpora le spese a seocnda delle impostazioni
			If dtrTm.Item("tm_scorpo").ToString.ToUpper = "S" AndAlso oApp.oGvar.bSpesePiedeIvateDocScorporo Then
				Dim wDaRegist As Decimal = 0
				Dim wConIva As Integer = 0
				wDaRegist = 0
				' The VAT code is chosen as in ScriviRiga8000, but without the
				' highest-taxable-code lookup.
				wConIva = nPeveIvainc
				If NTSCStr(dtrTm.Item("tm_tipork")) = "L" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "K" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "J" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "(" Then
					wConIva = nPeacIvainc
				End If
				If NTSCInt(dtrTm.Item("tm_codese")) <> 0 Then
					wConIva = NTSCInt(dtrTm.Item("tm_codese"))
				End If
				If wConIva <> 0 Then
					' dSpeacc is replaced by its net amount. dSpeaccv is not split.
					oCldPnfa.Scorporo(dSpeacc, wConIva, dSpeacc, wDaRegist, oCldPnfa.TrovaNdec(0))
				End If
			End If
			' Scrive la riga di primanota
			strControp = strDAControp
			strDes = oApp.Tr(Me, 128771761575952000, "Conto 'Spese accessorie' in 'Personalizzazione acquisti' e/o 'Ricavi spese accessorie' in 'Personalizzazione vendite' inesistente")
9000:		Return ScriviRigaSpeseVarie(dtrTm, 9000, strDes, strControp, nIntDoc, dSpeacc, dSpeaccv)

		Catch ex As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function
	''' <summary>
	''' Writes row 10000 for packaging expenses. The account choice and VAT split follow
	''' ScriviRiga9000, and no item-ledger entry is added.
	''' </summary>
	Public Overridable Function ScriviRiga10000(ByRef dtrTm As DataRow) As Boolean

		Dim nIntDoc As Integer = 0
		Dim strControp As String
		Dim strDes As String = " "

		Dim dSpeimb As Decimal = 0.0R
		Dim dSpeimbv As Decimal = 0.0R
		Try

			' Prende in considerazione 2 conti diversi se è una fatture di acquisto o di vendita
			If dtrTm.Item("tm_tipork").ToString = "K" _
			Or dtrTm.Item("tm_tipork").ToString = "J" _
			Or dtrTm.Item("tm_tipork").ToString = "L" _
			Or dtrTm.Item("tm_tipork").ToString = "(" Then
				nIntDoc = lAconimba
			Else
				nIntDoc = lConimba
			End If
			' Prende gli importi da registrare
			dSpeimb = ArrDbl(NTSCDec(dtrTm.Item("tm_speimb")), oCldPnfa.TrovaNdec(0))
			dSpeimbv = ArrDbl(NTSCDec(dtrTm.Item("tm_speimbv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
			' Scorpora le spese a seconda delle impostazioni
			If dtrTm.Item("tm_scorpo").ToString.ToUpper = "S" AndAlso oApp.oGvar.bSpesePiedeIvateDocScorporo Then
				Dim wDaRegist As Decimal = 0
				Dim wConIva As Integer = 0
				wDaRegist = 0
				wConIva = nPeveIvainc
				If NTSCStr(dtrTm.Item("tm_tipork")) = "L" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "K" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "J" OrElse NTSCStr(dtrTm.Item("tm_tipork")) = "(" Then
					wConIva = nPeacIvainc
				End If
				If NTSCInt(dtrTm.Item("tm_codese")) <> 0 Then
					wConIva = NTSCInt(dtrTm.Item("tm_codese"))
				End If
				' With a VAT code of 0 the packaging amount is posted unsplit. Only the
				' local-currency amount is ever split.
				If wConIva <> 0 Then
					oCldPnfa.Scorporo(dSpeimb, wConIva, dSpeimb, wDaRegist, oCldPnfa.TrovaNdec(0))
				End If
			End If
			' Scrive la riga di primanota
			strControp = strDAControp
			strDes = oApp.Tr(Me, 128771760234664000, "Conto 'Spese imballi' in 'Personalizzazione acquisti' e/o 'Ricavi spese imballi' in 'Personalizzazione vendite' inesistente")
10000:		Return ScriviRigaSpeseVarie(dtrTm, 10000, strDes, strControp, nIntDoc, dSpeimb, dSpeimbv)

		Catch ex As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(ex, Me, "", oApp.InfoError, "", False)))
		End Try

	End Function

#End Region

#Region " Scrive le righe RICFISC "

	''' <summary>
	''' Scrive una riga 11000, 12000
	''' </summary>
	''' <param name="dtrTm">Riga da elaborare</param>
	''' <returns>TRUE/FALSE</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	20/11/2006	Sostituita la chiamata a GetContoPerWripn con una DataTable, perchè dovevano
	'''					essere selezionati più campi della tabella anagrafica conti.
	''' 					Corretta la gestione dei conti gestiti a scadenze o a partite, che non andava bene in tutti i casi.
	'''						Corrette le chiamate alla funzione WripNrighe.
	'''		05/02/2007	Corretto il parametro del "Wripn" per la scrittura del campo RLCTR
	''' </history>
	Public Overridable Function ScriviRiga11000(ByRef dtrTm As DataRow) As Boolean

		Dim bRis As Boolean = False
		Dim dImpagg As Decimal = 0.0R
		Dim dImpaggv As Decimal = 0.0R
		Dim strTiport As String = "", nIntdoc As Integer = 0
		Dim nConto As Integer = 0
		Dim dImppag As Decimal = 0, dImppagv As Decimal = 0
		Dim strTipoDare As String = " "
		Dim strDescri As String = " "
		Dim dtContoPerWripn As New DataTable

		Try

			' Without the purchased modules nothing is written and lRiga is not advanced. Callers
			' still see success.
			If Not bModuliAcquistati Then Return True

			' ----------------------------------
			' INCREMENTA IL NUMERO DELLA RIGA
			' ----------------------------------
			lRiga += 1

			' ----------------------------------
			' PRENDE IL CONTO DI TESTO
			' ----------------------------------
			nIntdoc = lConivrfp

			' ----------------------------------------------
			' PRENDE L'IMPORTO IN LIRE E IN VALUTA
			' ---------------------------------------------- 
			strDescri = " "
			' CORRETTA L'IMPORTAZIONE DELL'iva di aprima nota per Oppure [NLC - Oppure] (2 Riga RICFISC IVA)
			dTotiva = NTSCDec(dtrTm.Item("tm_imposta_1")) + NTSCDec(dtrTm.Item("tm_imposta_2")) + _
					  NTSCDec(dtrTm.Item("tm_imposta_3")) + NTSCDec(dtrTm.Item("tm_imposta_4")) + _
					  NTSCDec(dtrTm.Item("tm_imposta_5")) + NTSCDec(dtrTm.Item("tm_imposta_6")) + _
					  NTSCDec(dtrTm.Item("tm_imposta_7")) + NTSCDec(dtrTm.Item("tm_imposta_8"))
			' The tax amount is the sum of the eight per-rate tax slots. For example, 22.00 +
			' 10.00 with six zero slots gives 32.00. The sums stay in dTotiva and dTotivav after
			' the call.
			dTotivav = NTSCDec(dtrTm.Item("tm_impostav_1")) + NTSCDec(dtrTm.Item("tm_impostav_2")) + _
					   NTSCDec(dtrTm.Item("tm_impostav_3")) + NTSCDec(dtrTm.Item("tm_impostav_4")) + _
					   NTSCDec(dtrTm.Item("tm_impostav_5")) + NTSCDec(dtrTm.Item("tm_impostav_6")) + _
					   NTSCDec(dtrTm.Item("tm_impostav_7")) + NTSCDec(dtrTm.Item("tm_impostav_8"))
			' The local amount uses the decimals for currency 0, and the foreign amount uses the
			' decimals for tm_valuta.
			dImpagg = ArrDbl(dTotiva, oCldPnfa.TrovaNdec(0))
			dImpaggv = ArrDbl(dTotivav, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))

			' ----------------------------------------------
			' FINE IMPORTO IN LIRE E IN VALUTA
			' ---------------------------------------------- 
			strTiport = "A"
			nConto = NTSCInt(dtrTm.Item("tm_conto"))

			' The VAT register fields are zeroed so this line carries no protocol, register, code
			' or VAT row number left over from an earlier line.
			dImppag = 0 : dImppagv = 0 : lNumprot = 0 : nNregiva = 0
			strTipoDare = " " : nCodIva = 0 : lRigaiva = 0

			' ----------------------------------
			' PRENDE IL CONTO DI CONTROPARTITA 
			' ----------------------------------
			oCldPnfa.GetContoPerWripn(strDittaCorrente, (nIntdoc), dtContoPerWripn)
			' lRiga has already been advanced, so this and every later False return leave the
			' counter one higher.
			If dtContoPerWripn.Rows.Count = 0 Then
				LogWrite(oApp.Tr(Me, 128771807371500000, "(11000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di 'personalizzazione vendite' IVA da ric. fisc non incassate per prestazioni di servizi inesistente"), True)
				Return False
			End If

			' nIntDoc = conto iva da cliente, se diversi allora il conto trovato allo scadenzario è quello da integrare
			If nIntdoc <> NTSCInt(dtrTm.Item("tm_conto")) Then
				If dtContoPerWripn.Rows(0).Item("an_scaden").ToString = "S" Then
					LogWrite(oApp.Tr(Me, 128771807352000000, "(11000) Operazione interrotta elaborando il documento |" & strEstremidoc & _
							 "|. Conto di contropartita |" & nIntdoc & _
							 "| gestito a partite/scadenze"), True)
					Return False
				End If
			End If

			'---------------------------------------------
			' SCRITTURA DELLO STORICO DEI MOVIMENTI
			'---------------------------------------------
11000:		bRis = Wripn(11000, dtrTm, strDatreg, lNumreg, lRiga, (nIntdoc), dtContoPerWripn.Rows(0).Item("an_partite").ToString, dtContoPerWripn.Rows(0).Item("an_scaden").ToString, strDescri, nCausale, dImpagg, strTiport, nNregiva, strTipoDare, _
								   nCodIva, dImppag, lNumprot, dImpaggv, dImppagv, nConto, "", "", " ", lRigaiva)

			'----------------------------------------------
			' SE LA WRIPN RITORNA IL VALORE ZERO, C'E' STATO
			' UN ERRORE, PER CUI ANNULLA TUTTO
			'----------------------------------------------
			If Not bRis Then
				LogWrite(oApp.Tr(Me, 128771807331252000, "(11000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
				Return False
			End If

			' Cost-accounting lines are written only when an_flci is not blank and bCa2 is set.
			' And is not short-circuiting, so both sides are always evaluated. This row passes "2"
			' where row 12000 passes "1".
			If Not (NTSCStr(dtContoPerWripn.Rows(0).Item("an_flci")).Trim = "") And bCa2 Then
				If WriPriana2(11000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, 0D) = False Then
					LogWrite(oApp.Tr(Me, 129278283453955078, "(11000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
					Return False
				End If
			End If
			Return True

		Catch ex As Exception
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(ex, Me, "", oApp.InfoError, "", False)))
		Finally
			' Clearing runs on every exit path, including the Return statements inside Try.
			If dtContoPerWripn IsNot Nothing Then dtContoPerWripn.Clear()
		End Try
	End Function

	''' <summary>
	''' Scrive una riga 12000
	''' </summary>
	''' <param name="dtrTm">Riga da elaborare</param>
	''' <returns>TRUE/FALSE</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	20/11/2006	Corrette richiami allo scorporo delle spese varie
	''' </history>
	Public Overridable Function ScriviRiga12000(ByRef dtrTm As DataRow) As Boolean

		Dim bRis As Boolean = False
		Dim dImpagg As Decimal = 0.0R
		Dim dImpaggv As Decimal = 0.0R
		Dim strTiport As String = "", nIntdoc As Integer = 0, strDescri As String = " "
		Dim nConto As Integer = 0
		Dim dImppag As Decimal = 0, dImppagv As Decimal = 0
		Dim strTipoDare As String = " "

		' --------------------------------------------------
		' 2003/12/02 - NUOVO SISTEMA IVA NON INCASSATA
		' --------------------------------------------------
		Dim dtContoPerWripn As New DataTable


		Try

			If Not bModuliAcquistati Then Return True

			' ----------------------------------
			' INCREMENTA IL NUMERO DELLA RIGA
			' ----------------------------------
			lRiga += 1

			' ----------------------------------
			' PRENDE IL CONTO DI TESTO
			' ----------------------------------
			nIntDoc = lConcrrfc

			' ----------------------------------------------
			' PRENDE L'IMPORTO IN LIRE E IN VALUTA
			' ---------------------------------------------- 
			strDescri = " "
			' Unlike row 11000, the amount here is the document total, not the sum of the tax
			' slots.
			dImpagg = ArrDbl(NTSCDec(dtrTm.Item("tm_totdoc")), oCldPnfa.TrovaNdec(0))
			dImpaggv = ArrDbl(NTSCDec(dtrTm.Item("tm_totdocv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
			' ----------------------------------------------
			' FINE IMPORTO IN LIRE E IN VALUTA
			' ---------------------------------------------- 
			strTiport = "A"
			nConto = NTSCInt(dtrTm.Item("tm_conto"))

			' The VAT register fields are cleared as for row 11000, so the credit line carries no
			' VAT data.
			dImppag = 0 : dImppagv = 0 : lNumprot = 0 : nNregiva = 0
			strTipoDare = " " : nCodIva = 0 : lRigaiva = 0

			' ----------------------------------
			' PRENDE IL CONTO DI CONTROPARTITA 
			' ----------------------------------
			oCldPnfa.GetContoPerWripn(strDittaCorrente, (nIntDoc), dtContoPerWripn)
			If dtContoPerWripn.Rows.Count = 0 Then
				LogWrite(oApp.Tr(Me, 128771811110266000, "(12000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di 'personalizzazione vendite' Credito da ric. fisc non incassate cessione di beni inesistente"), True)
				Return False
			End If

			' nIntDoc = conto iva da cliente, se diversi allora il conto trovato allo scadenzario è quello da integrare
			If nIntDoc <> NTSCInt(dtrTm.Item("tm_conto")) Then
				If dtContoPerWripn.Rows(0).Item("an_scaden").ToString = "S" Then
					LogWrite(oApp.Tr(Me, 128771811118846000, "(12000) Operazione interrotta elaborando il documento |" & strEstremidoc & _
							 "|. Conto di contropartita |" & nIntdoc & _
							 "| gestito a partite/scadenze"), True)
					Return False
				End If
			End If

			'---------------------------------------------
			' SCRITTURA DELLO STORICO DEI MOVIMENTI
			'---------------------------------------------
12000:		bRis = Wripn(12000, dtrTm, strDatreg, lNumreg, lRiga, (nIntDoc), dtContoPerWripn.Rows(0).Item("an_partite").ToString, dtContoPerWripn.Rows(0).Item("an_scaden").ToString, strDescri, nCausale, dImpagg, strTiport, nNregiva, strTipoDare, _
			nCodIva, dImppag, lNumprot, dImpaggv, dImppagv, nConto, "", "", " ", lRigaiva)

			'----------------------------------------------
			' SE LA WRIPN RITORNA IL VALORE ZERO, C'E' STATO
			' UN ERRORE, PER CUI ANNULLA TUTTO
			'----------------------------------------------
			If Not bRis Then
				LogWrite(oApp.Tr(Me, 128771811136318000, "(12000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
				Return False
			End If

			' Cost-accounting lines are written with "1" here, and only when an_flci is set and
			' bCa2 is true.
			If Not (NTSCStr(dtContoPerWripn.Rows(0).Item("an_flci")).Trim = "") And bCa2 Then
				If Not WriPriana2(12000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0D) Then
					LogWrite(oApp.Tr(Me, 129278283874101562, "(12000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
					Return False
				End If
			End If
			Return True

		Catch ex As Exception
			' Without a rethrow the function returns the default False after raising the event.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs(String.Empty, GestError(ex, Me, "", oApp.InfoError, "", False)))
		Finally
			If dtContoPerWripn IsNot Nothing Then dtContoPerWripn.Clear()
		End Try

	End Function

#End Region


End Class
