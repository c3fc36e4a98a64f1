' The data layer of this module: the reads and writes of posting documents into accounting.
Partial Public Class CLDVEPNFA
    Inherits CLD__BASE

    ''' <summary>The counterpart code of a payment code on a cash register (REPCPAGA), 0 if none.</summary>
    Public Overridable Function GetContropFromRepcpaga(ByVal strDitta As String, ByVal strCodrepc As String, ByVal lCodpaga As Integer) As Integer
        Dim dttRepc As DataTable = OpenRecordset("SELECT rp_controp FROM repcpaga WHERE codditt = @p0 AND rp_codrepc = @p1 AND rp_codpaga = @p2",
                                                 strDitta, strCodrepc, lCodpaga)
        If dttRepc.Rows.Count = 0 Then Return 0
        Return NTSCInt(dttRepc.Rows(0)("rp_controp"))
    End Function

    ''' <summary>Whether the company issues effects with the closing of the customer's item (ANADITAC).</summary>
    Public Overridable Function DittaConEmissioneEffettiChiusuraCliente(ByVal strDitta As String) As Boolean
        Dim dttAc As DataTable = OpenRecordset("SELECT ac_effchiucli FROM anaditac WHERE codditt = @p0", strDitta)
        Return dttAc.Rows.Count > 0 AndAlso NTSCStr(dttAc.Rows(0)("ac_effchiucli")) = "S"
    End Function

    ''' <summary>The company's additional parcel data (ANADITPA).</summary>
    Public Overridable Function GetAnaditpa(ByVal strDitta As String, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM anaditpa WHERE codditt = @p0", strDitta)
        Return True
    End Function

    ''' <summary>Every row of the company in a table, in a DataTable named as the table.</summary>
    Public Overridable Function GetTabella(ByVal strDitta As String, ByVal strTabella As String) As DataTable
        If Not Text.RegularExpressions.Regex.IsMatch(strTabella, "^[A-Za-z][A-Za-z0-9_]*$") Then Throw New ArgumentException(strTabella)
        Dim dttOut As DataTable = OpenRecordset("SELECT * FROM " & strTabella.ToLower & " WHERE codditt = @p0", strDitta)
        dttOut.TableName = strTabella
        Return dttOut
    End Function

    ''' <summary>An empty table with the columns of a table of the database, named as the table, each column
    ''' carrying its database default.</summary>
    Public Overridable Function GetStrutturaTabella(ByVal strTabella As String) As DataTable
        If Not Text.RegularExpressions.Regex.IsMatch(strTabella, "^[A-Za-z][A-Za-z0-9_]*$") Then Throw New ArgumentException(strTabella)
        Dim dttOut As DataTable = OpenRecordset("SELECT * FROM " & strTabella.ToLower & " WHERE false")
        dttOut.TableName = strTabella
        Dim dttDef As DataTable = OpenRecordset("SELECT column_name, column_default FROM information_schema.columns WHERE table_schema = current_schema() " &
                                                "AND table_name = @p0 AND column_default IS NOT NULL", strTabella.ToLower)
        If dttDef.Rows.Count = 0 Then Return dttOut
        ' The defaults are expressions of the catalogue, worked out by the database in one row.
        Dim dtrVal As DataRow = OpenRecordset("SELECT " & String.Join(", ", dttDef.Rows.Cast(Of DataRow).Select(
                                              Function(r) CStr(r("column_default")) & " AS """ & CStr(r("column_name")) & """"))).Rows(0)
        For Each dtrDef As DataRow In dttDef.Rows
            dttOut.Columns(CStr(dtrDef("column_name"))).DefaultValue = dtrVal(CStr(dtrDef("column_name")))
        Next
        Return dttOut
    End Function

    ''' <summary>
    ''' The documents of type strTipork to post: in the ranges of year, date, series and number, of
    ''' document type nTipobf (0: any), not yet posted unless bRielab, with what posting reads of their
    ''' document type, its cause, their payment codes, warehouse cause, shop and cash session. With
    ''' strTipoSel other than 0 a document goes on its invoicing account (tm_contfatt) when it has one.
    ''' </summary>
    Public Overridable Function GetDocumentiDaContab(ByVal strDitta As String, ByVal strTipork As String, ByVal strTipoSel As String, ByVal nAnno As Integer, ByVal strDatdocDa As String, ByVal strDatdocA As String, ByVal strSerieDa As String, ByVal strSerieA As String, ByVal lNumdocDa As Integer, ByVal lNumdocA As Integer, ByVal bRielab As Boolean, ByVal nTipobf As Integer, ByRef dttDoc As DataTable, ByVal bBnrepnco As Boolean) As Boolean
        dttDoc = OpenRecordset("SELECT t.*, COALESCE(tp.tb_codcauc, 0) AS tb_codcauc, COALESCE(tp.tb_prestserv, ' ') AS tb_prestserv, " &
                               "COALESCE(tp.tb_flacconto, ' ') AS tb_flacconto, COALESCE(ca.tb_numregi, 0) AS tb_numregi, " &
                               "COALESCE(p1.tb_concassp, 0) AS tb_concassp, COALESCE(p2.tb_concassp, 0) AS tb_concassp2, " &
                               "COALESCE(p1.tb_codcovg, 0) AS tb_codcovg, COALESCE(cm.tb_codcacadd, 0) AS tb_codcacadd, " &
                               "COALESCE(st.tb_codstab, 0) AS tb_codstab, COALESCE(st.tb_contocorrinc, 0) AS tb_contocorrinc, " &
                               "COALESCE(cc.mc_datapertura, '1900-01-01') AS mc_datapertura, CAST('N' AS varchar) AS xx_raggr, 0 AS xx_dtttm " &
                               "FROM testmag t " &
                               "LEFT JOIN tabtpbf tp ON tp.codditt = t.codditt AND tp.tb_codtpbf = t.tm_tipobf " &
                               "LEFT JOIN tabcauc ca ON ca.codditt = t.codditt AND ca.tb_codcauc = tp.tb_codcauc " &
                               "LEFT JOIN tabpaga p1 ON p1.codditt = t.codditt AND p1.tb_codpaga = t.tm_codpaga " &
                               "LEFT JOIN tabpaga p2 ON p2.codditt = t.codditt AND p2.tb_codpaga = t.tm_codpaga2 " &
                               "LEFT JOIN tabcaum cm ON cm.codditt = t.codditt AND cm.tb_codcaum = t.tm_causale " &
                               "LEFT JOIN tabstab st ON st.codditt = t.codditt AND st.tb_codstab = t.tm_codstab " &
                               "LEFT JOIN chiucassa cc ON cc.codditt = t.codditt AND cc.mc_codrepc = t.tm_codrepc " &
                               "AND CAST(t.tm_datdoc AS date) BETWEEN CAST(cc.mc_datapertura AS date) AND CAST(cc.mc_datchiusura AS date) " &
                               "WHERE t.codditt = @p0 AND t.tm_tipork = @p1 AND t.tm_anno = @p2 AND t.tm_datdoc BETWEEN @p3 AND @p4 " &
                               "AND t.tm_serie COLLATE ""C"" BETWEEN @p5 AND @p6 AND t.tm_numdoc BETWEEN @p7 AND @p8 " &
                               "AND (@p9 OR t.tm_flcont <> 'S') AND (@p10 = 0 OR t.tm_tipobf = @p10) " &
                               "ORDER BY t.tm_anno, t.tm_serie, t.tm_numdoc",
                               strDitta, strTipork, nAnno, NTSCDate(strDatdocDa), NTSCDate(strDatdocA), strSerieDa, strSerieA,
                               lNumdocDa, lNumdocA, bRielab, nTipobf)
        If strTipoSel <> "0" Then
            For Each dtrDoc As DataRow In dttDoc.Rows
                If NTSCInt(dtrDoc("tm_contfatt")) <> 0 Then dtrDoc("tm_conto") = dtrDoc("tm_contfatt")
            Next
            dttDoc.AcceptChanges()
        End If
        Return True
    End Function

    ''' <summary>Whether an item (account, year, series, number) is new: it has no due dates yet.</summary>
    Public Overridable Function TestNewDoc(ByVal strDitta As String, ByVal lConto As Integer, ByVal bInt As Boolean, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer) As Boolean
        Dim dttSc As DataTable = OpenRecordset("SELECT count(*) AS n FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_annpar = @p2 " &
                                               "AND sc_alfpar = @p3 AND sc_numpar = @p4 AND sc_integr = @p5",
                                               strDitta, lConto, nAnnpar, strAlfpar, lNumpar, If(bInt, "S", "N"))
        Return NTSCInt(dttSc.Rows(0)("n")) = 0
    End Function

    ''' <summary>The VAT register (type and number) of a document numbering of TABNUMA; False when the
    ''' numbering does not exist.</summary>
    Public Overridable Function GetNumregivaFromTabnuma(ByVal strDitta As String, ByVal strTiponuma As String, ByVal strSerie As String, ByVal nAnno As Integer, ByRef nNumregiva As Integer, ByRef strTregiva As String) As Boolean
        Dim dttNuma As DataTable = OpenRecordset("SELECT tb_numtregiva, tb_numnregiva FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 " &
                                                 "AND tb_numserie = @p2 AND tb_numcodl = @p3", strDitta, strTiponuma, strSerie, nAnno)
        If dttNuma.Rows.Count = 0 Then Return False
        nNumregiva = NTSCInt(dttNuma.Rows(0)("tb_numnregiva"))
        strTregiva = NTSCStr(dttNuma.Rows(0)("tb_numtregiva"))
        Return True
    End Function

    ''' <summary>The data of a VAT register for a year (TABDURI) with its VAT activity (TABATTI).</summary>
    Public Overridable Function GetTabduriTabatti(ByVal strDitta As String, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByVal nAnno As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT d.*, COALESCE(a.tb_subforn, ' ') AS tb_subforn FROM tabduri d " &
                               "LEFT JOIN tabatti a ON a.codditt = d.codditt AND a.tb_codatti = d.tb_codatti " &
                               "WHERE d.codditt = @p0 AND d.tb_tregiva = @p1 AND d.tb_nregiva = @p2 AND d.tb_anno = @p3",
                               strDitta, strTregiva, nNumregiva, nAnno)
        Return True
    End Function

    ''' <summary>The series of the invoice numbering (A) that posts on a VAT register in a year.</summary>
    Public Overridable Function GetSerieFromTabnuma(ByVal strDitta As String, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByVal nAnno As Integer, ByRef strSerie As String) As Boolean
        Dim dttNuma As DataTable = OpenRecordset("SELECT tb_numserie FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = 'A' AND tb_numtregiva = @p1 " &
                                                 "AND tb_numnregiva = @p2 AND tb_numcodl = @p3 ORDER BY tb_numserie", strDitta, strTregiva, nNumregiva, nAnno)
        If dttNuma.Rows.Count = 0 Then Return False
        strSerie = NTSCStr(dttNuma.Rows(0)("tb_numserie"))
        Return True
    End Function

    ''' <summary>The protocol series set on a document numbering, "" when it sets none.</summary>
    Public Overridable Function GetAlfproFromTabnuma(ByVal strDitta As String, ByVal strTiponuma As String, ByVal strSerie As String, ByVal nAnno As Integer) As String
        Dim dttNuma As DataTable = OpenRecordset("SELECT tb_numalfpro FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 " &
                                                 "AND tb_numcodl = @p3", strDitta, strTiponuma, strSerie, nAnno)
        If dttNuma.Rows.Count = 0 Then Return ""
        Return NTSCStr(dttNuma.Rows(0)("tb_numalfpro")).Trim
    End Function

    ''' <summary>Whether the cause of a document type is one of split payment.</summary>
    Public Overridable Function CheckCausaleSplitPaymentFromTpbf(ByVal strDitta As String, ByVal nTipobf As Integer) As Boolean
        Dim dttCau As DataTable = OpenRecordset("SELECT ca.tb_splitpay FROM tabtpbf tp JOIN tabcauc ca ON ca.codditt = tp.codditt " &
                                                "AND ca.tb_codcauc = tp.tb_codcauc WHERE tp.codditt = @p0 AND tp.tb_codtpbf = @p1", strDitta, nTipobf)
        Return dttCau.Rows.Count > 0 AndAlso NTSCStr(dttCau.Rows(0)("tb_splitpay")) = "S"
    End Function

    ''' <summary>The SEPA sequence type of a direct debit: P (first) when the account has no due date
    ''' yet on that mandate and bank, else R (recurring).</summary>
    Public Overridable Function ImpostaTiposeqrid(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAbi As Integer, ByVal strIdMandato As String) As String
        Dim dttSc As DataTable = OpenRecordset("SELECT count(*) AS n FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_abi = @p2 " &
                                               "AND sc_idmandrid = @p3", strDitta, lConto, nAbi, strIdMandato)
        Return If(NTSCInt(dttSc.Rows(0)("n")) = 0, "P", "R")
    End Function

    ''' <summary>The description of the due dates of a document: the name of its destination.</summary>
    Public Overridable Function DescrizioneScadenza(ByVal strDitta As String, ByVal nCoddest As Integer, ByVal lConto As Integer) As String
        Dim dttDest As DataTable = OpenRecordset("SELECT dd_nomdest FROM destdiv WHERE codditt = @p0 AND dd_conto = @p1 AND dd_coddest = @p2",
                                                 strDitta, lConto, nCoddest)
        If dttDest.Rows.Count = 0 Then Return ""
        Return NTSCStr(dttDest.Rows(0)("dd_nomdest"))
    End Function

    ''' <summary>The customer's bank of that ABI and CAB among its other banks (CLIBANC).</summary>
    Public Overridable Function GetRifribaFromClibanc(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAbi As Integer, ByVal nCab As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM clibanc WHERE codditt = @p0 AND cba_conto = @p1 AND cba_abi = @p2 AND cba_cab = @p3",
                               strDitta, lConto, nAbi, nCab)
        Return True
    End Function

    ''' <summary>
    ''' The due dates of an item: only the unsettled ones when bNonSaldate, of currency nValuta (-1:
    ''' any), of the registration strDatreg/lNumreg when given, of instalment nNumrata when not 0.
    ''' </summary>
    Public Overridable Function GetScadenFattura(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal bNonSaldate As Boolean, ByVal strInteg As String, ByVal nValuta As Integer, ByRef dttOut As DataTable, Optional ByVal strDatreg As String = "", Optional ByVal lNumreg As Integer = 0, Optional ByVal nNumrata As Integer = 0) As Boolean
        dttOut = OpenRecordset("SELECT * FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_annpar = @p2 AND sc_alfpar = @p3 " &
                               "AND sc_numpar = @p4 AND sc_integr = @p5 AND (NOT @p6 OR sc_flsaldato <> 'S') AND (@p7 = -1 OR sc_codvalu = @p7) " &
                               "AND (@p8 = 0 OR (sc_datreg = @p9 AND sc_numreg = @p8)) AND (@p10 = 0 OR sc_numrata = @p10) ORDER BY sc_numrata",
                               strDitta, lConto, nAnnpar, strAlfpar, lNumpar, strInteg, bNonSaldate, nValuta, lNumreg, NTSCDate(strDatreg), nNumrata)
        Return True
    End Function

    ' The documents (d) that the rows of document @p1/@p2/@p3/@p4 come from (their origin); closed by the caller.
    Private Const SQL_ORIGINI As String = "(d.tm_tipork, d.tm_anno, d.tm_serie, d.tm_numdoc) IN (SELECT mm_ortipo, mm_oranno, mm_orserie, mm_ornum " &
                                          "FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 AND mm_numdoc = @p4"

    ''' <summary>
    ''' The advances collected on the DDTs that a deferred invoice bills (its rows' origin): the due
    ''' dates of the DDTs' collection registrations still open, or settled by the invoice's earlier
    ''' offset strDatreg/lNumreg, with the DDT's discount (tm_abbuono).
    ''' </summary>
    Public Overridable Function GetScadenFromDDTsFattDiffEm(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strInteg As String, ByVal nValuta As Integer, ByVal strUsaContoFattDoc As String, ByVal bUsaContoFatt As Boolean) As Boolean
        dttOut = OpenRecordset("SELECT s.*, d.tm_abbuono FROM testmag d " &
                               "JOIN scaden s ON s.codditt = d.codditt AND s.sc_datreg = d.tm_datregin AND s.sc_numreg = d.tm_numrgin " &
                               "AND s.sc_conto = CASE WHEN (@p8 <> '0' OR @p9) AND d.tm_contfatt <> 0 THEN d.tm_contfatt ELSE d.tm_conto END " &
                               "WHERE d.codditt = @p0 AND d.tm_numrgin <> 0 AND s.sc_integr = @p5 AND s.sc_codvalu = @p6 " &
                               "AND (s.sc_flsaldato <> 'S' OR (s.sc_dtsaldato = @p7 AND s.sc_rgsaldato = @p10)) " &
                               "AND " & SQL_ORIGINI & " AND mm_ortipo = 'B') " &
                               "ORDER BY s.sc_conto, s.sc_annpar, s.sc_alfpar, s.sc_numpar, s.sc_numrata",
                               strDitta, strTipork, nAnno, strSerie, lNumdoc, strInteg, nValuta, NTSCDate(strDatreg), strUsaContoFattDoc, bUsaContoFatt, lNumreg)
        Return True
    End Function

    ''' <summary>The DDTs that an invoice bills (its rows' origin) and that were posted with an accrual.</summary>
    Public Overridable Function GetDdtPerStornoAcconti(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT d.* FROM testmag d WHERE d.codditt = @p0 AND d.tm_flcont = 'S' AND d.tm_numregef <> 0 " &
                               "AND " & SQL_ORIGINI & ") " &
                               "ORDER BY d.tm_anno, d.tm_serie, d.tm_numdoc", strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>The cash counterpart of a cash register (REPCPAGA), 0 if none.</summary>
    Public Overridable Function GetContoCassaRepcpaga(ByVal strDitta As String, ByVal strCodrepc As String) As Integer
        Dim dttRepc As DataTable = OpenRecordset("SELECT COALESCE(MAX(rp_contocassa), 0) AS rp_contocassa FROM repcpaga WHERE codditt = @p0 AND rp_codrepc = @p1",
                                                 strDitta, strCodrepc)
        Return NTSCInt(dttRepc.Rows(0)("rp_contocassa"))
    End Function

    ''' <summary>
    ''' Records an invoice on a register of figurative invoices (FATTFIG) instead of posting it, and
    ''' marks it posted. False, with bOk False, when its figurative invoice is already printed in
    ''' definitive.
    ''' </summary>
    Public Overridable Function CreaFatturaFigurativa(ByVal strDitta As String, ByVal strDatreg As String, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByVal lContoiva As Integer, ByVal nCausale As Integer, ByVal lContoCf As Integer, ByRef dtrTm As DataRow, ByRef bOk As Boolean) As Boolean
        Dim aKey() As Object = {strDitta, dtrTm("tm_tipork"), dtrTm("tm_anno"), dtrTm("tm_serie"), dtrTm("tm_numdoc")}
        Dim dttFig As DataTable = OpenRecordset("SELECT ff_stampdef FROM fattfig WHERE codditt = @p0 AND ff_tipork = @p1 AND ff_anno = @p2 " &
                                                "AND ff_serie = @p3 AND ff_numdoc = @p4", aKey)
        bOk = Not (dttFig.Rows.Count > 0 AndAlso NTSCStr(dttFig.Rows(0)("ff_stampdef")) = "S")
        If Not bOk Then Return False
        Dim dImposta As Decimal = 0
        For i As Integer = 1 To 8
            dImposta += NTSCDec(dtrTm("tm_imposta_" & i.ToString))
        Next
        Using oConn = OpenConnection(), oTrans = oConn.BeginTransaction
            Execute(oConn, oTrans, "DELETE FROM fattfig WHERE codditt = @p0 AND ff_tipork = @p1 AND ff_anno = @p2 AND ff_serie = @p3 AND ff_numdoc = @p4", aKey)
            Execute(oConn, oTrans, "INSERT INTO fattfig (codditt, ff_tipork, ff_anno, ff_serie, ff_numdoc, ff_datreg, ff_tregiva, ff_nregiva, ff_conto, " &
                    "ff_contoiva, ff_causale, ff_totdoc, ff_imposta) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                    aKey.Concat({CObj(NTSCDate(strDatreg)), strTregiva, nNumregiva, lContoCf, lContoiva, nCausale, NTSCDec(dtrTm("tm_totdoc")), dImposta}).ToArray)
            Execute(oConn, oTrans, "UPDATE testmag SET tm_flcont = 'S', tm_datregef = @p5 WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 " &
                    "AND tm_serie = @p3 AND tm_numdoc = @p4", aKey.Concat({CObj(NTSCDate(strDatreg))}).ToArray)
            oTrans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>Marks not valid the VAT settlement of the period that holds strData (LIQIVA).</summary>
    Public Overridable Function InvalidaLiqIVA(ByVal strDitta As String, ByVal strData As String, ByVal oTrans As Object) As Boolean
        Execute("UPDATE liqiva SET lq_valida = 'N' WHERE codditt = @p0 AND @p1 BETWEEN lq_dtini AND lq_dtfin", strDitta, NTSCDate(strData))
        Return True
    End Function

    ''' <summary>The parcels and notule (types 1 to 5) to post, read as the other documents are.</summary>
    Public Overridable Function GetDocumentiDaContabParcelle(ByVal strDitta As String, ByVal strTipork As String, ByVal strUsaContoFattDoc As String, ByVal nAnno As Integer, ByVal strDatdocDa As String, ByVal strDatdocA As String, ByVal strSerieDa As String, ByVal strSerieA As String, ByVal lNumdocDa As Integer, ByVal lNumdocA As Integer, ByVal bRielab As Boolean, ByVal nTipobf As Integer, ByRef dttDoc As DataTable) As Boolean
        Return GetDocumentiDaContab(strDitta, strTipork, strUsaContoFattDoc, nAnno, strDatdocDa, strDatdocA, strSerieDa, strSerieA, lNumdocDa, lNumdocA,
                                    bRielab, nTipobf, dttDoc, False)
    End Function

    ''' <summary>
    ''' Re-posting of a posted document: checks that its earlier posting can be undone and undoes it
    ''' (journal, VAT and analytic rows of its invoice, collection and gift registrations, the due
    ''' dates of its item) in one transaction, leaving the document not posted. Otherwise False with
    ''' strErr the reason: 1 registration printed on the VAT register, 2 printed on the journal, 3
    ''' authorised bank receipts with no bill list (effects issued), 4 to 7 for professionals
    ''' (invoice collected, printed on the chronological, collections or payments register), 8
    ''' settled due dates or a changed account. The earlier item goes into lContoOld ... lNumparOld.
    ''' </summary>
    Public Overridable Function TestrielabAndRielab(ByVal strDitta As String, ByRef dtrTm As DataRow, ByVal lConto As Integer, ByVal strScaden As String, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal bInt As Boolean, ByVal bGestStanziamenti As Boolean, ByRef lContoOld As Integer, ByRef nAnnparOld As Integer, ByRef strAlfparOld As String, ByRef lNumparOld As Integer, ByRef strErr As String, ByVal bContIncDDT As Boolean, ByVal bGiroEffettiNoChisCli As Boolean, ByVal bProfes As Boolean) As Boolean
        Dim strInteg As String = If(bInt, "S", "N")
        ' The earlier registrations of the document: invoice, collection, gifts.
        Dim aRegs As New List(Of Object())
        For Each aCols As String() In {New String() {"tm_datregef", "tm_numregef"}, New String() {"tm_datregin", "tm_numrgin"}, New String() {"tm_datregom", "tm_numregom"}}
            If NTSCInt(dtrTm(aCols(1))) <> 0 Then aRegs.Add({strDitta, dtrTm(aCols(0)), dtrTm(aCols(1))})
        Next
        Dim strReg As String = " WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2"
        Dim dttPnOld As New DataTable
        For Each aReg As Object() In aRegs
            dttPnOld.Merge(OpenRecordset("SELECT pn_numreg, pn_flri, pn_fllg, pn_movcron, pn_movincp FROM prinot" & strReg, aReg))
        Next

        ' The earlier item: the due dates of the invoice registration.
        lContoOld = 0 : nAnnparOld = 0 : strAlfparOld = "" : lNumparOld = 0
        Dim dttScOld As New DataTable
        If aRegs.Count > 0 Then
            Dim dttPar As DataTable = OpenRecordset("SELECT sc_conto, sc_annpar, sc_alfpar, sc_numpar FROM scaden WHERE codditt = @p0 AND sc_datreg = @p1 " &
                                                    "AND sc_numreg = @p2 AND sc_integr = @p3 ORDER BY sc_numrata LIMIT 1", aRegs(0)(0), aRegs(0)(1), aRegs(0)(2), strInteg)
            If dttPar.Rows.Count > 0 Then
                lContoOld = NTSCInt(dttPar.Rows(0)("sc_conto"))
                nAnnparOld = NTSCInt(dttPar.Rows(0)("sc_annpar"))
                strAlfparOld = NTSCStr(dttPar.Rows(0)("sc_alfpar"))
                lNumparOld = NTSCInt(dttPar.Rows(0)("sc_numpar"))
                GetScadenFattura(strDitta, lContoOld, nAnnparOld, strAlfparOld, lNumparOld, False, strInteg, -1, dttScOld)
            End If
        End If
        ' A due date settled by the document's own collection or gift registration is not a settlement
        ' by others.
        Dim dtrSaldate() As DataRow = dttScOld.Select("sc_flsaldato = 'S'").Where(
            Function(r) Not aRegs.Skip(1).Any(Function(a) NTSCDate(r("sc_dtsaldato")) = NTSCDate(a(1)) And NTSCInt(r("sc_rgsaldato")) = NTSCInt(a(2)))).ToArray

        strErr = ""
        If dttPnOld.Select("pn_flri = 'S'").Length > 0 Then
            strErr = "1"
        ElseIf dttPnOld.Select("pn_fllg = 'S'").Length > 0 Then
            strErr = "2"
        ElseIf dttScOld.Select("sc_fldis = 'S' AND sc_numdist = 0 AND sc_flsaldato <> 'S' AND sc_darave = 'D' AND (sc_tippaga = 1 OR sc_tippaga = 2)").Length > 0 Then
            strErr = "3"
        ElseIf bProfes And dtrSaldate.Length > 0 Then
            strErr = "4"
        ElseIf bProfes And dttPnOld.Select("pn_movcron <> 0").Length > 0 Then
            strErr = "5"
        ElseIf bProfes And dttPnOld.Select("pn_movincp <> 0").Length > 0 Then
            strErr = If("KLJ(".Contains(NTSCStr(dtrTm("tm_tipork"))), "7", "6")
        ElseIf dtrSaldate.Length > 0 Or (lContoOld <> 0 And lContoOld <> lConto) Then
            strErr = "8"
        End If
        If strErr <> "" Then Return False

        Using oConn = OpenConnection(), oTrans = oConn.BeginTransaction
            For Each aReg As Object() In aRegs
                Execute(oConn, oTrans, "DELETE FROM prinot" & strReg, aReg)
                Execute(oConn, oTrans, "DELETE FROM moviva WHERE codditt = @p0 AND mi_datreg = @p1 AND mi_numreg = @p2", aReg)
                Execute(oConn, oTrans, "DELETE FROM priana WHERE codditt = @p0 AND pa_datreg = @p1 AND pa_numreg = @p2", aReg)
                Execute(oConn, oTrans, "DELETE FROM priana2 WHERE codditt = @p0 AND pa2_datreg = @p1 AND pa2_numreg = @p2", aReg)
                Execute(oConn, oTrans, "DELETE FROM scaden WHERE codditt = @p0 AND sc_datreg = @p1 AND sc_numreg = @p2", aReg)
            Next
            If lContoOld <> 0 Then
                Execute(oConn, oTrans, "DELETE FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_annpar = @p2 AND sc_alfpar = @p3 " &
                        "AND sc_numpar = @p4 AND sc_integr = @p5", strDitta, lContoOld, nAnnparOld, strAlfparOld, lNumparOld, strInteg)
            End If
            Execute(oConn, oTrans, "UPDATE testmag SET tm_flcont = 'N' WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 " &
                    "AND tm_numdoc = @p4", strDitta, dtrTm("tm_tipork"), dtrTm("tm_anno"), dtrTm("tm_serie"), dtrTm("tm_numdoc"))
            oTrans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>The protocol and document number that the earlier invoice registration gave the
    ''' second VAT register (its row on that register).</summary>
    Public Overridable Function RielabGetNumpro2FromPrinot(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT pn_numdoc, pn_numpro FROM prinot WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2 " &
                               "AND pn_tregiva = @p3 AND pn_nregiva = @p4 AND pn_numpro <> 0 ORDER BY pn_riga LIMIT 1",
                               strDitta, NTSCDate(strDatreg), lNumreg, strTregiva, nNumregiva)
        Return True
    End Function

    ''' <summary>The journal rows of a registration, in row order.</summary>
    Public Overridable Function GetRegPrinot(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strInteg As String, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM prinot WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2 AND pn_integr = @p3 ORDER BY pn_riga",
                               strDitta, NTSCDate(strDatreg), lNumreg, strInteg)
        Return True
    End Function

    ''' <summary>The cash closings (CHIUCASSA) whose closing date falls in the range.</summary>
    Public Overridable Function TrovaChiusureDiCassa(ByVal strDitta As String, ByVal strDatDa As String, ByVal strDatA As String) As DataTable
        Return OpenRecordset("SELECT * FROM chiucassa WHERE codditt = @p0 AND mc_datchiusura BETWEEN @p1 AND @p2 ORDER BY mc_datchiusura, mc_codrepc",
                             strDitta, NTSCDate(strDatDa), NTSCDate(strDatA))
    End Function

    ''' <summary>The cash movements (MOVCASSA) of the register of a closing in its period; only those
    ''' posted when bSoloRegistrati.</summary>
    Public Overridable Function TrovaMovimentiDiCassa(ByVal dtrChiusura As DataRow, ByVal bSoloRegistrati As Boolean) As DataTable
        Return OpenRecordset("SELECT * FROM movcassa WHERE codditt = @p0 AND mv_codrepc = @p1 AND CAST(mv_datmov AS date) BETWEEN CAST(@p2 AS date) AND CAST(@p3 AS date) " &
                             "AND (NOT @p4 OR mv_numreg <> 0) ORDER BY mv_datmov, mv_progr",
                             dtrChiusura("codditt"), dtrChiusura("mc_codrepc"), dtrChiusura("mc_datapertura"), dtrChiusura("mc_datchiusura"),
                             bSoloRegistrati)
    End Function

    ''' <summary>Deletes, in one transaction, the journal, VAT and due-date rows of the registrations the
    ''' cash movements were posted with, and clears the movements' link to them.</summary>
    Public Overridable Function EliminaRegistrazioniMovimentiCassa(ByVal strDitta As String, ByVal dttMovimenti As DataTable) As Boolean
        Using oConn = OpenConnection(), oTrans = oConn.BeginTransaction
            For Each dtrMov As DataRow In dttMovimenti.Rows
                If NTSCInt(dtrMov("mv_numreg")) = 0 Then Continue For
                Dim aReg() As Object = {strDitta, dtrMov("mv_datreg"), dtrMov("mv_numreg")}
                Execute(oConn, oTrans, "DELETE FROM prinot WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2", aReg)
                Execute(oConn, oTrans, "DELETE FROM moviva WHERE codditt = @p0 AND mi_datreg = @p1 AND mi_numreg = @p2", aReg)
                Execute(oConn, oTrans, "DELETE FROM scaden WHERE codditt = @p0 AND sc_datreg = @p1 AND sc_numreg = @p2", aReg)
                Execute(oConn, oTrans, "UPDATE movcassa SET mv_datreg = NULL, mv_numreg = 0 WHERE codditt = @p0 AND mv_datreg = @p1 AND mv_numreg = @p2", aReg)
            Next
            oTrans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>Saves in one transaction what a document produced: journal, VAT, due-date and analytic rows,
    ''' the reversal of the accruals of the DDTs it bills, the document's posting marks and the
    ''' numbering it took; re-posting first removes the earlier registrations, the earlier due dates of
    ''' dttScadSald and the effects registrations of those marked DEL;CG. On an error nothing is saved
    ''' and the error is in strErr.</summary>
    Public Overridable Function CreaRegistrazione(ByVal strDitta As String, ByRef dttPN As DataTable, ByRef dttMO As DataTable, ByRef dttSC As DataTable,
                                                  ByRef dttCA As DataTable, ByVal strDatreg As String, ByRef dtrTm As DataRow, ByVal strInteg As String,
                                                  ByVal strDatregEf As String, ByVal lNumregEf As Integer, ByVal strDatregIn As String, ByVal lNumregIn As Integer,
                                                  ByVal strDatregOm As String, ByVal lNumregOm As Integer, ByVal bGestStanziamenti As Boolean,
                                                  ByVal lContoOld As Integer, ByVal nAnnparOld As Integer, ByVal strAlfparOld As String, ByVal lNumparOld As Integer,
                                                  ByVal bStornoStanz As Boolean, ByVal lNumregStanziamenti As Integer, ByVal nCauststanz As Integer,
                                                  ByVal strStornoStanz As String, ByRef strErr As String, ByVal nAnnoDoc As Integer, ByVal strAlfdoc As String,
                                                  ByVal lNumdoc As Integer, ByVal bAggProt As Boolean, ByVal strKeyProt As String, ByVal lNumprotNuma As Integer,
                                                  ByVal bAggProt2 As Boolean, ByVal strKeyProt2 As String, ByVal lNumprotNuma2 As Integer,
                                                  ByVal strTipoNumdoc As String, ByRef dttCA2 As DataTable, ByVal bCa2 As Boolean, ByRef dttCorr As DataTable,
                                                  ByVal bProfes As Boolean, ByVal strFattRevCharge As String, ByRef dttScadSald As DataTable,
                                                  ByVal bGiroEffettiNoChisCli As Boolean, ByVal lConEff As Integer, ByVal bModuloCollegaMgDi As Boolean,
                                                  ByVal bCollega_MG_DI As Boolean, ByRef dsCove As DataSet, ByVal nAggControp As Integer,
                                                  ByVal bRevChargeNumdocDaPartita As Boolean) As Boolean
        Dim strTipork As String = NTSCStr(dtrTm("tm_tipork"))
        strErr = ""
        Using oConn = OpenConnection(), oTrans = oConn.BeginTransaction
            Try
                ' Re-posting that went on over the earlier due dates (CheckForzaContabConScadenUpd): the
                ' earlier registrations go, and the earlier due dates of the item but the kept ones.
                If lNumregEf <> 0 Then
                    For Each aReg As Object() In {New Object() {strDatregEf, lNumregEf}, New Object() {strDatregIn, lNumregIn}, New Object() {strDatregOm, lNumregOm}}
                        If NTSCInt(aReg(1)) = 0 Then Continue For
                        For Each strDel As String In {"prinot WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2",
                                                      "moviva WHERE codditt = @p0 AND mi_datreg = @p1 AND mi_numreg = @p2",
                                                      "priana WHERE codditt = @p0 AND pa_datreg = @p1 AND pa_numreg = @p2",
                                                      "priana2 WHERE codditt = @p0 AND pa2_datreg = @p1 AND pa2_numreg = @p2"}
                            Execute(oConn, oTrans, "DELETE FROM " & strDel, strDitta, NTSCDate(aReg(0)), aReg(1))
                        Next
                    Next
                    For Each dtrOld As DataRow In dttScadSald.Rows
                        If dttScadSald.Columns.Contains("xx_mantieni") AndAlso (NTSCStr(dtrOld("xx_mantieni")) = "S" Or NTSCStr(dtrOld("xx_operaz")) = "SALD") Then Continue For
                        Execute(oConn, oTrans, "DELETE FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_annpar = @p2 AND sc_alfpar = @p3 " &
                                "AND sc_numpar = @p4 AND sc_integr = @p5 AND sc_numrata = @p6", strDitta, dtrOld("sc_conto"), dtrOld("sc_annpar"),
                                dtrOld("sc_alfpar"), dtrOld("sc_numpar"), dtrOld("sc_integr"), dtrOld("sc_numrata"))
                        ' DEL;CG;date;numreg: the effects registration of the due date goes too, with the due dates
                        ' it opened on the effects account and the effects recorded for them.
                        Dim aOperaz() As String = If(dttScadSald.Columns.Contains("xx_operaz"), NTSCStr(dtrOld("xx_operaz")), "").Split(";"c)
                        If aOperaz.Length = 4 AndAlso aOperaz(0) = "DEL" AndAlso aOperaz(1) = "CG" Then
                            Dim aReg() As Object = {strDitta, NTSCDate(aOperaz(2)), NTSCInt(aOperaz(3)), lConEff}
                            Execute(oConn, oTrans, "DELETE FROM effetti e USING scaden s WHERE s.codditt = @p0 AND s.sc_datreg = @p1 AND s.sc_numreg = @p2 " &
                                    "AND s.sc_conto = @p3 AND e.codditt = s.codditt AND e.ef_anno = s.sc_anneff AND e.ef_tippaga = s.sc_tippaga " &
                                    "AND e.ef_numeff = s.sc_numeff", aReg)
                            Execute(oConn, oTrans, "DELETE FROM scaden WHERE codditt = @p0 AND sc_datreg = @p1 AND sc_numreg = @p2 AND sc_conto = @p3", aReg)
                            Execute(oConn, oTrans, "DELETE FROM prinot WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2", aReg)
                        End If
                    Next
                End If

                InserisciRighe(oConn, oTrans, "prinot", dttPN, strDitta)
                InserisciRighe(oConn, oTrans, "moviva", dttMO, strDitta)
                InserisciRighe(oConn, oTrans, "priana", dttCA, strDitta)
                If bCa2 Then InserisciRighe(oConn, oTrans, "priana2", dttCA2, strDitta)
                SalvaScadenze(oConn, oTrans, dttSC, strDitta)

                ' The reversal of the accruals that the billed DDTs posted: their journal rows again,
                ' debit and credit swapped, in the registration lNumregStanziamenti.
                If bGestStanziamenti And bStornoStanz Then
                    Dim dttDdt As New DataTable
                    GetDdtPerStornoAcconti(strDitta, strTipork, NTSCInt(dtrTm("tm_anno")), NTSCStr(dtrTm("tm_serie")), NTSCInt(dtrTm("tm_numdoc")), dttDdt)
                    Dim dttStorno As DataTable = OpenRecordset(oConn, oTrans, "SELECT * FROM prinot WHERE false")
                    For Each dtrDdt As DataRow In dttDdt.Rows
                        For Each dtrPn As DataRow In OpenRecordset(oConn, oTrans, "SELECT * FROM prinot WHERE codditt = @p0 AND pn_datreg = @p1 " &
                                                                   "AND pn_numreg = @p2 ORDER BY pn_riga", strDitta, dtrDdt("tm_datregef"), dtrDdt("tm_numregef")).Rows
                            dttStorno.ImportRow(dtrPn)
                            With dttStorno.Rows(dttStorno.Rows.Count - 1)
                                .Item("pn_datreg") = NTSCDate(strDatreg)
                                .Item("pn_numreg") = lNumregStanziamenti
                                .Item("pn_riga") = dttStorno.Rows.Count
                                .Item("pn_causale") = nCauststanz
                                .Item("pn_descauc") = strStornoStanz
                                .Item("pn_darave") = If(NTSCStr(dtrPn("pn_darave")) = "D", "A", "D")
                                .Item("pn_dare") = dtrPn("pn_avere")
                                .Item("pn_avere") = dtrPn("pn_dare")
                                .Item("pn_dareval") = dtrPn("pn_avereval")
                                .Item("pn_avereval") = dtrPn("pn_dareval")
                            End With
                        Next
                    Next
                    InserisciRighe(oConn, oTrans, "prinot", dttStorno, strDitta)
                End If

                ' The document's posting marks; a grouped receipt's go on the documents it groups.
                Dim lDocs As New List(Of DataRow)
                If NTSCStr(dtrTm("xx_raggr")) = "S" And dttCorr IsNot Nothing Then
                    lDocs.AddRange(dttCorr.Select("xx_dtttm = " & NTSCInt(dtrTm("xx_dtttm")).ToString))
                Else
                    lDocs.Add(dtrTm)
                End If
                For Each dtrDoc As DataRow In lDocs
                    Execute(oConn, oTrans, "UPDATE testmag SET tm_flcont = @p5, tm_datregef = @p6, tm_numregef = @p7, tm_datregin = @p8, tm_numrgin = @p9, " &
                            "tm_datregom = @p10, tm_numregom = @p11, tm_numprot = @p12, tm_alfpro = @p13, tm_nregiva = @p14, tm_numdoc2 = @p15, " &
                            "tm_numpro2 = @p16, tm_ultagg = @p17 WHERE codditt = @p0 AND tm_tipork = @p1 AND tm_anno = @p2 AND tm_serie = @p3 AND tm_numdoc = @p4",
                            strDitta, dtrDoc("tm_tipork"), dtrDoc("tm_anno"), dtrDoc("tm_serie"), dtrDoc("tm_numdoc"), dtrTm("tm_flcont"), dtrTm("tm_datregef"),
                            dtrTm("tm_numregef"), dtrTm("tm_datregin"), dtrTm("tm_numrgin"), dtrTm("tm_datregom"), dtrTm("tm_numregom"), dtrTm("tm_numprot"),
                            dtrTm("tm_alfpro"), dtrTm("tm_nregiva"), dtrTm("tm_numdoc2"), dtrTm("tm_numpro2"), dtrTm("tm_ultagg"))
                Next

                ' The protocols taken on the VAT registers and, for a self-invoice, its number.
                If bAggProt Then AggNuma(strDitta, "P", strKeyProt, NTSCDate(strDatreg).Year, lNumprotNuma, True, True, strErr, oTrans)
                If strErr = "" And bAggProt2 Then AggNuma(strDitta, "P", strKeyProt2, nAnnoDoc, lNumprotNuma2, True, True, strErr, oTrans)
                If strErr = "" And (strTipork = "K" Or strTipork = "L" Or strTipork = "J" Or strTipork = "(") And
                   (NTSCInt(dtrTm("tm_codntra")) <> 0 Or strFattRevCharge <> "N") And lNumdoc <> 0 Then
                    AggNuma(strDitta, strTipoNumdoc, strAlfdoc, nAnnoDoc, lNumdoc, True, True, strErr, oTrans)
                End If
                If strErr <> "" Then Throw New Exception(strErr)
                oTrans.Commit()
                Return True
            Catch ex As Exception
                oTrans.Rollback()
                strErr = "Registrazione del |" & strDatreg & "| del documento |" & strTipork & " " & NTSCStr(dtrTm("tm_anno")) & "/" &
                         NTSCStr(dtrTm("tm_serie")) & "/" & NTSCStr(dtrTm("tm_numdoc")) & "| non salvata: " & ex.Message
                Return False
            End Try
        End Using
    End Function

    ''' <summary>Inserts the rows of a table, each with the values it holds (the others take their default).</summary>
    Private Sub InserisciRighe(ByVal oConn As Npgsql.NpgsqlConnection, ByVal oTrans As Npgsql.NpgsqlTransaction, ByVal strTabella As String,
                               ByVal dttRighe As DataTable, ByVal strDitta As String)
        For Each dtrRiga As DataRow In dttRighe.Rows
            If dtrRiga.RowState = DataRowState.Deleted Then Continue For
            Dim lCols As New List(Of String) From {"codditt"}
            Dim lValues As New List(Of Object) From {strDitta}
            For Each dtcCol As DataColumn In dttRighe.Columns
                If dtcCol.ColumnName.ToLower <> "codditt" AndAlso Not IsDBNull(dtrRiga(dtcCol)) Then
                    lCols.Add(dtcCol.ColumnName.ToLower)
                    lValues.Add(dtrRiga(dtcCol))
                End If
            Next
            Execute(oConn, oTrans, "INSERT INTO " & strTabella & " (" & String.Join(", ", lCols) & ") VALUES (" &
                    String.Join(", ", lCols.Select(Function(s, i) "@p" & i.ToString)) & ")", lValues.ToArray)
        Next
    End Sub

    ''' <summary>Saves the due dates: new rows inserted, changed rows updated, removed rows deleted, by key.</summary>
    Private Sub SalvaScadenze(ByVal oConn As Npgsql.NpgsqlConnection, ByVal oTrans As Npgsql.NpgsqlTransaction, ByVal dttSC As DataTable,
                              ByVal strDitta As String)
        Dim aKey() As String = {"sc_conto", "sc_annpar", "sc_alfpar", "sc_numpar", "sc_integr", "sc_numrata"}
        Dim strWhere As String = " WHERE codditt = @p0" & String.Join("", aKey.Select(Function(s, i) " AND " & s & " = @p" & (i + 1).ToString))
        For Each dtrSc As DataRow In dttSC.Rows
            Select Case dtrSc.RowState
                Case DataRowState.Added
                    Dim dttNew As DataTable = dttSC.Clone
                    dttNew.ImportRow(dtrSc)
                    InserisciRighe(oConn, oTrans, "scaden", dttNew, strDitta)
                Case DataRowState.Modified, DataRowState.Deleted
                    Dim lValues As New List(Of Object) From {strDitta}
                    lValues.AddRange(aKey.Select(Function(s) dtrSc(s, DataRowVersion.Original)))
                    Execute(oConn, oTrans, "DELETE FROM scaden" & strWhere, lValues.ToArray)
                    If dtrSc.RowState = DataRowState.Modified Then
                        Dim dttNew As DataTable = dttSC.Clone
                        dttNew.ImportRow(dtrSc)
                        InserisciRighe(oConn, oTrans, "scaden", dttNew, strDitta)
                    End If
            End Select
        Next
    End Sub

    ' The movement rows of a set of documents, whose keys are the arrays @p1 (tipork), @p2 (anno),
    ' @p3 (serie), @p4 (numdoc), with the account of each row's counterpart (an) and the row's period
    ' of competence: its own, or the document date when it has none.
    Private Const strFromRighe As String =
        "FROM unnest(@p1::varchar[], @p2::integer[], @p3::varchar[], @p4::integer[]) AS d(tipork, anno, serie, numdoc) " &
        "JOIN testmag t ON t.codditt = @p0 AND t.tm_tipork = d.tipork AND t.tm_anno = d.anno AND t.tm_serie = d.serie AND t.tm_numdoc = d.numdoc " &
        "JOIN movmag m ON m.codditt = t.codditt AND m.mm_tipork = t.tm_tipork AND m.mm_anno = t.tm_anno AND m.mm_serie = t.tm_serie AND m.mm_numdoc = t.tm_numdoc " &
        "LEFT JOIN tabcove cv ON cv.codditt = m.codditt AND cv.tb_codcove = m.mm_controp " &
        "LEFT JOIN anagra an ON an.codditt = cv.codditt AND an.an_conto = cv.tb_concove "
    Private Const strDatini As String = "CASE WHEN m.mm_datini > '1900-01-01' THEN m.mm_datini ELSE t.tm_datdoc END"
    Private Const strDatfin As String = "CASE WHEN m.mm_datfin > '1900-01-01' THEN m.mm_datfin ELSE t.tm_datdoc END"
    ' Rows of counterpart @p5; for an accrual account (an_accperi S or D) only those of the period @p6-@p7.
    Private Const strWhereControp As String =
        "AND m.mm_controp = @p5 AND (COALESCE(an.an_accperi, ' ') NOT IN ('S', 'D') OR (" & strDatini & " = @p6 AND " & strDatfin & " = @p7)) "

    ''' <summary>The keys of one document, or of the original documents of the summary row nDtttm of dttTmOrig
    ''' when bGruppo, as the four arrays of strFromRighe.</summary>
    Private Function ChiaviDocumenti(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer,
                                     ByVal bGruppo As Boolean, ByVal nDtttm As Integer, ByVal dttTmOrig As DataTable) As Object()
        If Not bGruppo Then Return New Object() {New String() {strTipork}, New Integer() {nAnno}, New String() {strSerie}, New Integer() {lNumdoc}}
        Dim dtrsOrig() As DataRow = dttTmOrig.Select("xx_dtttm = " & nDtttm.ToString)
        Return New Object() {dtrsOrig.Select(Function(r) NTSCStr(r("tm_tipork"))).ToArray, dtrsOrig.Select(Function(r) NTSCInt(r("tm_anno"))).ToArray,
                             dtrsOrig.Select(Function(r) NTSCStr(r("tm_serie"))).ToArray, dtrsOrig.Select(Function(r) NTSCInt(r("tm_numdoc"))).ToArray}
    End Function

    ''' <summary>The anagra row of an account (none when it does not exist).</summary>
    Public Overridable Function GetContoPerWripn(ByVal strDitta As String, ByVal lConto As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM anagra WHERE codditt = @p0 AND an_conto = @p1", strDitta, lConto)
        Return True
    End Function

    ''' <summary>Whether the year nEscomp has a budget on the CA account lConto: by centre (strTipo E), by
    ''' family/line (L) or by job and sub-job (C). Always True when the budget is not checked.</summary>
    Public Overridable Function EsisteBudget(ByVal strDitta As String, ByVal strTipo As String, ByVal lConto As Integer, ByVal nCena As Integer, ByVal strFami As String, ByVal nComm As Integer, ByVal strSubc As String, ByVal nEscomp As Integer, ByRef bTestBudget As Boolean) As Boolean
        If Not bTestBudget Then Return True
        Dim strDove As String
        Select Case strTipo
            Case "E" : strDove = "bu_codcena = @p4"
            Case "L" : strDove = "bu_codcfam = @p5"
            Case Else : strDove = "bu_commeca = @p6 AND bu_subcommeca = @p7"
        End Select
        Dim dttBudget As DataTable = OpenRecordset("SELECT 1 FROM budget WHERE codditt = @p0 AND bu_escomp = @p1 AND bu_tipo = @p2 AND bu_conto = @p3 AND " & strDove & " LIMIT 1",
                                                   strDitta, nEscomp, strTipo, lConto, nCena, strFami, nComm, strSubc)
        Return dttBudget.Rows.Count > 0
    End Function

    ''' <summary>The highest instalment number of an item, 0 when it has none.</summary>
    Public Overridable Function GetScadenNumMaxRata(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal strInteg As String) As Integer
        Dim dttScad As DataTable = OpenRecordset("SELECT COALESCE(MAX(sc_numrata), 0) AS sc_numrata FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 " &
                                                 "AND sc_annpar = @p2 AND sc_alfpar = @p3 AND sc_numpar = @p4 AND sc_integr = @p5",
                                                 strDitta, lConto, nAnnpar, strAlfpar, lNumpar, strInteg)
        Return NTSCInt(dttScad.Rows(0)("sc_numrata"))
    End Function

    ''' <summary>The VAT code of a document's rows with the largest total value, 0 when no row has one.</summary>
    Public Overridable Function GetMaxCodivaMovmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Integer
        Dim dttIva As DataTable = OpenRecordset("SELECT mm_codiva FROM movmag WHERE codditt = @p0 AND mm_tipork = @p1 AND mm_anno = @p2 AND mm_serie = @p3 " &
                                                "AND mm_numdoc = @p4 AND mm_codiva <> 0 GROUP BY mm_codiva ORDER BY SUM(mm_valore) DESC, mm_codiva LIMIT 1",
                                                strDitta, strTipork, nAnno, strSerie, lNumdoc)
        If dttIva.Rows.Count = 0 Then Return 0
        Return NTSCInt(dttIva.Rows(0)("mm_codiva"))
    End Function

    ''' <summary>
    ''' The advances that a document's rows deduct (row origin mm_ortipo.. on a document whose type has
    ''' tb_flacconto S), grouped by their first counterpart: the advance's tm_ccontr_1, the row's value in
    ''' currency, the advance's exchange rate (CAMBIOOLD) and the document's (CAMBIOnew).
    ''' </summary>
    Public Overridable Function GetAccontiPerDifferenzeDiCambio(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT a.tm_ccontr_1, m.mm_valorev, a.tm_cambio AS ""CAMBIOOLD"", t.tm_cambio AS ""CAMBIOnew"" " &
                               "FROM movmag m JOIN testmag t ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno " &
                               "AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc " &
                               "JOIN testmag a ON a.codditt = m.codditt AND a.tm_tipork = m.mm_ortipo AND a.tm_anno = m.mm_oranno " &
                               "AND a.tm_serie = m.mm_orserie AND a.tm_numdoc = m.mm_ornum " &
                               "JOIN tabtpbf tp ON tp.codditt = a.codditt AND tp.tb_codtpbf = a.tm_tipobf AND tp.tb_flacconto = 'S' " &
                               "WHERE m.codditt = @p0 AND m.mm_tipork = @p1 AND m.mm_anno = @p2 AND m.mm_serie = @p3 AND m.mm_numdoc = @p4 " &
                               "ORDER BY a.tm_ccontr_1, m.mm_riga", strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

    ''' <summary>
    ''' The registration of an item that carries the deferred-VAT reference: table PRINOT its journal rows on
    ''' the account (oldest first), MOVIVA the VAT rows of those registrations, SALDO the item's balance
    ''' (xx_saldo, debit minus credit of every journal row of the item).
    ''' </summary>
    Public Overridable Function GetPrinotFromPartita(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByRef dsOut As DataSet) As Boolean
        Const strPartita As String = "codditt = @p0 AND pn_conto = @p1 AND pn_annpar = @p2 AND pn_alfpar = @p3 AND pn_numpar = @p4"
        dsOut = New DataSet
        Dim dttPrinot As DataTable = OpenRecordset("SELECT * FROM prinot WHERE " & strPartita & " AND pn_ieddatregr IS NOT NULL ORDER BY pn_datreg, pn_numreg, pn_riga",
                                                   strDitta, lConto, nAnnpar, strAlfpar, lNumpar)
        dttPrinot.TableName = "PRINOT"
        Dim dttMoviva As DataTable = OpenRecordset("SELECT * FROM moviva WHERE codditt = @p0 AND (mi_datreg, mi_numreg) IN " &
                                                   "(SELECT pn_datreg, pn_numreg FROM prinot WHERE " & strPartita & " AND pn_ieddatregr IS NOT NULL) " &
                                                   "ORDER BY mi_datreg, mi_numreg, mi_riga", strDitta, lConto, nAnnpar, strAlfpar, lNumpar)
        dttMoviva.TableName = "MOVIVA"
        Dim dttSaldo As DataTable = OpenRecordset("SELECT COALESCE(SUM(pn_dare - pn_avere), 0) AS xx_saldo FROM prinot WHERE " & strPartita,
                                                  strDitta, lConto, nAnnpar, strAlfpar, lNumpar)
        dttSaldo.TableName = "SALDO"
        dsOut.Tables.AddRange(New DataTable() {dttPrinot, dttMoviva, dttSaldo})
        Return True
    End Function

    ''' <summary>The allocation code (ac_flci: 1 centre, 2 centre and job, 3 centre and family, 4 all) of a
    ''' CA account, " " when the account does not exist.</summary>
    Public Overridable Function RitornaAcFlciDitt(ByVal strDitta As String, ByVal lConto As Integer) As String
        Dim dttCa As DataTable = OpenRecordset("SELECT ac_flci FROM anagca WHERE codditt = @p0 AND ac_conto = @p1", strDitta, lConto)
        If dttCa.Rows.Count = 0 Then Return " "
        Return NTSCStr(dttCa.Rows(0)("ac_flci"))
    End Function

    ''' <summary>The first CA account linked to a ledger account (ANALINK), 0 when none is.</summary>
    Public Overridable Function GetFirstAnalinkFromContoCG(ByVal strDitta As String, ByVal lConto As Integer) As Integer
        Dim dttLink As DataTable = OpenRecordset("SELECT al_contoca FROM analink WHERE codditt = @p0 AND al_conto = @p1 AND al_contoca <> 0 ORDER BY al_riga LIMIT 1",
                                                 strDitta, lConto)
        If dttLink.Rows.Count = 0 Then Return 0
        Return NTSCInt(dttLink.Rows(0)("al_contoca"))
    End Function

    ''' <summary>The CA account (tb_concova) of the first counterpart code whose ledger account is lConto, 0
    ''' when none has one.</summary>
    Public Overridable Function GetContoCaDaContoCGFromTabcove(ByVal strDitta As String, ByVal lConto As Integer) As Integer
        Dim dttCove As DataTable = OpenRecordset("SELECT tb_concova FROM tabcove WHERE codditt = @p0 AND tb_concove = @p1 AND tb_concova <> 0 ORDER BY tb_codcove LIMIT 1",
                                                 strDitta, lConto)
        If dttCove.Rows.Count = 0 Then Return 0
        Return NTSCInt(dttCove.Rows(0)("tb_concova"))
    End Function

    ''' <summary>
    ''' The rows of counterpart nCodcove with a CA account, for the dual analytic accounting: of the document,
    ''' or, for a summary row of grouped receipts (strRaggr S) when bRaggruppaCorr, of its original documents
    ''' in dttTmOrig. An accrual counterpart gives only the rows of the period strDtIniz-strDtFin. A transfer
    ''' gives one row per warehouse moved (km_carscar +1 and -1).
    ''' </summary>
    Public Overridable Function GetMovmagCA2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nCodcove As Integer, ByVal strDtIniz As String, ByVal strDtFin As String, ByRef dttOut As DataTable, ByVal strRaggr As String, ByVal nDtttm As Integer, ByRef dttTmOrig As DataTable, ByVal bRaggruppaCorr As Boolean) As Boolean
        Dim aoChiavi() As Object = ChiaviDocumenti(strTipork, nAnno, strSerie, lNumdoc, strRaggr = "S" AndAlso bRaggruppaCorr AndAlso dttTmOrig IsNot Nothing, nDtttm, dttTmOrig)
        dttOut = OpenRecordset("SELECT m.mm_contocontr, m.mm_codcena, m.mm_codcfam, m.mm_commeca, m.mm_subcommeca, m.mm_pmtaskid, m.mm_coddivi, " &
                               "m.mm_codart, m.mm_fase, m.mm_ump, m.mm_quant, m.mm_valore, m.mm_valorev, m.mm_tipork, m.mm_anno, m.mm_serie, " &
                               "m.mm_numdoc, m.mm_riga, m.mm_magaz2, ac.ac_accperi, ac.ac_richcena, ac.ac_richcfam, ac.ac_richcomm, ac.ac_richdivi, " &
                               "ac.ac_richstab, ac.ac_richarti, ac.ac_richcli, COALESCE(cm.tb_codcacadd, 0) AS tb_codcacadd, " &
                               "COALESCE(st.tb_codstab, 0) AS tb_codstab, t.tm_codcli, COALESCE(km.km_carscar, 0) AS km_carscar, " &
                               "COALESCE(lc.lce_rigaa, 0) AS lce_rigaa " & strFromRighe &
                               "JOIN anagca ac ON ac.codditt = m.codditt AND ac.ac_conto = m.mm_contocontr " &
                               "LEFT JOIN tabcaum cm ON cm.codditt = m.codditt AND cm.tb_codcaum = m.mm_causale " &
                               "LEFT JOIN tabstab st ON st.codditt = t.codditt AND st.tb_codstab = t.tm_codstab " &
                               "LEFT JOIN keymag km ON km.codditt = m.codditt AND km.km_tipork = m.mm_tipork AND km.km_anno = m.mm_anno " &
                               "AND km.km_serie = m.mm_serie AND km.km_numdoc = m.mm_numdoc AND km.km_riga = m.mm_riga " &
                               "LEFT JOIN lcelink lc ON lc.codditt = m.codditt AND lc.lce_tipork = m.mm_tipork AND lc.lce_anno = m.mm_anno " &
                               "AND lc.lce_serie = m.mm_serie AND lc.lce_numdoc = m.mm_numdoc AND lc.lce_riga = m.mm_riga " &
                               "WHERE m.mm_contocontr <> 0 " & strWhereControp &
                               "ORDER BY m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga, km.km_carscar",
                               strDitta, aoChiavi(0), aoChiavi(1), aoChiavi(2), aoChiavi(3), nCodcove, NTSCDate(strDtIniz), NTSCDate(strDtFin))
        Return True
    End Function

    ''' <summary>
    ''' The rows of counterpart nCodcove that go to the analytic accounting at posting, as TrattaSnaCa reads
    ''' them: the CA account and its unit and master (ac_unmis, ac_codmaca), the sign of the row's warehouse
    ''' cause (tb_testci: E debit, B credit at posting; D, A recorded by the warehouse), centre, family,
    ''' job and sub-job, quantity and values. Only rows with a CA account and a cause that sets a sign;
    ''' of the document, or of the original documents of a summary row (strRaggr S) in dttTmOrig; an
    ''' accrual counterpart gives only the rows of the period strDtIniz-strDtFin.
    ''' </summary>
    Public Overridable Function GetMovmagCA(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nCodcove As Integer, ByVal strDtIniz As String, ByVal strDtFin As String, ByRef dttOut As DataTable, ByVal strRaggr As String, ByVal nDtttm As Integer, ByRef dttTmOrig As DataTable) As Boolean
        Dim aoChiavi() As Object = ChiaviDocumenti(strTipork, nAnno, strSerie, lNumdoc, strRaggr = "S" AndAlso dttTmOrig IsNot Nothing, nDtttm, dttTmOrig)
        dttOut = OpenRecordset("SELECT m.mm_contocontr, cm.tb_testci, m.mm_codcena, m.mm_codcfam AS codcfam, m.mm_commeca, m.mm_subcommeca AS subcommeca, " &
                               "ac.ac_unmis, ac.ac_codmaca, m.mm_quant AS quant, m.mm_valore AS valore, m.mm_valorev AS valorev " & strFromRighe &
                               "JOIN anagca ac ON ac.codditt = m.codditt AND ac.ac_conto = m.mm_contocontr " &
                               "JOIN tabcaum cm ON cm.codditt = m.codditt AND cm.tb_codcaum = m.mm_causale AND cm.tb_testci <> ' ' " &
                               "WHERE m.mm_contocontr <> 0 " & strWhereControp &
                               "ORDER BY m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga",
                               strDitta, aoChiavi(0), aoChiavi(1), aoChiavi(2), aoChiavi(3), nCodcove, NTSCDate(strDtIniz), NTSCDate(strDtFin))
        Return True
    End Function

    ''' <summary>The values of a document's rows per counterpart and period (see LeggiDettaglioControp); without
    ''' bGestDatecomp every period is the document date.</summary>
    Public Overridable Function GetDettaglioControp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable, ByVal bGestDatecomp As Boolean) As Boolean
        dttOut = LeggiDettaglioControp(strDitta, ChiaviDocumenti(strTipork, nAnno, strSerie, lNumdoc, False, 0, Nothing), bGestDatecomp)
        Return True
    End Function

    ''' <summary>The values per counterpart and period of the rows of the original documents (dttTmOrig) of
    ''' the summary row nDtttm of grouped receipts.</summary>
    Public Overridable Function GetDettaglioContropRagg(ByVal strDitta As String, ByVal nDtttm As Integer, ByRef dttTmOrig As DataTable, ByRef dttOut As DataTable) As Boolean
        dttOut = LeggiDettaglioControp(strDitta, ChiaviDocumenti("", 0, "", 0, True, nDtttm, dttTmOrig), True)
        Return True
    End Function

    ''' <summary>Rows mm_controp, mm_datini, mm_datfin (the period of competence), an_accperi of the
    ''' counterpart's account and the summed values valore, valorev, ordered by counterpart and period.</summary>
    Private Function LeggiDettaglioControp(ByVal strDitta As String, ByVal aoChiavi() As Object, ByVal bGestDatecomp As Boolean) As DataTable
        Return OpenRecordset("SELECT m.mm_controp, CASE WHEN @p5 THEN " & strDatini & " ELSE t.tm_datdoc END AS mm_datini, " &
                             "CASE WHEN @p5 THEN " & strDatfin & " ELSE t.tm_datdoc END AS mm_datfin, COALESCE(an.an_accperi, ' ') AS an_accperi, " &
                             "SUM(m.mm_valore) AS valore, SUM(m.mm_valorev) AS valorev " & strFromRighe &
                             "GROUP BY 1, 2, 3, 4 ORDER BY 1, 2, 3",
                             strDitta, aoChiavi(0), aoChiavi(1), aoChiavi(2), aoChiavi(3), bGestDatecomp)
    End Function

    ''' <summary>
    ''' Fills on every counterpart row of dttControp (split non-deductible VAT) the account that takes its
    ''' share of that VAT (lContoIvaInded, the counterpart's own account) and whether it takes one
    ''' (strIvaInded N when the account is flagged an_noivaind S).
    ''' </summary>
    Public Overridable Function AggSottocontiIvaInded(ByVal strDitta As String, ByRef dttControp As DataTable) As Boolean
        Dim dttConti As DataTable = OpenRecordset("SELECT cv.tb_codcove, cv.tb_concove, COALESCE(an.an_noivaind, ' ') AS an_noivaind FROM tabcove cv " &
                                                  "LEFT JOIN anagra an ON an.codditt = cv.codditt AND an.an_conto = cv.tb_concove WHERE cv.codditt = @p0",
                                                  strDitta)
        For Each dtrControp As DataRow In dttControp.Rows
            If NTSCInt(dtrControp("lControp")) = 0 Then Continue For
            Dim dtrsConto() As DataRow = dttConti.Select("tb_codcove = " & NTSCInt(dtrControp("lControp")).ToString)
            If dtrsConto.Length = 0 Then Continue For
            dtrControp("lContoIvaInded") = NTSCInt(dtrsConto(0)("tb_concove"))
            dtrControp("strIvaInded") = If(NTSCStr(dtrsConto(0)("an_noivaind")) = "S", "N", "S")
        Next
        Return True
    End Function

    ''' <summary>The stored commission rows of a document (PROVVIG) with the commission type of their
    ''' agent (TABCAGE.tb_tippro, blank for an unknown agent), in order of origin, agent and instalment.</summary>
    Public Overridable Function GetProvvigDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT p.*, COALESCE(c.tb_tippro, ' ') AS tb_tippro FROM provvig p " &
                               "LEFT JOIN tabcage c ON c.codditt = p.codditt AND c.tb_codcage = p.pv_codage " &
                               "WHERE p.codditt = @p0 AND p.pv_tipork = @p1 AND p.pv_anno = @p2 AND p.pv_serie = @p3 AND p.pv_numdoc = @p4 " &
                               "ORDER BY p.pv_origine, p.pv_codage, p.pv_numrat", strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

End Class
