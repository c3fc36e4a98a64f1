' Deleting the postings of cash movements (EliminaRegistrazioniMovimentiCassa).
Public Class CassaTests

    <Fact>
    Public Sub EliminaRegistrazioniMovimentiCassa_OnlyClosingsInTheRange()
        TestDb.Reset()
        Dim aEvents As New List(Of String)
        Dim oCle As CLEVEPNFA = TestDb.NewEntity(aEvents)
        ' Only February is in range: the assertions below expect registrations 100 and 101 to be
        ' gone and 102 to be kept.
        oCle.strDatdocDa = "01/02/2026"
        oCle.strDatdocA = "28/02/2026"
        Assert.True(oCle.EliminaRegistrazioniMovimentiCassa())
        Assert.Empty(aEvents)

        ' A number counts as still posted if any of prinot, moviva or scaden holds it.
        Dim strRegs As String = "SELECT DISTINCT n FROM (SELECT pn_numreg AS n FROM prinot UNION ALL SELECT mi_numreg FROM moviva " &
                                "UNION ALL SELECT sc_numreg FROM scaden) r WHERE n IN (100, 101, 102) ORDER BY n"
        Assert.Equal({102}, TestDb.Query(strRegs).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        ' The movements stay; only their registration link goes back to 0.
        Assert.Equal({0, 0, 102}, TestDb.Query("SELECT mv_numreg FROM movcassa ORDER BY mv_datmov").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    End Sub

End Class
