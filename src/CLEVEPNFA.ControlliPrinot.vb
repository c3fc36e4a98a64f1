' Checks and adjusts the journal rows held in dttPN and the due-date rows in dttSC that the class
' builds while posting a document. GeneraStornoStanziamenti can reserve a registration number in
' lNumregStanziamenti, and CheckIvaDiffNostaStornoFt fills the IED fields from the referenced
' invoice. PrinotOk then reads the lNumreg fields to find the registrations whose balance it
' checks, so those fields must be set before it runs. AggiornaPrinotScaden copies the document
' reference into descriptions, and the WriPriana2 overloads route writing to a customization hook
' or to the full overload. On an exception, each method either rethrows it as NTSException or
' raises a remote event and returns False, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_DEInizializzaConnessione
Imports SytaVan.CLN_SQLServers
Imports SytaVan.RemBDLite

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

#Region "Dichiarazioni"
    'Gestione Database

    Public bRiferimFattureinCG As Boolean
    ''' <summary>
    ''' Comma-delimited list of document type codes. AggiornaPrinotScaden searches it for
    ''' ",&lt;tm_tipork&gt;,", so the list needs a comma at both ends; with ",A,F," type F matches,
    ''' and "A,F" never matches its last code.
    ''' </summary>
    Public strRiferimInDescr As String
    Public bGestStanziamenti As Boolean 'Gestione stanziamenti per fatture differite

    ''' <summary>
    ''' A value of 0 means no registration of this kind was generated. PrinotOk leaves zero numbers
    ''' out of its filter, and if all four are zero it returns True without checking anything.
    ''' </summary>
    Public lNumregFatt As Integer 'Riferimento a lNumreg della registrazione delle fatture simulate del cliente
    Public lNumregOmaggi As Integer 'Riferimento a lNumreg della registrazione degli omaggi simulati del cliente
    Public lNumregIncasso As Integer 'Riferimento a lNumreg della registrazione degli incassi
    Public lNumregStanziamenti As Integer 'Riferimento a lNumreg della registrazione degli storni stanziamenti special order per fatture differite

    ''' <summary>
    ''' Validated against TABCAUC in GeneraStornoStanziamenti. A value of 0 there only logs a
    ''' warning and skips the reversal; it does not make the posting fail.
    ''' </summary>
    Public nCauststanz As Integer 'causale dello storno stanziamenti per fatture differite

    'Iva differita a storno fattura
    Public strIEDDatreg As String
    ''' <summary>
    ''' Set together with strIEDDatreg and nIEDRigareg from the first row of the invoice
    ''' registration. This happens only when CheckIvaDiffNostaStornoFt gets past all its checks; on
    ''' failure they keep their previous values.
    ''' </summary>
    Public lIEDNumreg As Integer
    Public nIEDRigareg As Integer
