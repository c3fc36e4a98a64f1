' Writes single general-ledger lines for the sales document row dtrTm, one line code per method
' (1000, 1100, 1110, 2000), each by calling Wripn. Each method logs a message and returns False
' when an account lookup or write fails. ScriviRiga1000 posts the document total to the holder's
' account and saves that account in lContoPrimaRiga; it then updates due dates through AggScaden
' and may write analytic accounting through WriPriana2. ScriviRiga1100 and ScriviRiga1110 then
' move dTotiva between lContoPrimaRiga and lContoIVASplitPayment as two opposite entries, so they
' depend on ScriviRiga1000 having already run for the same document. ScriviRiga2000 posts the
' uncollected amount to lConcrrfc against the document account; all methods share class state such
' as lRiga, lNumreg, nCausale and the protocol and VAT fields, which each one sets before writing.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Account that ScriviRiga1110 posts the split-payment VAT to, and the counterpart that
    ''' ScriviRiga1100 passes to Wripn; if no account row is found for it, both methods stop with a
    ''' logged error.
    ''' </summary>
    Public lContoIVASplitPayment As Int32

    Public dTotivaRC As Decimal 'Totale imposte Reverse charge in valuta di conto
    Public dTotivavRC As Decimal 'Imposte Reverse charge in valuta di fatturazione

    Public nCodntra As Integer 'Nazionalita della ditta intestataria del documento
    Public strFattRevCharge As String 'La fattura è assoggettata al reverse charge o no? (Con solo annotazione su contabilità o con versamento iva)

    Public dImpincassatov As Decimal
    ''' <summary>
    ''' Set by ScriviRiga1000 even when bModuliAcquistati is False; ScriviRiga1100 and
    ''' ScriviRiga1110 read it, so calling them without a prior ScriviRiga1000 for the same document
    ''' uses whatever account was left from before.
    ''' </summary>
    Public lContoPrimaRiga As Int32 'Codice del conto della prima riga del documento contabile generato

    ' 0 Causale Periodica  
    ' 1	Causale incasso fornitori  
    ' Per le riga clienti
    ' 2  1° conto di contropartita Totale o Parziale    
    ' 3	2° conto di contropartita differenza sul parziale o aggio agente 
    ' 4  3° conto di contropartita (contropartita IVA ) 

    Public dsTabciva As DataSet

    Public bRegIvaContropRiga1 As Boolean

    Public Overridable Function ScriviRiga1000(ByRef dtrTm As DataRow, ByRef dttTmOrig As DataTable) As Boolean
        Dim lContoApplicato As Integer
        Dim dImpdare1 As Decimal
        Dim dImpdare1v As Decimal = 0
        Dim dImpdare2 As Decimal
        Dim dImpdare2v As Decimal = 0
        Dim bEsito As Boolean = False
        Dim bParziale As Boolean = False
        Dim dttContodareoriga As New DataTable
        Dim strCodnumpro As String
        Dim strNote As String = " "
        Dim strSegnoavere As String = ""
        Dim nContrriga1 As Integer = 0
        Dim dttConto As New DataTable
        Dim strCodpartitario As String = "" '& Nuovo tipo partitario

        Try

            'call to new custom function
            Dim args As New ArrayList(New Object() {dtrTm, dttTmOrig})
            Dim retObj As Object = Nothing

            ' When a registered custom function handles this method, its possibly modified
            ' arguments are copied back into the ByRef parameters and its result is returned,
            ' skipping all the standard logic below.
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, args, retObj) Then
                dtrTm = args(0)
                dttTmOrig = args(1)
                Return CType(retObj, Boolean)
            End If

            lContoApplicato = CLN__STD.NTSCInt(dtrTm.Item("tm_conto"))

            ' Types K, L, J and ( subtract VAT from the total when the holder has a nonzero
            ' nationality code or reverse charge is not "N"; for example tm_totdoc 1220 with
            ' dTotiva 220 posts 1000, while every other type posts the full tm_totdoc.
            If (dtrTm.Item("tm_tipork").ToString = "K" Or dtrTm.Item("tm_tipork").ToString = "L" Or dtrTm.Item("tm_tipork").ToString = "J" Or dtrTm.Item("tm_tipork").ToString = "(") And (nCodntra <> 0 Or strFattRevCharge <> "N") Then
                ' Only the reverse-charge VAT is subtracted when the TABCIVA table has a
                ' tb_revcharge column, the document is marked "M" and nCodntra is 0; the
                ' account-currency amount uses TrovaNdec(0) and the currency amount uses the
                ' decimals of tm_valuta.
                If dsTabciva.Tables("TABCIVA").Columns.Contains("tb_revcharge") And strFattRevCharge = "M" And nCodntra = 0 Then
                    dImpdare1 = ArrDbl(CLN__STD.NTSCDec(dtrTm.Item("tm_totdoc")) - dTotivaRC, oCldPnfa.TrovaNdec(0))
                    dImpdare1v = ArrDbl(CLN__STD.NTSCDec(dtrTm.Item("tm_totdocv")) - dTotivavRC, oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm.Item("tm_valuta"))))
                Else
                    dImpdare1 = ArrDbl(CLN__STD.NTSCDec(dtrTm.Item("tm_totdoc")) - dTotiva, oCldPnfa.TrovaNdec(0))
                    dImpdare1v = ArrDbl(CLN__STD.NTSCDec(dtrTm.Item("tm_totdocv")) - dTotivav, oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm.Item("tm_valuta"))))
                End If
            Else
                dImpdare1 = ArrDbl(CLN__STD.NTSCDec(dtrTm.Item("tm_totdoc")), oCldPnfa.TrovaNdec(0))
                dImpdare1v = ArrDbl(CLN__STD.NTSCDec(dtrTm.Item("tm_totdocv")), oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm.Item("tm_valuta"))))
            End If
            ' The account actually posted comes from RitornaContoPrimaRiga, which receives the
            ' document account and row; the checks below compare it with tm_conto to tell whether
            ' it was substituted.
            lContoApplicato = RitornaContoPrimaRiga(CLN__STD.NTSCInt(dtrTm.Item("tm_conto")), dtrTm, strCodpartitario)
            ' Type F documents replace the amount with collection data: with bParzinc, a nonzero
            ' difference between dImpincassato and tm_pagato2 minus tm_resto plus tm_abbuono gives
            ' dImpincassato plus tm_totomag (only when dImpincassato is nonzero); a zero
            ' difference gives dImpincassato alone, for example 100 collected against a net
            ' payment of 100 posts 100.
            If dtrTm.Item("tm_tipork").ToString = "F" Then
                'Corrispettivi
                If bParzinc Then
                    'Sono in Ambito contabile unico e mi trovo nella causale in cui sono applicati gli incassi
                    If dImpincassato - CLN__STD.NTSCDec(dtrTm.Item("tm_pagato2")) + CLN__STD.NTSCDec(dtrTm.Item("tm_resto")) - CLN__STD.NTSCDec(dtrTm.Item("tm_abbuono")) <> 0 Then
                        'Incasso non parziale allora aggiungo l'eventuale eccedenza Merceologica
                        If dImpincassato <> 0 Then dImpdare1 = dImpincassato + CLN__STD.NTSCDec(dtrTm.Item("tm_totomag"))
                    Else
                        'Incasso parziale
                        dImpdare1 = dImpincassato
                        bParziale = True
                    End If
                    ' In the bParzinc branch the currency amount always comes from dImpincassatov,
                    ' whichever of the two cases above was taken.
                    dImpdare1v = ArrDbl(dImpincassatov, oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm.Item("tm_valuta"))))
                Else
                    'Sono in Ambito contabile aziendale e mi trovo nella causale in cui sono applicati gli incassi
                    If dImpdare1 <> (CLN__STD.NTSCDec(dtrTm.Item("tm_pagato2")) - CLN__STD.NTSCDec(dtrTm.Item("tm_resto")) + CLN__STD.NTSCDec(dtrTm.Item("tm_abbuono"))) Then
                        'Incasso non parziale allora aggiungo l'eventuale eccedenza Merceologica
                        If dImpincassato <> 0 Then dImpdare1 = dImpincassato + CLN__STD.NTSCDec(dtrTm.Item("tm_totomag"))
                    Else
                        'Incasso parziale
                        bParziale = True
                    End If
                End If
            End If

            lContoPrimaRiga = lContoApplicato
            strSegnoavere = strDAConto

            nContrriga1 = 0
            ' Only the first matching row of dttControp is used, and its lcontrop code is
            ' converted to an account through TrovaContoDaCodcontr for the current company.
            If bRegIvaContropRiga1 And dttControp.Select("dimporto <> 0 AND lcontrop <> 0").Length > 0 Then nContrriga1 = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, CLN__STD.NTSCInt(dttControp.Select("dimporto <> 0 AND lcontrop <> 0")(0).Item("lcontrop")))

            dImpdare2 = 0
            dImpdare2v = 0
            lNumprot = lNewnumprot
            nNregiva = 0
            strCodnumpro = " "
            nCodIva = 0
            lRigaiva = 0

            ' When bModuliAcquistati is False, no ledger line is written and no account is read,
            ' but AggScaden below still runs.
            If bModuliAcquistati Then
                oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoApplicato, dttConto)
                If dttConto.Rows.Count = 0 Then
                    LogWrite(oApp.Tr(Me, 128770838734318000, "(1000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto intestatario del documento (o, per ricevute fiscali, uno dei sengueti conti di 'personalizzazione vendite': conto cassa, crediti da ric. fisc non incassate per cessione di beni o prestazioni di servizi) inesistente"), True)
                    Return False
                End If
                ' A substituted account, unlike the holder's own account, is rejected when it is
                ' managed by partite/scadenze (an_scaden "S").
                If lContoApplicato <> CLN__STD.NTSCInt(dtrTm.Item("tm_conto")) Then
                    'Conto diverso dal cliente/fornitore del documento
                    If dttConto.Rows(0).Item("an_scaden").ToString = "S" Then
                        LogWrite(oApp.Tr(Me, 128770936881608000, "(1000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & lContoApplicato & "| gestito  a partite/scadenze"), True)
                        Return False
                    End If
                End If

                nWriPnTipologia = 0
                bWripnIncassato = False
                'Registro sul conto del cliente
1000:
                ' lRiga is passed unchanged here, unlike ScriviRiga1100, ScriviRiga1110 and
                ' ScriviRiga2000, which increment it first; zero VAT register, VAT code and VAT
                ' row mean no VAT data on this line.
                bEsito = Wripn(1000, dtrTm, _
                                     strDatreg, lNumreg, lRiga, lContoApplicato, dttConto.Rows(0).Item("an_partite").ToString, dttConto.Rows(0).Item("an_scaden").ToString, strNote, nCausale, dImpdare1, _
                                     strSegnoavere, nNregiva, strCodnumpro, nCodIva, dImpdare2, lNumprot, dImpdare1v, dImpdare2v, nContrriga1, "", "", strAlfpro, lRigaiva)

                If Not bEsito Then
                    LogWrite(oApp.Tr(Me, 128770306738020000, "(1000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            ' Due dates are updated on every path that reaches here, with the same sign strDAConto
            ' used for the ledger line.
            bEsito = AggScaden(dtrTm, strDatreg, lNumreg, nCausale, strDatdoc, lNumdoc, strAlfdoc, nAnnpar, strAlfpar, lNumpar, _
                                     strDAConto)

            If Not bEsito Then
                LogWrite(oApp.Tr(Me, 128770309656838000, "(1000) Operazione interrotta elaborando le scadenze del documento |" & strEstremidoc & "|."), True)
                Return False
            End If

            If bModuliAcquistati Then
                ' dttConto is only filled inside the bModuliAcquistati block, so this analytic
                ' step stays under the same flag; it runs only when the account has a nonblank
                ' an_flci and bCa2 is set.
                If CLN__STD.NTSCStr(dttConto.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                    bEsito = WriPriana2(1000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0)
                    If Not bEsito Then
                        LogWrite(oApp.Tr(Me, 129278280295673828, "(1000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                        Return False
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Errors are either rethrown wrapped in NTSException or, when GestErrorCallThrow is
            ' False, raised as a remote event with False returned.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        Finally
            dttContodareoriga.Clear()
            dttConto.Clear()
        End Try
    End Function

    Public Overridable Function ScriviRiga1100(ByRef dtrTm As DataRow) As Boolean
        Dim lContoApplicato As Integer
        Dim dImpdare1 As Decimal = 0
        Dim dImpdare1v As Decimal = 0
        Dim dImpdare2 As Decimal = 0
        Dim dImpdare2v As Decimal = 0
        Dim bEsito As Boolean = False
        Dim strCodnumpro As String
        Dim strNote As String = " "
        Dim strSegnoavere As String = ""
        Dim dttConto As New DataTable
        Dim nContoIVA As Int32 = 0

        Try
            ' Nothing is written and lRiga is not incremented when the VAT total is zero, so line
            ' numbers stay contiguous.
            If ArrDbl(dTotiva, oCldPnfa.TrovaNdec(0)) = 0 Then Return True
            lRiga = lRiga + 1
            'STORNO IVA SPLIT PAYMENT DAL CONTO CLIENTE CESSIONARIO
            lContoApplicato = lContoPrimaRiga
            strNote = " "
            ' Only the account-currency amount is posted; the currency amount is forced to 0.
            dImpdare1 = ArrDbl(dTotiva, oCldPnfa.TrovaNdec(0))
            dImpdare1v = 0
            ' Credit by default and debit for types N and £; ScriviRiga1110 uses the opposite
            ' signs, so for dTotiva 22 on an ordinary invoice 1100 credits the customer 22 and
            ' 1110 debits the split-payment account 22.
            strSegnoavere = "A"
            If CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "N" _
            Or CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "£" Then
                strSegnoavere = "D"
            End If
            nContoIVA = lContoIVASplitPayment
            dImpdare2 = 0
            dImpdare2v = 0
            lNumprot = 0
            nNregiva = 0
            strCodnumpro = " "
            nCodIva = 0
            lRigaiva = 0
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoApplicato, dttConto)
            If dttConto.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 130655528086065396, "(1100) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Storno conto cliente intestatario del documento per IVA split payment: conto non impostato in personalizzazione CG"), True)
                Return False
            End If
1100:
            ' The description is the translated text "IVA SPLIT PAYMENT" instead of strNote.
            bEsito = Wripn(1100, dtrTm, _
                                 strDatreg, lNumreg, lRiga, lContoApplicato, dttConto.Rows(0).Item("an_partite").ToString, dttConto.Rows(0).Item("an_scaden").ToString, oApp.Tr(Me, 130655547075081086, "IVA SPLIT PAYMENT"), nCausale, dImpdare1, strSegnoavere, _
                                 nNregiva, strCodnumpro, nCodIva, dImpdare2, lNumprot, dImpdare1v, dImpdare2v, nContoIVA, "", "", " ", lRigaiva)

            If Not bEsito Then
                LogWrite(oApp.Tr(Me, 130655528159412370, "(1100) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        Finally
            dttConto.Clear()
        End Try
    End Function

    Public Overridable Function ScriviRiga1110(ByRef dtrTm As DataRow) As Boolean
        Dim lContoApplicato As Integer
        Dim dImpdare1 As Decimal = 0
        Dim dImpdare1v As Decimal = 0
        Dim dImpdare2 As Decimal = 0
        Dim dImpdare2v As Decimal = 0
        Dim bEsito As Boolean = False
        Dim strCodnumpro As String
        Dim strNote As String = " "
        Dim strSegnoavere As String = ""
        Dim dttConto As New DataTable
        Dim lControp As Int32 = 0

        Try
            ' Same zero guard as ScriviRiga1100, so with an unchanged dTotiva the two lines are
            ' either both written or both skipped.
            If ArrDbl(dTotiva, oCldPnfa.TrovaNdec(0)) = 0 Then Return True
            lRiga = lRiga + 1
            'REGISTRAZIONE IVA SPLIT PAYMENT SUL CONTO CEDENTE
            lContoApplicato = lContoIVASplitPayment
            strNote = " "
            dImpdare1 = ArrDbl(dTotiva, oCldPnfa.TrovaNdec(0))
            dImpdare1v = 0
            strSegnoavere = "D"
            If CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "N" _
            Or CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "£" Then
                strSegnoavere = "A"
            End If
            lControp = lContoPrimaRiga
            dImpdare2 = 0
            dImpdare2v = 0
            lNumprot = 0
            nNregiva = 0
            strCodnumpro = " "
            nCodIva = 0
            lRigaiva = 0
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoApplicato, dttConto)
            If dttConto.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 130655529054793286, "(1110) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Giroconto dell'IVA al conto IVA Split payment: conto non impostato in personalizzazione CG"), True)
                Return False
            End If
1110:
            bEsito = Wripn(1110, dtrTm, _
                                 strDatreg, lNumreg, lRiga, lContoApplicato, dttConto.Rows(0).Item("an_partite").ToString, dttConto.Rows(0).Item("an_scaden").ToString, oApp.Tr(Me, 130655536989447346, "IVA SPLIT PAYMENT"), nCausale, dImpdare1, strSegnoavere, _
                                 nNregiva, strCodnumpro, nCodIva, dImpdare2, lNumprot, dImpdare1v, dImpdare2v, lControp, "", "", " ", lRigaiva)

            If Not bEsito Then
                LogWrite(oApp.Tr(Me, 130655529498250093, "(1110) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        Finally
            dttConto.Clear()
        End Try
    End Function

    Public Overridable Function ScriviRiga2000(ByRef dtrTm As DataRow) As Boolean
        Dim lContoApplicato As Integer
        Dim dImpdare1 As Decimal = 0
        Dim dImpdare1v As Decimal = 0
        Dim dImpdare2 As Decimal = 0
        Dim dImpdare2v As Decimal = 0
        Dim bEsito As Boolean = False
        Dim strCodnumpro As String
        Dim strNote As String = " "
        Dim strSegnoavere As String = ""
        Dim dttConto As New DataTable
        Dim lContoCessionario As Int32

        Try
            ' lRiga is incremented with no zero-amount guard, so this line is written even when
            ' nothing is left uncollected.
            lRiga = lRiga + 1
            lContoApplicato = lConcrrfc
            strNote = " "
            dImpdare1 = ArrDbl(dImpnotincassato, oCldPnfa.TrovaNdec(0))
            ' The currency amount uses the decimals of the document currency tm_valuta, and the
            ' account-currency amount uses those from TrovaNdec(0).
            dImpdare1v = ArrDbl(dImpnotincassatov, oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm.Item("tm_valuta"))))
            strSegnoavere = "D"
            lContoCessionario = CLN__STD.NTSCInt(dtrTm.Item("tm_conto"))
            dImpdare2 = 0
            dImpdare2v = 0
            lNumprot = 0
            nNregiva = 0
            strCodnumpro = " "
            nCodIva = 0
            lRigaiva = 0
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoApplicato, dttConto)
            If dttConto.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128770844400324000, "(2000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di 'personalizzazione vendite' crediti da ric. fisc non incassate per cessione di beni inesistente"), True)
                Return False
            End If
            If lContoApplicato <> CLN__STD.NTSCInt(dtrTm.Item("tm_conto")) Then
                'Conto diverso dal cliente del documento
                If dttConto.Rows(0).Item("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128771937439236000, "(2000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & lContoApplicato & "| gestito  a partite/scadenze"), True)
                    Return False
                End If
            End If
2000:
            bEsito = Wripn(2000, dtrTm, _
                                 strDatreg, lNumreg, lRiga, lContoApplicato, dttConto.Rows(0).Item("an_partite").ToString, dttConto.Rows(0).Item("an_scaden").ToString, strNote, nCausale, dImpdare1, strSegnoavere, _
                                 nNregiva, strCodnumpro, nCodIva, dImpdare2, lNumprot, dImpdare1v, dImpdare2v, lContoCessionario, "", "", " ", lRigaiva)

            If Not bEsito Then
                LogWrite(oApp.Tr(Me, 128770313413932000, "(2000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                Return False
            End If

            ' Unlike ScriviRiga1000, this analytic step is not conditioned on bModuliAcquistati;
            ' it depends only on an_flci and bCa2.
            If CLN__STD.NTSCStr(dttConto.Rows(0).Item("an_flci")).Trim <> "" And bCa2 Then
                bEsito = WriPriana2(2000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0)
                If Not bEsito Then
                    LogWrite(oApp.Tr(Me, 129278281187187500, "(2000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        Finally
            dttConto.Clear()
        End Try
    End Function
End Class
