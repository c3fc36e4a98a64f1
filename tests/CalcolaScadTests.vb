' The framework's due-date calculation of a payment code, as AggScaden calls it.
Public Class CalcolaScadTests

    Private ReadOnly aEvents As New List(Of String)
    Private ReadOnly oCle As CLEVEPNFA
    Private strDatsca() As String = New String(60) {}
    Private dImpsca() As Decimal = New Decimal(60) {}
    Private dImpscaval() As Decimal = New Decimal(60) {}
    Private nTippaga() As Integer = New Integer(60) {}
    Private strErr As String = ""

    Public Sub New()
        TestDb.Reset()
        oCle = TestDb.NewEntity(aEvents)
    End Sub

    <Fact>
    Public Sub CalcolaScad_ThreeInstalmentsEndOfMonth_VatAndExpensesOnFirst_RemainderOnLast()
        ' 1000 taxable + 220 VAT + 2 expenses: 1000 split 333.33 each, the first also takes 222.
        Assert.Equal(3, CType(oCle.oCleComm, CLELBMENU).CalcolaScad(TestDb.DITTA, 2, "15/01/2025", 1222D, 1222D, 220D, 220D, 2D, 2D,
                                                                   strDatsca, dImpsca, dImpscaval, nTippaga, strErr, 0, 1001))
        Assert.Equal("", strErr)
        Assert.Equal({"28/02/2025", "31/03/2025", "30/04/2025"}, strDatsca.Skip(1).Take(3))
        Assert.Equal({555.33D, 333.33D, 333.34D}, dImpsca.Skip(1).Take(3))
        Assert.Equal({555.33D, 333.33D, 333.34D}, dImpscaval.Skip(1).Take(3))
        Assert.Equal({2, 2, 2}, nTippaga.Skip(1).Take(3))
    End Sub

    <Fact>
    Public Sub CalcolaScad_UnknownPaymentCode_ErrorAndNoInstalments()
        Assert.Equal(0, CType(oCle.oCleComm, CLELBMENU).CalcolaScad(TestDb.DITTA, 5, "15/01/2025", 100D, 0D, 0D, 0D, 0D, 0D,
                                                                   strDatsca, dImpsca, dImpscaval, nTippaga, strErr, 0, 1001))
        Assert.Equal("Codice pagamento |5| inesistente", strErr)
    End Sub

End Class
