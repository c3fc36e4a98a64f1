' Writes journal rows that reverse non-deductible VAT for one VAT slot i (1 to 8) of the document
' row dtrTm. ScriviRiga18000 posts the non-deductible share of the slot's tax (tax × tb_inded /
' 100) to the first or second VAT account under causale 9999. ScriviRiga19000 posts the slot's
' whole tax to the second VAT account, using the register data held in the four public fields
' below. Both methods share instance state: lRiga is advanced once per call and lNumreg/strDatreg
' identify the registration. When a partially collected service invoice is processed, both scale
' every amount by the collected fraction before writing.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.OleDb

Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLOG
Imports SytaVan.CLE__STD
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN


    ''' <summary>
    ''' Second-register values read by ScriviRiga19000: strAlfpro2 is passed as the protocol suffix,
    ''' strCautregiva2 as the register description, nCaunumregi2 as the register number and
    ''' lNewnumprot2 as the protocol number. They must be set before that method runs.
    ''' </summary>
    Public strAlfpro2 As String
    Public lNewnumprot2 As Integer
    Public strCautregiva2 As String
    Public nCaunumregi2 As Integer

    ''' <summary>
    ''' Returns True without writing anything when bModuliAcquistati is off. Returns False after
    ''' logging when the account is missing, when the account is managed with due dates, or when a
    ''' write fails. If an exception is caught and not rethrown, the function ends with its default
    ''' value, False.
    ''' </summary>
    Public Overridable Function ScriviRiga18000(ByRef dtrTm As DataRow, ByVal i As Integer, ByVal bRegIva2 As Boolean) As Boolean
        Dim lControp As Integer = 0
        Dim dImponib, dImposta, dImponibv, dImpostav As Decimal
        Dim cTb1 As DataTable
        Dim cTb2 As DataTable
        Dim nContro As Integer
        Dim strDAIva As String
        Dim strDesfat As String
        dImposta = 0
        dImpostav = 0
        strDesfat = ""
        strDAIva = ""
        nContro = 0
        dImponib = 0
        dImponibv = 0
        Dim strAutoRev As String = " "
        Dim bOk As Boolean = False

        cTb1 = New DataTable
        cTb2 = New DataTable
        Dim d As Decimal

        Try
            If Not bModuliAcquistati Then Return True

            lRiga = lRiga + 1

            ' For the first register the side is the reverse of Me.strDAIva and lContoiva is used.
            ' For the second register the side stays the same and lContoiva2 is used.
            If Not bRegIva2 Then
                If Me.strDAIva = "D" Then
                    strDAIva = "A"
                Else
                    strDAIva = "D"
                End If
                nContro = lContoiva
            Else
                strDAIva = Me.strDAIva
                nContro = lContoiva2
            End If

            strAutoRev = " "

            dImponib = 0
            ' Local-currency amounts are rounded to the decimals of currency 0. Foreign-currency
            ' amounts are rounded to the decimals of the document currency tm_valuta.
            dImposta = ArrDbl(NTSCDec(dtrTm("tm_imposta_" & i.ToString())), oCldPnfa.TrovaNdec(0))
            dImpostav = ArrDbl(NTSCDec(dtrTm("tm_impostav_" & i.ToString())), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            dImponib = ArrDbl(NTSCDec(dtrTm("tm_imponib_" & i.ToString())), oCldPnfa.TrovaNdec(0))
            dImponibv = ArrDbl(NTSCDec(dtrTm("tm_imponibv_" & i.ToString())), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))


            'Gestione tipo prestazione di servizi
            If dtrTm("tm_tipork").ToString = "F" _
                And bParzinc _
                And strPrestserv = "S" Then

                ' d is the collected fraction. For example, 300 collected and 700 not collected
                ' gives d = 0.3, so a slot tax of 220 is written as 66.
                d = dImpincassato / (dImpnotincassato + dImpincassato)

                ' The shared fields dTotiva/dTotivav receive the tax summed over all eight slots,
                ' in local and foreign currency.
                dTotiva = NTSCDec(dtrTm("tm_imposta_1")) + NTSCDec(dtrTm("tm_imposta_2")) + NTSCDec(dtrTm("tm_imposta_3")) + NTSCDec(dtrTm("tm_imposta_4")) + NTSCDec(dtrTm("tm_imposta_5")) + NTSCDec(dtrTm("tm_imposta_6")) + NTSCDec(dtrTm("tm_imposta_7")) + NTSCDec(dtrTm("tm_imposta_8"))
                dTotivav = NTSCDec(dtrTm("tm_impostav_1")) + NTSCDec(dtrTm("tm_impostav_2")) + NTSCDec(dtrTm("tm_impostav_3")) + NTSCDec(dtrTm("tm_impostav_4")) + NTSCDec(dtrTm("tm_impostav_5")) + NTSCDec(dtrTm("tm_impostav_6")) + NTSCDec(dtrTm("tm_impostav_7")) + NTSCDec(dtrTm("tm_impostav_8"))

                dImposta = ArrDbl(NTSCDec(dtrTm("tm_imposta_" & i.ToString())) * d, oCldPnfa.TrovaNdec(0))
                dImpostav = ArrDbl(NTSCDec(dtrTm("tm_impostav_" & i.ToString())) * d, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                dImponib = ArrDbl(NTSCDec(dtrTm("tm_imponib_" & i.ToString())) * d, oCldPnfa.TrovaNdec(0))
                dImponibv = ArrDbl(NTSCDec(dtrTm("tm_imponibv_" & i.ToString())) * d, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))

            End If
            ' Blank description and VAT code 0: the reversal row carries no VAT code of its own.
            strDesfat = " "
            nCodIva = 0
            ' The contropartita comes from row index 1 of dttControp. Under BNPAPNPA it is
            ' converted with TrovaContoDaCodcontr. Otherwise it is looked up in TABCOVE and
            ' tb_concove is taken, and cTb1 is cleared so it can be reused for the account below.
            If strPrgParent = "BNPAPNPA" Then
                lControp = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dttControp.Rows(1)("lControp").ToString()))
            Else
                oCldPnfa.ValCodiceDb(dttControp.Rows(1)("lControp").ToString(), strDittaCorrente, "TABCOVE", "N", "", cTb1, "", "", "")
                lControp = NTSCInt(cTb1.Rows(0)("tb_concove"))
                cTb1.Clear()
            End If
            ' Register number and VAT row are reset to 0, and the protocol comes from lNewnumprot.
            nNregiva = 0
            lNumprot = lNewnumprot
            lRigaiva = 0
            cTb1.Clear()
            ' cTb1 receives the account data needed by Wripn (an_partite, an_scaden, an_flci). An
            ' empty result means the VAT account does not exist.
            oCldPnfa.GetContoPerWripn(strDittaCorrente, nContro, cTb1)
            If cTb1.Rows.Count = 0 Then
                If Not bRegIva2 Then
                    LogWrite(oApp.Tr(Me, 128771966389282000, "(18000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto IVA 1 (o conto asssociato alla contropartita IVA 1) indicato nella causale contabile |" & nCausale.ToString() & "| inesistente"), True)
                Else
                    LogWrite(oApp.Tr(Me, 128771973679474000, "(18000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto IVA 2 (o conto asssociato alla contropartita IVA 2) indicato nella causale contabile |" & nCausale.ToString() & "| inesistente"), True)
                End If
                Return False
            End If
            ' Accounts managed with due dates are refused only when the VAT account differs from
            ' the document's own account tm_conto.
            If (nContro) <> NTSCInt(dtrTm("tm_conto")) Then
                If cTb1.Rows(0)("an_scaden").ToString() = "S" Then
                    LogWrite(oApp.Tr(Me, 128771966454490000, "(18000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & nContro & "| gestito  a partite/scadenze"), True)
                    Return False
                End If
            End If
            ' cTb2 receives the VAT code row for slot i, and tb_inded is its non-deductible
            ' percentage. For example, a tax of 220 with tb_inded 40 gives 88, rounded with
            ' ArrDblEcc.
            GetTabcivaRow(NTSCInt(dtrTm("tm_codiva_" & i.ToString())), cTb2)
18000:
            ' Only the tax is reduced to the non-deductible share. The taxable amounts
            ' dImponib/dImponibv are passed whole. The protocol suffix here is strAlfpro, not
            ' strAlfpro2.
            bOk = Wripn(18000, dtrTm, strDatreg, lNumreg, lRiga, nContro, cTb1.Rows(0)("an_partite").ToString(), cTb1.Rows(0)("an_scaden").ToString(), strAutoRev, 9999, _
                        ArrDblEcc((dImposta * NTSCDec(cTb2.Rows(0)("tb_inded"))) / 100, oCldPnfa.TrovaNdec(0)), strDAIva, nNregiva, strDesfat, nCodIva, _
                                dImponib, lNumprot, _
                        ArrDblEcc((dImpostav * NTSCDec(cTb2.Rows(0)("tb_inded"))) / 100, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))), _
                                dImponibv, lControp, _
                                "", "", strAlfpro, lRigaiva)

            If Not bOk Then
                LogWrite(oApp.Tr(Me, 128772004089020000, "(18000) Operazione interrotta inserendo la seconda riga relativa allo storno IVA indeducibile nel documento |" & strEstremidoc & "|."), True)
                Return False
            End If

            ' The analytic accounting row is written only when the account has a non-blank an_flci
            ' and bCa2 is set. It carries the same non-deductible local amount.
            If NTSCStr(cTb1.Rows(0)("an_flci")).Trim() <> "" And bCa2 Then
                If Not WriPriana2(18000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, ArrDblEcc((dImposta * NTSCDec(cTb2.Rows(0)("tb_inded"))) / 100, oCldPnfa.TrovaNdec(0))) Then
                    LogWrite(oApp.Tr(Me, 129278286746708984, "(18000) Operazione interrotta elaborando la Contabilità analitica inserendo la seconda riga relativa allo storno IVA indeducibile del documento |" & strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            Return True

        Catch er As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown wrapped in
            ' NTSException or raised as a remote event, in which case False is returned.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))

        Finally
            ' The tables are cleared on every exit path, including the early Return statements.
            cTb1.Clear()
            cTb2.Clear()
        End Try
    End Function
    'Metodo per la creazione delle registrazioni di storno delle tipologia scritture"IVA" su "Iva indetraibile"
    Public Overridable Function ScriviRiga19000(ByRef dtrTm As DataRow, _
                                                ByVal i As Integer) As Boolean
        Dim nContro As Integer
        Dim strDAIva As String
        Dim strDesfat As String

        Dim lControp As Integer = 0
        Dim dImponib, dImposta, dImponibv, dImpostav As Decimal
        Dim cTb1 As DataTable
        Dim strAutoRev As String = " "

        Dim bOk As Boolean = False


        Dim d As Decimal

        dImposta = 0
        dImpostav = 0
        strDesfat = ""
        strDAIva = ""
        nContro = 0
        dImponib = 0
        dImponibv = 0

        cTb1 = New DataTable

        Try
            If Not bModuliAcquistati Then Return True

            lRiga = lRiga + 1

            ' This method always uses the second VAT account, unlike ScriviRiga18000 where
            ' bRegIva2 chooses between them.
            nContro = lContoiva2

            dImposta = ArrDbl(NTSCDec(dtrTm("tm_imposta_" & i.ToString())), oCldPnfa.TrovaNdec(0))
            dImpostav = ArrDbl(NTSCDec(dtrTm("tm_impostav_" & i.ToString())), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            dImponib = ArrDbl(NTSCDec(dtrTm("tm_imponib_" & i.ToString())), oCldPnfa.TrovaNdec(0))
            dImponibv = ArrDbl(NTSCDec(dtrTm("tm_imponibv_" & i.ToString())), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))

            'Gestione tipo prestazione di servizi
            If dtrTm("tm_tipork").ToString = "F" _
                And bParzinc _
                And strPrestserv = "S" Then

                ' The same collected fraction is used as in ScriviRiga18000. With 300 collected
                ' out of 1000, a slot taxable amount of 1000 becomes 300.
                d = dImpincassato / (dImpnotincassato + dImpincassato)

                dTotiva = NTSCDec(dtrTm("tm_imposta_1")) + NTSCDec(dtrTm("tm_imposta_2")) + NTSCDec(dtrTm("tm_imposta_3")) + NTSCDec(dtrTm("tm_imposta_4")) + NTSCDec(dtrTm("tm_imposta_5")) + NTSCDec(dtrTm("tm_imposta_6")) + NTSCDec(dtrTm("tm_imposta_7")) + NTSCDec(dtrTm("tm_imposta_8"))
                dTotivav = NTSCDec(dtrTm("tm_impostav_1")) + NTSCDec(dtrTm("tm_impostav_2")) + NTSCDec(dtrTm("tm_impostav_3")) + NTSCDec(dtrTm("tm_impostav_4")) + NTSCDec(dtrTm("tm_impostav_5")) + NTSCDec(dtrTm("tm_impostav_6")) + NTSCDec(dtrTm("tm_impostav_7")) + NTSCDec(dtrTm("tm_impostav_8"))

                dImposta = ArrDbl(NTSCDec(dtrTm("tm_imposta_" & i.ToString())) * d, oCldPnfa.TrovaNdec(0))
                dImpostav = ArrDbl(NTSCDec(dtrTm("tm_impostav_" & i.ToString())) * d, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                dImponib = ArrDbl(NTSCDec(dtrTm("tm_imponib_" & i.ToString())) * d, oCldPnfa.TrovaNdec(0))
                dImponibv = ArrDbl(NTSCDec(dtrTm("tm_imponibv_" & i.ToString())) * d, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))

            End If

            ' The side is always the reverse of Me.strDAIva.
            If Me.strDAIva = "D" Then
                strDAIva = "A"
            Else
                strDAIva = "D"
            End If

            ' The counter-account is the document's own account. The description, register number
            ' and protocol come from the second-register public fields. lRigaivanew is an instance
            ' counter, so successive calls get increasing VAT row numbers.
            lControp = NTSCInt(dtrTm("tm_conto"))
            strDesfat = strCautregiva2
            nNregiva = nCaunumregi2
            lNumprot = lNewnumprot2
            lRigaivanew = lRigaivanew + 1
            oCldPnfa.GetContoPerWripn(strDittaCorrente, nContro, cTb1)
            If cTb1.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128771966880838000, "(19000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto IVA 2 (o conto asssociato alla contropartita IVA 2) indicato nella causale contabile |" & nCausale.ToString() & "| inesistente"), True)
                Return False
            End If
            'Se il conto di contropartita è gestito a partite/scadenze lo segnalo in elenco errori e visualizzo un messaggio
            If nContro <> NTSCInt(dtrTm("tm_conto")) Then
                ' The check is the same as in ScriviRiga18000 and is likewise applied only when
                ' the second VAT account differs from tm_conto.
                If cTb1.Rows(0)("an_scaden").ToString() = "S" Then
                    LogWrite(oApp.Tr(Me, 128771966948854000, "(19000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & nContro & "| gestito a partite/scadenze"), True)
                    Return False
                End If
            End If
19000:
            ' Unlike ScriviRiga18000, this call writes the document causale nCausale and the whole
            ' (possibly scaled) tax, not the tb_inded share. nCodIva is passed with whatever value
            ' it currently holds.
            bOk = Wripn(19000, dtrTm, strDatreg, lNumreg, lRiga, nContro, cTb1.Rows(0)("an_partite").ToString(), cTb1.Rows(0)("an_scaden").ToString(), strAutoRev, nCausale, dImposta, strDAIva, nNregiva, strDesfat, nCodIva, dImponib, lNumprot, dImpostav, dImponibv, lControp, "", "", strAlfpro2, lRigaivanew)

            If Not bOk Then
                LogWrite(oApp.Tr(Me, 128772004106960000, "(19000) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                Return False
            End If

            If NTSCStr(cTb1.Rows(0)("an_flci")).Trim() <> "" And bCa2 Then
                ' The analytic row is written with amount 0, and only under the same an_flci/bCa2
                ' condition as before.
                If Not WriPriana2(19000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, 0) Then
                    LogWrite(oApp.Tr(Me, 129278287039501953, "(19000) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            Return True

        Catch er As Exception
            ' Error handling is the same as in ScriviRiga18000: if the error is not rethrown,
            ' False is returned.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(er, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, "", oApp.InfoError, "", False)))

        Finally
            cTb1.Clear()
        End Try
    End Function
End Class
