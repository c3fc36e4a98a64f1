' Writes single posting rows for a document, one method per row kind tagged 3000, 4000 or 5000,
' plus a forwarding overload for miscellaneous-expense rows. Each writer advances the shared
' counter lRiga and resets the shared protocol and VAT fields. It then loads the target account
' through oCldPnfa.GetContoPerWripn and, when that account differs from the document's tm_conto,
' rejects it if an_scaden is "S". Finally it hands the row to Wripn, and after a successful write
' may call WriPriana or WriPriana2 depending on bCa, bCa2 and the account's an_flci. The 3000 and
' 4000 rows depend on dImpincassato and dImpnotincassato being set beforehand.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Used by every writer below for account loading, decimal-place lookup and contra table
    ''' validation.
    ''' </summary>
    Public oCldPnfa As CLDVEPNFA

    ''' <summary>
    ''' When True, ScriviRiga5000 calls WriPriana after the row and never flips the sign of a
    ''' negative amount.
    ''' </summary>
    Public bCa As Boolean
    ''' <summary>
    ''' When False, ScriviRiga5000 returns True at once, writing nothing and leaving lRiga
    ''' unchanged.
    ''' </summary>
    Public bModuliAcquistati As Boolean

    Public strDatreg As String
    Public lNumreg As Integer
    ''' <summary>
    ''' Shared running row number; each writer increments it before any check, so a call that later
    ''' fails has still consumed a number.
    ''' </summary>
    Public lRiga As Integer
    ''' <summary>
    ''' Passed to Wripn by every writer; ScriviRiga5000 sets it to 0 first.
    ''' </summary>
    Public lRigaiva As Integer
    Public strAlfpro As String

    ''' <summary>
    ''' Copied into lNumprot by ScriviRiga5000, while the 3000 and 4000 rows set lNumprot to 0.
    ''' </summary>
    Public lNewnumprot As Integer

    ''' <summary>
    ''' Overwritten by ScriviRiga4000 with the sum of the eight tm_imposta_ (and tm_impostav_)
    ''' columns of the document row.
    ''' </summary>
    Public dTotiva As Decimal
    Public dTotivav As Decimal
    Public dIvaInded As Decimal
    Public dIvaIndedVal As Decimal

    ''' <summary>
    ''' These fields are shared by all writers and are reset to 0 by each of them before Wripn, so
    ''' values left by a previous row never carry over.
    ''' </summary>
    Public nNregiva As Integer
    Public nCausale As Integer
    Public nCodIva As Integer
    Public lNumprot As Integer
    ''' <summary>
    ''' Side, "D" or "A", used for 5000 rows before any sign flip.
    ''' </summary>
    Public strDAControp As String

    ''' <summary>
    ''' dImpnotincassato is the 3000 amount; together with dImpincassato it fixes the share of VAT
    ''' that ScriviRiga4000 posts.
    ''' </summary>
    Public dImpincassato As Decimal
    Public dImpnotincassato As Decimal
    Public dImpnotincassatov As Decimal

    ''' <summary>
    ''' Target account of 3000 rows; lConivrfp is the target of 4000 rows.
    ''' </summary>
    Public lConcrrfp As Integer
    Public lConivrfp As Integer

    ''' <summary>
    ''' Its last row is handed to WriPriana by ScriviRiga5000.
    ''' </summary>
    Public dttPN As DataTable

    ''' <summary>
    ''' Together with a non-blank an_flci on the target account, enables the WriPriana2 call in each
    ''' writer.
    ''' </summary>
    Public bCa2 As Boolean

    ''' <summary>
    ''' Inserted between pipes into every log message so the failing document can be identified.
    ''' </summary>
    Public strEstremidoc As String
    ''' <summary>
    ''' When equal to "BNPAPNPA", ScriviRiga5000 resolves the account with TrovaContoDaCodcontr
    ''' instead of validating against TABCOVE.
    ''' </summary>
    Public strPrgParent As String
    ''' <summary>
    ''' Set to 1 and False by ScriviRiga5000 just before its Wripn call.
    ''' </summary>
    Public nWriPnTipologia As Integer
    Public bWripnIncassato As Boolean
    
    ''' <summary>
    ''' Posts the not-collected amount dImpnotincassato on the debit side of lConcrrfp, with the
    ''' document's tm_conto as lProggfor. Returns False after logging on any failure. If the
    ''' exception handler does not rethrow, the function ends without a Return and so yields False.
    ''' </summary>
    Public Overridable Function ScriviRiga3000(ByRef dtrTm As DataRow) As Boolean
        Dim lConto As Integer = 0

        Dim dImporto As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim strDarave As String = ""

        Dim strDAritcf As String = ""
        Dim lProggfor As Integer = 0
        Dim strFiller1 As String = ""

        Dim dImpostaProporz As Decimal = 0
        Dim dImpostaProporzVal As Decimal = 0

        Dim strConsolidamento As String = " "

        Dim bWripn As Boolean = False

        Dim lRif As Integer = 0
        Dim dtControp As New DataTable

        Dim lNumriga As Integer = 0

        Try

            lRiga += 1
            lConto = lConcrrfp
            strFiller1 = " "
            ' The local-currency amount uses the decimals of currency 0, the foreign-currency
            ' amount those of tm_valuta.
            dImporto = ArrDbl(dImpnotincassato, oCldPnfa.TrovaNdec(0))
            dImpVal = ArrDbl(dImpnotincassatov, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            strDarave = "D"
            lProggfor = NTSCInt(dtrTm("tm_conto"))
            ' Assigning Nothing to a Decimal gives 0, so both proportional tax amounts go to Wripn
            ' as zero.
            dImpostaProporz = Nothing
            dImpostaProporzVal = Nothing
            lNumprot = 0
            nNregiva = 0
            strDAritcf = " "
            nCodIva = 0

            'Cerco il conto da contropartita
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtControp)
            ' No row means GetContoPerWripn found no account for lConcrrfp; the row is abandoned
            ' before anything is written.
            If dtControp.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128770845693408000, _
                                 "(3000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|. Conto di 'personalizzazione vendite' crediti da ric. fisc non incassate per prestazioni di servizi inesistente"), True)
                Return False
            End If

            ' The scadenze check applies only when the target differs from the document's own
            ' account; posting to tm_conto itself is allowed even if it is managed by due dates.
            If lConto <> NTSCInt(dtrTm("tm_conto")) Then
                If dtControp.Rows(0)("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128770937606228000, _
                                     "(3000) Operazione interrotta elaborando il documento |" & _
                                     strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True)
                    Return False
                End If

            End If

