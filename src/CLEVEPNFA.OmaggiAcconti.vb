' Posts the document-total and advance amounts of a sales/purchase document as journal lines
' through Wripn, each line identified by its own code (22000, 23000, 23500, 23600). Every writer
' resolves an account, loads it with GetContoPerWripn, and stops if the account is missing. It
' also stops if the account is managed by due dates while differing from the document's tm_conto.
' After a successful Wripn it may add analytical-accounting rows. The writers share class state:
' lRiga, lNumreg and the VAT fields lNumprot, nNregiva and nCodIva. Only ScriviRiga22000 keeps
' lRiga as it finds it; the others advance it before writing, so the call order fixes the line
' numbers.
Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN__STR

Partial Public Class CLEVEPNFA
  Inherits CLE__BASN

  ''' <summary>
  ''' String passed by ScriviRiga22000 to Wripn in the slot where ScriviRiga23000 passes
  ''' strDACassainc.
  ''' </summary>
  Public strDAContoom As String '117002
  ''' <summary>
  ''' Account used for the ScriviRiga22000/23000 lines when tm_tipork is anything other than K, J, L
  ''' or "(".
  ''' </summary>
  Public lConomag As Integer
  ''' <summary>
  ''' Account used instead of lConomag when tm_tipork is K, J, L or "(".
  ''' </summary>
  Public lAconomag As Integer


  Public Overridable Function ScriviRiga22000(ByRef dtrTm As DataRow) As Boolean
    Dim lConto As Integer = 0
    Dim strCF1 As String = " "
    Dim dImpo As Decimal = 0
    Dim dValu As Decimal = 0
    Dim strCodPagamento As String = ""
    Dim strCassaInc As String = ""
    Dim lTipoconto As Integer = 0
    Dim dImpoiva As Decimal = 0
    Dim dValuiva As Decimal = 0
    Dim strTiponreg As String = " "
    Dim bRet As Boolean = False
    Dim dtbConto As New DataTable

    ' Ricerco Conto intestatario del documento
    Try
      If bModuliAcquistati = False Then Return True
      lConto = NTSCInt(dtrTm("tm_conto"))
      ' The line always goes to lContoPrimaRiga. For example, tm_conto 100 and lContoPrimaRiga 200
      ' give lConto 200, and the check further down then compares 200 with 100.
      If lConto <> lContoPrimaRiga Then
        lConto = lContoPrimaRiga '210501
      End If
      strCF1 = " "

      ' The amount in the base currency uses the decimals TrovaNdec gives for currency 0. The
      ' foreign-currency amount uses the decimals of the document's tm_valuta.
      dImpo = ArrDbl(NTSCDec(dtrTm("tm_totomag")), oCldPnfa.TrovaNdec(0))
      dValu = ArrDbl(NTSCDec(dtrTm("tm_totomagv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))

      strCassaInc = strDAContoom

      ' The chosen account does not receive this line. It travels to Wripn as the extra account
      ' argument, while lConto stays the header account.
      If dtrTm("tm_tipork").ToString() = "K" Or dtrTm("tm_tipork").ToString() = "J" Or dtrTm("tm_tipork").ToString() = "L" Or dtrTm("tm_tipork").ToString() = "(" Then
        lTipoconto = lAconomag
      Else
        lTipoconto = lConomag
      End If

      ' lNumprot, nNregiva and nCodIva are class fields shared with other writers. They are zeroed
      ' here so that values left by an earlier VAT line are not handed to Wripn for this non-VAT
      ' line.
      dImpoiva = 0
      dValuiva = 0
      lNumprot = 0
      nNregiva = 0
      strTiponreg = " "
      nCodIva = 0

      ' Fills dtbConto with the account data; only row 0 is read afterwards, for an_partite,
      ' an_scaden and an_flci.
      Call oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtbConto)

      If dtbConto.Rows.Count = 0 Then
        LogWrite(oApp.Tr(Me, 128771985784022000 _
               , "(22000) Operazione interrotta elaborando il documento |" _
               & strEstremidoc & _
               "|. Conto intestatario del documento inesistente"), True) '204001 182060
        Return False
      End If
      ' The due-date check only applies when lConto was substituted for tm_conto. An account that
      ' is the document's own may be due-date managed.
      If lConto <> NTSCInt(dtrTm("tm_conto")) Then
        If dtbConto.Rows(0)("an_scaden").ToString() = "S" Then
          LogWrite(oApp.Tr(Me  _
                          , 128771985799310000 _
                          , "(22000) Operazione interrotta elaborando il documento |" _
                          & strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True) '145407
          Return False
        End If
      End If

22000:
      ' an_partite and an_scaden come from the looked-up account. dValu is the currency amount,
      ' and lRigaiva is passed through unchanged.
      bRet = Wripn(22000 _
                  , dtrTm _
                  , strDatreg _
                  , lNumreg _
                  , lRiga _
                  , lConto _
                  , dtbConto.Rows(0)("an_partite").ToString() _
                  , dtbConto.Rows(0)("an_scaden").ToString() _
                  , strCF1 _
                  , nCausale _
                  , dImpo _
                  , strCassaInc _
                  , nNregiva _
                  , strTiponreg _
                  , nCodIva _
                  , dImpoiva _
                  , lNumprot _
                  , dValu _
                  , dValuiva _
                  , lTipoconto _
                  , "" _
                  , "" _
                  , " " _
                  , lRigaiva)


      If bRet = False Then '204001
        LogWrite(oApp.Tr(Me, 128771986333610000 _
               , "(22000) Operazione interrotta elaborando il documento |" _
               & strEstremidoc & "|."), True)
        Return False
      End If

      ' Analytical rows are added only when the account has a non-blank an_flci and bCa2 is on.
      ' The same line code and lRiga are used, so those rows attach to the line just written.
      If NTSCStr(dtbConto.Rows(0)("an_flci")).Trim() <> "" And bCa2 = True Then '118001
        If Me.WriPriana2(22000 _
                         , dtrTm _
                         , lNumreg _
                         , lRiga _
                         , "1" _
                         , 0 _
                         , Nothing _
                         , 0) = False Then
          LogWrite(oApp.Tr(Me, 129278287396220703 _
                 , "(22000) Operazione interrotta elaborando la Contabilità analitica del documento |" _
                 & strEstremidoc & "|."), True) '204001 182060
          Return False
        End If
      End If

      Return True

    Catch Err As Exception
      ' GestErrorCallThrow decides whether the wrapped error is thrown to the caller or raised as
      ' a remote event. In the second case execution continues past the Try and the function
      ' returns False.
      If GestErrorCallThrow() Then
        Throw New SOLNONEXException(GestError(Err _
                                        , Me _
                                        , "" _
                                        , oApp.InfoError _
                                        , "" _
                                        , False))
      Else
        ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err _
                                                      , Me _
                                                      , "" _
                                                      , oApp.InfoError _
                                                      , "" _
                                                      , False)))
      End If
    Finally
      ' Runs on every exit, including the early Return paths, emptying the local account table.
      Call dtbConto.Clear()
    End Try
  End Function
  Public Overridable Function ScriviRiga23000(ByRef dtrTm As DataRow) As Boolean
    Dim lConto As Integer = 0
    Dim lConReale As Integer
    Dim strCF1 As String = " "
    Dim dImpo As Decimal = 0
    Dim dValu As Decimal = 0
    Dim strCodPagamento As String = ""
    Dim strCassaInc As String = ""
    Dim dImpoiva As Decimal = 0
    Dim dValuiva As Decimal = 0
    Dim strTiponreg As String = " "
    Dim bRet As Boolean = False
    Dim dtbConto As New DataTable

    ' Ricerco Conto intestatario del documento
    Try
      If bModuliAcquistati = False Then Return True

      ' Incremented before any check, so a failed attempt still leaves lRiga advanced.
      lRiga = lRiga + 1

      If dtrTm("tm_tipork").ToString() = "K" Or dtrTm("tm_tipork").ToString() = "J" Or dtrTm("tm_tipork").ToString() = "L" Or dtrTm("tm_tipork").ToString() = "(" Then
        lConto = lAconomag
      Else
        lConto = lConomag
      End If

      strCF1 = " " ' Codice cli/for
      dImpo = ArrDbl(NTSCDec(dtrTm("tm_totomag")), oCldPnfa.TrovaNdec(0))
      dValu = ArrDbl(NTSCDec(dtrTm("tm_totomagv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))

      ' Takes strDACassainc here, where ScriviRiga22000 uses strDAContoom.
      strCassaInc = Me.strDACassainc
      lConReale = NTSCInt(dtrTm("tm_conto"))

      dImpoiva = 0
      dValuiva = 0
      lNumprot = 0
      nNregiva = 0
      strTiponreg = " "
      nCodIva = 0

      Call oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtbConto)

      If dtbConto.Rows.Count = 0 Then
        LogWrite(oApp.Tr(Me, 128771987475062000 _
               , "(23000) Operazione interrotta elaborando il documento |" _
               & strEstremidoc & _
               "|. Conto 'Omaggi' indicato in 'Personalizzazione vendite' e/o 'Personalizzazione acquisti' inesistente"), True) '204001 182060
        Return False
      End If
      ' lConto is the configured account rather than the document's, so this check normally
      ' applies. The write stops if that account is due-date managed.
      If lConto <> NTSCInt(dtrTm("tm_conto")) Then
        If dtbConto.Rows(0)("an_scaden").ToString() = "S" Then
          LogWrite(oApp.Tr(Me  _
                          , 128771987460866000 _
                          , "(23000) Operazione interrotta elaborando il documento |" _
                          & strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True) '145407
          Return False
        End If
      End If

23000:
      bRet = Wripn(23000 _
                  , dtrTm _
                  , strDatreg _
                  , lNumreg _
                  , lRiga _
                  , lConto _
                  , dtbConto.Rows(0)("an_partite").ToString() _
                  , dtbConto.Rows(0)("an_scaden").ToString() _
                  , strCF1 _
                  , nCausale _
                  , dImpo _
                  , strCassaInc _
                  , nNregiva _
                  , strTiponreg _
                  , nCodIva _
                  , dImpoiva _
                  , lNumprot _
                  , dValu _
                  , dValuiva _
                  , lConReale _
                  , "" _
                  , "" _
                  , " " _
                  , lRigaiva)


      If bRet = False Then '204001
        LogWrite(oApp.Tr(Me, 128771987967554000 _
               , "(23000) Operazione interrotta elaborando il documento |" _
               & strEstremidoc & "|."), True)
        Return False
      End If

      If NTSCStr(dtbConto.Rows(0)("an_flci")).Trim() <> "" And bCa2 = True Then '118001
        ' Passes "7" where the other writers in this class pass "1".
        If Me.WriPriana2(23000 _
                         , dtrTm _
                         , lNumreg _
                         , lRiga _
                         , "7" _
                         , 0 _
                         , Nothing _
                         , 0) = False Then
          LogWrite(oApp.Tr(Me, 129278287544130859 _
                 , "(23000) Operazione interrotta elaborando la Contabilità analitica del documento |" _
                 & strEstremidoc & "|."), True) '204001 182060
          Return False
        End If
      End If

      ' Takes the last row currently in dttPN together with the account and both amounts. If dttPN
      ' were empty, Rows.Count - 1 would be -1, and the resulting exception would go through the
      ' Catch.
      If bCa = True Then '120505
        If Me.WriPrianaAcc(lConto _
                     , strCassaInc _
                     , dImpo _
                     , dValu _
                     , dttPN.Rows(dttPN.Rows.Count - 1) _
                     , dtrTm) = False Then
          LogWrite(oApp.Tr(Me, 128772004217460000 _
                 , "(23000) Operazione interrotta elaborando la contabilità analitica per il documento |" _
                 & strEstremidoc & "|."), True) '204001 182060
          Return False
        End If
      End If

      Return True

    Catch Err As Exception
      If GestErrorCallThrow() Then
        Throw New SOLNONEXException(GestError(Err _
                                        , Me _
                                        , "" _
                                        , oApp.InfoError _
                                        , "" _
                                        , False))
      Else
        ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err _
                                                      , Me _
                                                      , "" _
                                                      , oApp.InfoError _
                                                      , "" _
                                                      , False)))
      End If
    Finally
      Call dtbConto.Clear()
    End Try
  End Function
  Public Overridable Function ScriviRiga23500(ByRef dtrTm As DataRow _
                                            , ByVal dtotAcconti As Decimal) As Boolean
    Dim lConto As Integer = 0
    Dim strTiporeg As String
    Dim strCF1 As String = " "
    Dim dImpo As Decimal = 0
    Dim strCodPagamento As String = ""
    Dim strCassaInc As String = ""
    Dim dImpoiva As Decimal = 0
    Dim bRet As Boolean = False
    Dim dtbConto As New DataTable

    ' Ricerco Conto intestatario del documento
    Try
      If bModuliAcquistati = False Then Return True
      ' Conto intestatario del documento
      If NTSCInt(dtrTm("tm_conto")) <> lContoPrimaRiga Then
        lConto = lContoPrimaRiga
      Else
        lConto = NTSCInt(dtrTm("tm_conto"))
      End If

      ' Advanced even when the condition below skips the write, for instance on a zero amount.
      lRiga = lRiga + 1

      dImpo = ArrDbl(dtotAcconti * -1, oCldPnfa.TrovaNdec(0))
      strCF1 = " "
      strTiporeg = "A"
      dImpoiva = 0
      lNumprot = 0
      nNregiva = 0
      nCodIva = 0

      ' A write happens only if bit 1 of ModuliDittaDitt or bit 1024 of ModuliExtDittaDitt is set,
      ' or bForzaCG is True, and the rounded amount is not 0. Otherwise the function returns True
      ' having written nothing. An advance of 0.004 that rounds to 0 with 2 decimals also skips
      ' the write.
      If ((ModuliDittaDitt(strDittaCorrente) And 1) <> 0 _
                    Or (ModuliExtDittaDitt(strDittaCorrente) And 1024) <> 0 _
                    Or bForzaCG = True) _
                    And dImpo <> 0 Then
        ' Conto intestatario del documento
        Call oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtbConto)

        If dtbConto.Rows.Count = 0 Then
          LogWrite(oApp.Tr(Me, 129205619193183593 _
                 , "(23500) Operazione interrotta elaborando il documento |" _
                 & strEstremidoc & _
                 "|. Conto intestatario del documento inesistente"), True) '182060
          Return False
        End If
        If lConto <> NTSCInt(dtrTm("tm_conto")) Then
          If dtbConto.Rows(0)("an_scaden").ToString() = "S" Then
            LogWrite(oApp.Tr(Me, 129205619214619140 _
                    , "(23500) Operazione interrotta elaborando il documento |" _
                    & strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True) '182060
            Return False
          End If
        End If

23500:
        ' strTiporeg "A" goes in the slot where ScriviRiga22000 passes strCassaInc. The
        ' fourth-from-last slot is a blank string rather than strTiponreg.
        bRet = Wripn(23500 _
                    , dtrTm _
                    , strDatreg _
                    , lNumreg _
                    , lRiga _
                    , lConto _
                    , dtbConto.Rows(0)("an_partite").ToString() _
                    , dtbConto.Rows(0)("an_scaden").ToString() _
                    , strCF1 _
                    , nCausale _
                    , dImpo _
                    , strTiporeg _
                    , nNregiva _
                    , " " _
                    , nCodIva _
                    , dImpoiva _
                    , lNumprot _
                    , 0 _
                    , 0 _
                    , 0 _
                    , "" _
                    , "" _
                    , " " _
                    , lRigaiva)

        If bRet = False Then '204001
          LogWrite(oApp.Tr(Me, 129205619244775390 _
                 , "(23500) Operazione interrotta elaborando il documento |" _
                 & strEstremidoc & "|."), True) '204001 182060
          Return False
        End If

        ' Same analytical step as in ScriviRiga22000. It sits inside the condition, so it is
        ' skipped when no line was written.
        If NTSCStr(dtbConto.Rows(0)("an_flci")).Trim() <> "" And bCa2 = True Then '118001
          If Me.WriPriana2(23500 _
                           , dtrTm _
                           , lNumreg _
                           , lRiga _
                           , "1" _
                           , 0 _
                           , Nothing _
                           , 0) = False Then
            LogWrite(oApp.Tr(Me, 129278287755087890 _
                   , "(23500) Operazione interrotta elaborando la Contabilità analitica del documento |" _
                   & strEstremidoc & "|."), True) '204001 182060
            Return False
          End If
        End If
      End If

      Return True

    Catch Err As Exception
      If GestErrorCallThrow() Then
        Throw New SOLNONEXException(GestError(Err _
                                        , Me _
                                        , "" _
                                        , oApp.InfoError _
                                        , "" _
                                        , False))
      Else
        ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err _
                                                      , Me _
                                                      , "" _
                                                      , oApp.InfoError _
                                                      , "" _
                                                      , False)))
      End If
    Finally
      Call dtbConto.Clear()
    End Try
  End Function

  ''' <summary>
  ''' Same flow as ScriviRiga23500, but for a single advance dAcconto, with registration type "D"
  ''' and line code 23600. For example, dAcconto 80 posts -80 to lContoPrimaRiga. A zero or
  ''' zero-rounding amount writes nothing but still advances lRiga.
  ''' </summary>
  Public Overridable Function ScriviRiga23600(ByRef dtrTm As DataRow _
                                            , ByVal dAcconto As Decimal) As Boolean
    Dim lConto As Integer = 0
    Dim strTiporeg As String
    Dim strCF1 As String = " "
    Dim dImpo As Decimal = 0
    Dim strCodPagamento As String = ""
    Dim strCassaInc As String = ""
    Dim dImpoiva As Decimal = 0
    Dim bRet As Boolean = False
    Dim dtbConto As New DataTable

    ' Ricerco Conto intestatario del documento
    Try
      If bModuliAcquistati = False Then Return True
      ' Conto intestatario del documento
      If NTSCInt(dtrTm("tm_conto")) <> lContoPrimaRiga Then
        lConto = lContoPrimaRiga
      Else
        lConto = NTSCInt(dtrTm("tm_conto"))
      End If

      lRiga = lRiga + 1

      dImpo = ArrDbl(dAcconto * -1, oCldPnfa.TrovaNdec(0))
      strCF1 = " "
      strTiporeg = "D"
      dImpoiva = 0
      lNumprot = 0
      nNregiva = 0
      nCodIva = 0

      ' Same module and non-zero-amount gate as ScriviRiga23500.
      If ((ModuliDittaDitt(strDittaCorrente) And 1) <> 0 _
                    Or (ModuliExtDittaDitt(strDittaCorrente) And 1024) <> 0 _
                    Or bForzaCG = True) _
                    And dImpo <> 0 Then
        ' Conto intestatario del documento
        Call oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtbConto)

        If dtbConto.Rows.Count = 0 Then
          LogWrite(oApp.Tr(Me, 129205646837207031 _
                 , "(23600) Operazione interrotta elaborando il documento |" _
                 & strEstremidoc & _
                 "|. Conto intestatario del documento inesistente"), True) '204001 182060
          Return False
        End If
        ' As elsewhere, lConto can only differ from tm_conto when lContoPrimaRiga replaced it. The
        ' due-date check guards that substitution.
        If lConto <> NTSCInt(dtrTm("tm_conto")) Then
          If dtbConto.Rows(0)("an_scaden").ToString() = "S" Then
            LogWrite(oApp.Tr(Me, 129205646858242187 _
                    , "(23600) Operazione interrotta elaborando il documento |" _
                    & strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True) '204001 182060
            Return False
          End If
        End If

23600:
        bRet = Wripn(23600 _
                    , dtrTm _
                    , strDatreg _
                    , lNumreg _
                    , lRiga _
                    , lConto _
                    , dtbConto.Rows(0)("an_partite").ToString() _
                    , dtbConto.Rows(0)("an_scaden").ToString() _
                    , strCF1 _
                    , nCausale _
                    , dImpo _
                    , strTiporeg _
                    , nNregiva _
                    , " " _
                    , nCodIva _
                    , dImpoiva _
                    , lNumprot _
                    , 0 _
                    , 0 _
                    , 0 _
                    , "" _
                    , "" _
                    , " " _
                    , lRigaiva)

        If bRet = False Then '204001
          LogWrite(oApp.Tr(Me, 129205636926396484 _
                 , "(23600) Operazione interrotta elaborando il documento |" _
                 & strEstremidoc & "|."), True) '204001 182060
          Return False
        End If

        If NTSCStr(dtbConto.Rows(0)("an_flci")).Trim() <> "" And bCa2 = True Then '118001
          If Me.WriPriana2(23600 _
                           , dtrTm _
                           , lNumreg _
                           , lRiga _
                           , "1" _
                           , 0 _
                           , Nothing _
                           , 0) = False Then
            LogWrite(oApp.Tr(Me, 129278287923964843 _
                   , "(23600) Operazione interrotta elaborando la Contabilità analitica del documento |" _
                   & strEstremidoc & "|."), True) '204001 182060
            Return False
          End If
        End If
      End If

      Return True

    Catch Err As Exception
      If GestErrorCallThrow() Then
        Throw New SOLNONEXException(GestError(Err _
                                        , Me _
                                        , "" _
                                        , oApp.InfoError _
                                        , "" _
                                        , False))
      Else
        ' As in the other writers, a remote-event error leaves the function returning False.
        ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(Err _
                                                      , Me _
                                                      , "" _
                                                      , oApp.InfoError _
                                                      , "" _
                                                      , False)))
      End If
    Finally
      ' Clears the account table on every exit path.
      Call dtbConto.Clear()
    End Try
  End Function

End Class
