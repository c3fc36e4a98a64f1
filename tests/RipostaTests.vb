' Re-posting, grouped receipts (BNREPNCO) and parcels (BNPAPNPA).
Public Class RipostaTests

    Private ReadOnly aEvents As New List(Of String)
    Private ReadOnly oCle As CLEVEPNFA

    Public Sub New()
        TestDb.Reset()
        oCle = TestDb.NewEntity(aEvents)
    End Sub

    ''' <summary>
    ''' Unlike PostingTests.Posta, collections are always included and the date range comes from the
    ''' caller.
    ''' </summary>
    Private Function Posta(ByVal strTipi As String, ByVal strDa As String, ByVal strA As String, Optional ByVal bRielab As Boolean = False,
                           Optional ByVal strParent As String = "BNVEPNFA", Optional ByVal bAncheConScadSald As Boolean = False) As Boolean
        With oCle
            .strTiporks = strTipi : .nAnnoDoc = 2026 : .nEscomp = 2026 : .strDatdocDa = strDa : .strDatdocA = strA
            .strSeriedocDa = " " : .strSeriedocA = " " : .lNumdocDa = 0 : .lNumdocA = 999999999 : .nTipobf = 0
            .bIncassi = True : .bRielab = bRielab : .strDatregForm = "" : .bDerogaIva = False : .strDtcomivaForm = ""
            ' bDelEffettiNoPres is always the opposite of bAncheConScadSald, and bBnrepnco is True
            ' only when the parent is "BNREPNCO".
            .bContIncDDT = False : .bContCompensDDT = True : .bContCompensNoteAcc = True : .bDelEffettiNoPres = Not bAncheConScadSald
            .bContabAncheConScadSald = bAncheConScadSald : .strPrgParent = strParent : .bBnrepnco = strParent = "BNREPNCO"
            Return .Elabora()
        End With
    End Function

    Private Function Importi(ByVal strWhere As String) As Decimal()
        ' strWhere is put into the SQL text as written, so callers pass ready-made conditions.
        ' Amounts come back in instalment order.
        Return TestDb.Query("SELECT sc_importo FROM scaden WHERE " & strWhere & " ORDER BY sc_numrata").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray
    End Function

    <Fact>
    Public Sub Rielab_EarlierDueDatesReplacedNotDoubled()
        ' The first run posts invoice 1 with the three instalments of its payment code.
        Assert.True(Posta("A", "15/01/2026", "15/01/2026"))
        Assert.Equal(3, Importi("sc_alfpar = ' ' AND sc_numpar = 1").Length)
        ' A new payment code gives the re-posting different due dates to produce.
        TestDb.Exec("UPDATE testmag SET tm_codpaga = 3 WHERE tm_tipork = 'A' AND tm_serie = ' ' AND tm_numdoc = 1")

        Assert.True(Posta("A", "15/01/2026", "15/01/2026", bRielab:=True))
        ' The three earlier instalments were replaced by the single 1220 of code 3, not added to.
        Assert.Equal({1220D}, Importi("sc_alfpar = ' ' AND sc_numpar = 1"))
        Assert.Equal("S", CStr(TestDb.Query("SELECT tm_flcont FROM testmag WHERE tm_tipork = 'A' AND tm_serie = ' ' AND tm_numdoc = 1").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub Rielab_RefusedWhenADueDateIsSettled_UnlessForced()
        Assert.True(Posta("A", "15/01/2026", "15/01/2026"))
        ' Instalment 1 is marked as settled by registration 99.
        TestDb.Exec("UPDATE scaden SET sc_flsaldato = 'S', sc_dtsaldato = '2026-02-28', sc_rgsaldato = 99 WHERE sc_alfpar = ' ' AND sc_numpar = 1 AND sc_numrata = 1")

        ' Without forcing, Elabora still returns True, but it logs the settled due dates and
        ' leaves all three instalments as they were.
        Assert.True(Posta("A", "15/01/2026", "15/01/2026", bRielab:=True))
        Assert.Contains(oCle.aLog, Function(s) s.Contains("Sono già presenti scadenze SALDATE in CG"))
        Assert.Equal({553.33D, 333.33D, 333.34D}, Importi("sc_alfpar = ' ' AND sc_numpar = 1"))

        ' Forced over the settled instalment: it is kept, and the open ones follow it in due-date order.
        Assert.True(Posta("A", "15/01/2026", "15/01/2026", bRielab:=True, bAncheConScadSald:=True))
        ' Worked example: the settled 553.33 stays as instalment 1, and 1220 − 553.33 = 666.67 is
        ' spread over the open ones as 484.52 + 182.15.
        Assert.Equal({"1 28/02/2026 553,33 S", "2 31/03/2026 484,52 N", "3 30/04/2026 182,15 N"},
                     TestDb.Query("SELECT sc_numrata, sc_datsca, sc_importo, sc_flsaldato FROM scaden WHERE sc_alfpar = ' ' AND sc_numpar = 1 ORDER BY sc_numrata").Rows.Cast(Of DataRow).Select(
                         Function(r) r(0).ToString & " " & CDate(r(1)).ToShortDateString & " " & CDec(r(2)).ToString("0.00") & " " & r(3).ToString))
    End Sub

    <Fact>
    Public Sub Bnrepnco_DayReceiptsPostedAsOneGroupedEntry()
        ' Passing strParent "BNREPNCO" also sets bBnrepnco through Posta.
        Assert.True(Posta("C", "05/02/2026", "05/02/2026", strParent:="BNREPNCO"))
        Dim dttTm As DataTable = TestDb.Query("SELECT tm_flcont, tm_datregef, tm_numregef FROM testmag WHERE tm_tipork = 'C' ORDER BY tm_numdoc")
        Assert.Equal({"S", "S"}, dttTm.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("tm_flcont"))))
        ' Both receipts of the day share one registration, dated that day.
        Assert.Equal(1, dttTm.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tm_numregef"))).Distinct.Count)
        Assert.Equal(New Date(2026, 2, 5), CDate(dttTm.Rows(0)("tm_datregef")))
        ' That registration carries only one instalment, of 183.
        Assert.Equal({183D}, Importi("sc_numreg = " & CInt(dttTm.Rows(0)("tm_numregef")).ToString))
    End Sub

    <Fact>
    Public Sub Bnpapnpa_ParcelPosted_NotuleRefusedByPrecheck()
        Assert.True(Posta("1", "01/02/2026", "28/02/2026", strParent:="BNPAPNPA"))
        Assert.Equal("S", CStr(TestDb.Query("SELECT tm_flcont FROM testmag WHERE tm_tipork = '1'").Rows(0)(0)))
        ' The parcel's open amount of 610 is one instalment with counterpart 1002.
        Assert.Equal({610D}, Importi("sc_alfpar = ' ' AND sc_numpar = 11 AND sc_controp = 1002"))

        ' Type 3 is refused before posting: the log names 'Clienti c/notule' and the document
        ' stays unposted.
        Assert.False(Posta("3", "01/02/2026", "28/02/2026", strParent:="BNPAPNPA"))
        Assert.Contains(oCle.aLog, Function(s) s.Contains("'Clienti c/notule'"))
        Assert.Equal("N", CStr(TestDb.Query("SELECT tm_flcont FROM testmag WHERE tm_tipork = '3'").Rows(0)(0)))
    End Sub

End Class
