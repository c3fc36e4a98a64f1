' Builds single posting lines of an accounting entry for a sales document, one line per ScriviRiga
' method. Each method follows the same pattern. It advances the shared line counter lRiga and
' picks an account, an amount and a debit/credit side. It then loads the account through
' GetContoPerWripn, rejects a contra account managed by due dates, and writes the line with Wripn.
' Where the account has an an_flci value and bCa2 is set, it also writes analytic rows with
' WriPriana2. The registration date and number, causal and protocol fields are shared state, so
' callers must set them before calling the methods in the order the lines should be numbered.
' ScriviRiga15100 also marks matching dttSC rows as settled.
Imports System.Data.SqlTypes
Imports SytaVan.CLN__STD
Imports SytaVan.CLD__BASE
Imports SytaVan.CLN_SQL

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' When True, ScriviRiga15100 writes its header line even if neither module bit it tests is
    ''' set.
    ''' </summary>
    Public bForzaCG As Boolean
    ''' <summary>
    ''' Account posted by ScriviRiga15000. Callers must set it before that call, since the method
    ''' uses it without checking.
    ''' </summary>
    Public lContoiva As Integer

    ''' <summary>
    ''' Rows filtered by sc_datreg and sc_numreg, then flagged as settled by ScriviRiga15100. It
    ''' must be assigned before that method runs, because Select is called on it directly.
    ''' </summary>
    Public dttSC As DataTable
#Region " Definizione Metodi "

    ''' <summary>
    ''' Writes a debit line on account lConivrfp for the document's total tax, with the customer
    ''' account as counterpart. Returns True without writing when bModuliAcquistati is False.
    ''' Returns False after logging when the account is missing, is not allowed, or cannot be
    ''' written.
    ''' </summary>
    Public Overridable Function ScriviRiga13000(ByRef dtrTm As DataRow) As Boolean
        Dim lContoiRiga As Integer = 0
        Dim lContoDare As Integer
        Dim strNbninp As String = " "
        Dim dImpLoc As Decimal = 0
        Dim dImpval As Decimal = 0
        Dim strDatdoc As String = ""
        Dim strDA As String = ""
        Dim dIvaLoc As Decimal = Decimal.Zero
        Dim dIvaVal As Decimal = Decimal.Zero
        Dim strCodMov As String = " "
        Dim bWripn As Boolean = False
        Dim tb As New DataTable
        Try
            If bModuliAcquistati = False Then
                ScriviRiga13000 = True
                Exit Function
            End If
            ' lRiga is incremented before any check can abort, so the line number is used up even
            ' when the method returns False.
            lRiga += 1
            lContoiRiga = lConivrfp
            strNbninp = " "
            ' Sums the eight tax slots into fields, so dTotiva and dTotivav stay available to
            ' later code. For example, slot 1 = 22.00 and slot 2 = 4.40 with the others 0 gives
            ' 26.40.
            dTotiva = NTSCDec(dtrTm("tm_imposta_1")) + NTSCDec(dtrTm("tm_imposta_2")) + NTSCDec(dtrTm("tm_imposta_3")) + NTSCDec(dtrTm("tm_imposta_4")) + NTSCDec(dtrTm("tm_imposta_5")) + NTSCDec(dtrTm("tm_imposta_6")) + NTSCDec(dtrTm("tm_imposta_7")) + NTSCDec(dtrTm("tm_imposta_8"))
            dTotivav = NTSCDec(dtrTm("tm_impostav_1")) + NTSCDec(dtrTm("tm_impostav_2")) + NTSCDec(dtrTm("tm_impostav_3")) + NTSCDec(dtrTm("tm_impostav_4")) + NTSCDec(dtrTm("tm_impostav_5")) + NTSCDec(dtrTm("tm_impostav_6")) + NTSCDec(dtrTm("tm_impostav_7")) + NTSCDec(dtrTm("tm_impostav_8"))
            ' The local amount is rounded with the decimals for currency 0. The foreign amount
            ' uses the decimals of the document currency tm_valuta.
            dImpLoc = ArrDbl(dTotiva, oCldPnfa.TrovaNdec(0))
            dImpval = ArrDbl(dTotivav, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            strDA = "D" ''''costante
            ' Passed to Wripn as the counterpart account of this line.
            lContoDare = NTSCInt(dtrTm("tm_conto")) ''''Conto Cliente DEBITORE
            dIvaLoc = 0
            dIvaVal = 0
            ' The VAT register, protocol, VAT code and VAT row fields are zeroed so that values
            ' left by earlier lines are not passed to Wripn for this non-VAT line.
            lNumprot = 0
            nNregiva = 0
            strCodMov = " "
            nCodIva = 0
            lRigaiva = 0

            ' Fills tb with the account's master row. An empty table means the account does not
            ' exist, and the method aborts before Wripn is reached.
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoiRiga, tb)
            If tb.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128771816322382000, "(13000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di 'personalizzazione vendite' IVA da ric. fisc non incassate prestazioni di servizi inesistente"), True)
                ScriviRiga13000 = False
                Exit Function
            End If
            ' The due-date check only applies when the account differs from the document's own
            ' account. The customer account may itself be managed by due dates.
            If lContoiRiga <> NTSCInt(dtrTm("tm_conto")) Then
                If tb.Rows(0).Item("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128771816300542000, "(13000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & CStr(lContoiRiga) & "| gestito a partite/scadenze"), True)
                    ScriviRiga13000 = False
                    Exit Function
                End If
            End If