3000:       bWripn = Wripn(3000, dtrTm, strDatreg, lNumreg, lRiga, lConto, dtControp.Rows(0)("an_partite").ToString, dtControp.Rows(0)("an_scaden").ToString, strFiller1, nCausale, _
                               dImporto, strDarave, nNregiva, strDAritcf, nCodIva, dImpostaProporz, lNumprot, dImpVal, _
                               dImpostaProporzVal, lProggfor, "", "", " ", lRigaiva)


            ' Unlike the 4000 and 5000 rows, this row passes " " instead of strAlfpro to Wripn.
            If bWripn = False Then
                LogWrite(oApp.Tr(Me, 128770314793718000, _
                                 "(3000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|."), True)
                Return False
            End If

            ' And is not short-circuiting, so an_flci is read even when bCa2 is False; WriPriana2
            ' gets record type "1" and no contra data.
            If NTSCStr(dtControp.Rows(0)("an_flci")).Trim() <> "" And bCa2 Then
                'record(1) di contabilità analitica
                If Not WriPriana2(3000, dtrTm, lNumreg, lRiga, "1", 0, Nothing, 0) Then
                    LogWrite(oApp.Tr(Me, 129278281014785156, _
                                 "(3000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                 strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Empties the local lookup table on every exit path, including the early returns.
            dtControp.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Posts on the credit side of lConivrfp the part of the document's VAT that belongs to the
    ''' not-collected amount. Its checks, Wripn call and analytic record follow the same sequence as
    ''' ScriviRiga3000, with record type "2".
    ''' </summary>
    Public Overridable Function ScriviRiga4000(ByRef dtrTm As DataRow) As Boolean

        Dim lConto As Integer = 0
        Dim dImporto As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim dImpostaProporzVal As Decimal = 0
        Dim strDarave As String = ""

        Dim strDAritcf As String = ""
        Dim lProggfor As Integer = 0
        Dim strFiller1 As String = ""

        Dim dImpostaProporz As Decimal = 0

        Dim strConsolidamento As String = " "

        Dim bWripn As Boolean = False

        Dim lRif As Integer = 0
        Dim dtControp As New DataTable

        Dim lNumriga As Integer = 0

        Dim dPercR As Decimal

        Try

            lRiga += 1
            lConto = lConivrfp
            strFiller1 = " "
            dTotiva = NTSCDec(dtrTm("tm_imposta_1")) + NTSCDec(dtrTm("tm_imposta_2")) + NTSCDec(dtrTm("tm_imposta_3")) + NTSCDec(dtrTm("tm_imposta_4")) + NTSCDec(dtrTm("tm_imposta_5")) + NTSCDec(dtrTm("tm_imposta_6")) + NTSCDec(dtrTm("tm_imposta_7")) + NTSCDec(dtrTm("tm_imposta_8"))
            dTotivav = NTSCDec(dtrTm("tm_impostav_1")) + NTSCDec(dtrTm("tm_impostav_2")) + NTSCDec(dtrTm("tm_impostav_3")) + NTSCDec(dtrTm("tm_impostav_4")) + NTSCDec(dtrTm("tm_impostav_5")) + NTSCDec(dtrTm("tm_impostav_6")) + NTSCDec(dtrTm("tm_impostav_7")) + NTSCDec(dtrTm("tm_impostav_8"))
            ' Collected fraction of the total. With 300 collected and 700 not collected, dPercR is
            ' 0.3. If both are 0 the Decimal division raises DivideByZeroException, which lands in
            ' the Catch.
            dPercR = dImpincassato / (dImpnotincassato + dImpincassato)
            ' The collected share is rounded first and subtracted from the full VAT, so the
            ' remainder absorbs rounding. With dTotiva 220 and dPercR 0.3 the collected share is
            ' 66 and 154 is posted.
            dImporto = ArrDbl(dTotiva - ArrDbl(dTotiva * dPercR, oCldPnfa.TrovaNdec(0)), oCldPnfa.TrovaNdec(0))
            dImpVal = ArrDbl(dTotivav - ArrDbl(dTotivav * dPercR, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta")))), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            strDarave = "A"
            lProggfor = NTSCInt(dtrTm("tm_conto"))
            dImpostaProporz = Nothing
            dImpostaProporzVal = Nothing
            lNumprot = 0
            nNregiva = 0
            strDAritcf = " "
            nCodIva = 0

            'Cerco il conto da contropartita
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtControp)
            If dtControp.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128770975558284000, _
                                 "(4000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|. Conto di 'personalizzazione vendite' IVA da ric. fisc non incassate per prestazioni di servizi inesistente"), True)
                Return False
            End If

            ' Same rule as in ScriviRiga3000: only a target other than tm_conto is rejected when
            ' its an_scaden is "S".
            If lConto <> NTSCInt(dtrTm("tm_conto")) Then
                If dtControp.Rows(0)("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128770937859728000, _
                                     "(4000) Operazione interrotta elaborando il documento |" & _
                                     strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito a partite/scadenze"), True)
                    Return False
                End If

            End If

4000:       bWripn = Wripn(4000, dtrTm, strDatreg, lNumreg, lRiga, lConto, dtControp.Rows(0)("an_partite").ToString, dtControp.Rows(0)("an_scaden").ToString, strFiller1, nCausale, _
                               dImporto, strDarave, nNregiva, strDAritcf, nCodIva, dImpostaProporz, lNumprot, dImpVal, _
                               dImpostaProporzVal, lProggfor, "", "", strAlfpro, lRigaiva)


            If bWripn = False Then
                LogWrite(oApp.Tr(Me, 128770316832482000, _
                                 "(4000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|."), True)
                Return False
            End If

            ' Analytic record type "2" is written only when an_flci is non-blank and bCa2 is set.
            If NTSCStr(dtControp.Rows(0)("an_flci")).Trim() <> "" And bCa2 Then
                'record(2) di contabilità analitica
                If Not WriPriana2(4000, dtrTm, lNumreg, lRiga, "2", 0, Nothing, 0) Then
                    LogWrite(oApp.Tr(Me, 129278281502617187, _
                                 "(4000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                 strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dtControp.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload that forwards with no original document table.
    ''' </summary>
    Public Overridable Function ScriviRiga5000(ByRef dtrTm As DataRow, ByRef dtrControp As DataRow) As Boolean
        Try
            Return ScriviRiga5000(dtrTm, dtrControp, Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Posts one contra line described by dtrControp, using its fields lControp, dImporto, dImpVal,
    ''' dIvaInded, dIvaIndedVal, strDtIniz and strDtFin. The account comes from the contra code, the
    ''' side comes from strDAControp, and the non-deductible VAT is added to the posted amount.
    ''' </summary>
    Public Overridable Function ScriviRiga5000(ByRef dtrTm As DataRow, ByRef dtrControp As DataRow, ByRef dttTmOrig As DataTable) As Boolean

        Dim lConto As Integer = 0
        Dim dImporto As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim strDarave As String = ""

        Dim strDAritcf As String = ""
        Dim lProggfor As Integer = 0
        Dim strFiller1 As String = ""

        Dim dImpostaProporz As Decimal = 0
        Dim dImpostaProporzVal As Decimal = 0

        Dim strConsolidamento As String = " "

        Dim bWripn As Boolean = False

        Dim lRif As Integer = 0
        Dim dtControp As New DataTable

        Dim lNumriga As Integer = 0

        Try
            Dim oColParam As New ArrayList(New Object() {dtrTm, dtrControp, dttTmOrig})
            Dim retValue As Object = Nothing
            ' If a custom implementation handles the call, the possibly replaced ByRef arguments
            ' are copied back and its result is returned instead of running the standard logic.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oColParam, retValue) Then
                dtrTm = oColParam(0)
                dtrControp = oColParam(1)
                dttTmOrig = oColParam(2)
                Return retValue
            End If

            If Not bModuliAcquistati Then
                Return True
            End If

            lRiga += 1

            ' Under the "BNPAPNPA" caller the contra code maps directly to an account; otherwise
            ' it must exist in TABCOVE and its tb_concove column supplies the account.
            If strPrgParent = "BNPAPNPA" Then
                lConto = oCldPnfa.TrovaContoDaCodcontr(strDittaCorrente, NTSCInt(dtrControp("lControp")))
            Else
                oCldPnfa.ValCodiceDb(NTSCInt(dtrControp("lControp")).ToString(), strDittaCorrente, "TABCOVE", "N", "", dtControp, "", "", "")
                If dtControp.Rows.Count = 0 Then
                    LogWrite(oApp.Tr(Me, 128770846127868000, _
                                     "(5000) Operazione interrotta elaborando il documento |" & _
                                     strEstremidoc & "|. E' indicata una contropartita contabile (|" & _
                                     NTSCInt(dtrControp("lControp")).ToString() & "|) non presente nella tabella delle contropartite ditta."), True)
                    Return False
                End If
                lConto = NTSCInt(dtControp.Rows(0)("tb_concove"))
            End If


            ' Empties the TABCOVE lookup so the count check after GetContoPerWripn is not
            ' satisfied by rows left from that lookup.
            dtControp.Clear()

            strFiller1 = " "
            dImporto = ArrDbl(NTSCDec(dtrControp("dImporto")), oCldPnfa.TrovaNdec(0))
            dImpVal = ArrDbl(NTSCDec(dtrControp("dImpVal")), oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            strDarave = strDAControp


            ' The sign flip applies only when bCa is off and there is no non-deductible VAT. For
            ' example, -50 on side "D" is posted as 50 on side "A".
            If dImporto < 0 And Not bCa And NTSCDec(dtrControp("dIvaInded")) = 0 Then
                If strDarave = "D" Then
                    strDarave = "A"
                Else
                    strDarave = "D"
                End If

                dImporto *= -1
                dImpVal *= -1

            End If

            lProggfor = NTSCInt(dtrTm("tm_conto"))
            dImpostaProporz = Nothing
            dImpostaProporzVal = Nothing
            ' This row carries the new protocol number and always clears lRigaiva, unlike the 3000
            ' and 4000 rows.
            lNumprot = lNewnumprot
            nNregiva = 0
            strDAritcf = " "
            nCodIva = 0
            lRigaiva = 0

            'Cerco il conto da contropartita
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dtControp)
            If dtControp.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128770970130140000, _
                                 "(5000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|. Conto di costo/ricavo associato alla contropartita di 'contropartite ditta' |" & _
                                 dtrControp("lControp").ToString() & "| inesistente"), True)

                Return False
            End If

            If lConto <> NTSCInt(dtrTm("tm_conto")) Then
                If dtControp.Rows(0)("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128770970231072000, _
                                     "(5000) Operazione interrotta elaborando il documento |" & _
                                     strEstremidoc & "|. Conto di contropartita |" & lConto & _
                                     "| gestito  a partite/scadenze"), True)
                    Return False
                End If

            End If

            nWriPnTipologia = 1
            bWripnIncassato = False

5000:       bWripn = Wripn(5000, dtrTm, strDatreg, lNumreg, lRiga, lConto, dtControp.Rows(0)("an_partite").ToString, dtControp.Rows(0)("an_scaden").ToString, strFiller1, nCausale, dImporto + NTSCDec(dtrControp("dIvaInded")), strDarave, nNregiva, _
                               strDAritcf, nCodIva, dImpostaProporz, lNumprot, dImpVal + NTSCDec(dtrControp("dIvaIndedVal")), dImpostaProporzVal, lProggfor, NTSCDate(dtrControp("strDtIniz")).ToShortDateString(), NTSCDate(dtrControp("strDtFin")).ToShortDateString(), strAlfpro, lRigaiva)


            If bWripn = False Then
                LogWrite(oApp.Tr(Me, 128772004047680000, _
                                 "(5000) Operazione interrotta elaborando il documento |" & _
                                 strEstremidoc & "|."), True)
                Return False
            End If


            'record(2) di contabilità analitica
            'Costo 
            'Conto che porta la Contabilità Analitica
            If bCa Then
                ' WriPriana receives the amounts and side after any flip, without the
                ' non-deductible VAT added, plus the last row of dttPN; an empty dttPN makes that
                ' index -1 and raises an exception into the Catch.
                If Not WriPriana(dtrTm, lConto, strDarave, dImporto, NTSCInt(dtrControp("lControp")), dImpVal, NTSCDec(dtrControp("dIvaInded")), NTSCDec(dtrControp("dIvaIndedVal")), NTSCDate(dtrControp("strDtIniz")).ToShortDateString(), NTSCDate(dtrControp("strDtFin")).ToShortDateString, False, dttPN.Rows(dttPN.Rows.Count - 1), dttTmOrig) Then
                    LogWrite(oApp.Tr(Me, 128770973280248000, _
                                     "(5000) Operazione interrotta elaborando la contabilità analitica del documento |" & _
                                     strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            If NTSCStr(dtControp.Rows(0)("an_flci")).Trim() <> "" And bCa2 Then
                ' Record type "0" passes the contra row and both non-deductible VAT values, which
                ' the 3000 and 4000 records do not.
                If Not WriPriana2(5000, dtrTm, lNumreg, lRiga, "0", NTSCInt(dtrControp("lControp")), dtrControp, NTSCDec(dtrControp("dIvaInded")), dttTmOrig, NTSCDec(dtrControp("dIvaIndedval"))) Then
                    LogWrite(oApp.Tr(Me, 129278281851572265, _
                                 "(5000) Operazione interrotta elaborando la Contabilità analitica del documento |" & _
                                 strEstremidoc & "|."), True)
                    Return False
                End If
            End If

            ' When bit 256 of the company's module flags is set and the account's an_tipacq is "S"
            ' or "X", only a log message is written; the row already posted is kept and True is
            ' still returned.
            If (ModuliDittaDitt(strDittaCorrente) And 256) <> 0 Then

                If NTSCStr(dtControp.Rows(0)("an_tipacq")) = "S" Or NTSCStr(dtControp.Rows(0)("an_tipacq")) = "X" Then
                    LogWrite(oApp.Tr(Me, 130415243325991672, _
                                     "Registrazione n. |" & lNumreg.ToString & "| del |" & strDatreg & _
                                     "|: nella registrazione è stato acquistato/ceduto un Cespite (|" & _
                                     NTSCStr(dtControp.Rows(0)("an_descr1")) & _
                                     "|): sarà necessario riaprire la registrazione per alimentare l'archivio cespiti. Vedi documento |" & _
                                     strEstremidoc & "|."), True)
                End If
            End If



            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dtControp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the overload that takes an extra Integer, passing -1 for it; all other arguments
    ''' go through unchanged.
    ''' </summary>
    Public Overridable Function ScriviRigaSpeseVarie(ByRef dtrTm As DataRow, ByVal lRigaMsg As Integer, ByVal strDescrErr As String, ByVal strDarave As String, ByVal lConto As Integer, ByVal dImporto As Decimal, ByVal dImpVal As Decimal) As Boolean
        Try
            Return ScriviRigaSpeseVarie(dtrTm, lRigaMsg, strDescrErr, strDarave, lConto, dImporto, dImpVal, -1)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
