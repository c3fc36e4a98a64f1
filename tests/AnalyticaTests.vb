' The data layer behind the licence check (accounts and analytic links, movement details of the
' counterparts, journal of an item) and the analytic rows of a journal row (WriPriana), called directly.
Public Class AnalyticaTests

    ''' <summary>
    ''' TestDb.NewEntity receives this list together with the entity, and the last test expects it
    ''' to still be empty after all its WriPriana calls.
    ''' </summary>
    Private ReadOnly aEvents As New List(Of String)
    Private ReadOnly oCle As CLEVEPNFA

    ''' <summary>
    ''' xUnit builds a new instance for each test. Reset runs before the entity is created, so every
    ''' test starts from the same data with a fresh entity and event list.
    ''' </summary>
    Public Sub New()
        TestDb.Reset()
        oCle = TestDb.NewEntity(aEvents)
    End Sub

    Private Function Documento(ByVal lNumdoc As Integer) As DataRow
        ' Receipt A 2026/Z/lNumdoc of the test company, plus two constant columns, xx_raggr 'N'
        ' and xx_dtttm 0, added by the query. Rows(0) throws when the document is absent.
        Return oCle.oCldPnfa.OpenRecordset("SELECT *, 'N' AS xx_raggr, 0 AS xx_dtttm FROM testmag WHERE codditt = @p0 AND tm_tipork = 'A' " &
                                           "AND tm_anno = 2026 AND tm_serie = 'Z' AND tm_numdoc = @p1", TestDb.DITTA, lNumdoc).Rows(0)
    End Function

    <Fact>
    Public Sub AccountsAndAnalyticLinks_AnagraRowLinksBudgetsAndIvaIndedShares()
        Dim oCld As CLDVEPNFA = oCle.oCldPnfa
        Dim dttConto As DataTable = Nothing
        ' dttConto is filled by reference. For the unknown account 7999 the test expects an empty
        ' table, not Nothing.
        Assert.True(oCld.GetContoPerWripn(TestDb.DITTA, 7002, dttConto))
        Assert.Equal("S", dttConto.Rows(0)("an_accperi").ToString)
        oCld.GetContoPerWripn(TestDb.DITTA, 7999, dttConto)
        Assert.Equal(0, dttConto.Rows.Count)

        ' The unknown account 8999 gives a single space, not an empty string.
        Assert.Equal("2", oCld.RitornaAcFlciDitt(TestDb.DITTA, 8002))
        Assert.Equal(" ", oCld.RitornaAcFlciDitt(TestDb.DITTA, 8999))
        ' Account 7001 has 8001 as its first analytic link and 7002 has none, giving 0. Tabcove
        ' works the other way round: it maps 7002 to 8002 and 7001 to nothing.
        Assert.Equal(8001, oCld.GetFirstAnalinkFromContoCG(TestDb.DITTA, 7001))
        Assert.Equal(0, oCld.GetFirstAnalinkFromContoCG(TestDb.DITTA, 7002))
        Assert.Equal(8002, oCld.GetContoCaDaContoCGFromTabcove(TestDb.DITTA, 7002))
        Assert.Equal(0, oCld.GetContoCaDaContoCGFromTabcove(TestDb.DITTA, 7001))

        ' The outcome depends on bTest. With bTest False, centre 11 still gives True. Once bTest
        ' is True, only centre 10 in 2026 matches, and centre 11 or year 2025 do not.
        Dim bTest As Boolean = False
        Assert.True(oCld.EsisteBudget(TestDb.DITTA, "E", 8001, 11, " ", 0, " ", 2026, bTest))
        bTest = True
        Assert.True(oCld.EsisteBudget(TestDb.DITTA, "E", 8001, 10, " ", 0, " ", 2026, bTest))
        Assert.False(oCld.EsisteBudget(TestDb.DITTA, "E", 8001, 11, " ", 0, " ", 2026, bTest))
        Assert.False(oCld.EsisteBudget(TestDb.DITTA, "E", 8001, 10, " ", 0, " ", 2025, bTest))
        ' Line budgets match on family FAM1, and job budgets on job 5 with S1 but not S2.
        Assert.True(oCld.EsisteBudget(TestDb.DITTA, "L", 8003, 10, "FAM1", 0, " ", 2026, bTest))
        Assert.True(oCld.EsisteBudget(TestDb.DITTA, "C", 8002, 10, " ", 5, "S1", 2026, bTest))
        Assert.False(oCld.EsisteBudget(TestDb.DITTA, "C", 8002, 10, " ", 5, "S2", 2026, bTest))

        ' Counterpart 703's account takes no share of the non-deductible VAT; the terminating slot stays.
        Dim dttControp As New DataTable
        dttControp.Columns.Add("lControp", GetType(Integer))
        dttControp.Columns.Add("lContoIvaInded", GetType(Integer))
        dttControp.Columns.Add("strIvaInded", GetType(String))
        For Each lControp As Integer In {0, 701, 703, 0}
            dttControp.Rows.Add(lControp, 0, "S")
        Next
        Assert.True(oCld.AggSottocontiIvaInded(TestDb.DITTA, dttControp))
        ' Each expected string joins lContoIvaInded and strIvaInded. 701 gets 7001 and keeps S,
        ' 703 gets 7003 with N, and the zero rows stay 0S.
        Assert.Equal({"0S", "7001S", "7003N", "0S"}, dttControp.Rows.Cast(Of DataRow).Select(Function(r) r("lContoIvaInded").ToString & r("strIvaInded").ToString))
    End Sub

    <Fact>
    Public Sub MovementDetails_CounterpartsPeriodsGroupsAnalyticRowsAndAdvances()
        Dim oCld As CLDVEPNFA = oCle.oCldPnfa
        Dim dttOut As DataTable = Nothing

        ' Per counterpart and period: 701 without periods (document date), 702 over its two half-years.
        Assert.True(oCld.GetDettaglioControp(TestDb.DITTA, "A", 2026, "Z", 1, dttOut, True))
        ' Each string is counterpart, period start and value with no decimals. 702's rows are 300
        ' and 200, one per half-year.
        Assert.Equal({"701 10/03/2026 150", "702 01/01/2026 300", "702 01/07/2026 200", "703 10/03/2026 30"},
                     dttOut.Rows.Cast(Of DataRow).Select(Function(r) $"{r("mm_controp")} {CDate(r("mm_datini")):dd/MM/yyyy} {CDec(r("valore")):0}"))
        Assert.Equal("S", dttOut.Rows(1)("an_accperi").ToString)
        ' Without the last flag, three rows come back instead of four.
        oCld.GetDettaglioControp(TestDb.DITTA, "A", 2026, "Z", 1, dttOut, False)
        Assert.Equal(3, dttOut.Rows.Count)

        ' Grouped receipts: the rows of the original documents of summary row 1 only.
        Dim dttTmOrig As DataTable = oCld.OpenRecordset("SELECT tm_tipork, tm_anno, tm_serie, tm_numdoc, CASE WHEN tm_numdoc = 4 THEN 2 ELSE 1 END AS xx_dtttm " &
                                                        "FROM testmag WHERE codditt = @p0 AND tm_tipork = 'A' AND tm_numdoc IN (1, 2, 4)", TestDb.DITTA)
        ' Documents 1 and 2 get xx_dtttm 1 and document 4 gets 2, so asking for summary row 1
        ' leaves document 4 out.
        Assert.True(oCld.GetDettaglioContropRagg(TestDb.DITTA, 1, dttTmOrig, dttOut))
        Assert.Equal(190D, CDec(dttOut.Select("mm_controp = 701")(0)("valore")))
        Assert.Equal(4, dttOut.Rows.Count)

        ' Dual analytic rows: the transfer row once per warehouse; an accrual counterpart by period.
        Assert.True(oCld.GetMovmagCA2(TestDb.DITTA, "A", 2026, "Z", 1, 701, "10/03/2026", "10/03/2026", dttOut, " ", 0, Nothing, False))
        Assert.Equal({"-1", "1"}, dttOut.Rows.Cast(Of DataRow).Select(Function(r) r("km_carscar").ToString))
        Assert.Equal(700, CInt(dttOut.Rows(0)("tb_codcacadd")))
        ' With 702 and the second half-year, only row 4 of the document comes back.
        oCld.GetMovmagCA2(TestDb.DITTA, "A", 2026, "Z", 1, 702, "01/07/2026", "31/12/2026", dttOut, " ", 0, Nothing, False)
        Assert.Equal(4, CInt(Assert.Single(dttOut.Rows.Cast(Of DataRow))("mm_riga")))

        ' Document 2 has no movement VAT code, so the expected maximum is 0.
        Assert.Equal(4, oCld.GetMaxCodivaMovmag(TestDb.DITTA, "A", 2026, "Z", 1))
        Assert.Equal(0, oCld.GetMaxCodivaMovmag(TestDb.DITTA, "A", 2026, "Z", 2))

        ' Only the row deducting the advance invoice, not the one billing the DDT.
        Assert.True(oCld.GetAccontiPerDifferenzeDiCambio(TestDb.DITTA, "A", 2026, "Z", 4, dttOut))
        Dim dtrAcc As DataRow = Assert.Single(dttOut.Rows.Cast(Of DataRow))
        ' Counterpart 702, value -500, old rate 1.1 and new rate 1.2 are checked together as one
        ' array.
        Assert.Equal({702D, -500D, 1.1D, 1.2D}, {CDec(dtrAcc("tm_ccontr_1")), CDec(dtrAcc("mm_valorev")), CDec(dtrAcc("CAMBIOOLD")), CDec(dtrAcc("CAMBIOnew"))})
    End Sub

    <Fact>
    Public Sub JournalByItem_LastInstalmentAndDeferredVatRegistration()
        Dim oCld As CLDVEPNFA = oCle.oCldPnfa
        ' Partita 2026/Z/5 of account 7004 has 3 as its highest instalment, and partita 6 gives 0.
        Assert.Equal(3, oCld.GetScadenNumMaxRata(TestDb.DITTA, 7004, 2026, "Z", 5, "N"))
        Assert.Equal(0, oCld.GetScadenNumMaxRata(TestDb.DITTA, 7004, 2026, "Z", 6, "N"))

        Dim dsPrinot As DataSet = Nothing
        Assert.True(oCld.GetPrinotFromPartita(TestDb.DITTA, 7004, 2026, "Z", 5, dsPrinot))
        Dim dtrPn As DataRow = Assert.Single(dsPrinot.Tables("PRINOT").Rows.Cast(Of DataRow))
        Assert.Equal(7001, CInt(dtrPn("pn_iednumregr")))
        Assert.Equal(22, CInt(Assert.Single(dsPrinot.Tables("MOVIVA").Rows.Cast(Of DataRow))("mi_codiva")))
        Assert.Equal(1020D, CDec(dsPrinot.Tables("SALDO").Rows(0)("xx_saldo")))

        ' For a partita with no journal rows, SALDO still holds one row with a zero balance, so
        ' reading its Rows(0) does not fail.
        oCld.GetPrinotFromPartita(TestDb.DITTA, 7004, 2026, "Z", 6, dsPrinot)
        Assert.Equal(0, dsPrinot.Tables("PRINOT").Rows.Count)
        Assert.Equal(0D, CDec(dsPrinot.Tables("SALDO").Rows(0)("xx_saldo")))
    End Sub

    <Fact>
    Public Sub WriPriana_MovementRowsThenRemainderOnLinkedAccount_WarehouseRowsMarkTheDocument()
        ' WHERE false returns empty tables with the real columns. dttCA is where WriPriana adds
        ' the analytic rows.
        oCle.dttCA = oCle.oCldPnfa.OpenRecordset("SELECT * FROM priana WHERE false")
        Dim dttPN As DataTable = oCle.oCldPnfa.OpenRecordset("SELECT * FROM prinot WHERE false")
        Dim dtrPN As DataRow = dttPN.Rows.Add()
        dtrPN("pn_datreg") = New Date(2026, 3, 10)
        dtrPN("pn_numreg") = 1
        dtrPN("pn_riga") = 3
        dtrPN("pn_datdoc") = New Date(2026, 3, 10)
        dtrPN("pn_numdoc") = 1
        dtrPN("pn_alfdoc") = "Z"
        Dim dtrTm As DataRow = Documento(1)

        ' Counterpart 701 (150, credit): 100 from its row with CA account 8001, the 50 of the row
        ' without one on 7001's first linked CA account, both at the document's centre.
        Assert.True(oCle.WriPriana(dtrTm, 7001, "A", 150, 701, 0, 0, 0, "10/03/2026", "10/03/2026", False, dtrPN, Nothing))
        ' Counterpart 702, second half-year: its own row only, with job 5/S1 (allocation 2).
        Assert.True(oCle.WriPriana(dtrTm, 7002, "A", 200, 702, 0, 0, 0, "01/07/2026", "31/12/2026", False, dtrPN, Nothing))
        ' Each string is CA account, centre, job, amount, quantity and unit. Credit side A makes
        ' amounts and quantities negative. The row without a unit shows two spaces.
        Assert.Equal({"8001 10 0 -100 -2 PZ", "8001 10 0 -50 0  ", "8002 10 5 -200 -6 MES"},
                     oCle.dttCA.Rows.Cast(Of DataRow).Select(Function(r) $"{r("pa_conto")} {r("pa_codcena")} {r("pa_commeca")} {CDec(r("pa_importo")):0} {CDec(r("pa_quant")):0} {r("pa_unmis")}"))
        ' Every row carries the same pa_darave and pa_controp, which join to A1002.
        Assert.All(oCle.dttCA.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("A1002", r("pa_darave").ToString & r("pa_controp").ToString))
        ' The third row starts on 01/07/2026, the period start passed for 702.
        Assert.Equal(New Date(2026, 7, 1), CDate(oCle.dttCA.Rows(2)("pa_datini")))
        ' After the two calls that wrote rows, nCADoc is 2.
        Assert.Equal(2, oCle.nCADoc)

        ' Counterpart 703's row is recorded by the warehouse: nothing written, the document is marked
        ' mixed. An account that the analytic accounting does not follow writes nothing.
        Assert.True(oCle.WriPriana(dtrTm, 7003, "A", 30, 703, 0, 0, 0, "10/03/2026", "10/03/2026", False, dtrPN, Nothing))
        Assert.True(oCle.WriPriana(dtrTm, 4001, "A", 30, 1, 0, 0, 0, "10/03/2026", "10/03/2026", False, dtrPN, Nothing))
        ' The 703 call adds no row but raises nCADoc to 3. The call on 4001 changes neither the
        ' rows nor nCADoc.
        Assert.Equal(3, oCle.dttCA.Rows.Count)
        Assert.Equal(3, oCle.nCADoc)
        ' No call raised a remote event, so none of them reported an error through the host.
        Assert.Empty(aEvents)
    End Sub

End Class