13000:      bWripn = Wripn(13000, dtrTm, strDatreg, lNumreg, lRiga, lContoiRiga, _
                tb.Rows(0).Item("an_partite").ToString, tb.Rows(0).Item("an_scaden").ToString, strNbninp, nCausale, dImpLoc, strDA, _
                nNregiva, strCodMov, nCodIva, dIvaLoc, lNumprot, dImpval, dIvaVal, lContoDare, _
                "", "", " ", lRigaiva)

            ' Wripn reported failure. The log names the document through strEstremidoc and the
            ' method stops before any analytic rows are written.
            If Not bWripn Then
                LogWrite(oApp.Tr(Me, 128771816283850000, "(13000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                ScriviRiga13000 = False
                Exit Function
            End If
If1:
            ' Analytic rows are written only when the account's an_flci is non-blank and bCa2 is
            ' True. Because And is used, both operands are always evaluated.
            If NTSCStr(tb.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                If Not WriPriana2(13000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, Decimal.Zero) Then
                    LogWrite(oApp.Tr(Me, 129278284093378906, "(13000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    ScriviRiga13000 = False
                    Exit Function
                End If
            End If
            ScriviRiga13000 = True
            Exit Function
        Catch ex As Exception
            ' The error is either rethrown wrapped in NTSException or raised as a remote event. In
            ' the second case the function ends without assigning a result and so returns False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Runs on every exit path, including the early returns, and empties the rows loaded by
            ' GetContoPerWripn.
            tb.Clear()

        End Try
    End Function
    ''' <summary>
    ''' Writes a credit line on account lConcrrfp for the document total, with the customer as
    ''' counterpart. The steps and failure handling are the same as in ScriviRiga13000, except that
    ''' the amount is tm_totdoc/tm_totdocv rather than the tax sum.
    ''' </summary>
    Public Overridable Function ScriviRiga14000(ByRef dtrTm As DataRow) As Boolean
        Dim lContoiRiga As Integer = 0
        Dim lContoDare As Integer
        Dim strNbninp As String = " "
        Dim dImpLoc As Decimal = 0
        Dim dImpval As Decimal = 0
        Dim strDatdoc As String = ""
        Dim strDA As String = ""
        Dim dIvaLoc As Decimal = Decimal.Zero
        Dim dIvaVal As Decimal = Decimal.Zero
        Dim strCodMov As String = " "
        Dim bWripn As Boolean = False
        Dim tb As New DataTable
        Try
            If bModuliAcquistati = False Then
                ScriviRiga14000 = True
                Exit Function
            End If
            lRiga += 1
            lContoiRiga = lConcrrfp
            strNbninp = " "
            ' For example, a tm_totdoc of 122.005 with two decimals for currency 0 is passed to
            ' ArrDbl with 2, and the result becomes the local amount.
            dImpLoc = ArrDbl(NTSCDec(dtrTm("tm_totdoc")), oCldPnfa.TrovaNdec(0))
            dImpval = ArrDbl(NTSCDec(dtrTm("tm_totdocv")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            strDA = "A" 'costante
            lContoDare = NTSCInt(dtrTm("tm_conto")) 'Conto Cliente DEBITORE
            dIvaLoc = 0
            dIvaVal = 0
            lNumprot = 0
            nNregiva = 0
            strCodMov = " "
            nCodIva = 0
            lRigaiva = 0

            ' A missing lConcrrfp account stops the entry here with the 14000 message.
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoiRiga, tb)
            If tb.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128771816225974000, "(14000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di 'personalizzazione vendite' Credito da ric. fisc non incassate prestazioni di servizi inesistente"), True)
                ScriviRiga14000 = False
                Exit Function
            End If
            If lContoiRiga <> NTSCInt(dtrTm("tm_conto")) Then
                If tb.Rows(0).Item("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128771816247190000, "(14000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & CStr(lContoiRiga) & "| gestito a partite/scadenze"), True)
                    ScriviRiga14000 = False
                    Exit Function
                End If
            End If
14000:      bWripn = Wripn(14000, dtrTm, strDatreg, lNumreg, lRiga, lContoiRiga, _
                tb.Rows(0).Item("an_partite").ToString, tb.Rows(0).Item("an_scaden").ToString, strNbninp, nCausale, dImpLoc, strDA, _
                nNregiva, strCodMov, nCodIva, dIvaLoc, lNumprot, dImpval, dIvaVal, lContoDare, _
                "", "", " ", lRigaiva)

            If Not bWripn Then
                LogWrite(oApp.Tr(Me, 128771816206786000, "(14000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                ScriviRiga14000 = False
                Exit Function
            End If
If1:
            ' The analytic call passes "1" here, where ScriviRiga13000 passes "2".
            If NTSCStr(tb.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                If Not WriPriana2(14000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, Decimal.Zero) Then
                    LogWrite(oApp.Tr(Me, 129278284321455078, "(14000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    ScriviRiga14000 = False
                    Exit Function
                End If
            End If
            ScriviRiga14000 = True
            Exit Function
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            tb.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Writes a line on account lContoiva for dIvaInded/dIvaIndedVal, on the side opposite
    ''' strDAControp. The line carries protocol lNewnumprot and strAlfpro, and has no counterpart
    ''' account (lContoDare = 0).
    ''' </summary>
    Public Overridable Function ScriviRiga15000(ByRef dtrTm As DataRow) As Boolean
        Dim lContoiRiga As Integer = 0
        Dim lContoDare As Integer
        Dim strNbninp As String = " "
        Dim dImpLoc As Decimal = 0
        Dim dImpval As Decimal = 0
        Dim strDatdoc As String = ""
        Dim strDA As String = ""
        Dim dIvaLoc As Decimal = Decimal.Zero
        Dim dIvaVal As Decimal = Decimal.Zero
        Dim strCodMov As String = " "
        Dim bWripn As Boolean = False
        Dim tb As New DataTable
        Try
            If bModuliAcquistati = False Then
                ScriviRiga15000 = True
                Exit Function
            End If
            lRiga += 1
            lContoiRiga = lContoiva
            strNbninp = " "
            ' The amounts come from fields set before this call, not from the document row, so
            ' they must already hold this document's values.
            dImpLoc = dIvaInded
            dImpval = dIvaIndedVal
            ' For example, strDAControp "D" gives "A". Any other value, including "A" or a blank,
            ' gives "D".
            If strDAControp = "D" Then strDA = "A" Else strDA = "D" 'costante
            lContoDare = 0
            dIvaLoc = 0
            dIvaVal = 0
            ' Unlike the other lines, this one carries a protocol number, taken from lNewnumprot.
            lNumprot = lNewnumprot
            nNregiva = 0
            strCodMov = " "
            nCodIva = 0
            lRigaiva = 0
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoiRiga, tb)
            If tb.Rows.Count = 0 Then
                ' An empty lookup means lContoiva does not exist. The message refers to the causal
                ' nCausale, whose VAT account this value is expected to be.
                LogWrite(oApp.Tr(Me, 128772004165356000, "(15000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto IVA 1 (o conto asssociato alla contropartita IVA 1) indicato nella causale contabile |" & nCausale.ToString & "| inesistente"), True)
                ScriviRiga15000 = False
                Exit Function
            End If
            If lContoiRiga <> NTSCInt(dtrTm("tm_conto")) Then
                If tb.Rows(0).Item("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128771816147350000, "(15000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & CStr(lContoiRiga) & "| gestito a partite/scadenze"), True)
                    ScriviRiga15000 = False
                    Exit Function
                End If
            End If
15000:      bWripn = Wripn(15000, dtrTm, strDatreg, lNumreg, lRiga, lContoiRiga, _
                tb.Rows(0).Item("an_partite").ToString, tb.Rows(0).Item("an_scaden").ToString, strNbninp, nCausale, dImpLoc, strDA, _
                nNregiva, strCodMov, nCodIva, dIvaLoc, lNumprot, dImpval, dIvaVal, lContoDare, _
                "", "", strAlfpro, lRigaiva)

            If Not bWripn Then
                LogWrite(oApp.Tr(Me, 128771816130034000, "(15000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                ScriviRiga15000 = False
                Exit Function
            End If
            If NTSCStr(tb.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                If Not WriPriana2(15000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, Decimal.Zero) Then
                    LogWrite(oApp.Tr(Me, 129278284519375000, "(15000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    ScriviRiga15000 = False
                    Exit Function
                End If
            End If
            ScriviRiga15000 = True
            Exit Function
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            tb.Clear()


        End Try
    End Function


    ''' <summary>
    ''' Writes the debit header line for the document total on account lContoPrimaRiga, but only
    ''' when the module test passes and the total is not zero. It then marks this registration's
    ''' dttSC rows as settled whether or not the line was written.
    ''' </summary>
    Public Overridable Function ScriviRiga15100(ByRef dtrTm As DataRow) As Boolean
        Dim lContoiRiga As Integer = 0
        Dim strNbninp As String = " "
        Dim dImpval As Decimal = 0
        Dim strDatdoc As String = ""
        Dim strDA As String = ""
        Dim dIvaVal As Decimal = Decimal.Zero
        Dim bWripn As Boolean = False
        Dim tb As New DataTable
        Try
            If bModuliAcquistati = False Then
                ScriviRiga15100 = True
                Exit Function
            End If
            ' Either branch leaves lContoiRiga equal to lContoPrimaRiga. For example, tm_conto 100
            ' and lContoPrimaRiga 200 gives 200, and tm_conto 200 also gives 200.
            If NTSCInt(dtrTm("tm_conto")) <> lContoPrimaRiga Then
                lContoiRiga = lContoPrimaRiga
            Else
                lContoiRiga = NTSCInt(dtrTm("tm_conto"))
            End If
            ' The counter advances even when the module test or the zero-total check later skips
            ' the write.
            lRiga += 1
            ' The document total is rounded with local-currency decimals and passed to Wripn as
            ' the local amount. The foreign amounts are passed as zero.
            dImpval = ArrDbl(NTSCDec(dtrTm("tm_totdoc")), oCldPnfa.TrovaNdec(0))
            strNbninp = " "
            strDA = "D"
            dIvaVal = 0
            lNumprot = 0
            nNregiva = 0
            nCodIva = 0

            'Scrive solo la riga intestatario documento se Gestione Contabile e/o Cach-Flow attivi...
            'altrimenti la prima riga...la scrittura avverrà nella routine a fine elaborazione
            If (ModuliDittaDitt(strDittaCorrente) And 1) <> 0 Or (ModuliExtDittaDitt(strDittaCorrente) And 1024) <> 0 Or bForzaCG Then
                ' A zero total writes no line and no analytic rows, but still reaches the settling
                ' loop below.
                If dImpval <> 0 Then
                    ' The account lookup happens only inside these conditions, so a missing
                    ' account is reported only when a line would actually be written.
                    oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoiRiga, tb)
                    If tb.Rows.Count = 0 Then
                        LogWrite(oApp.Tr(Me, 129201418934853516, "(15100) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto intestatario del documento inesistente"), True)
                        ScriviRiga15100 = False
                        Exit Function
                    End If
                    If lContoiRiga <> NTSCInt(dtrTm("tm_conto")) Then
                        If tb.Rows(0).Item("an_scaden").ToString = "S" Then
                            LogWrite(oApp.Tr(Me, 129201418953964844, "(15100) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & CStr(lContoiRiga) & "| gestito a partite/scadenze"), True)
                            ScriviRiga15100 = False
                            Exit Function
                        End If
                    End If
15100:              bWripn = Wripn(15100, dtrTm, strDatreg, lNumreg, lRiga, lContoiRiga, _
                        tb.Rows(0).Item("an_partite").ToString, tb.Rows(0).Item("an_scaden").ToString, strNbninp, nCausale, dImpval, strDA, _
                        nNregiva, " ", nCodIva, dIvaVal, lNumprot, Decimal.Zero, Decimal.Zero, 0, _
                        "", "", " ", lRigaiva)
                    ' A Wripn failure here also skips the settling loop, so no dttSC rows are
                    ' flagged.
                    If Not bWripn Then
                        LogWrite(oApp.Tr(Me, 129201419572753907, "(15100) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                        ScriviRiga15100 = False
                        Exit Function
                    End If
                    If NTSCStr(tb.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                        ' The analytic rows for the header line are written only after Wripn has
                        ' succeeded.
                        If Not WriPriana2(15100, dtrTm, lNumreg, lRiga, "1", 0, Nothing, Decimal.Zero) Then
                            LogWrite(oApp.Tr(Me, 129278284792734375, "(15100) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                            ScriviRiga15100 = False
                            Exit Function
                        End If
                    End If
                End If
            End If

            ' Rows are matched by registration date, formatted through CDataSQL, and by number.
            ' Each match is flagged "S" and stamped with that same date and number, so it refers
            ' to the entry it is settled by.
            Dim dr As DataRow
            For Each dr In dttSC.Select("sc_datreg = " & CDataSQL(NTSCDate(strDatreg)) + " AND sc_numreg = " & lNumreg)
                dr("sc_flsaldato") = "S"
                dr("sc_dtsaldato") = NTSCDate(strDatreg)
                dr("sc_rgsaldato") = lNumreg
            Next
            ' Reached on both paths, whether the header line was written or skipped.
            ScriviRiga15100 = True
            Exit Function
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Clears the lookup rows even when the header line was skipped and tb was never
            ' filled.
            tb.Clear()


        End Try
    End Function


#End Region

End Class
