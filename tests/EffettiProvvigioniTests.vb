' Effects and commissions after posting (GeneraEffetti, GeneraProvvigioni), called from behind the
' licence check.
Public Class EffettiProvvigioniTests

    Private ReadOnly aEvents As New List(Of String)
    Private oCle As CLEVEPNFA

    Public Sub New()
        TestDb.Reset()
        oCle = TestDb.NewEntity(aEvents)
        oCle.nEscomp = 2026
    End Sub

    ''' <summary>The invoice E of that number, as posting reads it.</summary>
    Private Function Documento(ByVal lNumdoc As Integer) As DataRow
        Dim dttDoc As New DataTable
        oCle.oCldPnfa.GetDocumentiDaContab(DITTA, "A", "0", 2026, "01/01/2026", "31/12/2026", "E", "E", lNumdoc, lNumdoc, True, 0, dttDoc, False)
        Return dttDoc.Rows(0)
    End Function

    <Fact>
    Public Sub GeneraEffetti_IssueRegisteredOnTheEffectsAccount_UndoneByRepostingIt()
        For Each bChiusura As Boolean In {True, False}
            ' With the closing of the customer's item, and without it (bGiroEffettiNoChisCli).
            TestDb.Reset()
            TestDb.Exec("UPDATE anaditac SET ac_effchiucli = @p0", If(bChiusura, "S", "N"))
            oCle = TestDb.NewEntity(aEvents)
            oCle.nEscomp = 2026
            Assert.Equal(Not bChiusura, oCle.bGiroEffettiNoChisCli)
            Assert.True(oCle.LeggiTabpevePeacPecgConto(1601, "10/02/2026"))
            Dim oCld As CLDVEPNFA = oCle.oCldPnfa
            Dim dttSC As New DataTable
            oCld.GetScadenFattura(DITTA, 1601, 2026, "E", 1, False, "N", -1, dttSC)

            ' E 1: the open instalment gets its effect, the settled one none.
            Assert.True(oCle.GeneraEffetti(Documento(1), Giornale(), dttSC, "E 1"))
            Assert.Empty(aEvents)
            Assert.Equal(New Object() {2026, 1, New Date(2026, 2, 10), 60, 5101, 700D, 1},
                         TestDb.Query("SELECT ef_anno, ef_numeff, ef_datemis, ef_causale, ef_conto, ef_importo, ef_numrata FROM effetti").Rows.Cast(Of DataRow).Single.ItemArray)
            ' Its registration: the customer's account, or Clienti C/RB without the closing, then the effects account.
            Assert.Equal({If(bChiusura, "1601A700", "5201A700"), "5101D700"},
                         TestDb.Query("SELECT pn_conto, pn_darave, pn_importo FROM prinot WHERE pn_causale = 60 ORDER BY pn_riga").Rows.Cast(Of DataRow).Select(
                             Function(r) r(0).ToString & r(1).ToString & CDec(r(2)).ToString("0")))
            Dim dttEff As New DataTable
            oCld.GetScadenFattura(DITTA, oCle.lConEff, 2026, "E", 1, False, "N", -1, dttEff, , 0, 1)
            Dim lNumreg As Integer = CInt(dttEff.Rows(0)("sc_numreg"))
            Assert.Equal(New Object() {"N", New Date(2026, 2, 10), 700D, 1601}, {dttEff.Rows(0)("sc_flsaldato"), dttEff.Rows(0)("sc_datreg"), dttEff.Rows(0)("sc_importo"), dttEff.Rows(0)("sc_controp")})
            ' The customer's instalment: settled by it, or open and issued.
            Dim dttCli As DataTable = TestDb.Query("SELECT sc_flsaldato, sc_rgsaldato, sc_fldis, sc_numeff FROM scaden WHERE sc_conto = 1601 AND sc_numpar = 1 ORDER BY sc_numrata")
            Assert.Equal(If(bChiusura, New Object() {"S", lNumreg, "S", 1}, New Object() {"N", 0, "S", 1}), dttCli.Rows(0).ItemArray)
            Assert.Equal(New Object() {"S", 0, " ", 0}, dttCli.Rows(1).ItemArray)

            ' Re-posting E 1: the instalment marked as CheckForzaContabConScadenUpd marks it from the due date on the
            ' effects account, the settled one kept. The effects registration goes with its due date and effect.
            Dim dttScadSald As New DataTable
            oCld.GetScadenFattura(DITTA, 1601, 2026, "E", 1, False, "N", -1, dttScadSald)
            Dim strDelCG As String = "DEL;CG;" & CDate(dttEff.Rows(0)("sc_datreg")).ToShortDateString & ";" & lNumreg.ToString
            For Each aCol As String() In {New String() {"xx_tipo", "EFF", ""}, New String() {"xx_operaz", strDelCG, "SALD"}, New String() {"xx_mantieni", "N", "S"}}
                dttScadSald.Columns.Add(aCol(0), GetType(String))
                dttScadSald.Rows(0)(aCol(0)) = aCol(1) : dttScadSald.Rows(1)(aCol(0)) = aCol(2)
            Next
            Registra(Documento(1), oCld.GetStrutturaTabella("PRINOT"), oCld.GetStrutturaTabella("SCADEN"), 99, dttScadSald)
            Assert.Equal(0L, CLng(TestDb.Query("SELECT count(*) FROM prinot WHERE pn_numreg = @p0", lNumreg).Rows(0)(0)))
            Assert.Equal(0L, CLng(TestDb.Query("SELECT count(*) FROM scaden WHERE sc_conto = 5101").Rows(0)(0)))
            Assert.Equal(0L, CLng(TestDb.Query("SELECT count(*) FROM effetti").Rows(0)(0)))
            Assert.Equal({2}, TestDb.Query("SELECT sc_numrata FROM scaden WHERE sc_conto = 1601 AND sc_numpar = 1").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        Next
    End Sub

    ''' <summary>The journal of an invoice of 1220 of 10/02/2026 on customer 1601, as Wripn builds it.</summary>
    Private Function Giornale() As DataTable
        Dim dttPN As DataTable = oCle.oCldPnfa.GetStrutturaTabella("PRINOT")
        For Each aRiga As Object() In {New Object() {1, 1601, "D", 1220D}, New Object() {2, 4001, "A", 1000D}, New Object() {3, 6001, "A", 220D}}
            Dim dtrPn As DataRow = dttPN.NewRow
            dtrPn("pn_datreg") = New Date(2026, 2, 10) : dtrPn("pn_riga") = aRiga(0) : dtrPn("pn_conto") = aRiga(1)
            dtrPn("pn_darave") = aRiga(2) : dtrPn("pn_importo") = aRiga(3)
            dttPN.Rows.Add(dtrPn)
        Next
        Return dttPN
    End Function

    ''' <summary>Saves a document's journal and due dates as ElaboraTipo hands them to CreaRegistrazione;
    ''' re-posting passes the earlier registration and the earlier due dates that it marked.</summary>
    Private Sub Registra(ByVal drT As DataRow, ByVal dttPN As DataTable, ByVal dttSC As DataTable, Optional ByVal lNumregEf As Integer = 0,
                         Optional ByVal dttScadSald As DataTable = Nothing)
        Dim strErr As String = ""
        Assert.True(oCle.oCldPnfa.CreaRegistrazione(DITTA, dttPN, oCle.oCldPnfa.GetStrutturaTabella("MOVIVA"), dttSC, oCle.oCldPnfa.GetStrutturaTabella("PRIANA"),
                                                    "10/02/2026", drT, "N", "10/02/2026", lNumregEf, "", 0, "", 0, False, 0, 0, "", 0, False, 0, 0, "", strErr,
                                                    2026, "E", CInt(drT("tm_numdoc")), False, "", 0, False, "", 0, "A", Nothing, False, New DataTable, False, "N",
                                                    If(dttScadSald, New DataTable), oCle.bGiroEffettiNoChisCli, oCle.lConEff, False, False, oCle.dsCove, 0, False), strErr)
    End Sub

    <Fact>
    Public Sub GeneraEffetti_OnTheDueDatesThatAggScadenBuilds()
        ' E 5 as posting reads it: not grouped, so a collection would be written from its own row.
        Dim drT As DataRow = Documento(5)
        Assert.Equal("N", CStr(drT("xx_raggr")))
        ' Its due dates as AggScaden puts them into the working table, saved, then handed to GeneraEffetti.
        oCle.dttSC = oCle.oCldPnfa.GetStrutturaTabella("SCADEN")
        Assert.True(oCle.LeggiTabpevePeacPecgConto(1601, "10/02/2026"))
        Assert.True(oCle.AggScaden(drT, "10/02/2026", 1, 10, "10/02/2026", 5, "E", 2026, "E", 5, "D"))
        Dim dttPN As DataTable = Giornale()
        Registra(drT, dttPN, oCle.dttSC)

        ' An effects cause that does not exist stops the generation, the next call too.
        TestDb.Exec("UPDATE tabpecg SET tb_caueff = 69")
        Assert.False(oCle.GeneraEffetti(drT, dttPN, oCle.dttSC, "E 5"))
        Assert.False(oCle.GeneraEffetti(drT, dttPN, oCle.dttSC, "E 5"))
        Assert.Contains(oCle.aLog, Function(s) s.Contains("Causale contabile |69| inesistente"))
        Assert.Equal(0L, CLng(TestDb.Query("SELECT count(*) FROM effetti").Rows(0)(0)))
        TestDb.Exec("UPDATE tabpecg SET tb_caueff = 60")

        Assert.True(oCle.GeneraEffetti(drT, dttPN, oCle.dttSC, "E 5"))
        Assert.Empty(aEvents)
        Assert.Equal({406.67D, 406.67D, 406.66D}, TestDb.Query("SELECT ef_importo FROM effetti WHERE ef_numpar = 5 ORDER BY ef_numrata").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))))
    End Sub

    <Fact>
    Public Sub GeneraProvvigioni_KeptWhenMatching_RewrittenWhenNot_RefusedWhenPaid()
        TestDb.Exec("UPDATE anaditac SET ac_provvig2 = 'S' WHERE codditt = 'PROVA'")
        Dim strProvv As String = "SELECT pv_codage, pv_impopv, pv_provv, pv_impvpag, pv_impvmat FROM provvig WHERE pv_serie = 'E' AND pv_numdoc = @p0 ORDER BY pv_codage"
        Dim dttSC As DataTable = oCle.oCldPnfa.GetStrutturaTabella("SCADEN")
        Dim dttPN As DataTable = oCle.oCldPnfa.GetStrutturaTabella("PRINOT")

        ' Without the company's accounting data the engine is not set up, and the next call sets it up.
        TestDb.Exec("UPDATE anaditac SET codditt = 'ALTRA'")
        Assert.False(oCle.GeneraProvvigioni(Documento(2), dttPN, dttSC, "E 2"))
        Assert.Single(aEvents)
        aEvents.Clear()
        TestDb.Exec("UPDATE anaditac SET codditt = 'PROVA'")

        ' Stored as the document says: kept, matured amount included.
        Assert.True(oCle.GeneraProvvigioni(Documento(2), dttPN, dttSC, "E 2"))
        Assert.Equal(New Object() {61, 1000D, 50D, 0D, 50D}, TestDb.Query(strProvv, 2).Rows(0).ItemArray)

        ' Another commission for agent 61: both agents' rows written again from the document.
        Assert.True(oCle.GeneraProvvigioni(Documento(3), dttPN, dttSC, "E 3"))
        Dim dttPv As DataTable = TestDb.Query(strProvv, 3)
        Assert.Equal(2, dttPv.Rows.Count)
        Assert.Equal(New Object() {61, 1000D, 50D, 0D, 0D}, dttPv.Rows(0).ItemArray)
        Assert.Equal(New Object() {62, 1000D, 20D, 0D, 0D}, dttPv.Rows(1).ItemArray)

        ' Different and paid: refused, left as it is.
        Assert.False(oCle.GeneraProvvigioni(Documento(4), dttPN, dttSC, "E 4"))
        Assert.Contains(oCle.aLog, Function(s) s.Contains("per il documento |E 4| alcune provvigioni risultano PAGATE per l'agente/i |61|"))
        Assert.Equal(New Object() {61, 1000D, 40D, 40D, 0D}, TestDb.Query(strProvv, 4).Rows(0).ItemArray)
        Assert.Empty(aEvents)
    End Sub

End Class
