' Posts the collection of a sales or purchase document to the general ledger as journal rows.
' ScriviRiga24000 chooses the ledger account, the amount and the cash or rounding counterpart from
' the document row. It writes the main collection row, an optional second row for the second
' payment, and the analytic-accounting rows where they apply. It then updates partial due dates
' for delivery notes. All of it relies on state held by the object, such as lNumreg, lRiga,
' lContoPrimaRiga, strEstremidoc and the account fields below, which must be set before it is
' called.
Option Strict Off
Option Explicit On

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN
  
    ' Proprieta locali all'oggetto.
    Public lConabat As Integer
    ''' <summary>
    ''' Counterpart accounts for a rounding or discount row when nothing was paid: lConabpa is used
    ''' when tm_abbuono is positive and lConabat otherwise, for every document type not in the
    ''' K/J/L/( group.
    ''' </summary>
    Public lConabpa As Integer
    ''' <summary>
    ''' Cash counterpart used instead of lConcas or lConcas2 for types K, J, L, M and ( when no
    ''' specific cash code is set on the row.
    ''' </summary>
    Public lAconcas As Integer
    ''' <summary>
    ''' Rounding counterparts for types K, J, L and (: lAconabat when tm_abbuono is positive,
    ''' lAconabpa otherwise.
    ''' </summary>
    Public lAconabat As Integer
    Public lAconabpa As Integer

#Region "Scrittura righe"
  ''' <summary>
  ''' Returns True when there is nothing to write or every write succeeded. Returns False after
  ''' logging the first failing step.
  ''' </summary>
  Public Overridable Function ScriviRiga24000(ByRef dtrTm As DataRow) As Boolean
    Dim lConto As Integer
    Dim bRes As Boolean
    Dim dblTotDoc As Decimal = 0, dblTotDocV As Decimal = 0
    Dim strDADesdoc As String = " "
    Dim strPcosto As String = ""
    Dim strDACont As String = ""
    Dim lContoCassa As Integer = 0
    Dim dblTotImpon As Decimal = 0, dblTotImpos As Decimal = 0
    Dim strDADocfisc As String = " "
    Dim dtTemp As New DataTable
    Try
      ' Without the purchased modules the row is skipped as a success, so the caller goes on with
      ' the next document.
      If bModuliAcquistati = False Then
        ' Mi devo fermare se l'utente non ha moduli acquistati
        Return True
      End If
      ' Stesso conferito : vai a credito
      If CLN__STD.NTSCInt(dtrTm("tm_conto")) <> lContoPrimaRiga _
      Or ( _
          dtrTm("tm_tipork").ToString = "F" _
        And CLN__STD.NTSCDec(dtrTm("tm_pagato")) = 0 _
        And CLN__STD.NTSCDec(dtrTm("tm_pagato2")) = 0 _
      ) Then
        ' The account differs from the first row's, or this is an F document with nothing paid, so
        ' only the rounding amount goes to the first-row account, rounded to the decimals of
        ' currency 0 and of the document currency.
        lConto = lContoPrimaRiga
        dblTotDoc = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_abbuono")), oCldPnfa.TrovaNdec(0))
        dblTotDocV = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_abbuonov")), oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm("tm_valuta"))))
      Else
        ' Example: pagato 100, pagato2 20, abbuono 0.50, resto 10 gives a total of 100 + 20 + 0.50
        ' - 10 = 110.50. The foreign-currency total uses only pagatov and abbuonov.
        lConto = CLN__STD.NTSCInt(dtrTm("tm_conto"))
        ' Totale documento 
        dblTotDoc = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_pagato")) + CLN__STD.NTSCDec(dtrTm("tm_pagato2")) + CLN__STD.NTSCDec(dtrTm("tm_abbuono")) - CLN__STD.NTSCDec(dtrTm("tm_resto")), oCldPnfa.TrovaNdec(0))
        dblTotDocV = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_pagatov")) + CLN__STD.NTSCDec(dtrTm("tm_abbuonov")), oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm("tm_valuta"))))
      End If

      strDADesdoc = " "
      strDACont = strDAContoinc
      ' Se son compilati campi ad hoc devo inserirli 
      If CLN__STD.NTSCInt(dtrTm("tb_concassp")) > 0 Then
        ' The counterpart is chosen in this order: tb_concassp, then tb_concassp2 (only if the
        ' column exists), then the default cash account for the document type.
        lContoCassa = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, CLN__STD.NTSCInt(dtrTm("tb_concassp")))
      ElseIf dtrTm.Table.Columns.Contains("tb_concassp2") AndAlso CLN__STD.NTSCInt(dtrTm("tb_concassp2")) > 0 Then
        lContoCassa = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, CLN__STD.NTSCInt(dtrTm("tb_concassp2")))
      Else
        ' K, J, L, M and ( take the lAconcas cash account. Every other type takes lConcas.
        If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" _
                Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "M" _
                Or dtrTm("tm_tipork").ToString = "(" Then
          lContoCassa = lAconcas
        Else
          lContoCassa = lConcas
          ' Only when called from BNPAPNPA can a tb_codcovg code replace the default cash account.
          If strPrgParent = "BNPAPNPA" Then
            If CLN__STD.NTSCInt(dtrTm("tb_codcovg")) > 0 Then
              lContoCassa = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, CLN__STD.NTSCInt(dtrTm("tb_codcovg")))
            End If
          End If
        End If
      End If

      ' When both payments round to zero, the row carries only a rounding amount. The counterpart
      ' becomes a rounding account chosen by the sign of tm_abbuono. M is not in this group, so M
      ' documents use the lConabpa/lConabat pair.
      If CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_pagato")), oCldPnfa.TrovaNdec(0)) = 0 _
      And CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_pagato2")), oCldPnfa.TrovaNdec(0)) = 0 Then
        If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" _
          Or dtrTm("tm_tipork").ToString = "L" _
          Or dtrTm("tm_tipork").ToString = "(" Then
          If CLN__STD.NTSCDec(dtrTm("tm_abbuono")) > 0 Then
            lContoCassa = lAconabat
          Else
            lContoCassa = lAconabpa
          End If
        Else
          If CLN__STD.NTSCDec(dtrTm("tm_abbuono")) > 0 Then
            lContoCassa = lConabpa
          Else
            lContoCassa = lConabat
          End If
        End If
      End If

      ' The VAT fields are zeroed, so Wripn writes a plain financial row with no VAT register,
      ' protocol or VAT code.
      dblTotImpon = 0
      dblTotImpos = 0
      lNumprot = 0
      nNregiva = 0
      strDADocfisc = " "
      nCodIva = 0

    ' Scrivo la prima riga :  Conto
      If ((ModuliDittaDitt(strDittaCorrente) And 1) <> 0 _
      Or (ModuliExtDittaDitt(strDittaCorrente) And 1024) <> 0 _
      Or bForzaCG = True) _
      And (dblTotDoc <> 0 _
      Or dblTotDocV <> 0 _
      Or dblTotImpon <> 0 _
      Or dblTotDocV <> 0) Then
        ' Leggo l'anagrafica conto per controllare che non sia di tipo partite 
        oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtTemp)
        ' The account record is needed below for its an_partite, an_scaden and an_flci flags, so a
        ' missing account stops the document.
        If dtTemp.Rows.Count = 0 Then
          LogWrite(oApp.Tr(Me, 128772052031186000, "(24000) Operazione interrotta elaborando il documento |" & strEstremidoc & _
                           "|. Conto intestatario del documento inesistente"), True)
          Return False
        End If
        ' Only the substituted first-row account is checked. An account managed with due dates
        ' cannot take the collection, because no matching open item would be closed.
        If lConto <> CLN__STD.NTSCInt(dtrTm("tm_conto")) Then
          ' Se è uguale a quello di riga allora posso continuare,
          ' vuol dire che era il documento Nota Credito
          ' con pagamento in banca
          If dtTemp.Rows(0).Item("an_scaden").ToString = "S" Then
            ' Non posso proseguire ! é un conto partite!
            LogWrite(oApp.Tr(Me, 128772052087190000, "(24000) Operazione interrotta elaborando il documento |" & strEstremidoc & _
                             "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True)
            Return False
          End If
        End If
        ' No row is written when both totals are zero. lRiga then stays unchanged.
        If dblTotDoc <> 0 _
        Or dblTotDocV <> 0 Then
          nWriPnTipologia = 0
          bWripnIncassato = True
24000:    bRes = Wripn(24000, dtrTm, strDatreg, lNumreg, lRiga, lConto _
          , dtTemp.Rows(0).Item("an_partite").ToString, dtTemp.Rows(0).Item("an_scaden").ToString _
          , strDADesdoc, nCausale _
          , dblTotDoc, strDACont _
          , nNregiva _
          , strDADocfisc, nCodIva _
          , dblTotImpon, lNumprot _
          , dblTotDocV, dblTotImpos _
          , lContoCassa, "", "", " ", lRigaiva)
          If bRes = False Then
            LogWrite(oApp.Tr(Me, 128772053243774000, "(24000) Operazione interrotta " & _
                             "elaborando il documento |" & strEstremidoc & "|."), True)
            Return False
          End If
          ' 
          'Gestione CA2
          ' 
          If CLN__STD.NTSCStr(dtTemp.Rows(0).Item("an_flci")).Trim <> "" _
          And bCa2 = True Then
            ' The analytic rows are written against the same lNumreg and lRiga as the ledger row,
            ' before lRiga moves on.
            If WriPriana2(24000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) = False Then
              LogWrite(oApp.Tr(Me, 129278288151406250, "(24000) Operazione interrotta" & _
                               " elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
              Return False
            End If
          End If

          ' Advances the row counter, so the second-payment row gets the next number.
          lRiga = lRiga + 1
        End If
        ' The second payment gets its own row with its own cash account, but only when the
        ' document's own account is in use.
        If CLN__STD.NTSCDec(dtrTm("tm_pagato2")) <> 0 _
        And CLN__STD.NTSCInt(dtrTm("tm_conto")) <> lContoPrimaRiga Then
          ' bModuliAcquistati is always True at this point because of the early return. The skip
          ' therefore depends only on type F having a first payment or a rounding amount.
          If dtrTm("tm_tipork").ToString = "F" _
          And bModuliAcquistati = True _
          And (CLN__STD.NTSCDec(dtrTm("tm_pagato")) <> 0 _
          Or CLN__STD.NTSCDec(dtrTm("tm_abbuono")) <> 0) Then
            ' Se é un mov. 2006 non spalmo i nuovi incassi in magazzino
          Else
            If dtrTm.Table.Columns.Contains("tb_concassp2") AndAlso CLN__STD.NTSCInt(dtrTm("tb_concassp2")) > 0 Then
              lContoCassa = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, CLN__STD.NTSCInt(dtrTm("tb_concassp2")))
            Else
              If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" _
              Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "M" _
              Or dtrTm("tm_tipork").ToString = "(" Then
                lContoCassa = lAconcas
              Else
                lContoCassa = lConcas2
              End If
            End If

            ' The amount is pagato2 alone in currency 0. The foreign-currency amount is forced to
            ' zero.
            dblTotDoc = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_pagato2")), oCldPnfa.TrovaNdec(0))
            dblTotDocV = 0
            nWriPnTipologia = 0
            bWripnIncassato = True
24001:      bRes = Wripn(24001, dtrTm, strDatreg, lNumreg, lRiga, lConto _
              , dtTemp.Rows(0).Item("an_partite").ToString, dtTemp.Rows(0).Item("an_scaden").ToString _
              , strDADesdoc, nCausale _
              , dblTotDoc, strDACont _
              , nNregiva _
              , strDADocfisc, nCodIva _
              , dblTotImpon, lNumprot _
              , dblTotDocV, dblTotImpos _
              , lContoCassa, "", "", " ", lRigaiva)
            If bRes = False Then
              LogWrite(oApp.Tr(Me, 129587336442880859, "(24001) Operazione interrotta " & _
                               "elaborando il documento |" & strEstremidoc & "|."), True)
              Return False
            End If
            ' 
            'Gestione CA2
            ' 
            If CLN__STD.NTSCStr(dtTemp.Rows(0).Item("an_flci")).Trim <> "" _
            And bCa2 = True Then
              If WriPriana2(24001, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) = False Then
                LogWrite(oApp.Tr(Me, 129587336550185546, "(24001) Operazione interrotta" & _
                                 " elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                Return False
              End If
            End If
          End If
        End If
      End If
      ' Gestisco le scadenze parziali
      If CLN__STD.NTSCStr(dtrTm("tm_tipork")) = "B" _
      And bContIncDDT Then
        ' Only for B documents, and only when DDT collections are accounted, are the partial due
        ' dates updated with mode "A" against the registration just written.
        bRes = AggScaden(dtrTm, strDatreg, lNumreg, nCausale _
            , strDatdoc, lNumdoc, strAlfdoc, nAnnpar, strAlfpar, lNumpar _
            , "A")
        If bRes = False Then
          LogWrite(oApp.Tr(Me, 129201184824628907, "(24000) Operazione interrotta " & _
                           "elaborando le scadenze del documento |" & strEstremidoc & "|."), True)
          Return False
        End If
      End If

      Return True
    Catch ex As Exception
      ' GestErrorCallThrow decides whether the error is rethrown as NTSException or raised as a
      ' remote event, with False returned.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Return False
      End If
    Finally
      ' Runs on every exit path, including the early returns, and empties the account table read
      ' above.
      dtTemp.Clear()
    End Try
  End Function
    ''' <summary>
    ''' Keeps the one-argument signature by calling the two-argument overload with Nothing as the
    ''' second argument.
    ''' </summary>
    Public Overridable Function ScriviRiga25000(ByRef dtrTm As DataRow) As Boolean
        Try
            Return ScriviRiga25000(dtrTm, Nothing)
        Catch ex As Exception
            ' When the error is raised as an event instead of thrown, no Return runs, so the
            ' function yields the default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

#End Region
End Class
