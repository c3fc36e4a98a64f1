' Writes one prima nota row into dttPN for a document and, when strTregiva is not a single space,
' a matching IVA row into dttMO. Wripn first validates the causale, then applies account-based
' overrides of the competence period, then works out the IVA competence date, including
' accentramento rules read from tabduri. It fills the PN row from its arguments, from the document
' header row dtrTm and from class-level state, and adds the amount to the running dTdare or
' dTavere total. The IVA row copies most of its values from the PN row just added, so it must be
' built after that row is complete. One scratch DataTable, dtTotal, is reused for every lookup and
' cleared between them.
Imports System.Windows.Forms
Imports System.Data.OleDb

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLD__BASE
Imports SytaVan.CLD_BASN
Imports SytaVan.CLDVEPNFA

Partial Public Class CLEVEPNFA

    Inherits CLE__BASN

#Region " Funzioni"

    ''' <summary>
    ''' Returns True once the rows are added. It returns False when the IVA code is not found, or
    ''' when the IVA competence date is on or before the last IVA settlement; in both cases a log
    ''' entry is written. It also returns False after a handled exception that is not rethrown. On
    ''' those early returns the PN row has already been appended to dttPN.
    ''' </summary>
    Public Overridable Function Wripn(ByVal lIDriga As Integer, ByRef dtrTm As DataRow, ByVal strDatreg As String _
                             , ByVal lNumreg As Integer _
                             , ByVal lRiga As Integer _
                             , ByVal lConto As Integer _
                             , ByVal strAnpartite As String _
                             , ByVal strAnscaden As String _
                             , ByVal strDescr As String _
                             , ByVal nCausale As Integer _
                             , ByVal dImporto As Decimal _
                             , ByVal strDarave As String _
                             , ByVal nNregiva As Integer _
                             , ByVal strTregiva As String _
                             , ByVal nCodIva As Integer _
                             , ByVal dImponib As Decimal _
                             , ByVal lNumprot As Integer _
                             , ByVal dImpVal As Decimal _
                             , ByVal dImponibval As Decimal _
                             , ByVal lControp As Integer _
                             , Optional ByVal dDtIniz As String = "" _
                             , Optional ByVal dDtFin As String = "" _
                             , Optional ByVal strAlfpro As String = " " _
                             , Optional ByVal lRigaiva As Integer = 0) As Boolean

        ' Scratch table shared by GetContoPerWripn, GetTabduriTabatti and GetTabcivaRow; each use
        ' reads only Rows(0) and then clears it.
        Dim dtTotal As New DataTable
        Dim iMesedataris As Integer = 0

        Dim strDtIvaReg As String = ""

        ' "*" means no accentramento rule was found; the Select on it is skipped.
        Dim strTpnDatTab As String = "*"
        ' Holds an_sosppr of the primary account. It stays "N" unless the account lookup runs, so
        ' the lConRicSosp substitution further down cannot fire otherwise.
        Dim strAccertamento As String = "N"

        Try

            ' Validates the causale against TABCAUC with strDescauc passed in; that field is the
            ' one later written into pn_descauc.
            oCldPnfa.ValCodiceDb(nCausale.ToString, strDittaCorrente, "TABCAUC", "N", strDescauc, Nothing, "", "", "")

            'Lettura conto primario per verifica imputazione conto collegamento
            If bCa2 Or strPrgParent = "BNPAPNPA" Then
                ' Only runs when bCa2 is set or the parent program is BNPAPNPA. When an_accperi is
                ' "N", any dDtIniz/dDtFin passed by the caller are overwritten with strDatreg, so
                ' the competence period collapses to the registration day.
                oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtTotal)
                If dtTotal.Rows.Count > 0 Then
                    strAccertamento = NTSCStr(dtTotal.Rows(0).Item("an_sosppr"))
                    If NTSCStr(dtTotal.Rows(0).Item("an_accperi")) = "N" Then
                        dDtIniz = strDatreg
                        dDtFin = strDatreg
                    End If
                End If
                dtTotal.Clear()
            End If

            ' The accentramento lookup applies only when all four conditions hold: a nonzero IVA
            ' register number, strGestdtciva = "R", an IVA competence date equal to the document
            ' date, and no deroga. In every other case the Else branch simply uses tm_dtcomiva.
            If nNregiva <> 0 And strGestdtciva = "R" And NTSCDate(dtrTm.Item("tm_dtcomiva")) = NTSCDate(strDatdoc) And bDerogaIva = False Then
                'cerco nella tabduri l'inizio del movimento autotrasportatore
                oCldPnfa.GetTabduriTabatti(strDittaCorrente, strTregiva, nNregiva, NTSCDate(dtrTm.Item("tm_dtcomiva")).Year, dtTotal)
                ' If no tabduri row exists, strTpnDatTab stays "*" and strDtIvaReg is left unset
                ' by this block. The competence-date fallback before pn_dtcomiva then decides
                ' which date is used.
                If dtTotal.Rows.Count > 0 Then
                    'tb_regautotr indica se è un autotrasportatore
                    If dtTotal.Rows(0).Item("tb_regautotr").ToString = "N" Then
                        ' Not an autotrasportatore: the document's own competence date is used,
                        ' and the GoTo skips the accentramento Select. The Clear is needed here
                        ' because the shared Clear after the If block is jumped over.
                        strDtIvaReg = NTSCDate(dtrTm.Item("tm_dtcomiva")).ToShortDateString

                        dtTotal.Clear()
                        GoTo AGGIORNA_TPNDATTAB
                    End If

                    ' autotrasportatore
                    bAutotrasportatore = True

                    ' Accentramento del movimento IVA
                    ' M per accentramento mensile
                    ' T per accentramento trimestrale
                    ' A per accentramento annuale, utilizzo la data del documento corrente
                    strTpnDatTab = dtTotal.Rows(0).Item("tb_atmentri").ToString
                End If
                ' Reached only on the autotrasportatore path or when no row was found.
                dtTotal.Clear()

                If strTpnDatTab <> "*" Then
                    Select Case strTpnDatTab
                        Case "M"
                            ' "M" passes the date one month after tm_dtcomiva to FineMese. For
                            ' example, a competence date in month 1 is handed to FineMese as a
                            ' date in month 2.
                            strDtIvaReg = FineMese(NTSCDate(dtrTm.Item("tm_dtcomiva")).AddMonths(1).ToShortDateString)
                        Case "T"
                            ' "T" maps each quarter to the quarter-end string one quarter later.
                            ' Month 2 gives 30/06 of the same year, month 5 gives 30/09, month 8
                            ' gives 31/12, and month 11 gives 31/03 of the following year. In that
                            ' last case the year is the competence year + 1.
                            iMesedataris = Month(NTSCDate(dtrTm.Item("tm_dtcomiva")))
                            If iMesedataris <= 3 Then strDtIvaReg = "30/06/" & Year(NTSCDate(dtrTm.Item("tm_dtcomiva")))
                            If iMesedataris > 3 And iMesedataris <= 6 Then strDtIvaReg = "30/09/" & Year(NTSCDate(dtrTm.Item("tm_dtcomiva")))
                            If iMesedataris > 6 And iMesedataris <= 9 Then strDtIvaReg = "31/12/" & Year(NTSCDate(dtrTm.Item("tm_dtcomiva")))
                            If iMesedataris > 9 Then strDtIvaReg = "31/03/" & Year(NTSCDate(dtrTm.Item("tm_dtcomiva"))) + 1
                        Case "A"
                            ' stesso giorno documento
                            strDtIvaReg = NTSCDate(dtrTm.Item("tm_dtcomiva")).ToShortDateString
                    End Select
                End If
            Else
                strDtIvaReg = NTSCDate(dtrTm.Item("tm_dtcomiva")).ToShortDateString
            End If

