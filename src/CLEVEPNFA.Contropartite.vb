' Builds the per-document table of counter-accounts (dttControp), one slot per account with
' amounts in local and foreign currency and competence start/end dates. Calcolacontropartite
' resets the table to a fixed set of blank slots and fills it from index 1. It fills from per-line
' detail rows when competence dates are managed, and otherwise straight from the header's 20
' account/amount fields. ParcellazAddControp then writes one more slot into the first empty one,
' so it depends on Calcolacontropartite having built the rows first. Both methods share
' dttControp, bGestDatecomp and strPrgParent.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_STR
Imports SytaVan.CLDTMNFA
Imports SytaVan.CLDPRCAL

Partial Public Class CLEVEPNFA
	Inherits CLE__BASN

  ''' <summary>
  ''' When True, Calcolacontropartite ends by passing the finished dttControp to
  ''' oCldPnfa.AggSottocontiIvaInded.
  ''' </summary>
  Public bGirocontoIvaIndedRipartito As Boolean
  ''' <summary>
  ''' Enables the detail-row path with competence dates in Calcolacontropartite, unless the header's
  ''' tm_flscdb is "S"; parent "BNPAPNPA" takes that path regardless of this flag.
  ''' </summary>
  Public bGestDatecomp As Boolean
  ''' <summary>
  ''' Highest usable slot index: the table gets rows 0 to 150 (151 rows), and filling starts at
  ''' index 1.
  ''' </summary>
  Public Const nMaxControp As Integer = 150
  ''' <summary>
  ''' Slot table read and written by index; it must already hold its rows before any method here
  ''' indexes into it.
  ''' </summary>
  Public dttControp As DataTable

  ''' <summary>
  ''' Returns True once dttControp holds the document's counter-accounts. It returns False when no
  ''' detail rows are found or the slot limit is exceeded. On an exception it returns False only
  ''' when the error is raised as a remote event instead of being thrown.
  ''' </summary>
  Public Overridable Function Calcolacontropartite(ByRef dtrTm As DataRow, ByRef dttTmOrig As DataTable) As Boolean

		Dim nConteggio As Integer
		Dim nIndice As Integer
		Dim dImportoTest As Decimal
		Dim dImportovTest As Decimal
		Dim dImpCmpSuTesta As Decimal
		Dim dImpValCmpSuTesta As Decimal
		Dim dttContrpRighe As New DataTable
    Dim dttContropRighePrima As New DataTable

    Dim cltGroupBy As New CLEGROUPBY
    
    Try
          Dim dtrControp As DataRow
          Dim dtrControp2 As DataRow
          Dim dtrGroup As DataRow

          Dim oOut As Object = Nothing
          Dim oParam As New ArrayList(New Object() {dtrTm, dttTmOrig})
          ' A custom override, when present, replaces the whole method; its possibly changed
          ' parameters are copied back into the ByRef arguments.
          If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParam, oOut) Then
            dtrTm = CType(oParam(0), DataRow)
            dttTmOrig = CType(oParam(1), DataTable)
            Return CBool(oOut)
          End If

          ' Both fill paths write into existing rows by index, so the table is emptied and rebuilt
          ' with blank slots every time.
          dttControp.Clear() 'clear del datatable dell'oggetto stesso...

          ' Each slot starts with zero account and amounts and with the document date in all four
          ' date columns.
          For nConteggio = 0 To nMaxControp
            dttControp.Rows.Add(New Object() {0, 0, 0, 0, 0, NTSCDate(dtrTm("tm_datdoc")).ToShortDateString, NTSCDate(dtrTm("tm_datdoc")).ToShortDateString, NTSCDate(dtrTm("tm_datdoc")).ToShortDateString, NTSCDate(dtrTm("tm_datdoc")).ToShortDateString, 0, "S"})
          Next
          dttControp.AcceptChanges()


          '--- Gestione conti delle date di competenza economica ---
          If (bGestDatecomp = True And (Not (NTSCStr(dtrTm("tm_flscdb")) = "S"))) Or (strPrgParent = "BNPAPNPA") Then
            '----------------------------------------------------------------
            'TM_FLSCDB serve ad indiare che la registrazione generata dal documento
            'è stata generata come "scengona DDT brancia fattura".
            'In questo caso tutte le date di inizio fine competenza è stato 
            'ricopiato il valore della data del documento. In questo modo 
            'sulla scheda scritture le regole vengono applicate rapidamente
            '----------------------------------------------------------------               
            If (NTSCStr(dtrTm("xx_raggr")) = "S") And (Not dttTmOrig Is Nothing) Then
              ' Grouped documents load their detail from dttTmOrig via xx_dtttm; all others load
              ' it by type, year, series and number.
              If Not oCldPnfa.GetDettaglioContropRagg(strDittaCorrente, _
                   NTSCInt(dtrTm("xx_dtttm")), dttTmOrig, dttContrpRighe) Then Return False
            Else
              If Not oCldPnfa.GetDettaglioControp(strDittaCorrente, dtrTm("tm_tipork").ToString, _
                   NTSCInt(dtrTm("tm_anno")), dtrTm("tm_serie").ToString, NTSCInt(dtrTm("tm_numdoc")), _
                   dttContrpRighe, bGestDatecomp) Then Return False
            End If

            nConteggio = 0
            dImportoTest = 0
            dImportovTest = 0

            ' A document with no detail lines cannot be split into counter-accounts, so the method
            ' logs and stops.
            If dttContrpRighe.Rows.Count = 0 Then
              LogWrite(oApp.Tr(Me, 128770861152364000, _
                  "Operazione interrotta in fase di determinazione castelletto contropartite per il documento|" & strEstremidoc & "|. Non sono state trovate righe di contropartite"), True)
              Return False
            End If

            ' Sums valore and valorev per account, so each total can be compared with the header's
            ' rounded per-account amounts.
            cltGroupBy.NTSGroupBy(dttContrpRighe, dttContropRighePrima, _
                  "mm_controp, sum(valore) as valore, sum(valorev) as valorev", , "mm_controp")

            For Each dtrGroup In dttContropRighePrima.Rows
              '----------------------------------------------------------
              '-modifica fatta per bug RGRUPPIN/11127 che trascura gli
              'arrotondamenti e per bug BGUIBCEL 9530/001-13759
              '---------------------------------------------------------
              nConteggio = 1
              ' Searches header slots 1 to 20 for the group's account; account 0 never matches,
              ' and a group whose account is not in the header is left unadjusted.
              While nConteggio <= 20
                If NTSCInt(dtrGroup("mm_controp")) = NTSCInt(dtrTm("tm_ccontr_" & nConteggio.ToString)) And _
                    Not NTSCInt(dtrGroup("mm_controp")) = 0 Then

                  ' A rounding gap is absorbed by the account's largest detail line. Example:
                  ' header 100.00 against a detail sum of 99.99 gives +0.01 on that line.
                  If NTSCDec(dtrGroup("valore")) <> ArrDbl(NTSCDec(dtrTm("tm_impcont_" & nConteggio.ToString)), oCldPnfa.TrovaNdec()) Or _
                      NTSCDec(dtrGroup("valorev")) <> ArrDbl(NTSCDec(dtrTm("tm_impcontv_" & nConteggio.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))) Then

                        dImportoTest = ArrDbl(NTSCDec(dtrTm("tm_impcont_" & nConteggio.ToString)), oCldPnfa.TrovaNdec) - _
                                   NTSCDec(dtrGroup("valore"))

                        dImportovTest = ArrDbl(NTSCDec(dtrTm("tm_impcontv_" & nConteggio.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))) - _
                                   NTSCDec(dtrGroup("valorev"))

                        ' Rows are sorted by valore descending, so element 0 is the largest line
                        ' of this account.
                        dtrControp2 = dttContrpRighe.Select("mm_controp = " & dtrGroup("mm_controp").ToString, "valore DESC")(0)

                        dtrControp2("valore") = NTSCDec(dtrControp2("valore")) + dImportoTest
                        dtrControp2("valorev") = NTSCDec(dtrControp2("valorev")) + dImportovTest

                    End If
                  Exit While
                End If
                nConteggio += 1
              End While
            Next
            dttContropRighePrima.Clear()

            nConteggio = 0
            dImportoTest = 0
            dImportovTest = 0

            For Each dtrControp In dttContrpRighe.Rows

              ' A line is kept if it has an amount. A zero-amount line is also kept when it has an
              ' account and the document total (local plus foreign) rounds to zero, so zero-value
              ' documents still carry their accounts.
              If Not NTSCDec(dtrControp("valore")) = 0 Or _
                  Not NTSCDec(dtrControp("valorev")) = 0 Or _
                  (Not NTSCDec(dtrControp("mm_controp")) = 0 And _
                  ArrDbl((NTSCDec(dtrTm("tm_totdoc")) + NTSCDec(dtrTm("tm_totdocv"))), oCldPnfa.TrovaNdec) = 0) Then
                nConteggio += 1

                ' Leaving more than nMaxControp slots would index past the prebuilt rows, so the
                ' method logs and fails instead.
                If nConteggio > nMaxControp Then
                    LogWrite(oApp.Tr(Me, 128770872186286000, _
                        "Operazione interrotta in fase di determinazione castelletto contropartite per il documento|" & strEstremidoc & "|. Sono state trovate oltre |" & nMaxControp & "| righe di contropartite/date competenza economica"), True)
                  dttContrpRighe.Clear()
                  Return False
                End If

                If nConteggio > 1 Then
                  ' Only a line matching the account of the slot just filled is merged. The same
                  ' account after a different one opens a new slot. Lines with an_accperi "S" or
                  ' "D" are never merged, so their own dates survive.
                  If (NTSCInt(dttControp.Rows(nConteggio - 1)("lControp")) = NTSCInt(dtrControp("mm_controp")) And _
                                          Not dtrControp("an_accperi").ToString = "S" And _
                                          Not dtrControp("an_accperi").ToString = "D") Then
                    ' Steps back to the previous slot and adds this line's amounts to it.
                    nConteggio -= 1
                    dttControp.Rows(nConteggio)("dImporto") = ArrDbl(NTSCDec(dttControp.Rows(nConteggio)("dImporto")) + NTSCDec(dtrControp("valore")), oCldPnfa.TrovaNdec)
                    dttControp.Rows(nConteggio)("dImpVal") = ArrDbl(NTSCDec(dttControp.Rows(nConteggio)("dImpVal")) + NTSCDec(dtrControp("valorev")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                  Else

                    dttControp.Rows(nConteggio)("lControp") = dtrControp("mm_controp")
                    dttControp.Rows(nConteggio)("dImporto") = ArrDbl(NTSCDec(dtrControp("valore")), oCldPnfa.TrovaNdec)
                    dttControp.Rows(nConteggio)("dImpVal") = ArrDbl(NTSCDec(dtrControp("valorev")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                    dttControp.Rows(nConteggio)("dIvaInded") = 0
                    dttControp.Rows(nConteggio)("dIvaIndedVal") = 0
                    ' Only an_accperi "S" or "D" lines use their own competence dates; all others
                    ' get the document date.
                    dttControp.Rows(nConteggio)("strDtIniz") = IIf(dtrControp("an_accperi").ToString = "S" Or dtrControp("an_accperi").ToString = "D", _
                      CStr(dtrControp("mm_datini")), CStr(dtrTm("tm_datdoc")))
                      dttControp.Rows(nConteggio)("strDtFin") = IIf(dtrControp("an_accperi").ToString = "S" Or dtrControp("an_accperi").ToString = "D", _
                      CStr(dtrControp("mm_datfin")), CStr(dtrTm("tm_datdoc")))
                    ' The "Orig" columns always keep the detail line's dates, whatever was chosen
                    ' for strDtIniz/strDtFin.
                    dttControp.Rows(nConteggio)("strDtInizOrig") = CStr(dtrControp("mm_datini"))
                    dttControp.Rows(nConteggio)("strDtFinOrig") = CStr(dtrControp("mm_datfin"))
                  End If
                Else
                  dttControp.Rows(nConteggio)("lControp") = dtrControp("mm_controp")
                  dttControp.Rows(nConteggio)("dImporto") = ArrDbl(NTSCDec(dtrControp("valore")), oCldPnfa.TrovaNdec)
                  dttControp.Rows(nConteggio)("dImpVal") = ArrDbl(NTSCDec(dtrControp("valorev")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                  dttControp.Rows(nConteggio)("dIvaInded") = 0
                  dttControp.Rows(nConteggio)("dIvaIndedVal") = 0
                  dttControp.Rows(nConteggio)("strDtIniz") = IIf(dtrControp("an_accperi").ToString = "S" Or dtrControp("an_accperi").ToString = "D", _
                    CStr(dtrControp("mm_datini")), CStr(dtrTm("tm_datdoc")))
                  dttControp.Rows(nConteggio)("strDtFin") = IIf(dtrControp("an_accperi").ToString = "S" Or dtrControp("an_accperi").ToString = "D", _
                    CStr(dtrControp("mm_datfin")), CStr(dtrTm("tm_datdoc")))
                  dttControp.Rows(nConteggio)("strDtInizOrig") = CStr(dtrControp("mm_datini"))
                  dttControp.Rows(nConteggio)("strDtFinOrig") = CStr(dtrControp("mm_datfin"))
                End If
                ' Running totals of the kept lines, later compared with the header totals.
                dImportoTest = ArrDbl(dImportoTest + NTSCDec(dtrControp("valore")), oCldPnfa.TrovaNdec)
                dImportovTest = ArrDbl(dImportovTest + NTSCDec(dtrControp("valorev")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
              End If
            Next

            dttContrpRighe.Clear()

            dImpCmpSuTesta = 0
            dImpValCmpSuTesta = 0

            ' Under "BNPAPNPA" the expected total is tm_compens + tm_nonsogg + tm_totaccscal, and
            ' only the local amount is reconciled.
            If strPrgParent = "BNPAPNPA" Then
              dImpCmpSuTesta = ArrDbl(NTSCDec(dtrTm("tm_compens")) + NTSCDec(dtrTm("tm_nonsogg")) + NTSCDec(dtrTm("tm_totaccscal")), oCldPnfa.TrovaNdec)
              ' Any difference goes into the last filled slot. Example: expected 300.00, running
              ' 299.98, last slot 50.00 gives 300.00 - (299.98 - 50.00) = 50.02.
              If Not dImportoTest = dImpCmpSuTesta Then dttControp.Rows(nConteggio)("dImporto") = ArrDbl(dImpCmpSuTesta - (dImportoTest - NTSCDec(dttControp.Rows(nConteggio)("dImporto"))), oCldPnfa.TrovaNdec)
            Else
              ' Otherwise the expected totals are the sums of the 20 rounded header amounts, in
              ' local and in foreign currency.
              For nIndice = 1 To 20
                dImpCmpSuTesta = dImpCmpSuTesta + ArrDbl(NTSCDec(dtrTm("tm_impcont_" & nIndice.ToString)), oCldPnfa.TrovaNdec)
                dImpValCmpSuTesta = dImpValCmpSuTesta + ArrDbl(NTSCDec(dtrTm("tm_impcontv_" & nIndice.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
              Next
              ' Same last-slot correction as above, done separately for local and foreign amounts.
              If Not dImportoTest = dImpCmpSuTesta Then dttControp.Rows(nConteggio)("dImporto") = ArrDbl(dImpCmpSuTesta - (dImportoTest - NTSCDec(dttControp.Rows(nConteggio)("dImporto"))), oCldPnfa.TrovaNdec)
              If Not dImportovTest = dImpValCmpSuTesta Then dttControp.Rows(nConteggio)("dImpVal") = ArrDbl(dImpValCmpSuTesta - (dImportovTest - NTSCDec(dttControp.Rows(nConteggio)("dImpVal"))), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            End If

          Else
            '---------------------------------------------------------------------------------
            'Se si è scelto di non gestire le date di inizio e fine competenza allora
            'non importa impostarle e le contropartite verranno riportate indipendentemente.
            'Così un conto può essere contabilizzato più volte.
            '---------------------------------------------------------------------------------
            If bGestDatecomp Then
                ' Reaching here with bGestDatecomp set means tm_flscdb is "S", so the detail dates
                ' are ignored and a notice is logged.
                LogWrite(oApp.Tr(Me, 128770865121094000, _
                    "Nel documento |" & strEstremidoc & "| si sono forzati i totali mediante la funzione 'sblocca castelletti'." & vbCrLf & _
                    "Non sarà possibile, per questo documento, riportare in contabilità le date di inizio/fine competenza economica"), True)
            End If
            nIndice = 0

            ' Copies header slots 1 to 20 into consecutive table slots from 1, using the same keep
            ' rule as the detail path. Every date column gets the document date, so no two slots
            ' share dates and no merging is attempted.
            For nConteggio = 1 To 20
              If Not ArrDbl(NTSCDec(dtrTm("tm_impcont_" & nConteggio.ToString)), oCldPnfa.TrovaNdec) = 0 Or _
                  Not ArrDbl(NTSCDec(dtrTm("tm_impcontv_" & nConteggio.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))) = 0 Or _
                  (Not NTSCInt(dtrTm("tm_ccontr_" & nConteggio.ToString)) = 0 And _
                  ArrDbl((NTSCDec(dtrTm("tm_totdoc")) + NTSCDec(dtrTm("tm_totdocv"))), oCldPnfa.TrovaNdec) = 0) Then
                nIndice += 1
                dttControp.Rows(nIndice)("lControp") = NTSCInt(dtrTm("tm_ccontr_" & nConteggio.ToString))
                dttControp.Rows(nIndice)("dImporto") = ArrDbl(NTSCDec(dtrTm("tm_impcont_" & nConteggio.ToString)), oCldPnfa.TrovaNdec)
                dttControp.Rows(nIndice)("dImpVal") = ArrDbl(NTSCDec(dtrTm("tm_impcontv_" & nConteggio.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                dttControp.Rows(nIndice)("dIvaInded") = 0
                dttControp.Rows(nIndice)("dIvaIndedVal") = 0
                dttControp.Rows(nIndice)("strDtIniz") = NTSCDate(dtrTm("tm_datdoc")).ToShortDateString
                dttControp.Rows(nIndice)("strDtFin") = NTSCDate(dtrTm("tm_datdoc")).ToShortDateString
                dttControp.Rows(nIndice)("strDtInizOrig") = NTSCDate(dtrTm("tm_datdoc")).ToShortDateString
                dttControp.Rows(nIndice)("strDtFinOrig") = NTSCDate(dtrTm("tm_datdoc")).ToShortDateString
              End If
            Next
          End If

          'Caso analitica ripartita
          If bGirocontoIvaIndedRipartito Then
            ' Runs after both fill paths, on the finished table.
            oCldPnfa.AggSottocontiIvaInded(strDittaCorrente, dttControp)
          End If

          Return True

      Catch ex As Exception
          ' The caller's setting decides whether the error propagates as an exception or is
          ' reported as a remote event.
          If GestErrorCallThrow() Then
              Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
          Else
              ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
          End If
      Finally
          ' Runs on every exit, including the early Return False cases, so the table never carries
          ' pending row changes and the detail rows are released.
          dttControp.AcceptChanges()
          dttContrpRighe.Clear()
      End Try
  End Function


	''' <summary>
	''' Fills the first slot from index 1 whose account is 0 with the given account, amounts and
	''' dates. Any other parent program returns True without touching the table.
	''' </summary>
	Public Overridable Function ParcellazAddControp(ByVal lConto As Integer, ByVal dImporto As Decimal, ByVal dImpVal As Decimal, ByVal strDatIni As String, ByVal strDatFin As String, ByVal strDatIniOrig As String, ByVal strDatFinOrig As String) As Boolean
		Dim lIndice As Integer

		lIndice = 1
    
		Try


				' Only the "BNPAPNPA" flow adds slots here.
				If Not strPrgParent = "BNPAPNPA" Then
					Return True
				End If

		' Stops at the first slot with account 0. If no free slot is left, indexing past the last
		' row raises an exception that goes to the handler below.
		While Not NTSCInt(dttControp.Rows(lIndice)("lControp")) = 0
			lIndice = lIndice + 1
		End While

		dttControp.Rows(lIndice)("lControp") = lConto
		dttControp.Rows(lIndice)("dImporto") = dImporto
		dttControp.Rows(lIndice)("dImpVal") = dImpVal
		dttControp.Rows(lIndice)("dIvaInded") = 0
		dttControp.Rows(lIndice)("dIvaIndedVal") = 0
		dttControp.Rows(lIndice)("strDtIniz") = strDatIni
		dttControp.Rows(lIndice)("strDtFin") = strDatFin
		dttControp.Rows(lIndice)("strDtInizOrig") = strDatIniOrig
		dttControp.Rows(lIndice)("strDtFinOrig") = strDatFinOrig
    dttControp.AcceptChanges()
		Return True

    Catch ex As Exception
        If GestErrorCallThrow() Then
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        Else
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
        End If
    End Try
	End Function


	Public Overridable Function ScriviRiga1000(ByRef dtrTm As DataRow) As Boolean
    
		Try
        ' Forwards to the two-argument overload, passing Nothing as the second argument.
        Return ScriviRiga1000(dtrTm, Nothing)
    
		Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
      End If
    End Try
	End Function


End Class
