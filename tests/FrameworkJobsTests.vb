' The jobs that other programs call on the entity: tokens, document types, accounts.
Public Class FrameworkJobsTests

    Private ReadOnly aEvents As New List(Of String)
    Private ReadOnly oCle As CLEVEPNFA

    Public Sub New()
        TestDb.Reset()
        oCle = TestDb.NewEntity(aEvents)
    End Sub

    <Fact>
    Public Sub ResolveCTRL_YearAndDateTokens_UnknownComesBack()
        ' [#ANNO SCORSO] gives last year. For [#DATA ODIERNA-30] the test expects today moved back
        ' one calendar month, not 30 days, in dd/MM/yyyy. An unknown token comes back as written.
        Assert.Equal((Date.Now.Year - 1).ToString, oCle.ResolveCTRL("[#ANNO SCORSO]"))
        Assert.Equal(DateAdd("m", -1, Date.Now).ToString("dd/MM/yyyy"), oCle.ResolveCTRL("[#DATA ODIERNA-30]"))
        Assert.Equal("[#BOH]", oCle.ResolveCTRL("[#BOH]"))
    End Sub

    <Fact>
    Public Sub TipoDocumento_KnownAndUnknownCode()
        Assert.Equal("Fattura immediata emessa", oCle.TipoDocumento("A"))
        ' An unknown code returns the code itself.
        Assert.Equal("Q", oCle.TipoDocumento("Q"))
    End Sub

    <Fact>
    Public Sub LeggiTabpevePeacPecgConto_ShiftsCounterpartsOfTheAccount()
        Assert.True(oCle.LeggiTabpevePeacPecgConto(1001, ""))
        ' For 1001 the counterparts are shifted by nAggControp 100, so lConribo reads 4101. For
        ' 1002 it reads 4001, which is 100 less.
        Assert.Equal(100, oCle.nAggControp)
        Assert.Equal(4101, oCle.lConribo)
        Assert.Equal(5001, oCle.lConcas)

        Assert.True(oCle.LeggiTabpevePeacPecgConto(1002, ""))
        Assert.Equal(4001, oCle.lConribo)
    End Sub

    <Fact>
    Public Sub LeggiTabpevePeacPecgConto_MissingSalesSettingsLogged()
        TestDb.Exec("DELETE FROM tabpeve")
        Assert.False(oCle.LeggiTabpevePeacPecgConto(1001, ""))
        ' Missing sales settings make the call return False and leave the message in aLog.
        Assert.Contains(oCle.aLog, Function(s) s.Contains("Mancano dati in 'Personalizzazione vendite'"))
    End Sub

    <Fact>
    Public Sub DeterminaConto_TypeP_FromRegisterOrPaymentCode()
        ' For type P the last argument picks the account: NEGOZIO gives 5003 and UFFICIO 5001.
        ' Payment code 99 gives 0 without raising any event.
        Assert.Equal(5003, oCle.DeterminaConto(1001, 1, "P", 0, "NEGOZIO"))
        Assert.Equal(5001, oCle.DeterminaConto(1001, 1, "P", 0, "UFFICIO"))
        Assert.Equal(0, oCle.DeterminaConto(1001, 99, "P", 0, "UFFICIO"))
        Assert.Empty(aEvents)
    End Sub

    <Fact>
    Public Sub TrovaContoAbbuono_CustomerAndSupplier()
        Assert.Equal(3002, oCle.TrovaContoAbbuono(1001, "I"))
        Assert.Equal(3001, oCle.TrovaContoAbbuono(1001, "P"))
        Assert.Equal(3004, oCle.TrovaContoAbbuono(2001, "P"))
    End Sub

End Class