AGGIORNA_TPNDATTAB:
            '--------------------------------------------------------------------------------------------------------
            ' Riga dare o avere
            '
            '--------------------------------------------------------------------------------------------------------

            dttPN.Rows.Add(dttPN.NewRow)
            With dttPN.Rows(dttPN.Rows.Count - 1)

                .Item("codditt") = strDittaCorrente
                .Item("pn_datreg") = NTSCDate(strDatreg)
                .Item("pn_numreg") = lNumreg
                .Item("pn_riga") = lRiga

                ' For these two lIDriga values pn_csriga is forced to -2; otherwise the column
                ' keeps whatever default the new row has.
                If lIDriga = 1100 Or lIDriga = 1110 Then .Item("pn_csriga") = -2

                If strPrgParent = "BNPAPNPA" Then
                    ' In the BNPAPNPA path, with a nonzero nWriPnTipologia and bWripnIncassato
                    ' false, the account is swapped only when lConRicSosp is nonzero and the
                    ' account is flagged S. Example: lConto 100, lConRicSosp 200 and
                    ' strAccertamento "S" give pn_conto 200 and pn_contodef 100; otherwise
                    ' pn_conto is 100 and pn_contodef is 0.
                    If nWriPnTipologia = 0 Or bWripnIncassato Then
                        .Item("pn_conto") = lConto
                        .Item("pn_contodef") = 0
                    Else
                        .Item("pn_conto") = IIf(lConRicSosp <> 0 And strAccertamento = "S", lConRicSosp, lConto)
                        .Item("pn_contodef") = IIf(lConRicSosp <> 0 And strAccertamento = "S", lConto, 0)
                    End If
                Else
                    .Item("pn_conto") = lConto
                    .Item("pn_tmtipork") = NTSCStr(dtrTm.Item("tm_tipork"))
                    .Item("pn_tmanno") = NTSCInt(dtrTm.Item("tm_anno"))
                    .Item("pn_tmserie") = NTSCStr(dtrTm.Item("tm_serie"))
                    .Item("pn_tmnumdoc") = NTSCInt(dtrTm.Item("tm_numdoc"))
                    .Item("pn_tmtipreg") = "F"
                    If lIDriga >= 22000 And lIDriga <= 23000 Then .Item("pn_tmtipreg") = "O"
                    If lIDriga >= 23500 And lIDriga <= 26000 Then .Item("pn_tmtipreg") = "I"
                End If
                .Item("pn_causale") = nCausale
                .Item("pn_partite") = strAnpartite
                .Item("pn_scadenz") = strAnscaden
                .Item("pn_darave") = strDarave

                ' Sign convention: dare rows store positive amounts, and avere rows store
                ' pn_importo, pn_impval and both imponibile columns negated, while pn_avere and
                ' pn_avereval stay positive. Example: dImporto 100 with "A" gives pn_importo -100,
                ' pn_avere 100 and adds 100 to dTavere. Any strDarave other than "D" is treated as
                ' avere.
                If strDarave = "D" Then
                    .Item("pn_importo") = dImporto
                    .Item("pn_dare") = dImporto
                    .Item("pn_avere") = 0
                    .Item("pn_impval") = dImpVal
                    .Item("pn_avereval") = 0
                    .Item("pn_dareval") = dImpVal
                    .Item("pn_imponib") = dImponib
                    .Item("pn_imponibval") = dImponibval

                    ' Running totals are rounded on each add to the decimals returned by
                    ' TrovaNdec(0), so the totals match the rounded row amounts.
                    dTdare = ArrDbl(dTdare + dImporto, oCldPnfa.TrovaNdec(0))
                Else
                    .Item("pn_importo") = dImporto * -1
                    .Item("pn_dare") = 0
                    .Item("pn_avere") = dImporto
                    .Item("pn_impval") = dImpVal * -1
                    .Item("pn_avereval") = dImpVal
                    .Item("pn_dareval") = 0
                    .Item("pn_imponib") = dImponib * -1
                    .Item("pn_imponibval") = dImponibval * -1

                    dTavere = ArrDbl(dTavere + dImporto, oCldPnfa.TrovaNdec(0))
                End If

                .Item("pn_datdoc") = NTSCDate(strDatdoc)
                .Item("pn_annpar") = nAnnpar
                .Item("pn_alfpar") = strAlfpar
                .Item("pn_numpar") = lNumpar
                .Item("pn_alfdoc") = strAlfdoc
                .Item("pn_numdoc") = lNumdoc
                .Item("pn_descr") = strDescr
                .Item("pn_escomp") = nEscomp
                .Item("pn_controp") = lControp
                .Item("pn_fllg") = " "
                .Item("pn_flri") = " "
                .Item("pn_flst") = " "

                .Item("pn_tregiva") = strTregiva
                .Item("pn_nregiva") = nNregiva

                .Item("pn_codiva") = nCodIva
                ' With an IVA code, rate, indetraibilità and tipacq come from the tabciva row. An
                ' unknown code aborts the whole call, with the PN row already appended.
                If nCodIva > 0 Then

                    '.. legge l'aliquota Iva
                    GetTabcivaRow(nCodIva, dtTotal)

                    If dtTotal.Rows.Count = 0 Then
                        LogWrite(oApp.Tr(Me, 128770949628568000, "Attenzione! Codice Iva |" & nCodIva & "| inesistente nel documento |" & strEstremidoc & "|."), True)

                        Return False
                    End If

                    .Item("pn_aliqiva") = NTSCDec(dtTotal.Rows(0).Item("tb_aliq"))
                    .Item("pn_indetr") = NTSCDec(dtTotal.Rows(0).Item("tb_inded"))
                    .Item("pn_tipacq") = NTSCStr(dtTotal.Rows(0).Item("tb_tipacq"))
                    ' pn_flcee takes tb_prestserv from the header, with "N" turned into "M". The
                    ' block that follows may replace it.
                    .Item("pn_flcee") = IIf(dtrTm.Item("tb_prestserv").ToString = "N", "M", dtrTm.Item("tb_prestserv").ToString).ToString

                    ' When the natura operazione comes from the IVA code, either explicitly ("S")
                    ' or, if unset, when bit 256 is on in ModuliExtDittaDitt, tb_rilanacq replaces
                    ' pn_flcee. This happens only when its upper-cased value is one of S, M, A, B,
                    ' C, D or E; any other value leaves the header-derived flag in place.
                    If strNaturaOperazDaCodiva = "S" Or (strNaturaOperazDaCodiva = "" And (ModuliExtDittaDitt(strDittaCorrente) And 256) <> 0) Then
                        If dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "S" Or dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "M" Or _
                            dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "A" Or dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "B" Or _
                            dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "C" Or dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "D" Or _
                            dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper = "E" Then
                            .Item("pn_flcee") = dtTotal.Rows(0).Item("tb_rilanacq").ToString.ToUpper
                        End If
                    End If

                    .Item("pn_rsmvidim") = "N"

                    ' pn_rsmvidim becomes "S" only for a first-row subject type "R", flag "M", and
                    ' an IVA register that is neither "A" nor blank. Because it reads pn_flcee, it
                    ' must follow the tb_rilanacq override.
                    If strTipsogivaContoPrimaRiga = "R" And NTSCStr(.Item("pn_flcee")) = "M" And strTregiva <> "A" And strTregiva.Trim <> "" Then
                        .Item("pn_rsmvidim") = "S"
                    End If

                    dtTotal.Clear()

                Else
                    ' Without an IVA code, the IVA columns get neutral values, and pn_flcee still
                    ' follows tb_prestserv with no tabciva override.
                    .Item("pn_aliqiva") = 0
                    .Item("pn_indetr") = 0
                    .Item("pn_tipacq") = " "
                    .Item("pn_flcee") = IIf(dtrTm.Item("tb_prestserv").ToString = "N", "M", dtrTm.Item("tb_prestserv").ToString).ToString
                End If

                .Item("pn_numpro") = lNumprot
                .Item("pn_codvalu") = dtrTm.Item("tm_valuta")

                .Item("pn_codccos") = 0
                .Item("pn_ultdesc") = " "


                '.. Conto IVA collegato solo in caso di aliquota esistente
                If nCodIva <> 0 Then
                    If dtrTm.Item("tm_tipork").ToString = "F" Or dtrTm.Item("tm_tipork").ToString = "I" Then
                        .Item("pn_contocf") = RitornaContoPrimaRiga(NTSCInt(dtrTm.Item("tm_conto")), dtrTm, strAnscaden)
                        If NTSCInt(.Item("pn_contocf")) = 0 Then .Item("pn_contocf") = lControp
                    Else
                        .Item("pn_contocf") = lControp
                    End If
                Else
                    .Item("pn_contocf") = 0
                End If

                .Item("pn_cambio") = dtrTm.Item("tm_cambio")
                .Item("pn_integr") = IIf(bInt, "S", "N").ToString

                .Item("pn_dtvaluta") = NTSCDate(strDatreg)
                ' The competence period defaults to the registration date at each end that the
                ' caller left empty. It may also have been forced to strDatreg by the an_accperi
                ' check.
                If dDtIniz <> "" Then
                    .Item("pn_datini") = NTSCDate(dDtIniz)
                Else
                    .Item("pn_datini") = NTSCDate(strDatreg)
                End If

                If dDtFin <> "" Then
                    .Item("pn_datfin") = NTSCDate(dDtFin)
                Else
                    .Item("pn_datfin") = NTSCDate(strDatreg)

                End If

                .Item("pn_spunta") = "N"
                .Item("pn_chiusecb") = "N"

                .Item("pn_ultagg") = NTSCDate(Date.Now.ToShortDateString)
                .Item("pn_opnome") = oApp.User.Nome

                ' With deroga, the form's date wins. Otherwise strDtIvaReg is used unless it
                ' resolves to the same date as IntSetDate("01/10/1900"), in which case strDatreg
                ' is used.
                If bDerogaIva Then
                    .Item("pn_dtcomiva") = NTSCDate(strDtcomivaForm)
                Else
                    .Item("pn_dtcomiva") = NTSCDate(IIf(NTSCDate(strDtIvaReg) <> NTSCDate(IntSetDate("01/10/1900")), strDtIvaReg, strDatreg))
                End If


                ' The comparison is >=, so a competence date equal to the last settlement date is
                ' also rejected. For example, a settlement date equal to pn_dtcomiva logs the
                ' message and returns False.
                If NTSCDate(strDtulliqi) >= NTSCDate(.Item("pn_dtcomiva")) Then
                    LogWrite(oApp.Tr(Me, 128770950361612000, "Data competenza IVA (|" & NTSCDate(.Item("pn_dtcomiva")).ToShortDateString & "|) anteriore all'ultima liquidazione Iva (|" & strDtulliqi & "|) nel documento |" & strEstremidoc & "|. Documento non contabilizzato."), True)

                    Return False
                End If


                ' Plafond competence follows the document date when the proposal setting is "D",
                ' otherwise the registration date. The IVA row repeats the same rule.
                If strDataPlafondProposta = "D" Then
                    .Item("pn_dtcomplaf") = NTSCDate(.Item("pn_datdoc"))
                Else
                    .Item("pn_dtcomplaf") = NTSCDate(strDatreg)
                End If

                .Item("pn_alfpro") = strAlfpro
                .Item("pn_rigaiva") = lRigaiva

                .Item("pn_descauc") = strDescauc


                ' pn_rivend depends on pn_tipacq, so it must follow the tabciva read that sets
                ' that column.
                .Item("pn_rivend") = IIf(NTSCStr(.Item("pn_tipacq")) = "R", "S", "N")


                .Item("pn_flrsm1") = "O"
                If strPrgParent = "BNPAPNPA" Then
                    .Item("pn_flrsm2") = IIf(nCodIva = 0, "N", "A").ToString
                Else
                    .Item("pn_flrsm2") = "N"
                End If

                .Item("pn_movincp") = 0
                .Item("pn_movcron") = 0
                ' Only the first row of a bProfes document gets chronological codes. If not
                ' incassato the code is 7, or 8 when tm_tipork is "2". If incassato, both
                ' pn_movcron and pn_movincp are 1.
                If bProfes And lRiga = 1 Then
                    If bWripnIncassato = False Then
                        .Item("pn_movcron") = 7
                    End If
                    If bWripnIncassato = False And NTSCStr(dtrTm.Item("tm_tipork")) = "2" Then
                        .Item("pn_movcron") = 8
                    End If

                    If bWripnIncassato Then .Item("pn_movcron") = 1
                    If bWripnIncassato Then .Item("pn_movincp") = 1
                End If

                'aggiorna la data registrazione associata alla rigaiva
                If strOldgesived = "N" And lRiga = 1 And (dtrTm.Item("tm_tipork").ToString = "D" Or dtrTm.Item("tm_tipork").ToString = "A" Or dtrTm.Item("tm_tipork").ToString = "N" Or dtrTm.Item("tm_tipork").ToString = "E" Or dtrTm.Item("tm_tipork").ToString = "P" Or dtrTm.Item("tm_tipork").ToString = "S" Or dtrTm.Item("tm_tipork").ToString = "J" Or dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" Or dtrTm.Item("tm_tipork").ToString = "T" Or dtrTm.Item("tm_tipork").ToString = "£" Or dtrTm.Item("tm_tipork").ToString = "(") And strFattsosp = "S" Then
                    If strIEDDatreg.Trim <> "" Then
                        .Item("pn_ieddatregr") = NTSCDate(strIEDDatreg)
                        .Item("pn_iednumregr") = lIEDNumreg
                        .Item("pn_iedrigaregr") = nIEDRigareg
                    Else
                        .Item("pn_ieddatregr") = NTSCDate(strDatreg)
                        .Item("pn_iednumregr") = lNumreg
                        .Item("pn_iedrigaregr") = 1
                    End If
                Else

                End If

            End With
            '--------------------------------------------------------------------------------------------------------
            '
            '  Riga Iva
            '
            '--------------------------------------------------------------------------------------------------------
            'Scrittura Iva
            '--------------------------------------------------------------------------------------------------------

            If strTregiva <> " " Then

                ' The IVA row reads everything from dttPN.Rows(Count - 1), so no other row may be
                ' added to dttPN between building the PN row and this block.
                dttMO.Rows.Add(dttMO.NewRow)

                With dttMO.Rows(dttMO.Rows.Count - 1)
                    .Item("codditt") = strDittaCorrente
                    .Item("mi_datreg") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_datreg")
                    .Item("mi_numreg") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_numreg")
                    .Item("mi_riga") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_riga")
                    .Item("mi_conto") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_conto")
                    .Item("mi_datmast") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_datreg")
                    .Item("mi_alfmast") = " "
                    .Item("mi_nummast") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_numreg")
                    .Item("mi_causale") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_causale")
                    ' The IVA register date is pn_dtcomiva when strGestdtciva is "R", otherwise
                    ' pn_datreg.
                    .Item("mi_datreg3") = IIf(strGestdtciva = "R", dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_dtcomiva"), dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_datreg"))
                    .Item("mi_tregiva") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_tregiva")
                    .Item("mi_nregiva") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_nregiva")

                    ' Both branches copy pn_numpro; the only difference is that registers "A" and
                    ' "T" leave mi_alfdoc3 blank instead of using pn_alfdoc.
                    If dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_tregiva").ToString = "A" Or dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_tregiva").ToString = "T" Then
                        .Item("mi_numpro") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_numpro")
                        .Item("mi_alfdoc3") = " "
                    Else
                        .Item("mi_numpro") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_numpro")
                        .Item("mi_alfdoc3") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_alfdoc")
                    End If

                    .Item("mi_datdoc") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_datdoc")
                    .Item("mi_alfdoc") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_alfdoc")
                    .Item("mi_numdoc") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_numdoc")
                    .Item("mi_alfpar") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_alfpar")
                    .Item("mi_annpar") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_annpar")
                    .Item("mi_numpar") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_numpar")
                    .Item("mi_escomp") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_escomp")
                    .Item("mi_contocf") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_contocf")
                    .Item("mi_darave") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_darave")
                    .Item("mi_importo") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_importo")
                    .Item("mi_codiva") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_codiva")
                    .Item("mi_aliqiva") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_aliqiva")
                    .Item("mi_indetr") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_indetr")
                    .Item("mi_imponib") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_imponib")

                    ' imposto dati fatture extracontabili
                    .Item("mi_prodef") = "P"
                    .Item("mi_controp") = 0
                    .Item("mi_tipacq") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_tipacq")

                    ' imposto la valuta
                    .Item("mi_codvalu") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_codvalu")
                    .Item("mi_impval") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_impval")
                    .Item("mi_cambio") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_cambio")
                    .Item("mi_imponibval") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_imponibval")

                    .Item("mi_dtorael") = ""

                    .Item("mi_integr") = IIf(bInt, "S", "N").ToString


                    .Item("mi_flcee") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_flcee")
                    .Item("mi_dtcomiva") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_dtcomiva")
                    If strDataPlafondProposta = "D" Then
                        .Item("mi_dtcomplaf") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_datdoc")
                    Else
                        .Item("mi_dtcomplaf") = NTSCDate(strDatreg)
                    End If

                    ' Outside BNPAPNPA, mi_flrsm2 is not set here and keeps the new row's default.
                    If strPrgParent = "BNPAPNPA" Then
                        .Item("mi_flrsm2") = "A"
                    End If

                    .Item("mi_ultagg") = NTSCDate(Date.Now.ToShortDateString)

                    .Item("mi_rivend") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_rivend")
                    .Item("mi_alfpro") = dttPN.Rows(dttPN.Rows.Count - 1).Item("pn_alfpro")

                    .Item("mi_rigareg") = 0

                    'aggiorna la data registrazione associata alla rigaiva
                    If strOldgesived = "N" And (dtrTm.Item("tm_tipork").ToString = "D" Or dtrTm.Item("tm_tipork").ToString = "A" Or dtrTm.Item("tm_tipork").ToString = "N" Or dtrTm.Item("tm_tipork").ToString = "E" Or dtrTm.Item("tm_tipork").ToString = "P" Or dtrTm.Item("tm_tipork").ToString = "S" Or dtrTm.Item("tm_tipork").ToString = "J" Or dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" Or dtrTm.Item("tm_tipork").ToString = "T" Or dtrTm.Item("tm_tipork").ToString = "£" Or dtrTm.Item("tm_tipork").ToString = "(") And strFattsosp = "S" Then
                        If strIEDDatreg.Trim <> "" Then
                            .Item("mi_tipoivaed") = "N"
                            .Item("mi_ieddatregr") = NTSCDate(strIEDDatreg)
                            .Item("mi_iednumregr") = lIEDNumreg
                            .Item("mi_iedrigaregr") = nIEDRigareg
                        Else
                            .Item("mi_tipoivaed") = "F"   'fattura sospesa
                            .Item("mi_ieddatregr") = .Item("mi_datreg")
                            .Item("mi_iednumregr") = .Item("mi_numreg")
                            .Item("mi_iedrigaregr") = 1
                        End If
                    Else
                        .Item("mi_tipoivaed") = " "
                        .Item("mi_ieddatregr") = DBNull.Value
                        .Item("mi_iednumregr") = 0
                        .Item("mi_iedrigaregr") = 0
                    End If
                End With
            End If

            Return True

        Catch Err As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown as NTSException or
            ' raised as a remote event. In the second case execution falls through to Return
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            End If

            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))

        Finally
            ' Runs on every exit path, including the early Return False ones, so the scratch table
            ' never carries rows between calls.
            dtTotal.Clear()
        End Try

        Return False
    End Function

#End Region

End Class
