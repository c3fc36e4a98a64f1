' Posting documents (Elabora, ElaboraSingoloDoc) and saving what they produce (CreaRegistrazione).
Public Class PostingTests

    ''' <summary>
    ''' Each RemoteEvent of the entity lands here as "event: message", so an empty list means none
    ''' was raised.
    ''' </summary>
    Private ReadOnly aEvents As New List(Of String)
    Private ReadOnly oCle As CLEVEPNFA

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test gets freshly loaded data and
        ' its own entity.
        TestDb.Reset()
        oCle = TestDb.NewEntity(aEvents)
    End Sub

    ''' <summary>The parameters of a run of January 2026 over one series, as the posting screen sets them.</summary>
    Private Function Posta(ByVal strTipi As String, Optional ByVal bIncassi As Boolean = False,
                           Optional ByVal strSerie As String = " ") As Boolean
        With oCle
            ' Posta fills every filter that Elabora reads. Equal series bounds select one series,
            ' and numbers 0 to 999999999 take any document number.
            .strTiporks = strTipi : .nAnnoDoc = 2026 : .nEscomp = 2026
            .strDatdocDa = "01/01/2026" : .strDatdocA = "31/01/2026"
            .strSeriedocDa = strSerie : .strSeriedocA = strSerie : .lNumdocDa = 0 : .lNumdocA = 999999999
            ' With bRielab False, documents already posted are not selected, which the second run
            ' in the first test relies on.
            .nTipobf = 0 : .bIncassi = bIncassi : .bRielab = False : .strDatregForm = "" : .bDerogaIva = False
            .strDtcomivaForm = "" : .bContIncDDT = False : .bContCompensDDT = True : .bContCompensNoteAcc = True
            .bDelEffettiNoPres = True : .bContabAncheConScadSald = False : .bBnrepnco = False : .strPrgParent = "BNVEPNFA"
            ' Elabora returns False both when no document is found and when posting is refused, so
            ' the tests check aLog to tell the two apart.
            Return .Elabora()
        End With
    End Function

    Private Function Scadenze(ByVal lNumpar As Integer, Optional ByVal strAlfpar As String = " ") As DataTable
        ' TestDb names parameters by position, so @p0 is lNumpar and @p1 is strAlfpar whatever
        ' their order in the text. A single space selects the blank series.
        Return TestDb.Query("SELECT sc_numrata, sc_datsca, sc_importo, sc_tippaga, sc_controp, sc_flsaldato FROM scaden " &
                            "WHERE codditt = 'PROVA' AND sc_alfpar = @p1 AND sc_numpar = @p0 ORDER BY sc_numrata", lNumpar, strAlfpar)
    End Function

    <Fact>
    Public Sub Post_Invoices_DueDatesOfPaymentCode_MarkedPosted_NotTwice()
        Assert.True(Posta("A"))
        ' AGGIOLABEL events are allowed here; any other event fails the test.
        Assert.Empty(aEvents.Where(Function(s) Not s.StartsWith("AGGIOLABEL")))

        ' Invoice 1, payment code 2: three instalments at the end of the month, VAT on the first.
        Dim dttSc As DataTable = Scadenze(1)
        ' Worked example: 1220 less 220 of VAT leaves 1000, split 333.33, 333.33 and 333.34 with
        ' the remainder on the last. The first instalment also carries the VAT, 333.33 + 220 =
        ' 553.33.
        Assert.Equal({"28/02/2026", "31/03/2026", "30/04/2026"}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("sc_datsca")).ToShortDateString))
        Assert.Equal({553.33D, 333.33D, 333.34D}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("sc_importo"))))
        Assert.Equal(1002, CInt(dttSc.Rows(0)("sc_controp")))
        Dim dttTm As DataTable = TestDb.Query("SELECT tm_flcont, tm_datregef, tm_numregef, tm_nregiva FROM testmag WHERE tm_serie = ' ' AND tm_tipork = 'A' AND tm_numdoc = 1")
        Assert.Equal("S", CStr(dttTm.Rows(0)("tm_flcont")))
        Assert.Equal(New Date(2026, 1, 15), CDate(dttTm.Rows(0)("tm_datregef")))
        Assert.Equal(1, CInt(dttTm.Rows(0)("tm_nregiva")))
        ' Two January invoices were handled in this run, not only invoice 1.
        Assert.Contains(oCle.aLog, Function(s) s.Contains("Trattati/registrati |2|"))

        ' Posted documents are not posted again.
        Assert.False(Posta("A"))
        Assert.Contains(oCle.aLog, Function(s) s.Contains("Non esistono documenti di tipo |'Fattura immediata emessa'|"))
        ' The second run adds no instalments, so invoice 1 still has three.
        Assert.Equal(3, Scadenze(1).Rows.Count)
    End Sub

    <Fact>
    Public Sub Post_DeferredInvoiceWithCollection_CollectedInstalmentSettled()
        Assert.True(Posta("D", bIncassi:=True))
        Dim dttSc As DataTable = Scadenze(3)
        Assert.Equal(2, dttSc.Rows.Count)
        ' With bIncassi the collection is posted too: of 610, the collected 100 becomes a settled
        ' instalment and 510 stays open.
        Assert.Equal({100D, 510D}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("sc_importo"))))
        Assert.Equal({"S", "N"}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("sc_flsaldato"))))
        Dim dttTm As DataTable = TestDb.Query("SELECT tm_numregef, tm_numrgin FROM testmag WHERE tm_serie = ' ' AND tm_tipork = 'D'")
        Assert.NotEqual(0, dttTm.Rows(0)("tm_numrgin"))
        ' The collection has its own registration, different from the invoice's.
        Assert.NotEqual(dttTm.Rows(0)("tm_numregef"), dttTm.Rows(0)("tm_numrgin"))
    End Sub

    <Fact>
    Public Sub Post_PurchaseInvoiceRefusedByLicence()
        Assert.False(Posta("L"))
        ' The refusal comes before anything is written, so the document stays unposted with
        ' tm_flcont N.
        Assert.Contains(oCle.aLog, Function(s) s.Contains("programmi di Contabilità non risultano essere tra i moduli acquistati"))
        Assert.Equal("N", CStr(TestDb.Query("SELECT tm_flcont FROM testmag WHERE tm_serie = ' ' AND tm_tipork = 'L'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Post_EndOfMonthDueDates_CountedInMonths_NoNegativeInstalment()
        ' A 21 of series S, 31 January 2026, payment code 2: 30/60/90 days end of month, the VAT on the first instalment.
        Assert.True(Posta("A", strSerie:="S"))
        Dim dttSc As DataTable = Scadenze(21, "S")
        ' Dated 31/01, the due dates are counted in months and then moved to month end. Plain 30
        ' days would reach 02/03 and its month end 31/03, but the test expects 28/02.
        Assert.Equal({"28/02/2026", "31/03/2026", "30/04/2026"}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("sc_datsca")).ToShortDateString))
        Assert.Equal({553.33D, 333.33D, 333.34D}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("sc_importo"))))

        ' A 22, 1100 of 1220 paid: the paid row, then the 120 left, less than the VAT, on one instalment.
        dttSc = Scadenze(22, "S")
        ' Worked example: 1220 − 1100 = 120, which is below the 220 of VAT. The open part is
        ' therefore one instalment of 120 on the first due date, and no instalment goes negative.
        ' The paid 1100 keeps the document date.
        Assert.Equal({"31/01/2026", "28/02/2026"}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("sc_datsca")).ToShortDateString))
        Assert.Equal({1100D, 120D}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("sc_importo"))))
        Assert.Equal({4, 2}, dttSc.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("sc_tippaga"))))
    End Sub

    <Fact>
    Public Sub ElaboraSingoloDoc_PostsOnlyThatInvoice()
        ' Only invoice A 2 is posted; invoice 1 of the same series and month stays unposted.
        Assert.True(oCle.ElaboraSingoloDoc("BNVEPNFA", "A", 2026, " ", 2, "20/01/2026", 2026, False))
        Assert.Equal("S", CStr(TestDb.Query("SELECT tm_flcont FROM testmag WHERE tm_serie = ' ' AND tm_tipork = 'A' AND tm_numdoc = 2").Rows(0)(0)))
        Assert.Equal("N", CStr(TestDb.Query("SELECT tm_flcont FROM testmag WHERE tm_serie = ' ' AND tm_tipork = 'A' AND tm_numdoc = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CreaRegistrazione_SavesRowsMarksAndProtocol_OrNothing()
        Dim oCld As CLDVEPNFA = oCle.oCldPnfa
        Dim dttPN As DataTable = oCld.GetStrutturaTabella("PRINOT"), dttMO As DataTable = oCld.GetStrutturaTabella("MOVIVA")
        Dim dttSC As DataTable = oCld.GetStrutturaTabella("SCADEN"), dttCA As DataTable = oCld.GetStrutturaTabella("PRIANA")
        Dim dttDoc As New DataTable
        ' Series bounds " " to "z" and numbers 1 to 1 read invoice 1. Its row is then marked by
        ' hand as posted, with registration 7 and protocol 5.
        oCld.GetDocumentiDaContab(DITTA, "A", "0", 2026, "01/01/2026", "31/01/2026", " ", "z", 1, 1, False, 0, dttDoc, False)
        Dim drT As DataRow = dttDoc.Rows(0)
        drT("tm_flcont") = "S" : drT("tm_datregef") = New Date(2026, 1, 15) : drT("tm_numregef") = 7 : drT("tm_numprot") = 5
        ' A balanced journal: 1220 in debit on 1002 against 1000 and 220 in credit, all under
        ' registration 7.
        For Each aRiga As Object() In {New Object() {1, 1002, "D", 1220D}, New Object() {2, 4001, "A", 1000D}, New Object() {3, 6001, "A", 220D}}
            dttPN.Rows.Add(dttPN.NewRow)
            With dttPN.Rows(dttPN.Rows.Count - 1)
                .Item("pn_datreg") = New Date(2026, 1, 15) : .Item("pn_numreg") = 7 : .Item("pn_riga") = aRiga(0)
                .Item("pn_conto") = aRiga(1) : .Item("pn_darave") = aRiga(2) : .Item("pn_importo") = aRiga(3)
            End With
        Next
        ' One VAT row with code 22: 1000 taxable and 220 tax.
        dttMO.Rows.Add(dttMO.NewRow)
        With dttMO.Rows(0)
            .Item("mi_datreg") = New Date(2026, 1, 15) : .Item("mi_numreg") = 7 : .Item("mi_riga") = 1 : .Item("mi_codiva") = 22
            .Item("mi_imponib") = 1000D : .Item("mi_importo") = 220D
        End With
        Dim strErr As String = ""
        ' The arguments True, "V 001" and 5 go with the protocol: the assertions expect tm_numprot
        ' and the tabnuma counter of V 001 both to be 5.
        Dim bSaved As Boolean = oCld.CreaRegistrazione(DITTA, dttPN, dttMO, dttSC, dttCA, "15/01/2026", drT, "N", "", 0, "", 0, "", 0, False, 0, 0, "", 0,
                                                       False, 0, 0, "", strErr, 2026, " ", 1, True, "V 001", 5, False, "", 0, "A", Nothing, False,
                                                       New DataTable, False, "N", New DataTable, False, 0, False, False, oCle.dsCove, 0, False)
        Assert.True(bSaved, strErr)
        Assert.Equal(3L, CLng(TestDb.Query("SELECT count(*) FROM prinot WHERE pn_numreg = 7").Rows(0)(0)))
        Assert.Equal(220D, CDec(TestDb.Query("SELECT mi_importo FROM moviva WHERE mi_numreg = 7").Rows(0)(0)))
        Assert.Equal(5, CInt(TestDb.Query("SELECT tm_numprot FROM testmag WHERE tm_serie = ' ' AND tm_tipork = 'A' AND tm_numdoc = 1").Rows(0)(0)))
        Assert.Equal(5, CInt(TestDb.Query("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'P' AND tb_numserie = 'V 001'").Rows(0)(0)))

        ' Saved again, the journal rows clash with the ones already there: nothing of it is saved.
        dttMO.Rows(0)("mi_numreg") = 8
        Assert.False(oCld.CreaRegistrazione(DITTA, dttPN, dttMO, dttSC, dttCA, "15/01/2026", drT, "N", "", 0, "", 0, "", 0, False, 0, 0, "", 0,
                                            False, 0, 0, "", strErr, 2026, " ", 1, True, "V 001", 9, False, "", 0, "A", Nothing, False,
                                            New DataTable, False, "N", New DataTable, False, 0, False, False, oCle.dsCove, 0, False))
        Assert.Contains("non salvata", strErr)
        Assert.Equal(0L, CLng(TestDb.Query("SELECT count(*) FROM moviva WHERE mi_numreg = 8").Rows(0)(0)))
        Assert.Equal(5, CInt(TestDb.Query("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'P' AND tb_numserie = 'V 001'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub PrinotOk_OnlyTheRegistrationsThatTheDocumentGenerated()
        ' Rows as Wripn signs them: registration 7, the invoice's, and 8, not generated by it and unbalanced.
        oCle.dttPN = oCle.oCldPnfa.GetStrutturaTabella("PRINOT")
        ' Amounts are signed, debit positive and credit negative, so registration 7 sums to 0 and
        ' registration 8 to 50.
        For Each aRiga As Object() In {New Object() {7, 1, 1220D}, New Object() {7, 2, -1000D}, New Object() {7, 3, -220D}, New Object() {8, 1, 50D}}
            oCle.dttPN.Rows.Add(oCle.dttPN.NewRow)
            With oCle.dttPN.Rows(oCle.dttPN.Rows.Count - 1)
                .Item("pn_numreg") = aRiga(0) : .Item("pn_riga") = aRiga(1) : .Item("pn_importo") = aRiga(2) : .Item("pn_conto") = 4001
            End With
        Next
        ' Registration 7 is the document's. Registration 8 is not checked, so its imbalance of 50
        ' doesn't fail PrinotOk.
        oCle.lNumregFatt = 7
        Assert.True(oCle.PrinotOk())

        ' Worked example: 1200 − 1000 − 220 = −20, which is the difference the log reports.
        oCle.dttPN.Rows(0)("pn_importo") = 1200D
        Assert.False(oCle.PrinotOk())
        Assert.Contains(oCle.aLog, Function(s) s.Contains("registrazione squadrata") And s.Contains("Differenza: -20"))
    End Sub

End Class
