' Recomputes a document's installment rows (dttSc) when the document is reprocessed and some
' earlier installments, held in dttScadRielab, are already settled. The function first copies the
' new header data onto the rows being reworked. It then marks which of those rows are kept and
' totals the settled amounts. Next it removes dttSc rows that are replaced, scales the remaining
' rows down to the amount still open, and renumbers everything so kept installments follow the new
' ones. It logs a warning and returns False when the new total differs from the original total by
' anything other than the settled amount.
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient


Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLDVEPNFA


Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

	''' <summary>
	''' Returns True at once when there is nothing to rework. The in and om date/number pairs
	''' identify the old settling registration and are matched against sc_rgsaldato/sc_dtsaldato.
	''' </summary>
	Public Overridable Function ElaboraTipo_TrattaScadenzeSaldate(ByRef dtrTm As DataRow, ByRef dttSc As DataTable _
				, ByRef dttScadRielab As DataTable, ByVal strDatregftOld As String, ByVal lNumregftOld As Integer _
				, ByVal strDatreginOld As String, ByVal lNumreginOld As Integer, ByVal strDatregomOld As String _
				, ByVal lNumregomOld As Integer) As Boolean
		'***---
		'*** Questa funzione si occupa della eliminazione/mantenimento delle scadenze
		'***	che sono già state Saldate.
		'***---

        Dim l_cont1 As DataRow
		Dim cur_cont1 As DataRow

		Dim lNumRata As Integer
		Dim cur_cont2 As DataRow
		Dim decImportoDaRecuperare As Decimal = 0
		Dim decImportoDaRecuperareVal As Decimal = 0
		Dim decImportoSaldato As Decimal = 0
		Dim decImportoSaldatoVal As Decimal = 0
		Dim strArrScad() As String = Nothing
		Dim decImportoRimasto As Decimal = 0
		Dim decImportoRimastoVal As Decimal = 0
		Dim decTotPartita As Decimal = 0
		Dim decTotPartitaVal As Decimal = 0
		Dim decTotPagatoScad As Decimal = 0
		Dim drScL() As DataRow
        Dim lNumRataMax As Integer = 0

		Dim drScadMaxNumScaden() As DataRow
		Dim rwScadMaxNumScaden As DataRow

		Dim rwScadTemp As DataRow

        Dim l_cont As Integer
        Dim drScad() As DataRow = Nothing

		' Comma-delimited list of installment numbers, seeded with a leading comma so each entry
		' can be found or removed as ",n,".
		Dim strNumRataScadDel As String = ","
		' Set when installment 1 alone covers the whole amount paid at the counter; that row is
		' then kept untouched and excluded from rescaling.
		Dim bFlagMantieniCG As Boolean = False
        Try

            ' With no rework table, no xx_operaz marker column, or no rows, there are no settled
            ' installments to preserve, so dttSc stays as already calculated.
            If dttScadRielab Is Nothing OrElse dttScadRielab.Columns.Contains("xx_operaz") = False Then
                Return True
            Else
                If dttScadRielab.Rows.Count = 0 Then
                    Return True
                End If
            End If

            ' Only current rows count here, so a table whose rows are all deleted also leaves
            ' nothing to redistribute.
            If dttSc.Select("", "", DataViewRowState.CurrentRows).Length = 0 Then
                Return True
            End If

            ' Example: tm_pagato 100, tm_pagato2 20, tm_resto 5, tm_abbuono 0 gives 115. A "D" row
            ' matches with sc_importo 115, while an "A" row needs -115.
            If NTSCInt(dttSc.Rows(0)("sc_numrata")) = 1 And NTSCDec(dttSc.Rows(0)("sc_importo")) = _
                    (NTSCDec(dtrTm("tm_pagato")) + NTSCDec(dtrTm("tm_pagato2")) - NTSCDec(dtrTm("tm_resto")) + _
                    NTSCDec(dtrTm("tm_abbuono"))) * NTSCInt(IIf(NTSCStr(dttSc.Rows(0)("sc_darave")) = "A", -1, 1)) Then
                bFlagMantieniCG = True
            End If

            'Aggiorno i dati di testata delle scadenze da rielaborare:
            For Each cur_cont1 In dttScadRielab.Rows
                ' VB evaluates And before Or, so each number/date pair is tested as a unit, and a
                ' zero registration number never matches.
                If (NTSCInt(cur_cont1("sc_rgsaldato")) = lNumreginOld And NTSCDate(cur_cont1("sc_dtsaldato")) = NTSCDate(strDatreginOld) Or _
                NTSCInt(cur_cont1("sc_rgsaldato")) = lNumregomOld And NTSCDate(cur_cont1("sc_dtsaldato")) = NTSCDate(strDatregomOld)) And Not NTSCInt(cur_cont1("sc_rgsaldato")) = 0 Then
                    lNumRata = NTSCInt(cur_cont1("sc_numrata"))
                End If

                ' Every reworked row takes the registration and document references of the first
                ' dttSc row, so kept rows point to the new registration.
                cur_cont1("sc_datreg") = dttSc.Rows(0)("sc_datreg")
                cur_cont1("sc_numreg") = dttSc.Rows(0)("sc_numreg")
                cur_cont1("sc_causale") = dttSc.Rows(0)("sc_causale")
                cur_cont1("sc_descr") = dttSc.Rows(0)("sc_descr")
                cur_cont1("sc_datdoc") = dttSc.Rows(0)("sc_datdoc")
                cur_cont1("sc_alfdoc") = dttSc.Rows(0)("sc_alfdoc")
                cur_cont1("sc_numdoc") = dttSc.Rows(0)("sc_numdoc")
                cur_cont1("sc_codbanc") = dttSc.Rows(0)("sc_codbanc")
                cur_cont1("sc_codcage") = dttSc.Rows(0)("sc_codcage")

                cur_cont1("sc_commeca") = dttSc.Rows(0)("sc_commeca")
                cur_cont1("sc_subcommeca") = dttSc.Rows(0)("sc_subcommeca")

                cur_cont1("sc_coddest") = dttSc.Rows(0)("sc_coddest")
                cur_cont1("sc_impfat") = dttSc.Rows(0)("sc_impfat")
                cur_cont1("sc_numprot") = dttSc.Rows(0)("sc_numprot")
                cur_cont1("sc_alfpro") = dttSc.Rows(0)("sc_alfpro")

                ' Bank coordinates are refreshed only on rows not marked "SALD", so settled rows
                ' keep the bank data they were paid with.
                If Not NTSCStr(cur_cont1("xx_operaz")) = "SALD" Then
                    cur_cont1("sc_abi") = dttSc.Rows(0)("sc_abi")
                    cur_cont1("sc_cab") = dttSc.Rows(0)("sc_cab")
                    cur_cont1("sc_banc1") = dttSc.Rows(0)("sc_banc1")
                    cur_cont1("sc_banc2") = dttSc.Rows(0)("sc_banc2")
                    cur_cont1("sc_numcc") = dttSc.Rows(0)("sc_numcc")
                    cur_cont1("sc_tipcvs") = dttSc.Rows(0)("sc_tipcvs")
                    cur_cont1("sc_cin") = dttSc.Rows(0)("sc_cin")
                    cur_cont1("sc_prefiban") = dttSc.Rows(0)("sc_prefiban")
                    cur_cont1("sc_iban") = dttSc.Rows(0)("sc_iban")
                    cur_cont1("sc_swift") = dttSc.Rows(0)("sc_swift")
                End If
            Next

            drScL = dttScadRielab.Select("xx_operaz like 'DEL;%'")

            For l_cont = 0 To drScL.Length - 1
                l_cont1 = drScL(l_cont)

                strArrScad = NTSCStr(l_cont1("xx_operaz")).Split(";"c)

                If strArrScad(0) = "DEL" And strArrScad(1) = "CG" And NTSCStr(l_cont1("xx_tipo")) = "EFF" Then
                End If

                If strArrScad(0) = "DEL" And strArrScad(1) = "SC" Then
                End If
            Next

            'Verifico quali scadenze da rielaborare sono ancora presenti all'interno del dttSC.
            For Each cur_cont1 In dttScadRielab.Rows
                ' An old row still counts as present only if number, due date, payment code and
                ' type, amount, side and currency amount all equal a dttSc row, so any changed
                ' value marks it as gone.
                drScad = dttSc.Select("sc_numrata = " & CStrSQL(cur_cont1("sc_numrata").ToString()) & _
                                " AND sc_datsca = " & CDataSQL(NTSCDate(cur_cont1("sc_datsca"))) & _
                                " AND sc_codpaga = " & CDblSQL(NTSCDec(cur_cont1("sc_codpaga"))) & _
                                " AND sc_tippaga = " & CDblSQL(NTSCDec(cur_cont1("sc_tippaga"))) & _
                                " AND sc_importo = " & CDblSQL(NTSCDec(cur_cont1("sc_importo"))) & _
                                " AND sc_darave = " & CStrSQL(NTSCStr(cur_cont1("sc_darave"))) & _
                                " AND sc_impval = " & CDblSQL(NTSCDec(cur_cont1("sc_impval"))))

                ' A row is kept ("S") only when it is still present, is not of type OMA or INC,
                ' and is marked "SALD"; every other case gets "N".
                If drScad.Length = 0 Then
                    cur_cont1("xx_mantieni") = "N"
                Else
                    If NTSCStr(cur_cont1("xx_tipo")) = "OMA" Or NTSCStr(cur_cont1("xx_tipo")) = "INC" Then
                        cur_cont1("xx_mantieni") = "N"
                    Else
                        If NTSCStr(cur_cont1("xx_operaz")) = "SALD" Then
                            cur_cont1("xx_mantieni") = "S"
                            'Salvo le rate SALDATE da mantenere.
                            strNumRataScadDel = strNumRataScadDel & cur_cont1("sc_numrata").ToString & ","
                        Else
                            cur_cont1("xx_mantieni") = "N"
                        End If
                    End If
                End If

                'Se la cur_cont1 è di Tipo DEL;CG; non lo salvo più.
                If NTSCStr(cur_cont1("xx_operaz")).StartsWith("DEL;CG;") Then
                    cur_cont1("xx_mantieni") = "N"
                    ' Example: with ",2,3," and installment 2, the list becomes ",3,".
                    strNumRataScadDel = strNumRataScadDel.Replace("," & cur_cont1("sc_numrata").ToString & ",", ",")
                End If


            Next
            ' Commits the xx_mantieni edits so the rework rows carry no pending changes when they
            ' are selected below.
            dttScadRielab.AcceptChanges()

            ' Warns that contabilità may end up differing from the document whenever any settled
            ' or kept row exists.
            If dttScadRielab.Select("xx_operaz = 'SALD' OR xx_mantieni = 'S'").Length > 0 Then
                LogWrite(oApp.Tr(Me, 130374613370936349, "ATTENZIONE: rielaborazione documento |" & strEstremidoc & "|: sono presenti delle scadenze SALDATE che non possono essere " & _
                            "cancellate. Le scadenze verranno ricalcolate ed in contabilità potrebbero non essere uguali a quelle del documento. Vedi reg. CG del |" & _
                            NTSCDate(dttSc.Rows(0)("sc_datreg")).ToShortDateString & "| num. |" & dttSc.Rows(0)("sc_numreg").ToString & "|."), True)
            End If

            decImportoSaldato = 0
            decImportoSaldato = 0
            ' The loop below raises lNumRata to the highest number among settled or kept rows,
            ' which becomes the base for renumbering.
            lNumRata = 0

            'Totale delle rate SALDATE.
            For Each cur_cont1 In dttScadRielab.Select("xx_operaz = 'SALD' OR xx_mantieni = 'S'")
                If lNumRata < NTSCInt(cur_cont1("sc_numrata")) Then
                    lNumRata = NTSCInt(cur_cont1("sc_numrata"))
                End If

                ' OMA and INC rows still raise the highest number but add nothing to the settled
                ' totals.
                If NTSCStr(cur_cont1("xx_tipo")) = "OMA" Or NTSCStr(cur_cont1("xx_tipo")) = "INC" Then
                Else
                    decImportoSaldato = decImportoSaldato + NTSCDec(cur_cont1("sc_importo"))
                    decImportoSaldatoVal = decImportoSaldatoVal + NTSCDec(cur_cont1("sc_impval"))
                End If
            Next

            'Cerco di recuperare la prima nota di primo giro in dttSC.
            decImportoDaRecuperare = 0
            decImportoDaRecuperareVal = 0
            ' Sums every dttSc row into decTotPagatoScad as the original total. Rows with payment
            ' code 0 (and installment 1 under the flag) are queued in the list; all others make up
            ' the amount to be redistributed.
            For Each cur_cont2 In dttSc.Rows
                decTotPagatoScad = decTotPagatoScad + NTSCDec(cur_cont2("sc_importo"))

                If bFlagMantieniCG And NTSCInt(cur_cont2("sc_numrata")) = 1 Then
                    strNumRataScadDel &= "1,"

                Else
                    If NTSCInt(cur_cont2("sc_codpaga")) = 0 Then
                        strNumRataScadDel &= NTSCInt(cur_cont2("sc_numrata")) & ","
                    Else
                        decImportoDaRecuperare = decImportoDaRecuperare + NTSCDec(cur_cont2("sc_importo"))
                        decImportoDaRecuperareVal = decImportoDaRecuperareVal + NTSCDec(cur_cont2("sc_impval"))
                    End If
                End If
            Next


            ' Example: 1000 to recover with 300 settled leaves 700 to spread over the rescaled
            ' rows.
            decImportoRimasto = decImportoDaRecuperare - decImportoSaldato
            decImportoRimastoVal = decImportoDaRecuperareVal - decImportoSaldatoVal

            decTotPartita = decImportoRimasto
            decTotPartitaVal = decImportoRimastoVal

            drScadMaxNumScaden = Nothing

            ' Strips the outer commas for the IN clause, e.g. ",2,5," becomes "2,5". A bare ","
            ' has length 1 and is skipped.
            If strNumRataScadDel.Length > 2 Then
                strNumRataScadDel = strNumRataScadDel.Substring(1, strNumRataScadDel.Length - 2)
                For Each rwScadTemp In dttSc.Select("sc_numrata IN (" & strNumRataScadDel & ")")
                    ' Among the listed rows, installment 1 under the flag and rows with payment
                    ' code 0 survive. Only the listed rows with a nonzero payment code are
                    ' deleted.
                    If NTSCInt(rwScadTemp("sc_numrata")) = 1 And bFlagMantieniCG Then

                    Else
                        If NTSCInt(rwScadTemp("sc_codpaga")) = 0 Then
                            Continue For
                        End If
                        rwScadTemp.Delete()
                    End If
                Next
            End If


            ' The empty filter returns current rows only, so rows deleted above are excluded, and
            ' they are sorted by installment number.
            drScadMaxNumScaden = dttSc.Select("", "sc_numrata ASC")

            'Ricalcolo le scadenze in validazione:
            Dim lNumRataMinTemp As Integer = 0
            ' lNumRataMinTemp is the index of the first row to rescale. Rows before it
            ' (installment 1 under the flag, possibly followed by a code-0 row, or a leading
            ' code-0 row) keep their amounts.
            If bFlagMantieniCG = True Then
                lNumRataMinTemp = 1
                If drScadMaxNumScaden.Length > 1 Then
                    If NTSCInt(drScadMaxNumScaden(1)("sc_codpaga")) = 0 Then
                        lNumRataMinTemp = 2
                    End If
                End If
            Else
                If drScadMaxNumScaden.Length > 0 Then
                    If NTSCInt(drScadMaxNumScaden(0)("sc_codpaga")) = 0 Then
                        lNumRataMinTemp = 1
                    End If
                End If
            End If

            ' Walks from the last row down to lNumRataMinTemp. When nothing remains, each of these
            ' rows is deleted. Otherwise higher rows are scaled and the lowest one absorbs the
            ' remainder.
            For lNumRataMax = drScadMaxNumScaden.Length - 1 To lNumRataMinTemp Step -1
                rwScadMaxNumScaden = drScadMaxNumScaden(lNumRataMax)

                If decImportoRimasto = 0 Then
                    rwScadMaxNumScaden.Delete()
                    Continue For
                End If

                If lNumRataMax > lNumRataMinTemp Then
                    ' Proportional scaling: rows 400 and 600 with 700 remaining of 1000 give the
                    ' 600 row 420, leaving 280 in decTotPartita.
                    rwScadMaxNumScaden("sc_importo") = ArrDbl(((decImportoRimasto) / (decImportoDaRecuperare)) * NTSCDec(rwScadMaxNumScaden("sc_importo")), _
                                                        oCldPnfa.TrovaNdec(0))
                    ' The signed copy is positive for side "D" and negative otherwise.
                    rwScadMaxNumScaden("sc_importoda") = NTSCDec(rwScadMaxNumScaden("sc_importo")) * NTSCDec(IIf(NTSCStr(dttSc.Rows(0)("sc_darave")) = "D", 1, -1))

                    ' Currency amounts are scaled only when their base is nonzero; otherwise they
                    ' are zeroed to avoid dividing by zero.
                    If Not decImportoDaRecuperareVal = 0 Then
                        rwScadMaxNumScaden("sc_impval") = ArrDbl(((decImportoRimastoVal) / (decImportoDaRecuperareVal)) * NTSCDec(rwScadMaxNumScaden("sc_impval")), _
                                            oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                        rwScadMaxNumScaden("sc_impvalda") = NTSCDec(rwScadMaxNumScaden("sc_impval")) * NTSCDec(IIf(NTSCStr(dttSc.Rows(0)("sc_darave")) = "D", 1, -1))
                    Else
                        rwScadMaxNumScaden("sc_impval") = 0
                        rwScadMaxNumScaden("sc_impvalda") = 0
                    End If

                    decTotPartita = decTotPartita - NTSCDec(rwScadMaxNumScaden("sc_importo"))
                    decTotPartitaVal = decTotPartitaVal - NTSCDec(rwScadMaxNumScaden("sc_impval"))

                Else
                    ' The lowest rescaled row takes whatever decTotPartita still holds, so
                    ' rounding on the other rows cannot change the total.
                    rwScadMaxNumScaden("sc_importo") = ArrDbl(decTotPartita, oCldPnfa.TrovaNdec(0))
                    rwScadMaxNumScaden("sc_importoda") = decTotPartita * NTSCDec(IIf(NTSCStr(dttSc.Rows(0)("sc_darave")) = "D", 1, -1))

                    rwScadMaxNumScaden("sc_impval") = ArrDbl(decTotPartitaVal, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                    rwScadMaxNumScaden("sc_impvalda") = decTotPartitaVal * NTSCDec(IIf(NTSCStr(dttSc.Rows(0)("sc_darave")) = "D", 1, -1))
                End If
                ' New numbers continue after the highest settled number, in due-date order, so the
                ' row's number follows from its place in the sorted rows.
                rwScadMaxNumScaden("sc_numrata") = lNumRata + lNumRataMax - lNumRataMinTemp + 1
            Next
            ' Moves lNumRata past the rows just numbered. Example: lNumRata 2 with three rows from
            ' index 0 gives numbers 3, 4 and 5, and lNumRata becomes 5.
            If decImportoRimasto <> 0 And drScadMaxNumScaden.Length > lNumRataMinTemp Then lNumRata += drScadMaxNumScaden.Length - lNumRataMinTemp


            'Rinumero le rate che corrispondono a scadenze saldate o da mantenere
            For Each rwScadTemp In dttSc.Select("", "", DataViewRowState.CurrentRows)
                ' Rows whose number matches a settled or kept rework entry are moved after the new
                ' installments, one number each.
                If dttScadRielab.Select("sc_numrata = " & NTSCInt(rwScadTemp("sc_numrata")).ToString & " AND (xx_operaz = 'SALD' OR xx_mantieni = 'S')").Length > 0 Then
                    lNumRata = lNumRata + 1
                    rwScadTemp("sc_numrata") = lNumRata
                End If
            Next

            ' Subtracting the new current total from the original total should leave exactly the
            ' settled amount. For example, 1000 − 700 − 300 gives 0.
            For Each rwScadTemp In dttSc.Select("", "", DataViewRowState.CurrentRows)
                decTotPagatoScad -= NTSCDec(rwScadTemp("sc_importo"))
            Next

            ' Any other difference means the recalculated installments would not match the partita
            ' in CG, so the document is rejected.
            If Not decTotPagatoScad - decImportoSaldato = 0 Then
                LogWrite(oApp.Tr(Me, 130379116521206626, "ATTENZIONE: rielaborazione documento |" & strEstremidoc & "|: In fase di ricalcolo scadenze il nuovo totale è diverso " & _
                            "dal totale partita in CG. Documento non contabilizzato"), True)
                Return False
            End If


            Return True

        Catch objErr As System.Exception
            'se gestError ritorna True,lancia un errore
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objErr, Me, "", oApp.InfoError, "", False))
            Else
                'se gestError ritorna False, scatena un evento
                ThrowRemoteEvent(New NTSEventArgs("", GestError(objErr, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

	End Function


End Class