#End Region

    ''' <summary>
    ''' Returns True when every registration generated for the current document balances, and False
    ''' after logging a formatted listing for each one that does not.
    ''' </summary>
    Public Overridable Function PrinotOk() As Boolean
        Dim bRit As Boolean
        Dim dttGroupBy As New DataTable
        Dim rsGB() As DataRow = Nothing
        Dim rsRig() As DataRow = Nothing
        Dim i As Integer = 0
        Dim y As Integer = 0
        Dim strFilt As String = ""
        Dim strErr As String = ""

        Dim oGroupBy As New CLEGROUPBY

        rsGB = Nothing
        rsRig = Nothing
        Try

            y = 0
            i = 0


            bRit = True
            strErr = ""


            ' Builds an OR filter over the non-zero registration numbers, one clause per number,
            ' each ending in " OR ".
            If lNumregFatt <> 0 Then
                strFilt = strFilt & "pn_numreg = " & lNumregFatt & " OR "
            End If

            If lNumregIncasso <> 0 Then
                strFilt = strFilt & "pn_numreg = " & lNumregIncasso & " OR "
            End If

            If lNumregOmaggi <> 0 Then
                strFilt = strFilt & "pn_numreg = " & lNumregOmaggi & " OR "
            End If

            If lNumregStanziamenti <> 0 Then
                strFilt = strFilt & "pn_numreg = " & lNumregStanziamenti & " OR "
            End If

            If strFilt.Length > 0 Then
                ' Removes the trailing " OR " (4 characters). With lNumregFatt 12 and
                ' lNumregIncasso 15, "pn_numreg = 12 OR pn_numreg = 15 OR " becomes "pn_numreg =
                ' 12 OR pn_numreg = 15".
                strFilt = strFilt.Substring(0, strFilt.Length - 4)
            End If

            If strFilt = "" Then
                PrinotOk = True
                Exit Function
            End If

            '----------------------------------------
            'Groupby Pinota
            '----------------------------------------
            oGroupBy.NTSGroupBy(dttPN, dttGroupBy, "pn_numreg, sum(pn_importo) as xx_importo", strFilt, "pn_numreg")

            ' The signed pn_importo values of a balanced registration sum to zero. Any group with
            ' a non-zero total is therefore unbalanced, and that total is the difference reported
            ' below.
            rsGB = dttGroupBy.Select("xx_importo <> 0")

            ' The loop does not stop at the first unbalanced registration. Each one is logged with
            ' its own listing, and the result stays False once any is found.
            For y = 0 To rsGB.Length - 1
                strErr = oApp.Tr(Me, 128775465712626000, "Il documento |" & strEstremidoc & "| ha generato una registrazione squadrata. Il documento non verrà contabilizzato." & vbCrLf & _
                                     "La registrazione avrebbe dovuto avere i seguenti dati: " & vbCrLf & _
                                     "DATA/NUMERO REG     CAUSALE       CONTO              DARE          AVERE   DESCRIZIONE" & vbCrLf & _
                                     "---------------------------------------------------------------------------------------------------------") & vbCrLf
                ' Lists every row of the unbalanced registration in pn_riga order, not just the
                ' grouped total.
                rsRig = dttPN.Select("pn_numreg = " & rsGB(y)("pn_numreg").ToString, "pn_riga")

                For i = 0 To rsRig.Length - 1
                    ' strFilt is passed to ValCodiceDb here and then printed in the DESCRIZIONE
                    ' column. Its text was padded to 30 characters and cut to 30 so the columns
                    ' line up. The filter itself is no longer needed once the grouped rows have
                    ' been selected.
                    oCldPnfa.ValCodiceDb(rsRig(i)("pn_conto").ToString(), strDittaCorrente, "ANAGRA", "N", strFilt, Nothing, "", "", "")
                    ' Builds fixed-width columns with PadLeft so the rows line up under the
                    ' header. Amounts are formatted with the application's amount format.
                    strErr = strErr & strDatreg & rsRig(i)("pn_numreg").ToString.PadLeft(9) & _
                                               "     " & rsRig(i)("pn_causale").ToString.PadLeft(4) & _
                                               "     " & rsRig(i)("pn_conto").ToString.PadLeft(9) & _
                                               NTSCDec(rsRig(i)("pn_dare")).ToString(oApp.FormatImporti).PadLeft(15) & _
                                               NTSCDec(rsRig(i)("pn_avere")).ToString(oApp.FormatImporti).PadLeft(15) & _
                                               "   " & _
                                               strFilt.PadRight(30).Substring(0, 30) & vbCrLf
                Next
                strErr = strErr & oApp.Tr(Me, 129869218035666070, "Differenza: ") & NTSCDec(rsGB(y)("xx_importo")).ToString(oApp.FormatImporti) & vbCrLf


                ' The second argument to LogWrite marks the message as an error entry. The
                ' document is reported as not posted.
                LogWrite(strErr, True)
                bRit = False
            Next

            'Return messaggio
            PrinotOk = bRit

        Catch ex As Exception
            ' In the non-throwing branch the function is left unassigned, so the caller gets
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs even on an early exit or an exception, so the grouping table never keeps rows
            ' into the next call.
            dttGroupBy.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Writes the document reference tm_riferim into the description of the due-date journal rows
    ''' and of every row in dttSC. It returns True when it does nothing as well.
    ''' </summary>
    Public Overridable Function AggiornaPrinotScaden(ByRef dtrTm As DataRow) As Boolean
        '*******************************************************************************
        'Data la riga dtrTm col movimento totale, si aggiornano le descrizioni
        'delle righe di prima nota con scadenza e delle scadenze
        'con il riferimento del documento
        '
        'IN:
        'dtrTm ---> Record di tab.TM
        '*******************************************************************************

        Dim rsPN() As DataRow = Nothing
        Dim nRiga As Integer = 0

        Try

            ' Without a reference there is nothing to write, and this counts as success.
            If NTSCStr(dtrTm("tm_riferim")) = "" Then
                AggiornaPrinotScaden = True
                Exit Function
            End If

            ' Continues only if references are posted to accounting in general, or if this
            ' document type is in the comma list.
            If (Not bRiferimFattureinCG) And (Not strRiferimInDescr.Contains("," & NTSCStr(dtrTm("tm_tipork")) & ",")) Then
                AggiornaPrinotScaden = True
                Exit Function
            End If


            ' Only journal rows flagged as carrying a due date receive the reference; other
            ' journal rows keep their descriptions.
            rsPN = dttPN.Select("pn_scadenz = 'S'")
            For nRiga = 0 To rsPN.Length - 1
                rsPN(nRiga)("pn_descr") = NTSCStr(dtrTm("tm_riferim"))
            Next

            For nRiga = 0 To dttSC.Rows.Count - 1
                ' Due-date descriptions are cut to 40 characters, while the journal description
                ' above gets the full reference.
                dttSC.Rows(nRiga)("sc_descr") = Left(NTSCStr(dtrTm("tm_riferim")), 40)
            Next

            AggiornaPrinotScaden = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' Decides whether a reversal entry for special-order accruals is needed for a delivery-note
    ''' type document. If so, it sets bDaStornare and reserves the registration number. A return of
    ''' False means only that the lookup of original documents failed.
    ''' </summary>
    Public Overridable Function GeneraStornoStanziamenti(ByRef dtrTm As DataRow, ByRef bDaStornare As Boolean, _
                                                         ByRef strCausaleStornoStanz As String) As Boolean
        '*******************************************************************************
        'Esegue delle operazioni preliminari alla generazione dello storno stanziamenti
        'special order.
        'bDaStornare: flag che indica se è necessario generare il movimento CG di storno dello stanziamento special order.
        '*******************************************************************************
        Dim dttDocOrig As New DataTable
        Dim dttCauststanz As New DataTable

        Try

            ' Reset first, so every early exit below leaves the caller with no reversal to
            ' generate.
            bDaStornare = False

            If bGestStanziamenti = False Then
                GeneraStornoStanziamenti = True
                Exit Function
            End If

            ' Only the type codes D, K, £ and ( go further. Every other type returns True with
            ' bDaStornare False.
            If ((Not dtrTm("tm_tipork").ToString = "D") And (Not dtrTm("tm_tipork").ToString = "K") And (Not dtrTm("tm_tipork").ToString = "£") And (Not dtrTm("tm_tipork").ToString = "(")) Then
                'Non è un DDT
                GeneraStornoStanziamenti = True
                Exit Function
            End If

            'Vedi se il ddt è a storno di fatture/note di accredito/incassi/omaggi contenuti nel documento corrente
            '---------------------------------------------------------------------------------------
            If oCldPnfa.GetDdtPerStornoAcconti(strDittaCorrente, dtrTm("tm_tipork").ToString, NTSCInt(dtrTm("tm_anno")), _
                                               dtrTm("tm_serie").ToString, NTSCInt(dtrTm("tm_numdoc")), dttDocOrig) = False Then
                ' The lookup of original documents failed. This is the only case in which the
                ' method reports failure.
                GeneraStornoStanziamenti = False
                Exit Function
            End If

            ' No invoices, credit notes, collections or free-goods documents are linked to this
            ' delivery note, so there is nothing to reverse.
            If dttDocOrig.Rows.Count = 0 Then
                GeneraStornoStanziamenti = True
                Exit Function
            End If
            '---------------------------------------------------------------------------------------

            'Controlla che sia stata indicata la causale storno stanziamenti special order
            '---------------------------------------------------------------------------------------
            If nCauststanz = 0 Then
                LogWrite(oApp.Tr(Me, 128774638587124000, "Attenzione!Non è stato indicata una causale storno stanziamenti valida in 'Personalizzazione Contabilità'." & _
                            "Generazione della registrazione di storno stanziamenti non possibile."), True)
                GeneraStornoStanziamenti = True
                Exit Function
            End If

            ' Checks the reason code against the TABCAUC table; its description is returned in
            ' strCausaleStornoStanz for the caller. An empty result table means the code does not
            ' exist.
            oCldPnfa.ValCodiceDb(nCauststanz.ToString, strDittaCorrente, "TABCAUC", "N", strCausaleStornoStanz, dttCauststanz, "", "", "")

            If dttCauststanz.Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 128774640088156000, "Attenzione!Non è stato indicata una causale storno stanziamenti valida in 'Personalizzazione Contabilità'." & _
                            "Generazione della registrazione di storno stanziamenti non possibile."), True)
                GeneraStornoStanziamenti = True
                Exit Function
            End If

            dttCauststanz.Clear()
            '---------------------------------------------------------------------------------------

            bDaStornare = True
            ' Reserves a new registration number for the company on strDatreg. From now on
            ' PrinotOk includes this registration in its balance check.
            lNumregStanziamenti = oCldPnfa.LegAggRegcDitt(strDittaCorrente, strDatreg)

            GeneraStornoStanziamenti = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' The temporary tables are emptied whether the method returns normally or through the
            ' catch.
            dttDocOrig.Clear()
            dttCauststanz.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Checks that a deferred-VAT credit note which reverses an invoice is consistent with that
    ''' invoice. On success it stores the invoice registration references in the IED fields.
    ''' </summary>
    Public Overridable Function CheckIvaDiffNostaStornoFt(ByRef dtrTm As DataRow) As Boolean
        '*******************************************************************************
        'Controlli sulle note di accredito "a storno fattura" che hanno già l'imponibile e 
        'IVA indetraibile inseriti in un precedente documento.
        'Tab. TM ---------------> tm_codiva_1 = Cod.IVA giusto
        '                        tm_imposta_1 = IVA indetraibile differita
        '        -----------------------------------------------------------------
        'IN:
        '        dtrTm --> Cursore alla riga di tab.TM
        'OUT:
        '        ritorna true se la ricerca della fattura e la ricerca del cod.IVA va bene 
        '                 false: se qualche problema

        Dim i As Int32 = 0
        Dim bRic As Boolean 'Indica se è stato trovato il codice Iva della nota di accredito nella scrittura contabile della fattura. Se non è stato trovato e
        'se sulla nota di accredito sono gestite aliquote iva differite non si effettua l'aggionamento della scrittura contabile.
        Dim dstPrinot As New DataSet
        Dim rsMoviva() As DataRow

        Dim rowX As DataRow

        bRic = True

        Try

            'Controlli preliminari prima di cercare la fattura
            '------------------------------------------------------
            If NTSCInt(dtrTm("tm_numpar")) = 0 Or NTSCInt(dtrTm("tm_annpar")) = 0 Then
                LogWrite(oApp.Tr(Me, 130633016180126426, "Non possono essere contabilizzate 'note di accredito Iva differita a storno fattura'" & _
                            " se sulla nota di accredito non è stata indicata la fattura da stornare (estremi partita)" & vbCrLf & _
                            "Vedi documento |" & strEstremidoc & "|."), True)
                CheckIvaDiffNostaStornoFt = False
                Exit Function
            End If

            ' Only a single due date is allowed, with nothing paid and no footer discount. Any
            ' non-zero second instalment, payment or discount rejects the document.
            If NTSCDec(dtrTm("tm_impsca_2")) <> 0 Or NTSCDec(dtrTm("tm_pagato")) <> 0 Or NTSCDec(dtrTm("tm_pagato2")) <> 0 Or NTSCDec(dtrTm("tm_abbuono")) <> 0 Then
                LogWrite(oApp.Tr(Me, 130633017822455663, "Non possono essere contabilizzate 'note di accredito Iva differita a storno fattura'" & _
                            " aventi numero di scadenze superiori ad una o un importo pagato diverso da 0 o con abbuoni di piede diversi da 0." & vbCrLf & _
                            "Vedi documento |" & strEstremidoc & "|."), True)
                CheckIvaDiffNostaStornoFt = False
                Exit Function
            End If


            ' Loads the invoice registration by its account and partita into dstPrinot. The code
            ' below reads three tables from it: PRINOT, SALDO and MOVIVA.
            If Not oCldPnfa.GetPrinotFromPartita(strDittaCorrente, NTSCInt(dtrTm("tm_conto")), _
                                                 NTSCInt(dtrTm("tm_annpar")), NTSCStr(dtrTm("tm_alfpar")), _
                                                 NTSCInt(dtrTm("tm_numpar")), dstPrinot) Then
                'APRIRE PRINOT DALLA PARTITA
                CheckIvaDiffNostaStornoFt = False
                Exit Function
            End If

            If dstPrinot.Tables("PRINOT").Rows.Count = 0 Then
                LogWrite(oApp.Tr(Me, 130633026209589558, "Nota di accredito Iva differita a storno fattura:" & _
                            " Dalla partita indicata sulla nota di accredito non è stato possibile ottenere la registrazione contabile della fattura." & vbCrLf & _
                            "Vedi documento |" & strEstremidoc & "|."), True)

                CheckIvaDiffNostaStornoFt = False
                Exit Function
            End If


            ' The credit note may not exceed the invoice's outstanding balance, whatever its sign.
            ' With tm_totdoc 100 and xx_saldo -80, 100 > 80 and the document is rejected.
            If NTSCDec(dtrTm("tm_totdoc")) > Abs(NTSCDec(dstPrinot.Tables("SALDO").Rows(0)("xx_saldo"))) Then
                LogWrite(oApp.Tr(Me, 130633036431058029, "Nota di accredito Iva differita a storno fattura:" & _
                            " Il residuo da incassare/pagare della fattura è inferiore al totale nota di accredito." & vbCrLf & _
                            "Vedi documento |" & strEstremidoc & "|."), True)

                CheckIvaDiffNostaStornoFt = False
                Exit Function
            End If
            '------------------------------------------------------

            For i = 1 To 8

                If NTSCInt(dtrTm("tm_codiva_" & i.ToString)) <> 0 And NTSCDec(dtrTm("tm_imposta_" & i.ToString)) <> 0 Then
                    'Cerca il codice Iva nella registrazione della fattura. L'aggionamento della registrazione della fattura avrà successo solo se provoca
                    'in essa il giunggiro delle scadenze
                    bRic = False

                    ' Only VAT movement rows with a non-zero rate are searched, so a matching code
                    ' on a zero-rate row does not count as found.
                    rsMoviva = dstPrinot.Tables("MOVIVA").Select("mi_aliqiva <> 0")

                    Dim i1 As Integer = 0

                    While i1 < rsMoviva.Length

                        rowX = rsMoviva(i1)

                        If NTSCInt(dtrTm("tm_codiva_" & i.ToString)) = NTSCInt(rowX("mi_codiva")) Then
                            bRic = True
                            Exit While
                        End If

                        i1 = i1 + 1

                    End While

                    ' Fails at the first code not found in the invoice. Later slots are not
                    ' checked.
                    If bRic = False Then
                        LogWrite(oApp.Tr(Me, 130633041917203916, "Nota di accredito Iva differita a storno fattura:" & _
                                    " Nella nota di accredito è stato utilizzato un cod. IVA (|" & NTSCStr(dtrTm("tm_codiva_" & i.ToString)) & _
                                    "|) non presente in fattura." & vbCrLf & _
                                    "Vedi documento |" & strEstremidoc & "|."), True)

                        CheckIvaDiffNostaStornoFt = False
                        Exit Function
                    End If

                End If
            Next

            'Legge i dati della scrittura contabile
            strIEDDatreg = NTSCDate(dstPrinot.Tables("PRINOT").Rows(0)("pn_ieddatregr")).ToShortDateString
            lIEDNumreg = NTSCInt(dstPrinot.Tables("PRINOT").Rows(0)("pn_iednumregr"))
            nIEDRigareg = NTSCInt(dstPrinot.Tables("PRINOT").Rows(0)("pn_iedrigaregr"))

            CheckIvaDiffNostaStornoFt = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' Removes the loaded tables from the dataset whether the checks passed, failed or
            ' raised an exception.
            dstPrinot.Tables.Clear()

        End Try

    End Function

    ' ***********************************************************************************************
    '   Scrive una riga di prinota ANALITICA liberamente senza calcoli
    ' ----------------------------------------------------------
    '   IN:
    '      lNumreg  = Numero registrazione
    '      nRigaCG  = Numerazione progressivo SC e PN
    '      strTipo  = Stringa rappresentativa dominio
    '                 (OC,OS,KP,O2,O3 etc...)
    '                 Se 'PA' significa che il pagamento e' stato saltato
    '      nCodcove = Se <>0 forza il conto di vendita e ritorna >0 questo valore
    '      nCodcove = Se =0 non forza lascia che prendi il suo valore
    '
    ' --------------------------------------------------------------------------------------------

    Public Overridable Function WriPriana2(ByVal nRigaChiamante As Integer, ByRef dtrTm As DataRow, _
                               ByVal lNumreg As Int32, ByVal nRigaCG As Integer, ByVal strTipo As String, _
                               ByVal nCodcove As Int32, ByRef dtrControp As DataRow, _
                               ByVal dIvaInded As Decimal) As Boolean

        Try

            ' Delegates to the overload that takes the original-document table and a trailing
            ' integer, passing Nothing and 0.
            WriPriana2 = WriPriana2(nRigaChiamante, dtrTm, lNumreg, nRigaCG, strTipo, nCodcove, dtrControp, dIvaInded, Nothing, 0)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    Public Overridable Function WriPriana2(ByVal nRigaChiamante As Integer, ByRef dtrTm As DataRow, _
                               ByVal lNumreg As Int32, ByVal nRigaCG As Integer, ByVal strTipo As String, _
                               ByVal nCodcove As Int32, ByRef dtrControp As DataRow, _
                               ByVal dIvaInded As Decimal, ByRef dttTmOrig As DataTable) As Boolean
        Try
            Dim oRet As Object = Nothing

            ' The arguments are packed into a list so the customization check can pass them to an
            ' alternative implementation. Their order must match the parameter order, because
            ' items 1, 6 and 8 are read back by position.
            Dim oParams As New ArrayList(New Object() {nRigaChiamante, dtrTm, lNumreg, nRigaCG, strTipo, nCodcove, dtrControp, dIvaInded, dttTmOrig})

            ' When a customized implementation handles the call, its result replaces the standard
            ' path. The ByRef arguments are copied back from the list so that its changes reach
            ' the caller.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, oParams, oRet) Then

                dtrTm = oParams.Item(1)
                dtrControp = oParams.Item(6)
                dttTmOrig = oParams.Item(8)

                Return CType(oRet, Boolean)
            End If

            ' The standard path delegates to the full overload, with 0 as the last argument.
            Return WriPriana2(nRigaChiamante, dtrTm, lNumreg, nRigaCG, strTipo, nCodcove, dtrControp, dIvaInded, dttTmOrig, 0)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Function

End Class
