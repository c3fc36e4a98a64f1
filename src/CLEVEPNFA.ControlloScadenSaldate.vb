' Checks whether a document whose instalments already have settlements can still be re-posted, and
' tags each instalment in the caller's table with what the re-posting must do with it.
' GetTabcivaRow copies one TABCIVA row, chosen by code, out of the shared dsTabciva set into a new
' table with the same schema. CheckForzaContabConScadenUpd first adds three scratch columns to the
' instalment table. It then classifies each row against the header's registrations in tm_numrgin
' and tm_numregom and against the prima nota behind each settlement, and finally compares settled
' totals with the document's net amount. The fields lConEff and bGiroEffettiNoChisCli must be set
' before that call, because both steer the classification.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLDatman
Imports SytaVan.CLE__APP
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Partial Public Class CLEVEPNFA
  Inherits CLE__BASN
#Const Active = True

  ''' <summary>
  ''' Account code used to spot effect postings: a settlement registration counts as an effect
  ''' transfer when its second prima nota line is on this account, and instalments are looked up
  ''' under it.
  ''' </summary>
  Public lConEff As Integer
  ''' <summary>
  ''' When True, unsettled debit instalments with sc_fldis 'S', distinta number 0 and sc_tippaga 1
  ''' or 2 are also examined, and they can count as settled in the totals.
  ''' </summary>
  Public bGiroEffettiNoChisCli As Boolean

  ''' <summary>
  ''' Returns True whenever no exception occurs, even with no match; in that case dttOut has the
  ''' columns but no rows. If the error is raised as a remote event instead of thrown, the function
  ''' ends with the default value False.
  ''' </summary>
  Public Overridable Function GetTabcivaRow(ByVal nCodiva As Integer, ByRef dttOut As DataTable) As Boolean
    Dim dtrGiva As DataRow() = Nothing

    Try
      dttOut = New DataTable()
      dttOut = dsTabciva.Tables("TABCIVA").Clone()

      ' The filter is built by concatenating the integer, so it is a numeric comparison; only the
      ' first matching row is copied and any duplicates are ignored.
      dtrGiva = dsTabciva.Tables("TABCIVA").Select("tb_codciva = " & nCodiva.ToString)
      If dtrGiva.Length > 0 Then
        dttOut.ImportRow(dtrGiva(0))
      End If
      Return True

    Catch ex As Exception

      If GestErrorCallThrow() Then
        Throw (New NTSException(GestError(ex, Me, ,
        oApp.InfoError)))
      Else
        ThrowRemoteEvent(New NTSEventArgs(,
        GestError(ex, Me, , oApp.InfoError)))
      End If

    End Try
  End Function


  ''' <summary>
  ''' True means re-posting may go ahead. A False that leaves strErr unchanged comes from a failed
  ''' data read, a settled instalment on a company without modules, or a SALD row when
  ''' bContabAncheConScadSald is False. strErr "10" means the settled totals exceed the document
  ''' amount.
  ''' </summary>
  Public Overridable Function CheckForzaContabConScadenUpd(ByRef dtrTm As DataRow, ByRef dttScadRielab As DataTable, ByVal bDelEffettiNoPres As Boolean, ByVal bContabAncheConScadSald As Boolean, ByRef strErr As String) As Boolean

    Dim dtrScad As DataRow
    Dim dttRiepImp As New DataTable
    Dim dttScadOld As New DataTable
    Dim bSaldata As Boolean = False
    Dim decTotImpPN As Decimal = Nothing 'importo pn
    Dim decTotImpPNV As Decimal = Nothing 'importo pn vuta
    Dim decTotImpSC As Decimal = Nothing 'importo scadenze
    Dim decTotImpSCV As Decimal = Nothing 'importo scadenze vuta
    Dim decImport As Decimal = Nothing  'importo scadenza analizzata
    Dim decImportV As Decimal = Nothing    'importo scadenza analizzata in valuta
    Try
      'prepariamo le 3 colonne dummy x contenere info d gestire fuori e richiamata funzione d aggiornamento giusta --
      'xx_tipo: la vr causale d aggiornamento (EFF(effetti), OMA (omaggi) (sconto merce) si cancella
      '         e si reinserisce) 
      'xx_operaz: contiene la vera operazione DEL x cancellazione , DELNOSORG x cancellazione
      '            ma NON va riscontabilizzato
      'xx_mantieni= S se NON va cancellato
      dttScadRielab.Columns.Add("xx_tipo", GetType(System.String))
      ' Columns.Add throws if a column with the same name already exists, so the table passed in
      ' must not already carry these scratch columns; the handler below would catch that error.
      dttScadRielab.Columns.Add("xx_operaz", GetType(System.String))
      dttScadRielab.Columns.Add("xx_mantieni", GetType(System.String))

      For Each dtrScad In dttScadRielab.Rows
        dtrScad("xx_tipo") = ""
        dtrScad("xx_operaz") = ""
        dtrScad("xx_mantieni") = "N"
      Next
      ' Leaves every row in Unchanged state after the seeding, so the initial values do not show
      ' up as pending row edits.
      dttScadRielab.AcceptChanges()
      If bDelEffettiNoPres Then
        ' Picks settled instalments, plus pending effects: marked for a distinta but with distinta
        ' number 0, unsettled, on the debit side, with sc_tippaga 1 or 2.
        Dim dtrPagati() As DataRow = dttScadRielab.Select("sc_flsaldato = 'S' OR (sc_fldis = 'S' AND" & _
                                                              " sc_numdist = 0 AND sc_flsaldato = 'N' AND" & _
                                                              " sc_darave = 'D' AND (sc_tippaga = 1 OR sc_tippaga = 2))")
        For Each dtrPagato As DataRow In dtrPagati
          If bModuliAcquistati Then
            If NTSCStr(dtrPagato("sc_flsaldato")) = "S" Then
              ' A settlement whose date and number equal the header's tm_datregin/tm_numrgin
              ' registration is tagged INC rather than treated as an outside settlement; a zero
              ' tm_numrgin disables this match.
              If NTSCInt(dtrTm("tm_numrgin")) <> 0 And _
                     NTSCDate(dtrPagato("sc_dtsaldato")) = NTSCDate(dtrTm("tm_datregin")) And _
                     NTSCInt(dtrPagato("sc_rgsaldato")) = NTSCInt(dtrTm("tm_numrgin")) Then
                dtrPagato("xx_tipo") = "INC"
              ElseIf NTSCInt(dtrTm("tm_numregom")) <> 0 And _
                  NTSCDate(dtrPagato("sc_dtsaldato")) = NTSCDate(dtrTm("tm_datregom")) And _
                  NTSCInt(dtrPagato("sc_rgsaldato")) = NTSCInt(dtrTm("tm_numregom")) Then
                dtrPagato("xx_tipo") = "OMA"
              Else
                ' Defaults to SALD; only the effect check below can replace it with a DEL;CG
                ' entry.
                dtrPagato("xx_operaz") = "SALD"
                If Not oCldPnfa.GetRegPrinot(strDittaCorrente, NTSCDate(dtrPagato("sc_dtsaldato")).ToShortDateString, NTSCInt(dtrPagato("sc_rgsaldato")), NTSCStr(dtrPagato("sc_integr")), dttRiepImp) Then
                  Return False
                End If
                ' Exactly two lines, with the customer account first and lConEff second, identify
                ' the settlement as a transfer to the effects account; any other shape stays SALD.
                If dttRiepImp.Rows.Count = 2 Then
                  If NTSCInt(dttRiepImp.Rows(0)("pn_conto")) = NTSCInt(dtrPagato("sc_conto")) And _
                     NTSCInt(dttRiepImp.Rows(1)("pn_conto")) = lConEff Then
                    dtrPagato("xx_tipo") = "EFF"
                    If Not oCldPnfa.GetScadenFattura(strDittaCorrente, lConEff, NTSCInt(dtrPagato("sc_annpar")), _
                                                 NTSCStr(dtrPagato("sc_alfpar")), NTSCInt(dtrPagato("sc_numpar")), _
                                                 False, NTSCStr(dtrPagato("sc_integr")), -1, dttScadOld, , 0, NTSCInt(dtrPagato("sc_numrata"))) Then
                      Return False
                    End If
                    If dttScadOld.Rows.Count > 0 Then
                      If NTSCStr(dttScadOld.Rows(0)("sc_flsaldato")) = "N" Then
                        ' The effect registration is marked for deletion only when its instalment
                        ' is still open and no line of the settlement registration has pn_fllg
                        ' 'S'. The value has the form DEL;CG;short date in the current
                        ' culture;number, for example ending in ;125 for registration 125.
                        If dttRiepImp.Select("pn_fllg = 'S'").Length = 0 Then
                          dtrPagato("xx_operaz") = "DEL;CG;" & _
                           NTSCDate(dttScadOld.Rows(0)("sc_datreg")).ToShortDateString & _
                           ";" & NTSCInt(dttScadOld.Rows(0)("sc_numreg")).ToString
                        End If
                      End If
                    End If
                    dttScadOld.Clear()
                  End If
                End If
              End If
            Else
              ' Pending effects are evaluated here only with this option on; otherwise they keep
              ' blank tags into the totals step.
              If bGiroEffettiNoChisCli Then
                ' Ma se è Gestione Effetti e utente NON vuole che venga chiuso al pagamento cliente
                If NTSCStr(dtrPagato("sc_fldis")) = "S" And _
                   NTSCInt(dtrPagato("sc_numdist")) = 0 And _
                   NTSCStr(dtrPagato("sc_darave")) = "D" And _
                  (NTSCInt(dtrPagato("sc_tippaga")) = 1 Or NTSCInt(dtrPagato("sc_tippaga")) = 2) Then
                  dtrPagato("xx_tipo") = "EFF"
                  If Not oCldPnfa.GetScadenFattura(strDittaCorrente, lConEff, NTSCInt(dtrPagato("sc_annpar")), _
                                                   NTSCStr(dtrPagato("sc_alfpar")), NTSCInt(dtrPagato("sc_numpar")), _
                                                   False, NTSCStr(dtrPagato("sc_integr")), -1, dttScadOld, , 0, NTSCInt(dtrPagato("sc_numrata"))) Then
                    Return False
                  End If
                  ' This reads the first instalment under the lConEff account, so dttScadOld must
                  ' be empty before each lookup; the Clear after each use keeps one instalment's
                  ' rows out of the next. Without such an instalment the row stays SALD.
                  If dttScadOld.Rows.Count > 0 AndAlso Not oCldPnfa.GetRegPrinot(strDittaCorrente, NTSCDate(dttScadOld.Rows(0)("sc_datreg")).ToShortDateString, NTSCInt(dttScadOld.Rows(0)("sc_numreg")), NTSCStr(dttScadOld.Rows(0)("sc_integr")), dttRiepImp) Then
                    Return False
                  End If
                  If dttScadOld.Rows.Count > 0 AndAlso _
                     NTSCStr(dttScadOld.Rows(0)("sc_flsaldato")) = "N" AndAlso _
                     dttRiepImp.Select("pn_fllg = 'S'").Length = 0 Then
                    dtrPagato("xx_operaz") = "DEL;CG;" & _
                     NTSCDate(dttScadOld.Rows(0)("sc_datreg")).ToShortDateString & _
                     ";" & NTSCInt(dttScadOld.Rows(0)("sc_numreg")).ToString
                  Else
                    dtrPagato("xx_operaz") = "SALD"
                  End If
                  dttScadOld.Clear()
                End If
              End If
            End If
          Else 'Aziende sono Standard, senza moduli acquistati
            ' Without bought modules, any settled instalment blocks the operation at once, while
            ' pending effects pass untouched.
            If NTSCStr(dtrPagato("sc_flsaldato")) = "S" Then
              Return False
            End If
          End If
        Next

        ' Reached only when bDelEffettiNoPres is True; with bContabAncheConScadSald False, a
        ' single settlement left as SALD is enough to refuse.
        If bContabAncheConScadSald = False Then
          Dim dtrSald_convincoli As DataRow()
          dtrSald_convincoli = dttScadRielab.Select("xx_operaz = 'SALD'")
          If dtrSald_convincoli.Length > 0 Then
            Return False
          End If
        End If
      End If

      If bContabAncheConScadSald Then
        ' Net amount to compare: document total less omaggi and abbuono, less the net paid (pagato
        ' + pagato2 - resto). The currency figure does not subtract payments. Example: tm_totdoc
        ' 1000 and tm_pagato 200, with the other fields 0, gives 800.
        decTotImpPN = NTSCDec(dtrTm("tm_totdoc")) - NTSCDec(dtrTm("tm_totomag")) - NTSCDec(dtrTm("tm_abbuono")) - _
                       (NTSCDec(dtrTm("tm_pagato")) + NTSCDec(dtrTm("tm_pagato2")) - NTSCDec(dtrTm("tm_resto")))
        decTotImpPNV = NTSCDec(dtrTm("tm_totdocv")) - NTSCDec(dtrTm("tm_totomagv")) - NTSCDec(dtrTm("tm_abbuonov"))
        ' For these four tm_tipork values the sign of the net amount is inverted, so the expected
        ' settled total is negative.
        If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "(" Then
          decTotImpPN = decTotImpPN * -1
          decTotImpPNV = decTotImpPNV * -1
        End If

        ' This pass runs over every row, not just the rows selected above, and derives INC and OMA
        ' again, so these tags are set even when bDelEffettiNoPres is False. INC and OMA rows
        ' enter neither total.
        For Each dtrScad In dttScadRielab.Rows
          If NTSCInt(dtrTm("tm_numrgin")) <> 0 And _
          NTSCDate(dtrScad("sc_dtsaldato")) = NTSCDate(dtrTm("tm_datregin")) And _
          NTSCInt(dtrScad("sc_rgsaldato")) = NTSCInt(dtrTm("tm_numrgin")) Then
            dtrScad("xx_tipo") = "INC"
          ElseIf NTSCInt(dtrTm("tm_numregom")) <> 0 And _
          NTSCDate(dtrScad("sc_dtsaldato")) = NTSCDate(dtrTm("tm_datregom")) And _
         NTSCInt(dtrScad("sc_rgsaldato")) = NTSCInt(dtrTm("tm_numregom")) Then
            dtrScad("xx_tipo") = "OMA"
          Else
            If NTSCStr(dtrScad("sc_flsaldato")) = "N" Then
              bSaldata = False
              ' An open instalment with a nonzero sc_codincdiff counts as settled.
              If NTSCInt(dtrScad("sc_codincdiff")) <> 0 Then
                bSaldata = True
              Else
                If bGiroEffettiNoChisCli Then
                  If NTSCStr(dtrScad("sc_fldis")) = "S" And _
                     NTSCInt(dtrScad("sc_numdist")) = 0 And _
                     NTSCStr(dtrScad("sc_darave")) = "D" And _
                    (NTSCInt(dtrScad("sc_tippaga")) = 1 Or NTSCInt(dtrScad("sc_tippaga")) = 2) Then
                    ' A pending effect counts as settled unless the first pass already marked its
                    ' effect registration for deletion.
                    If Not NTSCStr(dtrScad("xx_operaz")).StartsWith("DEL;CG") Then
                      bSaldata = True
                    End If
                  End If
                End If
              End If

            Else
              bSaldata = True
              ' A settled instalment whose effect registration is marked DEL;CG goes to the
              ' unsettled side and adds nothing to the settled totals.
              If NTSCStr(dtrScad("xx_operaz")).StartsWith("DEL;CG") Then
                bSaldata = False
              End If
            End If

            ' Settled rows add to the totals and become SALD, overwriting any earlier tag. Other
            ' rows keep their DEL;CG tag or, if untagged, get DEL;SC;.
            If bSaldata Then
              decTotImpSC += NTSCDec(dtrScad("sc_importo"))
              decTotImpSCV += NTSCDec(dtrScad("sc_impval"))
              dtrScad("xx_operaz") = "SALD"
            Else
              decImport += NTSCDec(dtrScad("sc_importo"))
              decImportV += NTSCDec(dtrScad("sc_impval"))
              If NTSCStr(dtrScad("xx_operaz")) = "" Then
                dtrScad("xx_operaz") = "DEL;SC;"
              Else
              End If
            End If
          End If
        Next
        'qua devo fare il confronto tra tm e scad
        If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "(" Then

          ' At this point decTotImpPN is negative after the earlier inversion. A positive settled
          ' total flips it back and fails when it exceeds it: PN -800 becomes 800, and SC 900
          ' fails. Otherwise negatives are compared: SC -900 fails against -800, while -500
          ' passes. A failure in either the local or the currency figures is enough.
          If decTotImpSC > 0 Then
            decTotImpPN = decTotImpPN * -1
            decTotImpPNV = decTotImpPNV * -1

            If decTotImpSC > decTotImpPN Or decTotImpSCV > decTotImpPNV Then
              strErr = "10"
              Return False
            End If
          Else
            If decTotImpSC < decTotImpPN Or decTotImpSCV < decTotImpPNV Then
              strErr = "10"
              Return False
            End If
          End If
        Else
          ' Mirror case: a negative settled total is compared with the negated net amount, so PN
          ' 800 becomes -800 and SC -900 fails. A non-negative total must not exceed PN, so SC 900
          ' against 800 fails with strErr "10".
          If decTotImpSC < 0 Then
            decTotImpPN = decTotImpPN * -1
            decTotImpPNV = decTotImpPNV * -1
            If decTotImpSC < decTotImpPN Or decTotImpSCV < decTotImpPNV Then
              strErr = "10"
              Return False
            End If
          Else

            If decTotImpSC > decTotImpPN Or decTotImpSCV > decTotImpPNV Then
              strErr = "10"
              Return False
            End If
          End If
        End If
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw (New NTSException(GestError(ex, Me, ,
        oApp.InfoError)))
      Else
        ThrowRemoteEvent(New NTSEventArgs(,
        GestError(ex, Me, , oApp.InfoError)))
      End If
    Finally
      ' Both local helper tables are emptied on every exit, including the early Return False
      ' paths.
      dttRiepImp.Clear()
      dttScadOld.Clear()
    End Try
  End Function

End Class
