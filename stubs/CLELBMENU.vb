' Stand-in for the ERP framework's common entity (CLELBMENU) that the host hands to every entity:
' here, the due-date calculation of a payment code.
Public Class CLELBMENU

    Public Class ParamCalcScad
        Public nCodpaga As Integer
        Public strDatrif As String = ""
        Public dTotfat As Decimal
        Public dTotfatval As Decimal
        Public dIva As Decimal
        Public dIvaval As Decimal
        Public dSpese As Decimal
        Public dSpeseval As Decimal
        Public strDatsca() As String = New String(60) {}
        Public dImpsca() As Decimal = New Decimal(60) {}
        Public dImpscaval() As Decimal = New Decimal(60) {}
    End Class

    ''' <summary>
    ''' The instalments of payment code nCodpaga (TABPAGA of company strDitta) counted from strDatrif, from
    ''' index 1: due dates in strDatsca() (tb_ggprima days, then tb_ggrate days apart; when tb_fimese is "S"
    ''' every 30 days count as one month, the days beyond whole months as days, and the date moves to the end
    ''' of its month), the payment type tb_tippaga in nTippaga(), and the split of dTotfat (dImpsca) and of
    ''' dTotfatval (dImpscaval, rounded to the decimals of nValuta). The expenses, and the VAT when tb_ivaprima
    ''' is "S", go on the first instalment, up to the whole of dTotfat (dTotfatval); the rest is split evenly
    ''' and the rounding remainder goes on the last. When nothing is left after the first instalment, it is
    ''' the only one. Returns the number of instalments, or 0 with strErr for an unknown code.
    ''' </summary>
    Public Overridable Function CalcolaScad(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal strDatrif As String,
                                            ByVal dTotfat As Decimal, ByVal dTotfatval As Decimal, ByVal dIva As Decimal,
                                            ByVal dIvaval As Decimal, ByVal dSpese As Decimal, ByVal dSpeseval As Decimal,
                                            ByRef strDatsca() As String, ByRef dImpsca() As Decimal, ByRef dImpscaval() As Decimal,
                                            ByRef nTippaga() As Integer, ByRef strErr As String, ByVal nValuta As Integer,
                                            ByVal lConto As Integer) As Integer
        Dim oCld As New CLD__BASE With {.strDittaCorrente = strDitta}
        Dim dttPaga As DataTable = New DataTable
        Dim nRate As Integer
        Dim nDec As Integer
        Dim nDecval As Integer
        Dim dtDatsca As Date
        Dim dPrima As Decimal
        Dim dPrimaval As Decimal
        Dim dSomma As Decimal = 0
        Dim dSommaval As Decimal = 0
        Dim nI As Integer

        strErr = ""
        If Not oCld.ValCodiceDb(nCodpaga.ToString, strDitta, "TABPAGA", "N", "", dttPaga) Then
            strErr = "Codice pagamento |" & nCodpaga.ToString & "| inesistente"
            Return 0
        End If
        nRate = NTSCInt(dttPaga.Rows(0).Item("tb_numrate"))
        nDec = oCld.TrovaNdec(0)
        nDecval = oCld.TrovaNdec(nValuta)

        'Spese, e iva se va sulla prima rata, solo sulla prima rata
        dPrima = dSpese
        dPrimaval = dSpeseval
        If NTSCStr(dttPaga.Rows(0).Item("tb_ivaprima")) = "S" Then
            dPrima += dIva
            dPrimaval += dIvaval
        End If
        'Sulla prima rata al massimo l'importo da ripartire: se non resta altro è l'unica rata
        If Math.Abs(dPrima) > Math.Abs(dTotfat) Then dPrima = dTotfat
        If Math.Abs(dPrimaval) > Math.Abs(dTotfatval) Then dPrimaval = dTotfatval
        If dPrima = dTotfat Then nRate = 1

        For nI = 1 To nRate
            Dim nGiorni As Integer = NTSCInt(dttPaga.Rows(0).Item("tb_ggprima")) + (nI - 1) * NTSCInt(dttPaga.Rows(0).Item("tb_ggrate"))
            dtDatsca = NTSCDate(strDatrif).AddDays(nGiorni)
            If NTSCStr(dttPaga.Rows(0).Item("tb_fimese")) = "S" Then
                dtDatsca = NTSCDate(strDatrif).AddMonths(nGiorni \ 30).AddDays(nGiorni Mod 30)
                dtDatsca = New Date(dtDatsca.Year, dtDatsca.Month, Date.DaysInMonth(dtDatsca.Year, dtDatsca.Month))
            End If
            strDatsca(nI) = dtDatsca.ToShortDateString
            nTippaga(nI) = NTSCInt(dttPaga.Rows(0).Item("tb_tippaga"))
            dImpsca(nI) = ArrDbl((dTotfat - dPrima) / nRate, nDec)
            dImpscaval(nI) = ArrDbl((dTotfatval - dPrimaval) / nRate, nDecval)
            If nI = 1 Then
                dImpsca(nI) += dPrima
                dImpscaval(nI) += dPrimaval
            End If
            'Il resto degli arrotondamenti va sull'ultima rata
            If nI = nRate Then
                dImpsca(nI) = dTotfat - dSomma
                dImpscaval(nI) = dTotfatval - dSommaval
            End If
            dSomma += dImpsca(nI)
            dSommaval += dImpscaval(nI)
        Next
        Return nRate
    End Function

End Class
