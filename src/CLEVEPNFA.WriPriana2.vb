' Turns one general-ledger row of dttPN, found by registration number and row, into paired
' analytical-accounting rows appended to dttCA2, and reports True when it wrote or had nothing to
' write and False when it had to write and could not. When strTipo is "0" the source amounts come
' from the lines of the warehouse document in dtrTm, loaded by GetMovmagCA2; for the other handled
' codes a single row is built from a counterpart account chosen by strTipo. The source rows are
' gathered in the work table dttMagCoge, their total is forced to match the ledger row's debit or
' credit, and each surviving row then gets a new "PX" progressive plus a row and its opposite. The
' method relies on class state filled elsewhere: dttPN, dttCA2, the settings tables dttPecx,
' dttPeac and dttPeve, dttAnagcaPecx, oCldPnfa, lConclpriv, nEscomp and the flags
' bGirocontoIvaIndedRipartito and bCaDcRaggruppaCorr.
Option Strict Off
Option Explicit On

Imports BEPRGNPV.BE__PRGN
Imports BE__FRWK
Imports BECGGNEF.BE__CGGN
Imports BECGGNEF
Imports BEPRGNPV
Imports BDVEPNFA
Imports BE__BASN
Imports BD__BASE
Imports BELBMENU
Imports BDVEPNFA.CLDVEPNFA
Imports SytaVan.CLN__STD
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    'la funzione restituisce:
    '.T.--> se ha scritto o non doveva scrivere
    '.F.--> se doveva scrivere e non ha scritto
    'treadd indica se è una riga aggiunta
    Public Overridable Function WriPriana2(ByVal nRigaChiamante As Integer, ByRef dtrTm As DataRow, ByVal lNumreg As Integer, ByVal nRigaCG As Integer, _
                                           ByVal strTipo As String, ByVal nCodcove As Integer, ByRef dtrControp As DataRow, _
                                           ByVal dIvaInded As Decimal, ByRef dttTmOrig As DataTable, _
                                           ByVal dIvaIndedval As Decimal) As Boolean
        ' Holds the arguments by position for CheckInvokeCustomFunction, so a custom
        ' implementation can replace them; positions 1, 6 and 8 are read back into the ByRef
        ' parameters.
        Dim arrParam As ArrayList
        Dim rslt As Object
        Dim dtrPN As DataRow = Nothing
        Dim lConcontr As Integer = 0
        Dim lProgrCA2 As Integer = 0
        Dim nRigacaIns As Integer = 0
        Dim strErrore As String = ""
        Dim dtrAccComp As DataRow = Nothing
        ' Work table of source rows, one per pair of rows to write in dttCA2; filled by
        ' GetMovmagCA2 when strTipo is "0", or rebuilt by hand with a single row otherwise.
        Dim dttMagCoge As New DataTable
        ' Cache of the TABCACA lookup, reloaded in the write loop only when the code changes from
        ' one source row to the next; cleared in Finally.
        Dim dttTica As New DataTable
        ' Set for tm_tipork K, J, L and "(" (tested again when filtering warehouse rows); it makes
        ' the counterpart lookups read dttPeac and tb_contrfornstd instead of dttPeve and
        ' tb_contrclistd.
        Dim bTrcaddTmOrig As Boolean = False
        Dim dttCoveApp As New DataTable
        ' Assigning Nothing to a Decimal gives 0, so all these accumulators start from zero;
        ' dareresp and darevalresp are reused as running totals or remainders by the two branches
        ' that spread dIvaInded.
        Dim dareresp As Decimal = Nothing
        Dim darevalresp As Decimal = Nothing
        Dim dIvaIndedp As Decimal = Nothing
        Dim dIvaIndedvalp As Decimal = Nothing
        Dim dprnexptot As Decimal = Nothing
        Try
            ' The ByRef DataRow and DataTable arguments go in by reference, so a custom function
            ' can swap them and the swapped objects are copied back below.
            arrParam = New ArrayList(New Object() {nRigaChiamante, dtrTm, lNumreg, nRigaCG, _
                                           strTipo, nCodcove, dtrControp, _
                                           dIvaInded, dttTmOrig})
            rslt = Nothing

            ' When a custom implementation handles the call, its ByRef results and its Boolean
            ' result are taken as they are and none of the logic below runs.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, arrParam, rslt) Then

                dtrTm = CType(arrParam(1), DataRow)
                dtrControp = CType(arrParam(6), DataRow)
                dttTmOrig = CType(arrParam(8), DataTable)
                Return CType(rslt, Boolean)
            End If

            ' Code "2" has nothing to write and counts as success.
            If strTipo = "2" Then
                Return True
            End If

            ' Select returns the matching rows and (0) takes the first; if none matches, the
            ' indexing throws and the Catch block reports the error.
            dtrPN = dttPN.Select("pn_numreg = " & lNumreg.ToString & " AND pn_riga = " & nRigaCG.ToString)(0)

            'Riga vuota
            If CLN__STD.NTSCDec(dtrPN("pn_dare")) = 0 And CLN__STD.NTSCDec(dtrPN("pn_avere")) = 0 Then
                ' A row with zero debit and zero credit has no amount to distribute, so it is
                ' treated as written.
                Return True
            End If

            ' The same four document types are tested again when warehouse rows are filtered; here
            ' the result only steers which settings table feeds the counterpart lookups.
            If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "(" Then
                bTrcaddTmOrig = True
            End If

            ' Code "0" takes its amounts from the warehouse document lines; every other code
            ' builds one row from a counterpart account in the Else branch.
            If strTipo = "0" Then
                ' Without a counterpart code there are no lines to look up, so nothing is written
                ' and the call still succeeds.
                If nCodcove = 0 Then
                    Return True
                End If
                With oCldPnfa
                    ' Loads into dttMagCoge the lines of the document identified by type, year,
                    ' series and number, for counterpart nCodcove and the date range carried by
                    ' dtrControp; a False result from the loader ends the method with False.
                    If Not .GetMovmagCA2(strDittaCorrente, dtrTm("tm_tipork").ToString, _
                                 NTSCInt(dtrTm("tm_anno")), dtrTm("tm_serie").ToString, _
                                 NTSCInt(dtrTm("tm_numdoc")), nCodcove, _
                                 NTSCDate(dtrControp("strDtInizOrig")).ToShortDateString, _
                                 NTSCDate(dtrControp("strDtFinOrig")).ToShortDateString, _
                                 dttMagCoge, NTSCStr(dtrTm("xx_raggr")), _
                                 NTSCInt(dtrTm("xx_dtttm")), dttTmOrig, _
                                 bCaDcRaggruppaCorr) Then
                        Return False
                    End If
                End With

                'Se trovato il conto di magazzino non collegato le righe corrispondenti
                If dttMagCoge.Rows.Count > 0 Then
                    'Scarto righe merce nel caso la nc sia merce 
                    If dttMagCoge.Select("mm_magaz2 <> 0").Length > 0 Then
                        Dim ardtrDaEliminare() As DataRow
                        Dim dtrTmp As DataRow
                        Dim nIndTmp As Integer
                        'inizio modifica GAP091
                        If dtrTm("tm_tipork").ToString = "J" Or dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "(" Then
                            'fine modifica GAP091
                            'Autofattura con uscita di  magazzino sede primaria
                            ardtrDaEliminare = dttMagCoge.Select("km_carscar = -1")

                            ' Rows are deleted through the array that Select returned rather than
                            ' while enumerating Rows, so the loop is not disturbed; the check
                            ' above only asks whether any row has mm_magaz2 <> 0, but the deletion
                            ' then hits every row with km_carscar -1, whatever its mm_magaz2.
                            For nIndTmp = 0 To ardtrDaEliminare.Length - 1
                                dtrTmp = ardtrDaEliminare(nIndTmp)
                                dtrTmp.Delete()
                            Next
                        Else
                            ' For the other document types the rows with km_carscar 1 are dropped
                            ' instead; rows with any other km_carscar value survive either branch.
                            ardtrDaEliminare = dttMagCoge.Select("km_carscar = 1")

                            For nIndTmp = 0 To ardtrDaEliminare.Length - 1
                                dtrTmp = ardtrDaEliminare(nIndTmp)
                                dtrTmp.Delete()
                            Next
                        End If
                        ' Removes the rows marked as deleted, so the Rows.Count test and the
                        ' Rows(0) adjustments below only see the survivors.
                        dttMagCoge.AcceptChanges()
                    End If
                End If

                ' No usable line left means the row had to be written and could not be, so a
                ' warning is logged and False is returned.
                If dttMagCoge.Rows.Count = 0 Then
                    Me.LogWrite(oApp.Tr(Me, _
                                        130078185650739569, _
                                        "ATTENZIONE: Nel documento di magazzino non è stata trovata nessuna riga con contropartita vendite/acquisti |" & nCodcove & "| (che ha collegato un conto di CG che richiede la CA)" & _
                                             " che soddisfi le richieste della 'Contabilità analitica duplice contabile' (possibli cause: causale di magazzino che non gestisce la CA," & _
                                             " stampa riga uguale a 'SCONTO MERCE NC', conto contropartita CA non impostato)."), True)
                    Return False
                Else

                    ' A nonzero dIvaInded is spread over the lines; with zero the line values are
                    ' used as loaded.
                    If Not dIvaInded = 0 Then
                        ' Each line grows by its share of dIvaInded, scaled against pn_dare net of
                        ' dIvaInded: with pn_dare 1220, dIvaInded 220 and lines of 600 and 400,
                        ' the lines become 600+132=732 and 400+88=488; dareresp starts at 1220 and
                        ' loses each new value, so whatever rounding leaves over ends on Rows(0).
                        ' If pn_dare equals dIvaInded the Decimal division throws and the Catch
                        ' block handles it.
                        If bGirocontoIvaIndedRipartito Then
                            dareresp = NTSCDec(dtrPN("pn_dare"))
                            darevalresp = NTSCDec(dtrPN("pn_dareval"))
                            For Each dtrTemp As DataRow In dttMagCoge.Rows
                                dIvaIndedp = ArrDbl(dIvaInded / (NTSCDec(dtrPN("pn_dare")) - dIvaInded) * NTSCDec(dtrTemp("mm_valore")) _
                                                  , oCldPnfa.TrovaNdec(0))

                                ' The currency share is worked out the same way from pn_dareval,
                                ' and is zero when there is no currency amount to spread.
                                If Not dIvaIndedval = 0 Then
                                    dIvaIndedvalp = ArrDbl(dIvaIndedval / (NTSCDec(dtrPN("pn_dareval")) - dIvaIndedval) * NTSCDec(dtrTemp("mm_valorev")) _
                                           , oCldPnfa.TrovaNdec(0))
                                Else
                                    dIvaIndedvalp = 0
                                End If


                                dtrTemp("mm_valore") = NTSCDec(dtrTemp("mm_valore")) + dIvaIndedp

                                dtrTemp("mm_valorev") = NTSCDec(dtrTemp("mm_valorev")) + dIvaIndedvalp

                                ' After the loop dareresp holds pn_dare minus the sum of the new
                                ' line values, which is just the difference left by passing each
                                ' share through ArrDbl with TrovaNdec(0).
                                dareresp = dareresp - NTSCDec(dtrTemp("mm_valore"))
                                darevalresp = darevalresp - NTSCDec(dtrTemp("mm_valorev"))
                            Next

                            ' The first line absorbs the remainders, so the line values add up to
                            ' pn_dare and pn_dareval exactly.
                            dttMagCoge.Rows(0)("mm_valore") = NTSCDec(dttMagCoge.Rows(0)("mm_valore")) + dareresp
                            dttMagCoge.Rows(0)("mm_valorev") = NTSCDec(dttMagCoge.Rows(0)("mm_valorev")) + darevalresp
                        Else
                            ' In this branch each line is replaced by its share of dIvaInded
                            ' alone: the first loop totals the loaded values (dareresp starts at
                            ' 0), then lines of 600 and 400 with dIvaInded 220 become
                            ' 220/1000*600=132 and 220/1000*400=88.
                            For Each dtrTemp As DataRow In dttMagCoge.Rows
                                dareresp = dareresp + NTSCDec(dtrTemp("mm_valore"))
                                darevalresp = darevalresp + NTSCDec(dtrTemp("mm_valorev"))
                            Next
                            For Each dtrTemp As DataRow In dttMagCoge.Rows
                                ' A zero dareresp makes this Decimal division throw, which ends in
                                ' the Catch block.
                                dtrTemp("mm_valore") = ArrDbl(dIvaInded / dareresp * NTSCDec(dtrTemp("mm_valore")) _
                                                           , oCldPnfa.TrovaNdec(0))
                                ' The currency share is computed only when both the currency total
                                ' and the line's own currency value are nonzero, which also avoids
                                ' dividing by zero; otherwise the line's currency value becomes 0.
                                If darevalresp * NTSCDec(dtrTemp("mm_valorev")) <> 0 Then
                                    dtrTemp("mm_valorev") = ArrDbl(dIvaIndedval / darevalresp * NTSCDec(dtrTemp("mm_valorev")) _
                                                           , oCldPnfa.TrovaNdec(0))
                                Else
                                    dtrTemp("mm_valorev") = 0
                                End If
                            Next
                            ' dIvaInded and dIvaIndedval are ByVal, so they can be reused here as
                            ' remainders: each is reduced by the new line values without touching
                            ' the caller's variables.
                            For Each dtrTemp As DataRow In dttMagCoge.Rows
                                dIvaInded = dIvaInded - NTSCDec(dtrTemp("mm_valore"))
                                dIvaIndedval = dIvaIndedval - NTSCDec(dtrTemp("mm_valorev"))
                            Next
                            ' Whatever the shares did not cover goes to the first line, so the
                            ' lines add up to the original dIvaInded and dIvaIndedval.
                            dttMagCoge.Rows(0)("mm_valore") = NTSCDec(dttMagCoge.Rows(0)("mm_valore")) + dIvaInded
                            dttMagCoge.Rows(0)("mm_valorev") = NTSCDec(dttMagCoge.Rows(0)("mm_valorev")) + dIvaIndedval
                        End If
                    End If

                End If
            Else
                'Scrittura riga  proveniente dai conti clienti fornitori 

                dttMagCoge = New DataTable
                ' The columns are the ones the write loop reads from each source row, so the
                ' single row built here goes through the same code as the warehouse lines.
                dttMagCoge.Columns.Add("ac_accperi", GetType(String))
                dttMagCoge.Columns.Add("ac_richcena", GetType(String))
                dttMagCoge.Columns.Add("ac_richcfam", GetType(String))
                dttMagCoge.Columns.Add("ac_richcomm", GetType(String))
                dttMagCoge.Columns.Add("ac_richdivi", GetType(String))
                dttMagCoge.Columns.Add("ac_richstab", GetType(String))
                dttMagCoge.Columns.Add("ac_richarti", GetType(String))
                dttMagCoge.Columns.Add("ac_richcli", GetType(String))
                dttMagCoge.Columns.Add("mm_contocontr", GetType(Integer))
                dttMagCoge.Columns.Add("tb_codcacadd", GetType(Integer))
                dttMagCoge.Columns.Add("mm_codcena", GetType(Integer))
                dttMagCoge.Columns.Add("mm_codcfam", GetType(String))
                dttMagCoge.Columns.Add("mm_commeca", GetType(Integer))
                dttMagCoge.Columns.Add("mm_subcommeca", GetType(String))
                dttMagCoge.Columns.Add("mm_pmtaskid", GetType(Integer))
                dttMagCoge.Columns.Add("mm_coddivi", GetType(Integer))
                dttMagCoge.Columns.Add("tb_codstab", GetType(Integer))
                dttMagCoge.Columns.Add("mm_codart", GetType(String))
                dttMagCoge.Columns.Add("mm_fase", GetType(Integer))
                dttMagCoge.Columns.Add("tm_codcli", GetType(Integer))
                dttMagCoge.Columns.Add("mm_ump", GetType(String))
                dttMagCoge.Columns.Add("mm_quant", GetType(Decimal))
                dttMagCoge.Columns.Add("km_carscar", GetType(Integer))
                dttMagCoge.Columns.Add("mm_valore", GetType(Decimal))
                dttMagCoge.Columns.Add("mm_tipork", GetType(String))
                dttMagCoge.Columns.Add("mm_anno", GetType(Integer))
                dttMagCoge.Columns.Add("mm_serie", GetType(String))
                dttMagCoge.Columns.Add("mm_numdoc", GetType(Integer))
                dttMagCoge.Columns.Add("mm_riga", GetType(Integer))
                dttMagCoge.Columns.Add("lce_rigaa", GetType(Integer))
                dttMagCoge.Columns.Add("mm_valorev", GetType(Decimal))

                ' Each code reads one counterpart setting, passes it through CoveAggControp and
                ' looks it up in TABCOVE with ValCodiceDb into dttCoveApp; tb_concova of the first
                ' row found becomes lConcontr.
                Select Case strTipo
                    ' When the ledger account is lConclpriv or the document's own tm_conto, the
                    ' standard counterpart in dttPecx is used; any other account is mapped
                    ' straight to its account by GetContoCaDaContoCGFromTabcove.
                    Case "1"
                        'Riga 1 
                        If NTSCInt(dtrPN("pn_conto")) = lConclpriv _
                       Or NTSCInt(dtrPN("pn_conto")) = NTSCInt(dtrTm("tm_conto")) Then
                            If bTrcaddTmOrig Then
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPecx.Rows(0)("tb_contrfornstd"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            Else
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPecx.Rows(0)("tb_contrclistd"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            End If
                            ' Rows(0) assumes the TABCOVE lookup returned a row; an empty result
                            ' throws and is handled by the Catch block.
                            lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))
                        Else
                            lConcontr = oCldPnfa.GetContoCaDaContoCGFromTabcove(strDittaCorrente, NTSCInt(dtrPN("pn_conto")))
                        End If

                    ' Codes "3", "4", "5", "7" and "8" all follow one pattern: a dttPeac field for
                    ' the document types flagged in bTrcaddTmOrig, the matching dttPeve field
                    ' otherwise.
                    Case "3"
                        'Riga 2 
                        If bTrcaddTmOrig Then
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrriin"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        Else
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrriin"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        End If
                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))

                    Case "4"
                        'Riga 3 
                        If bTrcaddTmOrig Then
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrimba"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        Else
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrimba"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        End If
                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))
                    Case "5"
                        'Riga 5
                        If bTrcaddTmOrig Then
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrriac"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        Else
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrriac"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        End If
                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))

                    ' The sign of tm_abbuono picks between two fields, and the pairing is reversed
                    ' between the two sides: a positive value reads tb_acontrabat from dttPeac but
                    ' tb_contrabpa from dttPeve.
                    Case "6"
                        'Riga 6
                        If bTrcaddTmOrig Then
                            If NTSCDec(dtrTm("tm_abbuono")) > 0 Then
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrabat"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            Else
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrabpa"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            End If
                        Else
                            If NTSCDec(dtrTm("tm_abbuono")) > 0 Then
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrabpa"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            Else
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrabat"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            End If
                        End If
                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))
                    Case "7"
                        'Riga 7
                        If bTrcaddTmOrig Then
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontromag"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        Else
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contromag"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        End If

                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))
                    Case "8"
                        If bTrcaddTmOrig Then
                            'Riga 8
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrribo"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        Else
                            'Riga 8
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrribo"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        End If
                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))
                    Case "9"
                        ' A positive tb_concassp on the document row wins over both settings
                        ' tables.
                        If NTSCInt(dtrTm("tb_concassp")) > 0 Then
                            'Riga 9
                            oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dtrTm("tb_concassp"))).ToString, _
                                                 strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                        Else
                            If bTrcaddTmOrig Then
                                'Riga 9
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeac.Rows(0)("tb_acontrcas"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            Else
                                'Riga 9
                                oCldPnfa.ValCodiceDb(CoveAggControp(NTSCInt(dttPeve.Rows(0)("tb_contrcas"))).ToString, _
                                                     strDittaCorrente, "TABCOVE", "N", "", dttCoveApp, "", "", "")
                            End If
                        End If
                        lConcontr = NTSCInt(dttCoveApp.Rows(0)("tb_concova"))
                    ' Codes "10" to "15" set lConcontr to 0 on purpose, and any code not listed
                    ' keeps its starting value of 0, so all of them reach the warning below and
                    ' write nothing.
                    Case "10"
                        lConcontr = Nothing
                    Case "11"
                        lConcontr = Nothing
                    Case "12"
                        lConcontr = Nothing
                    Case "13"
                        lConcontr = Nothing
                    Case "14"
                        lConcontr = Nothing
                    Case "15"
                        lConcontr = Nothing
                End Select

                ' Comparing an Integer with Nothing is the same as comparing it with 0; the method
                ' returns True, so the logged warning is the only sign that no row was written.
                If lConcontr = Nothing Then
                    Me.LogWrite(oApp.Tr(Me, _
                                    129593420535917968, _
                                    "ATTENZIONE: non è stato possibile determinare il conti di CA da associare al conto di CG |" _
                                    & dtrPN("pn_conto").ToString & "| tramite le contropartite vendite/acquisti. " & _
                                         "l'archivio della contabilità analitica Duplice contabile non verrà aggiornato correttamente."), True)
                    Return True
                End If

                With oCldPnfa
                    ' dttCoveApp is reused to load the account's own record from ANAGCA, whose
                    ' ac_* flags later decide which dimensions are copied.
                    .ValCodiceDb(lConcontr.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCoveApp, "", "", "")
                    ' The single source row takes its dimensions from the document header in
                    ' dtrTm; article, unit and sub-order are blank, and with quantity and
                    ' km_carscar at 0 any quantity written later comes out as 0.
                    dttMagCoge.Rows.Add(dttMagCoge.NewRow)
                    With dttMagCoge.Rows(0)
                        dttMagCoge.Rows(0).Item("mm_contocontr") = dttCoveApp.Rows(0).Item("ac_conto")
                        .Item("ac_accperi") = dttCoveApp.Rows(0).Item("ac_accperi")
                        .Item("ac_richcena") = dttCoveApp.Rows(0).Item("ac_richcena")
                        .Item("ac_richcfam") = dttCoveApp.Rows(0).Item("ac_richcfam")
                        .Item("ac_richcomm") = dttCoveApp.Rows(0).Item("ac_richcomm")
                        .Item("ac_richdivi") = dttCoveApp.Rows(0).Item("ac_richdivi")
                        .Item("ac_richstab") = dttCoveApp.Rows(0).Item("ac_richstab")
                        .Item("ac_richarti") = dttCoveApp.Rows(0).Item("ac_richarti")
                        .Item("ac_richcli") = dttCoveApp.Rows(0).Item("ac_richcli")
                        .Item("tb_codcacadd") = dtrTm("tb_codcacadd")
                        .Item("mm_codcena") = dtrTm("tm_codcena")
                        .Item("mm_codcfam") = dtrTm("tm_codcfam")
                        .Item("mm_commeca") = dtrTm("tm_commeca")
                        .Item("mm_subcommeca") = " "
                        .Item("mm_pmtaskid") = 0
                        .Item("mm_coddivi") = dtrTm("tm_coddivi")
                        .Item("tb_codstab") = dtrTm("tb_codstab")
                        .Item("mm_codart") = " "
                        .Item("mm_fase") = 0
                        .Item("tm_codcli") = dtrTm("tm_codcli")
                        .Item("mm_ump") = " "
                        .Item("mm_quant") = 0
                        .Item("km_carscar") = 0
                        ' The row carries the full ledger amount, pn_dare when nonzero and
                        ' pn_avere otherwise, so the total check below finds no difference.
                        .Item("mm_valore") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, CLN__STD.NTSCDec(dtrPN("pn_dare")), CLN__STD.NTSCDec(dtrPN("pn_avere")))
                        .Item("mm_tipork") = DBNull.Value
                        .Item("mm_anno") = 0
                        .Item("mm_serie") = DBNull.Value
                        .Item("mm_numdoc") = 0
                        .Item("mm_riga") = 0
                        .Item("lce_rigaa") = 0
                        .Item("mm_valorev") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dareval")) <> 0, CLN__STD.NTSCDec(dtrPN("pn_dareval")), CLN__STD.NTSCDec(dtrPN("pn_avereval")))
                    End With
                    ' Emptied so the ANAGCA data does not remain in the shared lookup table;
                    ' Finally clears it again on every exit.
                    dttCoveApp.Clear()
                End With

                ' Commits the added row so it behaves like the committed rows of the warehouse
                ' branch.
                dttMagCoge.AcceptChanges()
            End If

            'Totalizzo il documento
            For Each dtrTemp As DataRow In dttMagCoge.Rows
                ' The total of the source rows is compared below with the side of the ledger row
                ' that carries the amount.
                dprnexptot = dprnexptot + NTSCDec(dtrTemp("mm_valore"))
            Next

            ' Any gap between the ledger amount and the total goes to the first row, so the
            ' written amounts add up to the ledger row: with pn_dare 1000 and lines totalling
            ' 999.99, Rows(0) gains 0.01. There is always at least one row here, since both
            ' branches guarantee it.
            If NTSCDec(dtrPN("pn_dare")) <> 0 Then
                If NTSCDec(dtrPN("pn_dare")) <> dprnexptot Then
                    dttMagCoge.Rows(0)("mm_valore") = CLN__STD.NTSCDec(dttMagCoge.Rows(0)("mm_valore")) + (NTSCDec(dtrPN("pn_dare")) - dprnexptot)
                End If
            Else
                If NTSCDec(dtrPN("pn_avere")) <> dprnexptot Then
                    dttMagCoge.Rows(0)("mm_valore") = CLN__STD.NTSCDec(dttMagCoge.Rows(0)("mm_valore")) + (NTSCDec(dtrPN("pn_avere")) - dprnexptot)
                End If
            End If

            ' Each source row gets its own progressive and, unless both its quantity and amount
            ' come out as zero, two rows in dttCA2: one on the account of the source row and an
            ' opposite one on a balancing account.
            For Each dtrCoge As DataRow In dttMagCoge.Rows
                'Gestione della contabiulita analitica
                'Inserimento della riga nella contabiulita analitica

                lProgrCA2 = oCldPnfa.LegNuma(strDittaCorrente, "PX", " ", 0, True)

                ' The progressive read by LegNuma is written back through AggNuma; on error a
                ' remote event is raised and False returned, while pairs already added for earlier
                ' source rows stay in dttCA2.
                lProgrCA2 = oCldPnfa.AggNuma(strDittaCorrente, "PX", " ", 0, lProgrCA2, True, True, strErrore, Nothing)

                If Not strErrore = "" Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", strErrore))
                    Return False
                End If
                ' The balancing account comes from dttPecx: the tb_acontocoll* fields when the
                ' ledger row is a debit, the tb_dcontocoll* fields when it is a credit, with
                ' ac_accperi N, S or D choosing the plain, "s" or "d" field. Any other value keeps
                ' dtrAccComp from the previous pass, which is Nothing on the first pass.
                If Not CLN__STD.NTSCDec(dtrPN("pn_dare")) = 0 Then
                    Select Case CLN__STD.NTSCStr(dtrCoge("ac_accperi")).ToUpper
                        Case "N"
                            'conto collegato
                            dtrAccComp = dttAnagcaPecx.Select("ac_conto = " & dttPecx.Rows(0)("tb_acontocoll").ToString)(0)
                        Case "S"
                            'conto storno
                            dtrAccComp = dttAnagcaPecx.Select("ac_conto = " & dttPecx.Rows(0)("tb_acontocolls").ToString)(0)
                        Case "D"
                            'conto storno
                            dtrAccComp = dttAnagcaPecx.Select("ac_conto = " & dttPecx.Rows(0)("tb_acontocolld").ToString)(0)
                    End Select
                Else
                    Select Case CLN__STD.NTSCStr(dtrCoge("ac_accperi")).ToUpper
                        Case "N"
                            'conto collegato
                            dtrAccComp = dttAnagcaPecx.Select("ac_conto = " & dttPecx.Rows(0)("tb_dcontocoll").ToString)(0)
                        Case "S"
                            'conto storno
                            dtrAccComp = dttAnagcaPecx.Select("ac_conto = " & dttPecx.Rows(0)("tb_dcontocolls").ToString)(0)
                        Case "D"
                            'conto storno
                            dtrAccComp = dttAnagcaPecx.Select("ac_conto = " & dttPecx.Rows(0)("tb_dcontocolld").ToString)(0)
                    End Select
                End If

                ' A source row without a code in tb_codcacadd stops the loop with a warning but
                ' still returns True; pairs written for earlier rows are kept.
                If NTSCInt(dtrCoge("tb_codcacadd")) = 0 Then
                    Me.LogWrite(oApp.Tr(Me, _
                                        129593420376406250, _
                                        "ATTENZIONE: nel documento di magazzino ANNO/SERIE/NUMERO |" & NTSCInt(dtrTm("tm_anno")).ToString & "/" _
                                         & dtrTm("tm_serie").ToString & "/" & NTSCInt(dtrTm("tm_numdoc")).ToString & "| è indicata una causale di magazzino che " _
                                         & "non espone la causale di CA. L'archivio della contabilità analitica Duplice contabile non verrà aggiornato correttamente."), True)
                    Return True
                End If

                ' TABCACA is read only for the first row or when the code differs from the cached
                ' tb_codcaca, since consecutive rows usually share it.
                If dttTica.Rows.Count = 0 Then
                    oCldPnfa.ValCodiceDb(NTSCInt(dtrCoge("tb_codcacadd")).ToString, strDittaCorrente, "TABCACA", "N", "", dttTica, "", "", "")
                Else
                    If NTSCInt(dttTica.Rows(0)("tb_codcaca")) <> NTSCInt(dtrCoge("tb_codcacadd")) Then
                        oCldPnfa.ValCodiceDb(NTSCInt(dtrCoge("tb_codcacadd")).ToString, strDittaCorrente, "TABCACA", "N", "", dttTica, "", "", "")
                    End If
                End If

                ' On the first row of the pair a debit ledger row gives pa2_rigarg 1, "D" and
                ' pa2_idrigacontrop 2, and a credit row gives 2, "A" and 1; the opposite row swaps
                ' all three.
                dttCA2.Rows.Add(dttCA2.NewRow)
                With dttCA2.Rows(dttCA2.Rows.Count - 1)
                    .Item("codditt") = strDittaCorrente
                    .Item("pa2_progr") = lProgrCA2
                    .Item("pa2_rigarg") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, 1, 2)
                    .Item("pa2_darave") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, "D", "A")
                    .Item("pa2_idrigacontrop") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, 2, 1)
                    .Item("pa2_escomp") = nEscomp
                    .Item("pa2_conto") = dtrCoge("mm_contocontr")
                    .Item("pa2_codcaca") = dtrCoge("tb_codcacadd")
                    ' Each dimension is copied only when the account's matching ac_rich* flag is
                    ' not "N"; otherwise the column keeps the default of the new row.
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richcena")) = "N") Then
                        .Item("pa2_codcena") = dtrCoge("mm_codcena")
                    End If
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richcfam")) = "N") Then
                        .Item("pa2_codcfam") = dtrCoge("mm_codcfam")
                    End If
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richcomm")) = "N") Then
                        .Item("pa2_commeca") = dtrCoge("mm_commeca")
                        .Item("pa2_subcommeca") = dtrCoge("mm_subcommeca")
                        .Item("pa2_idwbs") = dtrCoge("mm_pmtaskid")
                    End If
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richdivi")) = "N") Then
                        .Item("pa2_coddivi") = dtrCoge("mm_coddivi")
                    End If
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richstab")) = "N") Then
                        .Item("pa2_codstab") = dtrCoge("tb_codstab")
                    End If
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richarti")) = "N") Then
                        .Item("pa2_codart") = dtrCoge("mm_codart")
                        .Item("pa2_fase") = dtrCoge("mm_fase")
                    End If


                    ' And binds tighter than Or, so quantity is written for a debit row when
                    ' tb_dqta is "S" and for a credit row when tb_aqta is "S"; multiplying by
                    ' km_carscar gives it its sign.
                    If CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0 And dttTica.Rows(0)("tb_dqta").ToString = "S" Or _
                        CLN__STD.NTSCDec(dtrPN("pn_dare")) = 0 And dttTica.Rows(0)("tb_aqta").ToString = "S" Then
                        .Item("pa2_unmis") = dtrCoge("mm_ump")
                        .Item("pa2_quant") = NTSCDec(dtrCoge("mm_quant")) * NTSCDec(dtrCoge("km_carscar"))
                        .Item("pa2_quantda") = dtrCoge("mm_quant")
                    End If

                    .Item("pa2_codvalu") = dtrTm("tm_valuta")
                    .Item("pa2_cambio") = dtrTm("tm_cambio")
                    If Not (CLN__STD.NTSCStr(dtrCoge("ac_richcli")) = "N") Then
                        .Item("pa2_codcli") = dtrCoge("tm_codcli")
                    End If

                    ' pa2_importo is signed by the side (a 500 line on a credit row gives -500),
                    ' while pa2_importoda always keeps the unsigned 500.
                    .Item("pa2_importo") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, _
                                                CLN__STD.NTSCDec(dtrCoge("mm_valore")), _
                                                CLN__STD.NTSCDec(dtrCoge("mm_valore")) * -1)
                    .Item("pa2_importoda") = CLN__STD.NTSCDec(dtrCoge("mm_valore"))
                    ' The currency sign follows pn_dareval on its own, not pn_dare.
                    .Item("pa2_impval") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dareval")) <> 0, _
                                                CLN__STD.NTSCDec(dtrCoge("mm_valorev")), _
                                                CLN__STD.NTSCDec(dtrCoge("mm_valorev")) * -1)
                    .Item("pa2_impvalda") = CLN__STD.NTSCDec(dtrCoge("mm_valorev"))
                    .Item("pa2_origine") = "C"
                    ' Only rows taken from warehouse lines carry a reference to their document
                    ' line.
                    If strTipo = "0" Then
                        .Item("pa2_mmtipork") = dtrCoge("mm_tipork")
                        .Item("pa2_mmanno") = dtrCoge("mm_anno")
                        .Item("pa2_mmserie") = dtrCoge("mm_serie")
                        .Item("pa2_mmnumdoc") = dtrCoge("mm_numdoc")
                        .Item("pa2_mmriga") = dtrCoge("mm_riga")
                        .Item("pa2_lcerigaa") = NTSCInt(dtrCoge("lce_rigaa"))
                    End If
                    .Item("pa2_datdoc") = dtrPN("pn_datdoc")
                    .Item("pa2_numdoc") = dtrPN("pn_numdoc")
                    .Item("pa2_alfdoc") = dtrPN("pn_alfdoc")
                    .Item("pa2_datreg") = dtrPN("pn_datreg")
                    .Item("pa2_numreg") = dtrPN("pn_numreg")
                    .Item("pa2_riga") = dtrPN("pn_riga")
                    .Item("pa2_datini") = dtrPN("pn_datini")
                    .Item("pa2_datfin") = dtrPN("pn_datfin")
                    .Item("pa2_integr") = dtrPN("pn_integr")
                    .Item("pa2_ultagg") = dtrPN("pn_ultagg")
                    ' Records the user who ran the operation.
                    .Item("pa2_opnome") = oApp.User.Nome
                End With

                ' A row whose quantity and amount are both zero is removed; since it is still in
                ' Added state, Delete takes it out of the table at once, and no opposite row is
                ' written.
                If NTSCDec(dttCA2.Rows(dttCA2.Rows.Count - 1)("pa2_quant")) = 0 And _
                        NTSCDec(dttCA2.Rows(dttCA2.Rows.Count - 1)("pa2_importo")) = 0 Then
                    dttCA2.Rows(dttCA2.Rows.Count - 1).Delete()
                Else
                    'Scrivo solo se ci sono valori significativi
                    'Scrive riga opposta
                    dttCA2.Rows.Add(dttCA2.NewRow)
                    ' The opposite row shares the progressive and the causal code but posts to the
                    ' balancing account; its dimensions follow the ac_rich* flags of that account,
                    ' except the customer, which still follows the source row's ac_richcli.
                    With dttCA2.Rows(dttCA2.Rows.Count - 1)
                        .Item("codditt") = strDittaCorrente
                        .Item("pa2_progr") = lProgrCA2
                        .Item("pa2_rigarg") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, 2, 1)
                        .Item("pa2_darave") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, "A", "D")
                        .Item("pa2_idrigacontrop") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, 1, 2)
                        .Item("pa2_escomp") = nEscomp
                        .Item("pa2_conto") = dtrAccComp("ac_conto")
                        .Item("pa2_codcaca") = dtrCoge("tb_codcacadd")
                        If Not (CLN__STD.NTSCStr(dtrAccComp("ac_richcena")) = "N") Then
                            .Item("pa2_codcena") = dtrCoge("mm_codcena")
                        End If
                        If Not (CLN__STD.NTSCStr(dtrAccComp("ac_richcfam")) = "N") Then
                            .Item("pa2_codcfam") = dtrCoge("mm_codcfam")
                        End If
                        If Not (CLN__STD.NTSCStr(dtrAccComp("ac_richcomm")) = "N") Then
                            .Item("pa2_commeca") = dtrCoge("mm_commeca")
                            .Item("pa2_subcommeca") = dtrCoge("mm_subcommeca")
                            .Item("pa2_idwbs") = dtrCoge("mm_pmtaskid")
                        End If
                        If Not (CLN__STD.NTSCStr(dtrAccComp("ac_richdivi")) = "N") Then
                            .Item("pa2_coddivi") = dtrCoge("mm_coddivi")
                        End If
                        If Not (CLN__STD.NTSCStr(dtrAccComp("ac_richstab")) = "N") Then
                            .Item("pa2_codstab") = dtrCoge("tb_codstab")
                        End If

                        If Not (CLN__STD.NTSCStr(dtrAccComp("ac_richarti")) = "N") Then
                            .Item("pa2_codart") = dtrCoge("mm_codart")
                            .Item("pa2_fase") = dtrCoge("mm_fase")
                        End If

                        ' The quantity test swaps tb_aqta and tb_dqta with respect to the first
                        ' row, matching its reversed side.
                        If CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0 And dttTica.Rows(0)("tb_aqta").ToString = "S" Or _
                          CLN__STD.NTSCDec(dtrPN("pn_dare")) = 0 And dttTica.Rows(0)("tb_dqta").ToString = "S" Then
                            .Item("pa2_unmis") = dtrCoge("mm_ump")
                            ' The quantity is negated with respect to the first row, so the two
                            ' quantities cancel out.
                            .Item("pa2_quant") = NTSCDec(dtrCoge("mm_quant")) * NTSCDec(dtrCoge("km_carscar")) * -1
                            .Item("pa2_quantda") = dtrCoge("mm_quant")
                        End If
                        .Item("pa2_codvalu") = dtrTm("tm_valuta")
                        .Item("pa2_cambio") = dtrTm("tm_cambio")
                        If Not (CLN__STD.NTSCStr(dtrCoge("ac_richcli")) = "N") Then
                            .Item("pa2_codcli") = dtrCoge("tm_codcli")
                        End If

                        ' The amounts are the negation of the first row's, so a debit pair holds
                        ' +500 and -500 and the pair adds up to zero.
                        .Item("pa2_importo") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dare")) <> 0, _
                                                   CLN__STD.NTSCDec(dtrCoge("mm_valore")) * -1, _
                                                   CLN__STD.NTSCDec(dtrCoge("mm_valore")))
                        .Item("pa2_importoda") = CLN__STD.NTSCDec(dtrCoge("mm_valore"))
                        .Item("pa2_impval") = IIf(CLN__STD.NTSCDec(dtrPN("pn_dareval")) <> 0, _
                                                   CLN__STD.NTSCDec(dtrCoge("mm_valorev")) * -1, _
                                                   CLN__STD.NTSCDec(dtrCoge("mm_valorev")))
                        .Item("pa2_impvalda") = CLN__STD.NTSCDec(dtrCoge("mm_valorev"))
                        .Item("pa2_origine") = "C"
                        'Tolto aggiornamenyo ripartizione
                        .Item("pa2_datdoc") = dtrPN("pn_datdoc")
                        .Item("pa2_numdoc") = dtrPN("pn_numdoc")
                        .Item("pa2_alfdoc") = dtrPN("pn_alfdoc")
                        .Item("pa2_datreg") = dtrPN("pn_datreg")
                        .Item("pa2_numreg") = dtrPN("pn_numreg")
                        .Item("pa2_riga") = dtrPN("pn_riga")
                        .Item("pa2_datini") = dtrPN("pn_datini")
                        .Item("pa2_datfin") = dtrPN("pn_datfin")
                        .Item("pa2_integr") = dtrPN("pn_integr")
                        ' Only the opposite row keeps the ledger account the pair came from.
                        .Item("pa2_contocg") = dtrPN("pn_conto")
                        .Item("pa2_ultagg") = dtrPN("pn_ultagg")
                        .Item("pa2_opnome") = oApp.User.Nome
                    End With
                End If
                ' Commits the rows added in this pass, so they end up in Unchanged state.
                dttCA2.AcceptChanges()
            Next
            ' Every source row has been handled, so the ledger row counts as written.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error goes up as an exception; otherwise it
            ' is raised as a remote event and the function ends without a Return, giving the
            ' default False.
            If GestErrorCallThrow() Then Throw (New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False)))
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Runs on every exit, including the early returns, so the two lookup tables are left
            ' empty.
            dttTica.Clear()
            dttCoveApp.Clear()
        End Try
    End Function


End Class
