' Turns general-ledger postings into analytic-accounting rows appended to the shared dttCA table.
' TrattaSnaCa walks a table of analytic movements and, for each one, checks its sign against the
' posting side and checks that a budget exists at each allocation level. It spreads non-deductible
' VAT across the rows in proportion to their value and adds to running totals. WriPrianaAcc
' handles down-payment postings: it finds the first analytic account linked to a GL account and
' writes one row for it. Both take a new "PA" progressive number per row, copy references from the
' journal row dtrPN and the header row dtrTm, and log and return False on the first failed check.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports System.Math
Imports SytaVan.CLE__FINM

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    '*************************** CLEVEPNFA ******************************
    '* MODULO INTEGRATO CONTABILITA' GENERALE
    '********************************************************************

    '*** Dichiarazioni per gestione struttura relativa al budget aziendale

    '*** Dichiarazioni per caricamento parametri azienda

    '*** Dichiarazioni per integrazione contabilità analitica
    ''' <summary>
    ''' This flag is passed to every EsisteBudget check in both methods.
    ''' </summary>
    Public bTestBudget As Boolean
    ''' <summary>
    ''' Must already exist with the pa_* columns written below. Both methods append rows and never
    ''' remove any, so rows written before a failed check stay in the table.
    ''' </summary>
    Public dttCA As DataTable

    '*** Dichiarazioni di modulo
    ''' <summary>
    ''' A value of 1 or 3 makes WriPrianaAcc return True without writing anything.
    ''' </summary>
    Public nCADoc As Integer

    '*** Routine di integrazione CA ***
    '----------------------------------------------------------------------
    ' Tratta scritture di acconto e saldo il CG nell'integrazione
    ' con la CA.
    '----------------------------------------------------------------------
    Public Overridable Function TrattaSnaCa(
        ByRef dtrTm As DataRow,
        ByVal strDarave As String,
        ByVal strAnFlci As String,
        ByVal lContoca As Integer,
        ByVal lContocg As Integer,
        ByVal dImporto As Decimal,
        ByVal dImpVal As Decimal,
        ByVal dIvaInded As Decimal,
        ByVal dIvaIndedVal As Decimal,
        ByVal dDtIniz As String,
        ByVal dDtFin As String,
        ByVal bIvaInded As Boolean,
        ByRef dttMMca As DataTable,
        ByRef dTotCa As Decimal,
        ByRef dTotCav As Decimal,
        ByRef dtrPN As DataRow) As Boolean
        ' A Boolean set to Nothing is False, so any path that does not reach bRet = True returns
        ' False.
        Dim bRet As Boolean = Nothing
        Dim dtrTmTmp As DataRow
        ' These four hold the allocation of the current row. They are declared outside the loop,
        ' so when a row's allocation flag is none of 1 to 4, the values from the previous row
        ' carry over.
        Dim nCenaMm As Integer = 0        'Nouva aggiunta
        Dim strFamiMm As String = " "       'Nuova aggiunta
        Dim nCommMm As Integer = 0            'Nuova aggiunta
        Dim strSubcMm As String = " "       'Nuova aggiunta
        ' dIvaIndedApp and dIvaIndedValApp keep their value between rows and stay 0 when dIvaInded
        ' or dIvaIndedVal is 0.
        Dim dImportoApp As Decimal = 0
        Dim dImpValApp As Decimal = 0
        Dim dIvaIndedApp As Decimal = 0
        Dim dIvaIndedValApp As Decimal = 0
        Dim nProgrPA As Integer = 0
        Dim strErrore As String = ""


        Try

            ' Each row of dttMMca yields one dttCA row, unless a check stops the whole method
            ' first.
            For Each dtrTmTmp In dttMMca.Rows

                ' The values passed in for lContoca and strAnFlci are overwritten here before any
                ' use, so only each row's own account and its allocation flag matter.
                lContoca = NTSCInt(dtrTmTmp.Item("mm_contocontr"))

                strAnFlci = oCldPnfa.RitornaAcFlciDitt(strDittaCorrente, lContoca)

                '*** Controlla compatibilità D/A causale testata con quella del movimento c.a.
                If Not (strDarave = "D" And dtrTmTmp.Item("tb_testci").ToString = "E" Or
                        strDarave = "A" And dtrTmTmp.Item("tb_testci").ToString = "B") Then
                    ' Reached when neither pairing holds: a header D needs tb_testci "E" and a
                    ' header A needs "B". And binds tighter than Or, so the condition reads as two
                    ' pairs. Any other value, a blank included, ends up here.
                    LogWrite(oApp.Tr(Me, 128771699629935000, "Movimento di C.A. con segno D/A indicato sulla causale di magazzino incompatibile su conto |" & lContoca & vbCrLf & _
                          "| in documento |" & strEstremidoc & "|."), True)
                    Return False
                End If

                '*** Setta i valori di c/ca secondo allocazione 
                Select Case strAnFlci
                    ' The allocation flag decides what is filled in. Level 1 is the centre only, 2
                    ' adds job and sub-job, 3 adds the family/line, and 4 uses all of them. Unused
                    ' parts get a space or 0.
                    Case "1"
                        nCenaMm = NTSCInt(dtrTmTmp.Item("mm_codcena"))
                        strFamiMm = " "
                        nCommMm = 0
                        strSubcMm = " "

                    Case "2"
                        nCenaMm = NTSCInt(dtrTmTmp.Item("mm_codcena"))
                        strFamiMm = " "
                        nCommMm = NTSCInt(dtrTmTmp.Item("mm_commeca"))
                        strSubcMm = NTSCStr(dtrTmTmp.Item("subcommeca"))

                    Case "3"
                        nCenaMm = NTSCInt(dtrTmTmp.Item("mm_codcena"))
                        strFamiMm = NTSCStr(dtrTmTmp.Item("codcfam"))
                        nCommMm = 0
                        strSubcMm = " "

                    Case "4"
                        nCenaMm = NTSCInt(dtrTmTmp.Item("mm_codcena"))
                        strFamiMm = NTSCStr(dtrTmTmp.Item("codcfam"))
                        nCommMm = NTSCInt(dtrTmTmp.Item("mm_commeca"))
                        strSubcMm = NTSCStr(dtrTmTmp.Item("subcommeca"))

                End Select

                '*** Verifica Budget di Entrata su centro
                If Not oCldPnfa.EsisteBudget(strDittaCorrente, "E", lContoca, nCenaMm, strFamiMm, nCommMm, strSubcMm, nEscomp, bTestBudget) Then
                    ' The centre budget ("E") is checked at every level. A failure writes nothing
                    ' more and returns False, which leaves rows from earlier iterations in dttCA.
                    LogWrite(oApp.Tr(Me, 128771701106465000, "Budget inesistente su centro |" & nCenaMm & "|, su conto C.A. |" & lContoca & vbCrLf & _
                          "| in documento |" & strEstremidoc & "|."), True)
                    Return False
                End If

                '*** Verifica Budget di Entrata su famiglia/linea
                If strAnFlci = "4" Or strAnFlci = "3" Then
                    ' The family/line budget ("L") is checked only for levels 3 and 4, the levels
                    ' that carry a family.
                    If Not oCldPnfa.EsisteBudget(strDittaCorrente, "L", lContoca, nCenaMm, strFamiMm, nCommMm, strSubcMm, nEscomp, bTestBudget) Then
                        LogWrite(oApp.Tr(Me, 128771703101660000, "Budget inesistente su famiglia/linea |" & strFamiMm & "|, su conto C.A. |" & lContoca & vbCrLf & _
                              "| in documento |" & strEstremidoc & "|."), True)
                        Return False
                    End If
                End If

                '*** Verifica Budget di Entrata su commessa
                If strAnFlci = "4" Or strAnFlci = "2" Then
                    ' The job budget ("C") is checked only for levels 2 and 4, the levels that
                    ' carry a job and sub-job.
                    If Not oCldPnfa.EsisteBudget(strDittaCorrente, "C", lContoca, nCenaMm, strFamiMm, nCommMm, strSubcMm, nEscomp, bTestBudget) Then
                        LogWrite(oApp.Tr(Me, 128771715917592000, "Budget inesistente su commessa |" & nCommMm & "|, sottocommessa '|" & strSubcMm & "|', su conto C.A. |" & lContoca & vbCrLf & _
                              "| in documento |" & strEstremidoc & "|."), True)
                        Return False
                    End If
                End If


                ' The new row is appended at the end, so the last index picks it up for filling.
                dttCA.Rows.Add(dttCA.NewRow)
                Dim dtrCA As DataRow = dttCA.Rows(dttCA.Rows.Count - 1)
                strErrore = ""
                ' LegNuma reads the "PA" counter and the value that AggNuma returns becomes
                ' pa_progr. A message in strErrore is logged but does not stop the row from being
                ' written.
                nProgrPA = oCldPnfa.LegNuma(strDittaCorrente, "PA", " ", 0, True)
                nProgrPA = oCldPnfa.AggNuma(strDittaCorrente, "PA", " ", 0, nProgrPA, True, True, strErrore, Nothing)
                If strErrore <> "" Then LogWrite(strErrore, True)
                dtrCA.Item("codditt") = strDittaCorrente
                dtrCA.Item("pa_progr") = nProgrPA
                dtrCA.Item("pa_escomp") = nEscomp
                dtrCA.Item("pa_conto") = lContoca
                dtrCA.Item("pa_codcena") = nCenaMm
                dtrCA.Item("pa_codcfam") = strFamiMm
                dtrCA.Item("pa_commeca") = nCommMm
                dtrCA.Item("pa_subcommeca") = strSubcMm
                ' An empty unit of measure is stored as a single space, like the other blank
                ' fields.
                If NTSCStr(dtrTmTmp.Item("ac_unmis")) = "" Then
                    dtrCA.Item("pa_unmis") = " "
                Else
                    dtrCA.Item("pa_unmis") = dtrTmTmp.Item("ac_unmis")
                End If

                ' The analytic side is the opposite of the movement flag: "B" is written as A and
                ' "E" as D.
                Select Case dtrTmTmp.Item("tb_testci").ToString
                    Case "B"
                        dtrCA.Item("pa_darave") = "A"
                    Case "E"
                        dtrCA.Item("pa_darave") = "D"
                    Case " "
                        dtrCA.Item("pa_darave") = " "
                End Select

                If dIvaInded <> 0 Then

                    ' Spreads the VAT by the row's share of dImporto. For example, dIvaInded 22,
                    ' row valore 40 and dImporto 100 give 8.8, rounded to the decimals of currency
                    ' 0. A zero dImporto makes the decimal division throw, and control goes to the
                    ' Catch.
                    dIvaIndedApp = ArrDbl(dIvaInded * NTSCDec(dtrTmTmp.Item("valore")) / dImporto, oCldPnfa.TrovaNdec(0))

                    If dIvaIndedVal <> 0 Then
                        ' Same share for the foreign-currency amounts, rounded to the decimals of
                        ' the header currency tm_valuta.
                        dIvaIndedValApp = ArrDbl(dIvaIndedVal * NTSCDec(dtrTmTmp.Item("valorev")) / dImpVal, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    End If

                End If

                ' When bIvaInded is set, the row carries only its VAT share (8.8 in the example).
                ' Otherwise it carries value plus share (40 + 8.8 = 48.8).
                If bIvaInded Then
                    dImportoApp = ArrDbl(dIvaIndedApp, oCldPnfa.TrovaNdec(0))
                    dImpValApp = ArrDbl(dIvaIndedValApp, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                Else
                    dImportoApp = ArrDbl(NTSCDec(dtrTmTmp.Item("valore")) + dIvaIndedApp, oCldPnfa.TrovaNdec(0))
                    dImpValApp = ArrDbl(NTSCDec(dtrTmTmp.Item("valorev")) + dIvaIndedValApp, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                End If

                ' The totals are ByRef and grow across rows and calls. They always add value plus
                ' VAT share, whatever bIvaInded is.
                dTotCa = ArrDbl(dTotCa + NTSCDec(dtrTmTmp.Item("valore")) + dIvaIndedApp, oCldPnfa.TrovaNdec(0))
                dTotCav = ArrDbl(dTotCav + NTSCDec(dtrTmTmp.Item("valorev")) + dIvaIndedValApp, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))

                ' D rows store positive amounts and quantity. Any other side stores them negated,
                ' while the *da fields keep the unsigned figure. For example, 48.8 on A gives
                ' pa_importo -48.8 and pa_importoda 48.8.
                If dtrCA.Item("pa_darave").ToString = "D" Then
                    dtrCA.Item("pa_importo") = dImportoApp
                    dtrCA.Item("pa_importoda") = dImportoApp
                    dtrCA.Item("pa_impval") = dImpValApp
                    dtrCA.Item("pa_impvalda") = dImpValApp
                    dtrCA.Item("pa_impolist") = 0
                    dtrCA.Item("pa_impolistda") = 0
                    dtrCA.Item("pa_quant") = dtrTmTmp.Item("quant")
                    dtrCA.Item("pa_quantda") = dtrTmTmp.Item("quant")
                Else
                    dtrCA.Item("pa_importo") = ArrDbl(dImportoApp * -1, oCldPnfa.TrovaNdec(0))
                    dtrCA.Item("pa_importoda") = dImportoApp
                    dtrCA.Item("pa_impval") = ArrDbl(dImpValApp * -1, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                    dtrCA.Item("pa_impvalda") = dImpValApp
                    dtrCA.Item("pa_impolist") = 0
                    dtrCA.Item("pa_impolistda") = 0
                    dtrCA.Item("pa_quant") = NTSCDec(dtrTmTmp.Item("quant")) * -1
                    dtrCA.Item("pa_quantda") = dtrTmTmp.Item("quant")
                End If

                ' The counter-account, currency and exchange rate come from the header row. The
                ' document and registration references come from the journal row.
                dtrCA.Item("pa_controp") = dtrTm.Item("tm_conto")
                dtrCA.Item("pa_codvalu") = dtrTm.Item("tm_valuta")
                dtrCA.Item("pa_cambio") = dtrTm.Item("tm_cambio")
                dtrCA.Item("pa_origine") = "C"
                dtrCA.Item("pa_datdoc") = dtrPN.Item("pn_datdoc")
                dtrCA.Item("pa_numdoc") = dtrPN.Item("pn_numdoc")
                dtrCA.Item("pa_alfdoc") = dtrPN.Item("pn_alfdoc")
                dtrCA.Item("pa_datreg") = dtrPN.Item("pn_datreg")
                dtrCA.Item("pa_numreg") = dtrPN.Item("pn_numreg")
                dtrCA.Item("pa_riga") = dtrPN.Item("pn_riga")
                dtrCA.Item("pa_note") = DBNull.Value
                dtrCA.Item("pa_codart") = " "
                dtrCA.Item("pa_desart") = DBNull.Value
                dtrCA.Item("pa_codcope") = 0
                dtrCA.Item("pa_codlavo") = 0
                dtrCA.Item("pa_daore") = 0
                dtrCA.Item("pa_aore") = 0
                dtrCA.Item("pa_lotto") = 0
                ' The ledger comes from the movement row's ac_codmaca, while WriPrianaAcc works it
                ' out from the account code.
                dtrCA.Item("pa_mastro") = dtrTmTmp.Item("ac_codmaca")
                ' The validity period comes from the two date strings passed in, converted by
                ' NTSCDate.
                dtrCA.Item("pa_datini") = NTSCDate(dDtIniz)
                dtrCA.Item("pa_datfin") = NTSCDate(dDtFin)
                ' Records whether the posting comes from the integration, using the class-level
                ' bInt flag.
                dtrCA.Item("pa_integr") = IIf(bInt, "S", "N").ToString
                dtrCA.Item("pa_contocg") = lContocg
                dtrCA.Item("pa_livrib") = 0
                dtrCA.Item("pa_codcenaorig") = 0

                ' Only the local reference is dropped; the row stays in dttCA.
                dtrCA = Nothing

            Next

            bRet = True

        Catch Ex As Exception

            ' GestErrorCallThrow decides the path. Either the error is rethrown as NTSException,
            ' or it is raised as a remote event and the method returns False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))

        End Try

        Return bRet

    End Function


    '----------------------------------------------------------------------
    ' Tratta scritture su registrazioni di acconto (esclusivamente).      
    'Inserisce link con ptemenat				
    '----------------------------------------------------------------------
    Public Overridable Function WriPrianaAcc(
                            ByVal lContocg As Integer,
                            ByVal strDarave As String,
                            ByVal dImporto As Decimal,
                            ByVal dImpVal As Decimal,
                            ByRef dtrPN As DataRow,
                            ByRef dtrTm As DataRow) As Boolean
        Dim bRet As Boolean = Nothing
        Dim dttCheck As New DataTable
        Dim nCenaMm As Integer = 0
        Dim strFamiMm As String = " "
        Dim nCommMm As Integer = 0
        Dim strSubcMm As String = " "
        Dim nProgrPA As Integer = 0
        Dim nCentoca As Integer = 0
        Dim strFlciRil As String = " "
        Dim strUnmis As String = ""
        Dim mastro As Integer = 0
        Dim strIntTab As String = ""
        Dim strErrore As String = ""

        Try

            ' When bCa2 is set, the method returns True without writing anything.
            If bCa2 Then Return True

            If nCADoc = 1 Or nCADoc = 3 Then Return True

            ' Loads the account master row of the GL account into dttCheck. Rows(0) assumes a row
            ' was found, otherwise the Catch handles it. A blank an_flci means no analytic link,
            ' and the method returns True with nothing written.
            oCldPnfa.ValCodiceDb(lContocg.ToString, strDittaCorrente, "ANAGRA", "N", strIntTab, dttCheck, "", "", "")

            '*** Controlla legame a conti c.a.
            If dttCheck.Rows(0).Item("an_flci").ToString = " " Then Return True

            '*** Legge il primo conto di c.A. collegato.
            nCentoca = oCldPnfa.GetFirstAnalinkFromContoCG(strDittaCorrente, lContocg)

            ' A result of 0 means no analytic account is linked to the GL account, and this is
            ' treated as an error.
            If nCentoca = 0 Then
                LogWrite(oApp.Tr(Me, 128771778798054000, "Non esistono conti di C.A. collegati al conto C.G. |" & lContocg & vbCrLf & _
                  "| in documento |" & strEstremidoc & "| (Viene preso il primo conto di CA indicato nell'anagrafica del sottoconto -> 'Collegamento con pdc di CA)"), True)
                Return False
            End If

            strFlciRil = oCldPnfa.RitornaAcFlciDitt(strDittaCorrente, nCentoca)
            strUnmis = " "
            ' The ledger is the integer part of the account divided by 10000. For example,
            ' 12345678 gives 1234, since Fix truncates toward zero.
            mastro = NTSCInt(Fix(nCentoca / 10000))

            '*** Setta i valori di c/ca secondo allocazione 
            Select Case strFlciRil
                ' Only levels 1 and 2 are allowed here, and their centre, job and sub-job come
                ' from the header row, not from movement rows.
                Case "1"
                    nCenaMm = NTSCInt(dtrTm.Item("tm_codcena"))
                    strFamiMm = " "
                    nCommMm = 0
                    strSubcMm = " "

                Case "2"
                    nCenaMm = NTSCInt(dtrTm.Item("tm_codcena"))
                    strFamiMm = " "
                    nCommMm = NTSCInt(dtrTm.Item("tm_commeca"))
                    strSubcMm = NTSCStr(dtrTm.Item("tm_subcommeca"))

            End Select

            ' Family/line allocation is rejected for down-payment postings, so the "L" budget is
            ' never checked in this method.
            If strFlciRil = "3" Or strFlciRil = "4" Then
                LogWrite(oApp.Tr(Me, 128771782712146000, "Non ammessa gestione di conto con linee su conto |" & nCentoca & vbCrLf & _
                      "| in documento |" & strEstremidoc & "|"), True)
                Return False
            End If

            ' Also catches flag values other than 1 to 4. Those leave nCenaMm at its initial 0, so
            ' they are rejected here.
            If nCenaMm = 0 Then
                LogWrite(oApp.Tr(Me, 128806601772411000, "Non è stato indicato il centro di CA per la rilevazione delle spese accessorie nel documento |" & strEstremidoc & "|"), True)
                Return False
            End If

            '*** Verifica Budget di Entrata su centro
            If Not oCldPnfa.EsisteBudget(strDittaCorrente, "E", nCentoca, nCenaMm, strFamiMm, nCommMm, strSubcMm, nEscomp, bTestBudget) Then
                ' The centre budget check applies to both allowed levels.
                LogWrite(oApp.Tr(Me, 128771782725718000, "Budget inesistente su centro |" & nCenaMm & "| su conto |" & nCentoca & vbCrLf & _
                    "| in documento |" & strEstremidoc & "|"), True)
                Return False
            End If

            '*** Verifica Budget di Entrata su commessa
            If strFlciRil = "2" Then
                ' The job budget is checked only when the flag is level 2.
                If Not oCldPnfa.EsisteBudget(strDittaCorrente, "C", nCentoca, nCenaMm, strFamiMm, nCommMm, strSubcMm, nEscomp, bTestBudget) Then
                    LogWrite(oApp.Tr(Me, 128771782753798000, "Budget inesistente su commessa |" & nCommMm & "|, sottocommessa '|" & strSubcMm & "|', su conto |" & nCentoca & vbCrLf & _
                        "| in documento |" & strEstremidoc & "|"), True)
                    Return False
                End If
            End If

            ' One row per call, appended at the end and reached through the last index.
            dttCA.Rows.Add(dttCA.NewRow)
            Dim dtr As DataRow = dttCA.Rows(dttCA.Rows.Count - 1)

            strErrore = ""

            ' Same numbering steps as in TrattaSnaCa. An error message is logged but the row is
            ' still written.
            nProgrPA = oCldPnfa.LegNuma(strDittaCorrente, "PA", " ", 0, True)
            nProgrPA = oCldPnfa.AggNuma(strDittaCorrente, "PA", " ", 0, nProgrPA, True, True, strErrore, Nothing)

            If strErrore <> "" Then LogWrite(strErrore, True)

            dtr.Item("codditt") = strDittaCorrente
            dtr.Item("pa_progr") = nProgrPA
            dtr.Item("pa_escomp") = nEscomp
            dtr.Item("pa_conto") = nCentoca
            dtr.Item("pa_codcena") = nCenaMm
            dtr.Item("pa_codcfam") = strFamiMm
            dtr.Item("pa_commeca") = nCommMm
            dtr.Item("pa_subcommeca") = strSubcMm
            ' strUnmis was set to a single space above, so pa_unmis always gets a space here.
            If strUnmis = "" Then
                dtr.Item("pa_unmis") = " "
            Else
                dtr.Item("pa_unmis") = strUnmis
            End If

            ' Down-payment rows carry amounts only, with no quantity.
            dtr.Item("pa_quant") = 0
            dtr.Item("pa_quantda") = 0

            ' The side is taken as passed, unlike TrattaSnaCa, which takes it from the opposite of
            ' tb_testci.
            dtr.Item("pa_darave") = strDarave

            ' Any side other than D is written as negative. For example, 500 on A gives pa_importo
            ' -500 and pa_importoda 500. The amounts are stored without the rounding that
            ' TrattaSnaCa applies.
            If dtr.Item("pa_darave").ToString = "D" Then

                dtr.Item("pa_importo") = dImporto
                dtr.Item("pa_importoda") = dImporto
                dtr.Item("pa_impval") = dImpVal
                dtr.Item("pa_impvalda") = dImpVal
                dtr.Item("pa_impolist") = 0
                dtr.Item("pa_impolistda") = 0

            Else

                dtr.Item("pa_importo") = dImporto * -1
                dtr.Item("pa_importoda") = dImporto
                dtr.Item("pa_impval") = dImpVal * -1
                dtr.Item("pa_impvalda") = dImpVal
                dtr.Item("pa_impolist") = 0
                dtr.Item("pa_impolistda") = 0

            End If

            dtr.Item("pa_controp") = dtrTm.Item("tm_conto")
            dtr.Item("pa_codvalu") = dtrTm.Item("tm_valuta")
            dtr.Item("pa_cambio") = dtrTm.Item("tm_cambio")
            dtr.Item("pa_origine") = "C"
            dtr.Item("pa_datdoc") = dtrPN.Item("pn_datdoc")
            dtr.Item("pa_numdoc") = dtrPN.Item("pn_numdoc")
            dtr.Item("pa_alfdoc") = dtrPN.Item("pn_alfdoc")
            dtr.Item("pa_datreg") = dtrPN.Item("pn_datreg")
            dtr.Item("pa_numreg") = dtrPN.Item("pn_numreg")
            dtr.Item("pa_riga") = dtrPN.Item("pn_riga")
            dtr.Item("pa_note") = DBNull.Value
            dtr.Item("pa_codart") = " "
            dtr.Item("pa_desart") = DBNull.Value
            dtr.Item("pa_codcope") = 0
            dtr.Item("pa_codlavo") = 0
            dtr.Item("pa_daore") = 0
            dtr.Item("pa_aore") = 0
            dtr.Item("pa_lotto") = 0
            ' Stores the ledger worked out from the analytic account code.
            dtr.Item("pa_mastro") = mastro
            ' Both the start and end dates are the registration date, so the row covers a single
            ' day.
            dtr.Item("pa_datini") = NTSCDate(dtrPN.Item("pn_datreg"))
            dtr.Item("pa_datfin") = NTSCDate(dtrPN.Item("pn_datreg"))
            dtr.Item("pa_integr") = IIf(bInt, "S", "N").ToString
            dtr.Item("pa_contocg") = lContocg
            dtr.Item("pa_livrib") = 0
            dtr.Item("pa_codcenaorig") = 0
            ' Only the local reference is dropped; the row remains in dttCA.
            dtr = Nothing

            bRet = True

        Catch Ex As Exception

            ' The error path is the same as in TrattaSnaCa: rethrow, or raise a remote event and
            ' return False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Ex, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Ex, Me, "", oApp.InfoError, "", False)))

            Return bRet

        Finally

            ' Runs on every exit, early Return True paths included, and empties the lookup table.
            dttCheck.Clear()

        End Try

        Return bRet

    End Function

End Class
