' Loads the company's posting configuration into instance fields: causale codes, resolved ledger
' accounts and the VAT rates that apply on the document date. It returns True only when every
' required table row and every mandatory account is found. A custom class registered for this
' method can replace it entirely. When strPrgParent is BNPAPNPA, the settings come from the
' parcellazione table TABPEPA and the company's additional parcellazione data; otherwise they come
' from TABPEVE and TABPEAC, and both paths then read TABPECG. A missing piece is logged through
' LogWrite and ends the load with False, leaving already assigned fields in place, and any field a
' branch does not assign keeps its earlier value.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLDP__STD
Imports SytaVan.CLV__STD
Imports SytaVan.CLU__STR
Imports SytaVan.CLA__DB
Imports SytaVan.CLA__UI

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN
#Region " Legge Tabella personalizzazione parcellazione "

  '------------------------------------------------------------------------------------------------------
  Public Overridable Function LeggiTabpevePeacPecgConto(ByVal lConto As Integer, ByVal strDatdoc As String) As Boolean
   ' Results are left in instance fields, so callers read the nCau, lCon, lAcon and IVA fields
   ' only after a True return. dttAnag is a scratch table for the customer lookup and is emptied
   ' again in Finally.
   Dim dttAnag As New DataTable
   Try

    ' The arguments are packed in parameter order (conto, then document date) so that a custom
    ' implementation receives the same values as this method.
    Dim IArgcustom As ArrayList = Nothing, oArg As Object = Nothing
    Dim newArg(1) As Object
    newArg(0) = lConto
    newArg(1) = strDatdoc
    IArgcustom = New ArrayList(newArg)
    ' When a custom class handles this method, its oArg is converted to the Boolean result and
    ' none of the tables below are read.
    If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, _
                                          System.Reflection.MethodBase.GetCurrentMethod, IArgcustom, oArg) Then
     Return oArg
    End If


    ' Reset first, so a zero conto, or one with no ANAGRA row, leaves 0 rather than the value from
    ' the previous call.
    nAggControp = 0
    If lConto <> 0 Then
     ' Looks up the conto in ANAGRA for the current company; only the first row's an_agcontrop is
     ' used.
     oCldPnfa.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnag)
     If dttAnag.Rows.Count > 0 Then
      nAggControp = NTSCInt(dttAnag.Rows(0)("an_agcontrop"))
     End If
     dttAnag.Clear()
    End If

    '-------------- PROFESISTA ---------------------
    If strPrgParent = "BNPAPNPA" Then
     ' 1 = Personalizzazione Parcellazione (1) x PROFESSIONISTI
     oCldPnfa.ValCodiceDb(IIf(bProfes, "1", "2").ToString, strDittaCorrente, "TABPEPA", "N", "", dttPeve)
     ' TABPEPA row "1" is read when bProfes is True and row "2" otherwise; without that row
     ' nothing else is loaded and the method returns False.
     If dttPeve.Rows.Count = 0 Then
      LogWrite(oApp.Tr(Me, 129648695806181641, "Mancano dati in 'Personalizzazione parcellazione'." & vbCrLf & _
                       "Elaborazione/stampa non possibili."), True)
      Return False
     End If

     ' Setto Default nelle Conto/Contropartita, oppure nell'Intestazione
     ' Vedo se devo usare default o configurazione in TABPEPA
     With dttPeve.Rows(0)
      nCauemft = NTSCInt(.Item("tb_cauemft"))
      nCaunoac = NTSCInt(.Item("tb_caunoac"))

      nCaunoaf = NTSCInt(.Item("tb_caunoaf"))
      nCauemfs = NTSCInt(.Item("tb_cauemfs"))
      nCaucorr = NTSCInt(.Item("tb_caucorr"))
      nCauinc = NTSCInt(.Item("tb_cauinc"))

      nCaunoacsf = NTSCInt(.Item("tb_caunoacsf"))
      nCausNotul = NTSCInt(.Item("tb_cauemnt"))

      lConclpriv = 0

      ' In this branch each account is resolved from a contropartita code alone through
      ' TrovaContoDaCodcontr, with the code first passed through CoveAggControp. The sales branch
      ' also passes an explicit conto column to TrovaContoDaContrEConto.
      lConRitenut = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_vlistin"))))
      lConAltriprev = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                                    CoveAggControp(NTSCInt(.Item("tb_vtipobf"))))
      lConribo = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrribo"))))

      '14/09/2006 Modificata IRAP
      lConriin = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                               CoveAggControp(NTSCInt(.Item("tb_contrriin"))))

      '  tb_contrcas int default (0) Not Null,
      lConcas = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                                 CoveAggControp(NTSCInt(.Item("tb_contrcas"))))

      ' lConcas2 copies lConcas, and lConcasPeve is resolved again from the same tb_contrcas
      ' column, so all three start with the same account.
      lConcas2 = lConcas

      lConcasPeve = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                                     CoveAggControp(NTSCInt(.Item("tb_contrcas"))))


      lConabat = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                               CoveAggControp(NTSCInt(.Item("tb_contrabat"))))

      lConabpa = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, _
                                               CoveAggControp(NTSCInt(.Item("tb_contrabpa"))))

      ' Unlike the other accounts, lConclpriv is taken from the column as it stands, with no
      ' contropartita resolution, so the reset to 0 above is always overwritten here.
      lConclpriv = NTSCInt(.Item("tb_conclpriv"))

      nPeveIva15 = NTSCInt(.Item("tb_iva15"))

      nPeveIvainc = NTSCInt(.Item("tb_ivainc"))
      ' Thresholds are tested from the third to the second. For example, a document dated
      ' 10/05/2016 with tb_datfinivainc3 on 31/12/2015 and tb_datfinivainc2 on 31/12/2017 fails
      ' the first test and passes the second, so tb_ivainc2 is used. An empty strDatdoc makes both
      ' tests false and falls through to tb_ivainc.
      If strDatdoc <> "" And NTSCDate(strDatdoc) < NTSCDate(.Item("tb_datfinivainc3")) Then
       nPeveIvainc = NTSCInt(.Item("tb_ivainc3"))
      ElseIf strDatdoc <> "" And NTSCDate(strDatdoc) < NTSCDate(.Item("tb_datfinivainc2")) Then
       nPeveIvainc = NTSCInt(.Item("tb_ivainc2"))
      Else
       nPeveIvainc = NTSCInt(.Item("tb_ivainc"))
      End If
     End With

     ' dttPeve is reused for the following lookups, so it must be emptied before each new fill;
     ' otherwise Rows(0) would still be the TABPEPA row.
     dttPeve.Clear()

     ' The company's additional parcellazione data must exist even though only two codes are taken
     ' from it.
     oCldPnfa.GetAnaditpa(strDittaCorrente, dttPeve)
     If dttPeve.Rows.Count = 0 Then
      '-- Se non c'è nulla in aggiuntiva mando errore
      LogWrite(oApp.Tr(Me, 129648713055244141, "Manca Tabella dati 'aggiuntivi parcellazione' in anagrafica ditta!" & vbCrLf & _
                       "Elaborazione/stampa non possibili."), True)
      Return False
     End If


     ' Cicso di conto studi
     lConspegen = 0
     lConcascom = 0
     ' Both codes are trimmed, so a blank code skips its lookup and leaves the account at 0.
     strCodSpegen = NTSCStr(dttPeve.Rows(0).Item("acs_codvparsg")).Trim
     strCodCascom = NTSCStr(dttPeve.Rows(0).Item("acs_codvpar")).Trim
     dttPeve.Clear()
     If strCodSpegen <> "" Then
      ' tb_pcontrop of the TABVPAR row is a contropartita code that is converted to an account on
      ' the next lines. If the code has no row, lConspegen stays 0.
      oCldPnfa.ValCodiceDb(strCodSpegen, strDittaCorrente, "TABVPAR", "S", "", dttPeve)
      If dttPeve.Rows.Count > 0 Then
       lConspegen = NTSCInt(dttPeve.Rows(0).Item("tb_pcontrop"))
       lConspegen = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, lConspegen)
      End If
      dttPeve.Clear()
     End If
     If strCodCascom <> "" Then
      ' Same resolution as for the general expenses code, here for acs_codvpar into lConcascom.
      oCldPnfa.ValCodiceDb(strCodCascom, strDittaCorrente, "TABVPAR", "S", "", dttPeve)
      If dttPeve.Rows.Count > 0 Then
       lConcascom = NTSCInt(dttPeve.Rows(0).Item("tb_pcontrop"))
       lConcascom = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, lConcascom)
      End If
      dttPeve.Clear()
     End If

     '-------------- VENDITE ---------------------
    Else
     ' 1 = Personalizzazione VENDITE (1)
     oCldPnfa.ValCodiceDb("1", strDittaCorrente, "TABPEVE", "N", "", dttPeve)
     ' Sales path: only TABPEVE row "1" is read, whatever bProfes holds.
     If dttPeve.Rows.Count = 0 Then
      LogWrite(oApp.Tr(Me, 128769432221993000, "Mancano dati in 'Personalizzazione vendite'." & vbCrLf & _
                       "Elaborazione/stampa non possibili."), True)
      Return False
     End If

     ' Setto Default nelle Conto/Contropartita, oppure nell'Intestazione
     ' Vedo se devo usare default o configurazione in TABPEVE
     With dttPeve.Rows(0)
      nCauemft = NTSCInt(.Item("tb_cauemft"))
      nCaunoac = NTSCInt(.Item("tb_caunoac"))
      ' These third-party causali, and nCaustom and nCaustib, are set only in the sales branch. A
      ' BNPAPNPA call leaves them as they were.
      nCauemftat = NTSCInt(.Item("tb_cauemftat"))   'Causale emissione fattura in arrivo da terzi
      nCaunoacat = NTSCInt(.Item("tb_caunoacat"))   'Causale non contabile remfat arrivo da terzi
      nCaunoaf = NTSCInt(.Item("tb_caunoaf"))
      nCauemfs = NTSCInt(.Item("tb_cauemfs"))
      nCaucorr = NTSCInt(.Item("tb_caucorr"))
      nCauinc = NTSCInt(.Item("tb_cauinc"))

      nCaustom = NTSCInt(.Item("tb_caustom"))
      nCaustib = NTSCInt(.Item("tb_caustib"))

      ' Each account is resolved from a pair: the contropartita code, passed through
      ' CoveAggControp, and the conto column with the same suffix.
      lConribo = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrribo"))), NTSCInt(.Item("tb_conribo")))

      lConriac = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrriac"))), NTSCInt(.Item("tb_conriac")))

      '14/09/2006 MoDIFICATA IRAP
      lConriin = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrriin"))), NTSCInt(.Item("tb_conriin")))

      '  tb_contrcas int default (0) Not Null,
      lConcas = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                    CoveAggControp(NTSCInt(.Item("tb_contrcas"))), NTSCInt(.Item("tb_concas")))

      ' As in the parcellazione branch, lConcas2 and lConcasPeve start equal to lConcas.
      lConcas2 = lConcas

      lConcasPeve = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                     CoveAggControp(NTSCInt(.Item("tb_contrcas"))), NTSCInt(.Item("tb_concas")))

      lConabat = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrabat"))), NTSCInt(.Item("tb_conabat")))

      lConabpa = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrabpa"))), NTSCInt(.Item("tb_conabpa")))

      lConcauz = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrcauz"))), NTSCInt(.Item("tb_concauz")))

      lConomag = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_contromag"))), NTSCInt(.Item("tb_conomag")))

      lConimba = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrimba"))), NTSCInt(.Item("tb_contimba")))

      ' Read as a raw integer with no contropartita resolution, as in the parcellazione branch.
      lConclpriv = NTSCInt(.Item("tb_conclpriv"))

      'CONTO/CONTROPARTITA 'TOT. CONTRIBUTO INTEGRAV> ENASARCO E SORGENTE' (Acconto sigla)
      lConcrrfc = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrcrrfc"))), NTSCInt(.Item("tb_concrrfc")))

      'CONTO/CONTROPARTITA 'TOT. CONTRIBUTO INTEGRAV> ENASARCO E SORGENTE' 
      lConcrrfp = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrcrrfp"))), NTSCInt(.Item("tb_concrrfp")))

      'CONTO/CONTROPARTITA  'IVA / TOT. CONTRIBUTO INTEGRAV>SORGENTE'
      lConivrfp = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                  CoveAggControp(NTSCInt(.Item("tb_contrivrfp"))), NTSCInt(.Item("tb_conivrfp")))

      ' The eight causali come in two groups of four, for corrispettivo and for a prestazione,
      ' each covering incassato, parziale, non incassato and registrazione incasso.
      nCaurfincc = NTSCInt(.Item("tb_caurfincc"))  ' Causale rif. Fatt. in diff.blocc. INC CORRISPETTIVO
      nCaurfparc = NTSCInt(.Item("tb_caurfparc"))  ' Causale rif. Fatt. in diff.blocc. PARZ CORRISPETTIVO
      nCaurfnonc = NTSCInt(.Item("tb_caurfnonc"))  ' Causale rif. Fatt. in diff.blocc. NON INC CORRISPETTIVO
      nCaurfriec = NTSCInt(.Item("tb_caurfriec"))  ' Causale rif. Fatt. in diff.blocc. REG INCASSO CORRISPETTIVO

      nCaurfincp = NTSCInt(.Item("tb_caurfincp"))    ' Causale rif. Fatt. in diff.blocc. INC A PRESTAZIONE
      nCaurfparp = NTSCInt(.Item("tb_caurfparp"))    '  Causale rif. Fatt. in diff.blocc. PARZ A PRESTAZIONE
      nCaurfnonp = NTSCInt(.Item("tb_caurfnonp"))    '  Causale rif. Fatt. in diff.blocc. NON INC A PRESTAZIONE
      nCaurfriep = NTSCInt(.Item("tb_caurfriep"))    '  Causale rif. Fatt. in diff.blocc. REG INCASSO A PRESTAZIONE

      nPeveIva15 = NTSCInt(.Item("tb_iva15"))
      nPeveIvainc = NTSCInt(.Item("tb_ivainc"))
      ' Same date rule as for parcellazione: the third threshold is tested first, then the second,
      ' and an empty date or a later date uses tb_ivainc.
      If strDatdoc <> "" And NTSCDate(strDatdoc) < NTSCDate(.Item("tb_datfinivainc3")) Then
       nPeveIvainc = NTSCInt(.Item("tb_ivainc3"))
      ElseIf strDatdoc <> "" And NTSCDate(strDatdoc) < NTSCDate(.Item("tb_datfinivainc2")) Then
       nPeveIvainc = NTSCInt(.Item("tb_ivainc2"))
      Else
       nPeveIvainc = NTSCInt(.Item("tb_ivainc"))
      End If

     End With

    End If

    ' Purchase settings are loaded only outside BNPAPNPA. In the parcellazione path, every lAcon
    ' and nCaurc field keeps its previous value.
    If strPrgParent <> "BNPAPNPA" Then

     ' 1 = Personalizzazione ACQUISTI (1) oppure FATTURE DA RICEVERE (9)
     oCldPnfa.ValCodiceDb("1", strDittaCorrente, "TABPEAC", "N", "", dttPeac)
     ' Only TABPEAC row "1" is read here. Without it the method returns False before TABPECG is
     ' touched.
     If dttPeac.Rows.Count = 0 Then
      LogWrite(oApp.Tr(Me, 128769431898293000, "Mancano dati in 'Personalizzazione acquisti'." & vbCrLf & _
                       "Elaborazione/stampa non possibili."), True)
      Return False
     End If

     ' Setto Default nelle Conto/Contropartita, oppure nell'Intestazione
     ' Vedo se devo usare default o configurazione in TABPEAC
     With dttPeac.Rows(0)
      '-------------------
      nCaurcft = NTSCInt(.Item("tb_caurcft"))
      ' The cee variants are separate causali taken from their own columns, not derived from
      ' nCaurcft.
      nCaurcftcee = NTSCInt(.Item("tb_caurcftcee"))
      nCaurcnacee = NTSCInt(.Item("tb_caurcnacee"))

      nCaurcna = NTSCInt(.Item("tb_caurcna"))
      nCaupag = NTSCInt(.Item("tb_caupag"))
      nCaustomac = NTSCInt(.Item("tb_caustomac"))

      ' forzato per pescare i dati dalla riga per subforzatura da fatture vendita 9
      nCaurcfrc = NTSCInt(.Item("tb_caurcfrc"))
      nCaurcarc = NTSCInt(.Item("tb_caurcarc"))

      ' forzato per pescare i dati dalla riga per subforzatura da fatture vendita 9
      nCaurcftXcee = NTSCInt(.Item("tb_caurcftextrc"))
      nCaurcnaXcee = NTSCInt(.Item("tb_caurcnextrc"))

      ' Purchase accounts follow the sales pattern, but with the tb_a-prefixed contropartita and
      ' conto columns of TABPEAC.
      lAconribo = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                       CoveAggControp(NTSCInt(.Item("tb_acontrribo"))), NTSCInt(.Item("tb_aconribo")))

      lAconriac = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_acontrriac"))), NTSCInt(.Item("tb_aconriac")))

      '14/09/2006 MoDIFICATA IRAP
      lAconriin = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_acontrriin"))), NTSCInt(.Item("tb_aconriin")))

      '  tb_contrcas int default (0) Not Null,
      lAconcas = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                     CoveAggControp(NTSCInt(.Item("tb_acontrcas"))), NTSCInt(.Item("tb_aconcas")))

      lAconabat = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_acontrabat"))), NTSCInt(.Item("tb_aconabat")))

      lAconabpa = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_acontrabpa"))), NTSCInt(.Item("tb_aconabpa")))

      lAconcauz = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_acontrcauz"))), NTSCInt(.Item("tb_aconcauz")))

      lAconomag = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                    CoveAggControp(NTSCInt(.Item("tb_acontromag"))), NTSCInt(.Item("tb_aconomag")))

      lAconimba = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   CoveAggControp(NTSCInt(.Item("tb_acontrimba"))), NTSCInt(.Item("tb_acontimba")))

      ' Se c'è li porto da TABPEAC altrimenti uguale a TABPECG
      If dttPeac.Columns.Contains("tb_caurcfs") Then
       ' When TABPEAC has no tb_caurcfs column, nCaurffs takes nCaurcft, read earlier in this
       ' block, so that assignment must stay above this one.
       nCaurffs = NTSCInt(.Item("tb_caurcfs"))
      Else
       nCaurffs = nCaurcft
      End If

      nPeacIva15 = NTSCInt(.Item("tb_aiva15"))
      nPeacIvainc = NTSCInt(.Item("tb_aivainc"))
      ' Purchase VAT uses the same threshold order as sales, but with the tb_a-prefixed columns,
      ' so purchase and sales rates can differ on the same date.
      If strDatdoc <> "" And NTSCDate(strDatdoc) < NTSCDate(.Item("tb_adatfinivainc3")) Then
       nPeacIvainc = NTSCInt(.Item("tb_aivainc3"))
      ElseIf strDatdoc <> "" And NTSCDate(strDatdoc) < NTSCDate(.Item("tb_adatfinivainc2")) Then
       nPeacIvainc = NTSCInt(.Item("tb_aivainc2"))
      Else
       nPeacIvainc = NTSCInt(.Item("tb_aivainc"))
      End If

     End With
    End If

    ' 1 = Personalizzazione CONTABILITA' (1) x VENDITE PROFESSIONISTI
    oCldPnfa.ValCodiceDb("1", strDittaCorrente, "TABPECG", "N", "", dttPecg)
    ' TABPECG row "1" is read on both paths and is required in every case.
    If dttPecg.Rows.Count = 0 Then
     LogWrite(oApp.Tr(Me, 128769432200933000, "Mancano dati in 'Personalizzazione contabilità'." & vbCrLf & _
                      "Elaborazione/stampa non possibili."), True)
     Return False
    End If

    ' Setto Default nelle Conto/Contropartita, oppure nell'Intestazione
    ' Vedo se devo usare default o configurazione in TABPECG
    With dttPecg.Rows(0)

     ' Unlike the sections above, the TABPECG contropartita codes go straight to the lookup
     ' without CoveAggControp, so nAggControp has no part in these accounts.
     nCauststanz = NTSCInt(.Item("tb_cauststanz"))

     '  tb_contrdaconv int default (0) Not Null,                                  
     lCondaconv = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   NTSCInt(.Item("tb_contrdaconv")), NTSCInt(.Item("tb_condaconv")))

     '  tb_contrdfconv int default (0) Not Null,                                  
     lCondfconv = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   NTSCInt(.Item("tb_contrdfconv")), NTSCInt(.Item("tb_condfconv")))

     '  tb_contrdcat int default (0) Not Null,                                    
     lDiffAttCambi = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                      NTSCInt(.Item("tb_contrdcat")), NTSCInt(.Item("tb_condcat")))

     '  tb_contrdcpa int default (0) Not Null,                                    
     lDiffPasCambi = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                      NTSCInt(.Item("tb_contrdcpa")), NTSCInt(.Item("tb_condcpa")))

     '  tb_contreff int default (0) Not Null,                                     
     lConEff = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                NTSCInt(.Item("tb_contreff")), NTSCInt(.Item("tb_coneff")))
     ' Effetti attivi is mandatory. A zero result, from either missing configuration or a failed
     ' lookup, stops the load.
     If lConEff = 0 Then
      LogWrite(oApp.Tr(Me, 128769432492029000, "In 'Personalizzazione contabilità' non è stato impostato il conto/contropartita 'Effetti attivi'." & vbCrLf & _
                      "Elaborazione/stampa non possibili."), True)
      Return False
     End If

     lConRicSosp = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                    NTSCInt(.Item("tb_contrricsosp")), NTSCInt(.Item("tb_conricsosp")))

     ' Both note accounts are resolved from the contropartita code alone, without a conto column.
     lConClinot = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(.Item("tb_contrcln")))

     lConTranot = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(.Item("tb_contrctnt")))
     ' For non-professional use, the suspended income account resolved above is discarded and set
     ' to 0.
     If bProfes = False Then
      lConRicSosp = 0
     End If
     ' The Clienti C/RB account is required only when the company does not issue effects on
     ' customer closing; otherwise it is not checked.
     If Not oCldPnfa.DittaConEmissioneEffettiChiusuraCliente(strDittaCorrente) Then
      Dim iConclrb As Integer = 0
      ' iConclrb is local and used only for this check; the resolved account is not stored in any
      ' field.
      iConclrb = oCldPnfa.TrovaContoDaContrEConto(strDittaCorrente, _
                                                   NTSCInt(.Item("tb_conclabpd")), NTSCInt(.Item("tb_conclrb")))

      If iConclrb = 0 Then
       LogWrite(oApp.Tr(Me, 130627892214867385, "In 'Personalizzazione contabilità' non è stato impostato il conto/contropartita 'Clienti C/RB'." & vbCrLf & _
                      "Elaborazione/stampa non possibili."), True)
       Return False
      End If
     End If

    End With

    ' Reached only after every mandatory row and account has been found.
    Return True
   Catch Err As Exception
    ' Depending on GestErrorCallThrow, the error either becomes an NTSException for the caller or
    ' is raised as a remote event. In the second case the function ends without a Return and
    ' yields the Boolean default, False.
    If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
    ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
   Finally
    ' Runs on every exit, including the early False returns and the custom-function return.
    dttAnag.Clear()
   End Try

  End Function
#End Region

End Class
