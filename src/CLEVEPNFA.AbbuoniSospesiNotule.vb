Option Strict Off
Option Explicit On
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Causal passed to Wripn for both lines written by ScriviRiga40000, the 40000 debit and the
    ''' 41000 credit.
    ''' </summary>
    Public nCausNotul As Integer
    ''' <summary>
    ''' Account for the first line of the suspended pair in ScriviRiga28000, posted on the side
    ''' opposite the counterpart so that the pair balances.
    ''' </summary>
    Public lConRicSosp As Integer
    ''' <summary>
    ''' Debit account of the first ScriviRiga40000 line. AggScaden also books tipork "3" instalments
    ''' to it.
    ''' </summary>
    Public lConClinot As Integer
    ''' <summary>
    ''' Credit account of the 41000 line. Its partite and scadenze flags are passed as "N" directly,
    ''' without an account lookup.
    ''' </summary>
    Public lConTranot As Integer

    '------------------------------------
    Public Overridable Function ScriviRiga26000(ByRef dtrTm As DataRow) As Boolean
        Dim bOk As Boolean
        Dim lContoAbbuono As Integer = 0
        Dim strDa As String
        Dim DacontoSpese As String
        Dim strSottoConto As String = " "
        Dim lContoSpese As Integer
        Dim dImponib As Decimal
        Dim dImponibv As Decimal
        Dim strTregiva As String
        Dim dImpVal As Decimal
        Dim dImponv As Decimal
        Dim rs As DataTable

        dImponib = 0
        dImponibv = 0
        strDa = ""
        DacontoSpese = ""
        lContoSpese = 0
        dImpVal = 0
        dImponv = 0
        strTregiva = " "
        bOk = False
        rs = New DataTable
        Try

            ' Without the posting modules nothing is written, and the call still counts as
            ' success.
            If bModuliAcquistati = False Then
                ScriviRiga26000 = True
                Exit Function
            End If

            ' The line number advances before any check, so a later failure still leaves lRiga
            ' moved on.
            lRiga = lRiga + 1
            'giro spese (tab-ab) (ck-j-l)
            If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "(" Then
                ' A discount of exactly 0 is not greater than 0, so it falls into the Else branch
                ' and posts 0 on lAconabpa with side strDAContoinc.
                If NTSCDec(dtrTm("tm_abbuono")) > 0 Then 'importo in EUR >0
                    lContoAbbuono = lAconabat
                    ' The base amount is rounded to the decimals of currency 0.
                    dImponib = ArrDbl(NTSCDec(dtrTm("tm_abbuono")), oCldPnfa.TrovaNdec(0))
                    DacontoSpese = strDACassainc
                Else
                    lContoAbbuono = lAconabpa
                    ' A negative discount is posted as a positive amount on the other side: -1.25
                    ' becomes 1.25 on lAconabpa with side strDAContoinc.
                    dImponib = ArrDbl(NTSCDec(dtrTm("tm_abbuono")) * -1, oCldPnfa.TrovaNdec(0))
                    DacontoSpese = strDAContoinc
                End If
            Else
                If NTSCDec(dtrTm("tm_abbuono")) > 0 Then 'importo in EUR >0
                    lContoAbbuono = lConabpa
                    dImponib = ArrDbl(NTSCDec(dtrTm("tm_abbuono")), oCldPnfa.TrovaNdec(0))
                    ' The currency amount is rounded to the decimals of the document currency,
                    ' tm_valuta.
                    dImponibv = ArrDbl(NTSCDec(dtrTm("tm_abbuonov")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                    DacontoSpese = strDACassainc
                Else
                    lContoAbbuono = lConabat
                    dImponib = ArrDbl(NTSCDec(dtrTm("tm_abbuono")) * -1, oCldPnfa.TrovaNdec(0))
                    dImponibv = ArrDbl(NTSCDec(dtrTm("tm_abbuonov")) * -1, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                    DacontoSpese = strDAContoinc
                End If
            End If
            strSottoConto = " "
            ' The document account is passed to Wripn as the counterpart of the discount line.
            lContoSpese = NTSCInt(dtrTm("tm_conto"))
            dImpVal = 0
            dImponv = 0
            ' These are shared fields, not locals. They are zeroed because the discount line
            ' carries no protocol or VAT data, and a value left by an earlier step would otherwise
            ' be posted.
            lNumprot = 0
            nNregiva = 0
            strTregiva = " "
            nCodIva = 0
            ' The account row is read into rs. Row 0 then supplies an_scaden for the check below,
            ' plus an_partite and an_flci for the posting.
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoAbbuono, rs)
            If rs.Rows.Count = 0 Then

                LogWrite(oApp.Tr(Me, 128772060044770000, "(26000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto 'Abbuoni attivi' e/o 'Abbuoni passivi' indicato in 'Personalizzazione vendite' e/o 'Personalizzazione acquisti' inesistente"), True)
                ScriviRiga26000 = False
                Exit Function
            End If

            ' The due-date check is skipped when the discount account is the document's own
            ' account.
            If lContoAbbuono <> NTSCInt(dtrTm("tm_conto")) Then
                If rs.Rows(0)("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128772060059590000, "(26000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & lContoAbbuono & "| gestito a partite/scadenze"), True)
                    ScriviRiga26000 = False
                    Exit Function
                End If
            End If

            ' Set before every Wripn call in this file because they are shared fields, not
            ' arguments. Steps 26000 and 28000 set bWripnIncassato to True, and 40000 and 41000
            ' set it to False.
            nWriPnTipologia = 0
            bWripnIncassato = True

26000:      bOk = Wripn(26000, dtrTm, strDatreg, lNumreg, lRiga, lContoAbbuono, rs.Rows(0)("an_partite").ToString, rs.Rows(0)("an_scaden").ToString, strSottoConto, nCausale, dImponib, DacontoSpese, nNregiva, strTregiva, nCodIva, dImpVal, lNumprot, dImponibv, dImponv, lContoSpese, "", "", " ", lRigaiva)

            ' The 26000 call above passes nCausale, the discount on side DacontoSpese and the
            ' document account as counterpart. The last argument is the current lRigaiva, which
            ' this method does not reset.
            If bOk = False Then
                LogWrite(oApp.Tr(Me, 128772060107014000, "(26000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                ScriviRiga26000 = False
                Exit Function
            End If
            'contabilizzazione in analitica
            If NTSCStr(rs.Rows(0)("an_flci")).Trim <> "" And bCa2 = True Then
                If WriPriana2(26000, dtrTm, lNumreg, lRiga, "6", 0, Nothing, 0) = False Then
                    LogWrite(oApp.Tr(Me, 129278288646123046, "(26000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    ScriviRiga26000 = False
                    Exit Function
                End If
            End If

            'contabilizzazione in analitica 
            If bCa = True Then
                ' This takes the last row of dttPN as the line just written by Wripn, so no other
                ' row may be added to dttPN between the two calls.
                bOk = WriPrianaAcc(lContoAbbuono, DacontoSpese, dImponib, dImponibv, dttPN.Rows(dttPN.Rows.Count - 1), dtrTm)
                If bOk = False Then
                    LogWrite(oApp.Tr(Me, 128772060127606000, "(26000) Operazione interrotta elaborando la contabilità analitica per il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga26000 = False
                    Exit Function
                End If
            End If

            ScriviRiga26000 = True
        Catch Err As Exception
            ' GestErrorCallThrow chooses between throwing an NTSException and raising a remote
            ' event. In the event case nothing assigns the result, so the caller receives False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Only the rows of rs are cleared. This also runs on each early Exit Function.
            rs.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Writes the suspended-revenue pair for one counterpart row. It writes only when the account
    ''' has an_sosppr = "S"; otherwise it returns True with nothing posted, but lRiga has still been
    ''' increased.
    ''' </summary>
    Public Overridable Function ScriviRiga28000(ByRef dtrTm As DataRow, ByRef dtrControp As DataRow, ByRef dttTmOrig As DataTable) As Boolean
        Dim bOk As Boolean
        Dim lContoControp As Integer = 0
        Dim strDa As String
        Dim strDaContoControp As String
        Dim strSottoConto As String = " "
        Dim lContoSpese As Integer
        Dim dImponib As Decimal
        Dim dImponibv As Decimal
        Dim strTregiva As String
        Dim dImpVal As Decimal
        Dim dImponv As Decimal
        Dim rs As DataTable

        dImponib = 0
        dImponibv = 0
        strDa = ""
        strDaContoControp = ""
        lContoSpese = 0
        dImpVal = 0
        dImponv = 0
        strTregiva = " "
        bOk = False
        rs = New DataTable
        Try

            If bModuliAcquistati = False Then
                ScriviRiga28000 = True
                Exit Function
            End If

            lRiga = lRiga + 1
            ' lControp may hold an account or a shorter code.
            lContoControp = NTSCInt(dtrControp("lControp")) 'ricerco il controPartita (1.1.001.0020.0000)

            'gestione per prestazioni occasionali
            If lContoControp < 1000000 Then
                If strPrgParent = "BNPAPNPA" Then
                    lContoControp = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrControp("lControp")))
                Else
                    oCldPnfa.ValCodiceDb(NTSCInt(dtrControp("lControp")).ToString, strDittaCorrente, "TABCOVE", "N", "", rs, "", "", "")
                    lContoControp = If(rs.Rows.Count = 0, 0, NTSCInt(rs.Rows(0)("tb_concove")))
                    ' Empties the TABCOVE row so that rs holds only the account row after
                    ' GetContoPerWripn.
                    rs.Clear()
                End If
            End If

            strSottoConto = " "
            strDaContoControp = strDAControp
            'riga x2
            If ArrDbl(NTSCDec(dtrTm("tm_pagato")) + NTSCDec(dtrTm("tm_abbuono")), oCldPnfa.TrovaNdec(0)) = ArrDbl(NTSCDec(dtrTm("tm_totdoc")) - NTSCDec(dtrTm("tm_ritenut")), oCldPnfa.TrovaNdec(0)) Then
                dImponib = ArrDbl(NTSCDec(dtrControp("dImporto")), oCldPnfa.TrovaNdec(0))
            Else
                dImponib = ArrDbl((NTSCDec(dtrControp("dImporto")) * (NTSCDec(dtrTm("tm_pagato")) + NTSCDec(dtrTm("tm_abbuono")))) / (NTSCDec(dtrTm("tm_totdoc")) - NTSCDec(dtrTm("tm_ritenut"))), oCldPnfa.TrovaNdec(0))
            End If

            ' A negative share is posted as positive with the sides swapped, so the sign is
            ' carried only by D/A.
            If dImponib < 0 Then
                dImponib = dImponib * -1
                strDaContoControp = IIf(strDaContoControp = "A", "D", "A").ToString
            End If
            dImponibv = 0
            lContoSpese = NTSCInt(dtrTm("tm_conto"))
            dImpVal = 0
            dImponv = 0
            ' Unlike 26000, the pair carries the new protocol number and resets lRigaiva to 0.
            lNumprot = lNewnumprot
            nNregiva = 0
            strTregiva = " "
            nCodIva = 0
            lRigaiva = 0
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoControp, rs)
            If rs.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 129651479274687600, "(28000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & lContoControp & "| inesistente"), True)
                ScriviRiga28000 = False
                Exit Function
            End If

            ' Only accounts flagged an_sosppr "S" produce the pair. lRiga has already moved on
            ' either way.
            If NTSCStr(rs.Rows(0)("an_sosppr")) = "S" Then
                nWriPnTipologia = 0
                bWripnIncassato = True

28000:          bOk = Wripn(28000, dtrTm, strDatreg, lNumreg, lRiga, lConRicSosp, rs.Rows(0)("an_partite").ToString, rs.Rows(0)("an_scaden").ToString, strSottoConto, 9998, dImponib, IIf(strDaContoControp = "A", "D", "A").ToString, nNregiva, strTregiva, nCodIva, dImpVal, lNumprot, dImponibv, dImponv, lContoSpese, NTSCDate(dtrControp("strDtIniz")).ToShortDateString, NTSCDate(dtrControp("strDtFin")).ToShortDateString, strAlfpro, lRigaiva)
                ' The 28000 line above posts lConRicSosp with causal 9998, on the side opposite
                ' strDaContoControp. It uses the counterpart's start and end dates as short date
                ' strings and the partite and scadenze flags of the counterpart account.
                If bOk = False Then
                    LogWrite(oApp.Tr(Me, 129651479274687500, "(28000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga28000 = False
                    Exit Function
                End If

                ' The second line of the pair takes the next line number, so each pair uses two
                ' consecutive lRiga values.
                lRiga = lRiga + 1
                nWriPnTipologia = 0
                bWripnIncassato = True

28500:          bOk = Wripn(28500, dtrTm, strDatreg, lNumreg, lRiga, lContoControp, rs.Rows(0)("an_partite").ToString, rs.Rows(0)("an_scaden").ToString, strSottoConto, 9998, dImponib, strDaContoControp, nNregiva, strTregiva, nCodIva, dImpVal, lNumprot, dImponibv, dImponv, lContoSpese, NTSCDate(dtrControp("strDtIniz")).ToShortDateString, NTSCDate(dtrControp("strDtFin")).ToShortDateString, strAlfpro, lRigaiva)
                ' The 28500 line posts the counterpart account for the same amount on
                ' strDaContoControp, which balances the 28000 line.
                If bOk = False Then
                    LogWrite(oApp.Tr(Me, 129651481374101563, "(28500) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga28000 = False
                    Exit Function
                End If

            End If

            ScriviRiga28000 = True
            Exit Function
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            rs.Clear()
        End Try
    End Function
    Public Overridable Function ScriviRiga40000(ByRef dtrTm As DataRow) As Boolean
        Dim bOk As Boolean
        Dim lContoControp As Integer = 0
        Dim dImponib As Decimal
        Dim strDa As String
        Dim DaContoControp As String
        Dim strSottoConto As String = " "
        Dim lContoSpese As Integer
        Dim rs As DataTable

        dImponib = 0
        strDa = ""
        DaContoControp = ""
        lContoSpese = 0
        bOk = False
        rs = New DataTable
        Try

            ' The line numbers here are absolute (1, then 2) rather than continuing from a
            ' previous lRiga.
            lRiga = 1
            lContoControp = lConClinot

            ' The amount is the total less withholding, other social-security charges, payment and
            ' discount: 1000 - 200 - 40 - (300 + 0) = 460.
            dImponib = ArrDbl(NTSCDec(dtrTm("tm_totdoc")) - NTSCDec(dtrTm("tm_ritenut")) - NTSCDec(dtrTm("tm_altriprev")), oCldPnfa.TrovaNdec(0))
            dImponib = ArrDbl(dImponib - (NTSCDec(dtrTm("tm_pagato")) + NTSCDec(dtrTm("tm_abbuono"))), oCldPnfa.TrovaNdec(0))

            ' Keeps the first-line account for later steps that read lContoPrimaRiga.
            lContoPrimaRiga = lContoControp
            ' The first line is always a debit. The 41000 line is always the matching credit.
            DaContoControp = "D"
            lContoSpese = 0
            lNumprot = lNewnumprot
            strAlfpro = " "
            'controllo che esista il conto 'Clienti notule'
            If bModuliAcquistati = True Then
                oCldPnfa.GetContoPerWripn(strDittaCorrente, lContoControp, rs)
                If rs.Rows.Count = 0 Then
                    LogWrite(oApp.Tr(Me, 129648913208027343, "(40000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto 'clienti notule' inesistente"), True)
                    ScriviRiga40000 = False
                    Exit Function
                End If

                nWriPnTipologia = 0
                bWripnIncassato = False

40000:          bOk = Wripn(40000, dtrTm, strDatreg, lNumreg, lRiga, lContoControp, rs.Rows(0)("an_partite").ToString, rs.Rows(0)("an_scaden").ToString, strSottoConto, nCausNotul, dImponib, DaContoControp, 0, " ", 0, 0, 0, 0, 0, NTSCInt(dtrTm("tm_conto")), "", "", strAlfpro, 0)
                ' The 40000 call above passes nCausNotul with zero VAT, protocol and currency
                ' fields, and the document account as counterpart.
                If bOk = False Then
                    LogWrite(oApp.Tr(Me, 129648913187792968, "(40000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga40000 = False
                    Exit Function
                End If

            End If

            'ripartizione importo righe scadenze doc libero
            bOk = AggScaden(dtrTm, strDatreg, lNumreg, nCausale, strDatdoc, lNumdoc, strAlfdoc, nAnnpar, strAlfpar, lNumpar, strDAConto)
            If bOk = False Then
                LogWrite(oApp.Tr(Me, 129648913371464843, "(40000) Operazione interrotta elaborando le scadenze del documento |" & strEstremidoc & "|."), True)
                ScriviRiga40000 = False
                Exit Function
            End If
            'fine op. scadenze
            lRiga = 2

            If bModuliAcquistati = True Then
                nWriPnTipologia = 0
                bWripnIncassato = False

41000:          bOk = Wripn(41000, dtrTm, strDatreg, lNumreg, lRiga, lConTranot, "N", "N", strSottoConto, nCausNotul, dImponib, "A", 0, " ", 0, 0, 0, 0, 0, NTSCInt(dtrTm("tm_conto")), "", "", strAlfpro, 0)
                ' The 41000 call above credits lConTranot with the same dImponib, balancing the
                ' 40000 debit.
                If bOk = False Then
                    LogWrite(oApp.Tr(Me, 129648960692226562, "(41000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                    ScriviRiga40000 = False
                    Exit Function
                End If
            End If
            ScriviRiga40000 = True

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Clears rs rows on every exit path, including early returns.
            rs.Clear()
        End Try
    End Function

    ''' <summary>
    ''' This overload passes line code 0 to the full Wripn, so callers that use it are not
    ''' identified by a step number.
    ''' </summary>
    Public Overridable Function Wripn(ByRef dtrTm As DataRow, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal lRiga As Integer, ByVal lConto As Integer, ByVal strAnpartite As String, ByVal strAnscaden As String, ByVal strDescr As String, ByVal nCausale As Integer, ByVal dImporto As Decimal, ByVal strDarave As String, ByVal nNregiva As Integer, ByVal strTregiva As String, ByVal nCodIva As Integer, ByVal dImponib As Decimal, ByVal lNumprot As Integer, ByVal dImpVal As Decimal, ByVal dImponibval As Decimal, ByVal lControp As Integer, Optional ByVal dDtIniz As String = "", Optional ByVal dDtFin As String = "", Optional ByVal strAlfpro As String = " ", Optional ByVal lRigaiva As Integer = 0) As Boolean
        Try

            ' Forwards every argument in order. The optional dates default to empty strings,
            ' strAlfpro to a blank and lRigaiva to 0.
            Return Me.Wripn(0, dtrTm, strDatreg, lNumreg, lRiga, lConto, strAnpartite, strAnscaden, strDescr, nCausale, dImporto, strDarave, nNregiva, strTregiva, nCodIva, dImponib, lNumprot, dImpVal, dImponibval, lControp, dDtIniz, dDtFin, strAlfpro, lRigaiva)
        Catch Err As Exception
            ' If the exception is raised as a remote event instead of thrown, the overload returns
            ' its default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

End Class
