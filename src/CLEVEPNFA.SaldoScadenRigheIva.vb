' Posts the document total and the per-rate tax rows of a document, and settles its scheduled
' instalments against that total. ScriviRiga15300 writes one row for the whole document total
' through Wripn. It then marks the rows of dttScadFt as settled, in due-date and instalment order,
' copying each changed or new row into dttSC. ScriviRiga16000 writes one tax row for the rate slot
' given by i, scaling the amounts when the partly collected case applies. Both methods advance the
' shared row counter lRiga and set lNumprot, nNregiva and nCodIva before calling Wripn. Both
' return True at once when bModuliAcquistati is False.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Counter passed as the last Wripn argument by ScriviRiga16000; it grows by one on each call
    ''' and is never reset here.
    ''' </summary>
    Public lRigaivanew As Integer
    ''' <summary>
    ''' Value copied into nNregiva for every tax row written by ScriviRiga16000.
    ''' </summary>
    Public nMemnregiva As Integer

    ''' <summary>
    ''' Returns False after logging when the account is missing, the row cannot be written or the
    ''' analytic row fails. On an exception it either throws NTSException or raises a remote event;
    ''' in the second case the function returns its default False.
    ''' </summary>
    Public Overridable Function ScriviRiga15300(ByRef dtrTm As DataRow, ByRef dttScadFt As DataTable) As Boolean
        Dim dtrPn As DataRow
        Dim lConto As Integer = 0
        Dim strSezpn As String = " "
        Dim dImporto As Decimal = 0
        Dim strDarave As String = ""
        Dim strDai As String = ""
        Dim dImponib As Decimal = 0
        Dim bRet As Boolean = False
        Dim dttTmp1 As New DataTable
        Dim drsScadPrec() As DataRow = Nothing
        Dim nRigam As Integer = 0
        Dim dresto As Decimal = 0
        Try

            If bModuliAcquistati = False Then
                ScriviRiga15300 = True
                Exit Function
            End If

            ' Both branches end with lConto equal to lContoPrimaRiga. The check further down still
            ' catches the case where that account differs from the document's tm_conto.
            If NTSCInt(dtrTm.Item("tm_conto")) <> lContoPrimaRiga Then
                lConto = lContoPrimaRiga
            Else
                lConto = NTSCInt(dtrTm.Item("tm_conto"))
            End If
            ' The total is rounded with TrovaNdec; the settlement loop below rounds it the same
            ' way.
            dImporto = ArrDbl(NTSCDec(dtrTm.Item("tm_totdoc")), oCldPnfa.TrovaNdec())
            lRiga = lRiga + 1
            ' The amount fields are forced to fixed values because this row carries only the
            ' total, with no tax data.
            strSezpn = " "
            strDarave = "A"
            dImponib = 0
            lNumprot = 0
            nNregiva = 0
            nCodIva = 0

            ' The row is written only if bit 1 of the company modules, bit 1024 of the extended
            ' modules or bForzaCG is set. A zero total also skips the row, but the settlement loop
            ' still runs.
            If ((ModuliDittaDitt(strDittaCorrente) And 1) <> 0 Or (ModuliExtDittaDitt(strDittaCorrente) And 1024) <> 0 Or bForzaCG) _
                And dImporto <> 0 Then
                oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dttTmp1)
                If dttTmp1.Rows.Count = 0 Then
                    Call LogWrite(oApp.Tr(Me, 129203688613390859, "(15300) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. " & "Conto intestatario del documento inesistente"), True)
                    ScriviRiga15300 = False
                    Exit Function
                End If
                ' A substitute account is refused when it is flagged an_scaden = "S". Only the
                ' document's own account may carry instalments here.
                If lConto <> NTSCInt(dtrTm.Item("tm_conto")) Then
                    If dttTmp1.Rows(0).Item("an_scaden").ToString = "S" Then
                        Call LogWrite(oApp.Tr(Me, 129203688636672109, "(15300) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. " & "Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True)
                        ScriviRiga15300 = False
                        Exit Function
                    End If
                End If
15300:          bRet = Wripn(15300, dtrTm, strDatreg, lNumreg, lRiga, lConto, _
                     dttTmp1.Rows(0).Item("an_partite").ToString, dttTmp1.Rows(0).Item("an_scaden").ToString, strSezpn, nCausale, _
                     dImporto, strDarave, nNregiva, " ", _
                     nCodIva, dImponib, lNumprot, 0, 0, 0, "", "", " ", lRigaiva)
                If Not bRet Then
                    Call LogWrite(oApp.Tr(Me, 129203695597863515, "(15300) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga15300 = False
                    Exit Function
                End If
                ' An analytic row is written only when an_flci is non-blank and bCa2 is set.
                If NTSCStr(dttTmp1.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                    If Not WriPriana2(15300, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) Then
                        Call LogWrite(oApp.Tr(Me, 129278285185683593, "(15300) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                        ScriviRiga15300 = False
                        Exit Function
                    End If
                End If
                ' Takes the last row of dttPN as the row just written and stamps it with the
                ' document's tm_annpar, tm_alfpar and tm_numpar.
                dtrPn = dttPN.Rows(dttPN.Rows.Count - 1)
                dtrPn.Item("pn_annpar") = NTSCInt(dtrTm.Item("tm_annpar"))
                dtrPn.Item("pn_alfpar") = NTSCStr(dtrTm.Item("tm_alfpar"))
                dtrPn.Item("pn_numpar") = NTSCInt(dtrTm.Item("tm_numpar"))
                dtrPn = Nothing
            End If
            ' Select returns a fixed array ordered by sc_datsca, then sc_numrata. Rows added to
            ' dttScadFt inside the loop are therefore not visited again.
            drsScadPrec = dttScadFt.Select("", "sc_datsca, sc_numrata")
            nRigam = -1
            dresto = ArrDbl(NTSCDec(dtrTm.Item("tm_totdoc")), oCldPnfa.TrovaNdec())
            ' Loop runs only for a positive total. Each instalment that fits within the remaining
            ' total is fully settled. The first one that does not fit is split, and dresto becomes
            ' 0, which ends the loop.
            Do While dresto > 0
                nRigam = nRigam + 1
                ' An instalment of exactly the remaining amount counts as fully settled.
                If NTSCDec(drsScadPrec(nRigam).Item("sc_importo")) <= dresto Then
                    drsScadPrec(nRigam).Item("sc_flsaldato") = "S"
                    drsScadPrec(nRigam).Item("sc_dtsaldato") = NTSCDate(strDatreg)
                    drsScadPrec(nRigam).Item("sc_rgsaldato") = lNumreg
                    dresto = dresto - NTSCDec(drsScadPrec(nRigam).Item("sc_importo"))
                    ' ImportRow keeps the source row's state, so the copy is forced to Modified if
                    ' it is not already.
                    dttSC.ImportRow(drsScadPrec(nRigam))
                    If Not (dttSC.Rows(dttSC.Rows.Count - 1).RowState = DataRowState.Modified) Then
                        dttSC.Rows(dttSC.Rows.Count - 1).SetModified()
                    End If
                Else
                    ' Split case: a new row is appended and every column is copied from the partly
                    ' covered instalment. It therefore inherits that instalment's settlement
                    ' flags, because they are copied before the instalment is marked settled.
                    dttScadFt.Rows.Add(dttScadFt.NewRow)
                    For Each cl As DataColumn In dttScadFt.Columns
                        dttScadFt.Rows(dttScadFt.Rows.Count - 1).Item(cl.ColumnName) = drsScadPrec(nRigam).Item(cl.ColumnName)
                    Next
                    With dttScadFt.Rows(dttScadFt.Rows.Count - 1)
                        ' The new row takes the next free instalment number for the same sc_conto,
                        ' partita and sc_integr, as returned by GetScadenNumMaxRata.
                        .Item("sc_numrata") = 1 + oCldPnfa.GetScadenNumMaxRata(strDittaCorrente, _
                            NTSCInt(drsScadPrec(nRigam).Item("sc_conto")), _
                            NTSCInt(drsScadPrec(nRigam).Item("sc_annpar")), _
                            NTSCStr(drsScadPrec(nRigam).Item("sc_alfpar")), _
                            NTSCInt(drsScadPrec(nRigam).Item("sc_numpar")), NTSCStr(drsScadPrec(nRigam).Item("sc_integr")))
                        ' Example: with 100 left and instalments of 60 and 70, the first is
                        ' settled and 40 remains. The new row gets 70 - 40 = 30, still open, and
                        ' the original is reduced to 40 and settled.
                        .Item("sc_importo") = NTSCDec(drsScadPrec(nRigam).Item("sc_importo")) - dresto
                        .Item("sc_importoda") = NTSCDec(drsScadPrec(nRigam).Item("sc_importo")) - dresto
                    End With

                    drsScadPrec(nRigam).Item("sc_importo") = dresto
                    drsScadPrec(nRigam).Item("sc_importoda") = dresto
                    drsScadPrec(nRigam).Item("sc_flsaldato") = "S"
                    drsScadPrec(nRigam).Item("sc_dtsaldato") = NTSCDate(strDatreg)
                    drsScadPrec(nRigam).Item("sc_rgsaldato") = lNumreg
                    dresto = 0
                    ' The new remainder row goes into dttSC as Added, and the reduced original
                    ' follows as Modified.
                    dttSC.ImportRow(dttScadFt.Rows(dttScadFt.Rows.Count - 1))
                    If Not (dttSC.Rows(dttSC.Rows.Count - 1).RowState = DataRowState.Added) Then
                        dttSC.Rows(dttSC.Rows.Count - 1).SetAdded()
                    End If
                    dttSC.ImportRow(drsScadPrec(nRigam))
                    If Not (dttSC.Rows(dttSC.Rows.Count - 1).RowState = DataRowState.Modified) Then
                        dttSC.Rows(dttSC.Rows.Count - 1).SetModified()
                    End If
                End If
            Loop
            ScriviRiga15300 = True
            Exit Function
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        Finally
            ' Runs on every exit path, including the early Exit Function returns.
            dttTmp1.Clear()
        End Try

    End Function

    ''' <summary>
    ''' i selects the rate slot; the columns tm_imposta_i, tm_impostav_i, tm_imponib_i,
    ''' tm_imponibv_i and tm_codiva_i are read by name. It returns False after logging in the same
    ''' failure cases as ScriviRiga15300.
    ''' </summary>
    Public Overridable Function ScriviRiga16000(ByRef dtrTm As DataRow, ByVal i As Integer) As Boolean
        Dim lConto As Integer = 0
        Dim strSezpn As String = " "
        Dim dImpivav As Decimal = 0
        Dim dImpiva As Decimal = 0
        Dim strTipork As String = ""
        Dim lControp As Integer = 0
        Dim strTregiva As String = ""
        Dim dImponib As Decimal = 0
        Dim dImponibv As Decimal = 0
        Dim strDarave As String = " "
        Dim bRet As Boolean = False
        Dim dttTmp1 As New DataTable
        Dim dProrata As Decimal = 0
        Try

            If bModuliAcquistati = False Then
                ScriviRiga16000 = True
                Exit Function
            End If
            lRiga = lRiga + 1

            lConto = lContoiva
            strSezpn = " "
            ' Plain amounts are rounded with the default decimals. Amounts with the v suffix use
            ' the decimals of the currency in tm_valuta.
            dImpiva = ArrDbl(NTSCDec(dtrTm.Item("tm_imposta_" & i.ToString)), oCldPnfa.TrovaNdec())
            dImpivav = ArrDbl(NTSCDec(dtrTm.Item("tm_impostav_" & i.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
            dImponib = ArrDbl(NTSCDec(dtrTm.Item("tm_imponib_" & i.ToString)), oCldPnfa.TrovaNdec())
            dImponibv = ArrDbl(NTSCDec(dtrTm.Item("tm_imponibv_" & i.ToString)), oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
            ' For tm_tipork "F" with bParzinc set and strPrestserv "S", all four amounts are
            ' scaled by the collected share. Example: collected 300 and not collected 700 give
            ' 0.3, so a tax of 220 becomes 66.
            If dtrTm.Item("tm_tipork").ToString = "F" And bParzinc And strPrestserv = "S" Then
                dProrata = dImpincassato / (dImpnotincassato + dImpincassato)
                ' dTotiva and dTotivav are the unscaled sums of all eight slots, and are set only
                ' in this branch.
                dTotiva = NTSCDec(dtrTm.Item("tm_imposta_1")) + NTSCDec(dtrTm.Item("tm_imposta_2")) + NTSCDec(dtrTm.Item("tm_imposta_3")) + NTSCDec(dtrTm.Item("tm_imposta_4")) + NTSCDec(dtrTm.Item("tm_imposta_5")) + NTSCDec(dtrTm.Item("tm_imposta_6")) + NTSCDec(dtrTm.Item("tm_imposta_7")) + NTSCDec(dtrTm.Item("tm_imposta_8"))
                dTotivav = NTSCDec(dtrTm.Item("tm_impostav_1")) + NTSCDec(dtrTm.Item("tm_impostav_2")) + NTSCDec(dtrTm.Item("tm_impostav_3")) + NTSCDec(dtrTm.Item("tm_impostav_4")) + NTSCDec(dtrTm.Item("tm_impostav_5")) + NTSCDec(dtrTm.Item("tm_impostav_6")) + NTSCDec(dtrTm.Item("tm_impostav_7")) + NTSCDec(dtrTm.Item("tm_impostav_8"))
                dImpiva = ArrDbl(NTSCDec(dtrTm.Item("tm_imposta_" & i.ToString)) * dProrata, oCldPnfa.TrovaNdec())
                dImpivav = ArrDbl(NTSCDec(dtrTm.Item("tm_impostav_" & i.ToString)) * dProrata, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))
                dImponib = ArrDbl(NTSCDec(dtrTm.Item("tm_imponib_" & i.ToString)) * dProrata, oCldPnfa.TrovaNdec())
                dImponibv = ArrDbl(NTSCDec(dtrTm.Item("tm_imponibv_" & i.ToString)) * dProrata, oCldPnfa.TrovaNdec(NTSCInt(dtrTm.Item("tm_valuta"))))

            End If
            strDarave = strDAIva
            ' The document's own account is passed to Wripn as the counter-account of the tax row.
            lControp = NTSCInt(dtrTm.Item("tm_conto"))
            lNumprot = lNewnumprot
            nNregiva = nMemnregiva
            strTregiva = strMemtregiva
            nCodIva = NTSCInt(dtrTm.Item("tm_codiva_" & i.ToString))
            ' Incremented before the account lookup, so a call that fails afterwards still uses up
            ' a number.
            lRigaivanew = lRigaivanew + 1
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dttTmp1)
            If dttTmp1.Rows.Count = 0 Then
                Call LogWrite(oApp.Tr(Me, 128771816167474000, "(16000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. " & "Conto IVA 1 (o conto asssociato alla contropartita IVA 1) indicato nella causale contabile |" & nCausale.ToString() & "| inesistente"), True)
                ScriviRiga16000 = False
                Exit Function
            End If
            ' Same check as in ScriviRiga15300: a tax account other than tm_conto must not be
            ' flagged an_scaden = "S".
            If lConto <> NTSCInt(dtrTm.Item("tm_conto")) Then
                If dttTmp1.Rows(0).Item("an_scaden").ToString = "S" Then
                    Call LogWrite(oApp.Tr(Me, 128771950522896000, "(16000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. " & "Conto di contropartita |" & lConto & "| gestito  a partite/scadenze"), True)
                    ScriviRiga16000 = False
                    Exit Function
                End If
            End If
            ' Set to fixed values on every call, whatever earlier rows left in them.
            nWriPnTipologia = 0
            bWripnIncassato = False
16000:      bRet = Wripn(16000, dtrTm, strDatreg, lNumreg, lRiga, lConto, _
                 dttTmp1.Rows(0).Item("an_partite").ToString, dttTmp1.Rows(0).Item("an_scaden").ToString, strSezpn, nCausale, _
                 dImpiva, strDarave, nNregiva, strTregiva, _
                 nCodIva, dImponib, lNumprot, dImpivav, dImponibv, lControp, "", "", strAlfpro, lRigaivanew)
            If Not bRet Then
                Call LogWrite(oApp.Tr(Me, 128772004072484000, "(16000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                ScriviRiga16000 = False
                Exit Function
            End If
            If NTSCStr(dttTmp1.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                If Not WriPriana2(16000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, 0) Then
                    Call LogWrite(oApp.Tr(Me, 129278285852714843, "(16000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    ScriviRiga16000 = False
                    Exit Function
                End If
            End If
            ScriviRiga16000 = True
            Exit Function
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        Finally
            dttTmp1.Clear()
        End Try
    End Function

End Class
