' Regenerates the commission records for one document and deletes the accounting entries of cash
' movements. GeneraProvvigioni creates the shared commission engine oCleGnpv on first use. It then
' loads the commission rows already stored for the document and compares them with the document
' header. If they agree, it keeps them. Otherwise it refuses when any row is paid, or reruns the
' engine narrowed to that single document. EliminaRegistrazioniMovimentiCassa walks the cash
' closures in the selected date range and deletes the entries of their movements.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports System.Web
Imports System.IO
Imports System.Text.RegularExpressions.Regex

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN
    '-------------------------------------------
    '-- segue codice per gestione agenti
    '-------------------------------------------
    Public strUsaContoFattDoc As String

    ''' <summary>
    ''' Commission engine shared by every call on this object. It is created and configured only
    ''' when it is Nothing, and set back to Nothing when creation, Init or a later exception fails,
    ''' so the next call builds it again.
    ''' </summary>
    Public oCleGnpv As CLEPRGNPV

    ''' <summary>
    ''' Returns True when the stored commissions already match the document, or when regeneration
    ''' completed. Returns False when regeneration is refused or a step fails. dttPN is not used
    ''' here, and dttSC is only searched for instalments. A tm_tipork of "B" returns True without
    ''' work unless DDTEmessiNoSimulazione is set.
    ''' </summary>
    Public Overridable Function GeneraProvvigioni(ByRef dtrTm As DataRow, ByRef dttPN As DataTable, ByRef dttSC As DataTable, ByVal strEstremidoc As String) As Boolean


        ' Holds the commission rows already recorded for the document, filled by GetProvvigDoc and
        ' cleared in Finally.
        Dim oDttEvasPnfa As New DataTable '* 09/09/2019
        ' Scratch table used only to read the current company row while the engine is being set
        ' up.
        Dim dttPnfa As New DataTable
        Dim j As Integer
        Dim strMessage As String = ""

        Dim strAgentiCoinvolti As String = ""
        Dim intCodAge1 As Integer = 0
        Dim intCodAge2 As Integer = 0
        Dim blnEliminaProverg As Boolean = False

        ' Sum of pv_impopv for the first agent only; it is later compared with tm_impprov.
        Dim decImpopvAge1 As Decimal = 0
        ' Commission totals per agent; all rows not belonging to the first agent accumulate into
        ' the second-agent total.
        Dim decProvvigAge1 As Decimal = 0

        Dim decProvvigAge2 As Decimal = 0

        Dim strWhere As String = ""

        Dim ArrDr() As DataRow
        Dim dtrRow As DataRow
        Dim objReader As System.IO.StreamReader

        Try
            ' Setup runs once per engine instance: load the DLL, hook events, Init, then copy the
            ' options onto the engine.
            If oCleGnpv Is Nothing Then
                Dim oObj As Object = Nothing
                ' On load failure the message is raised as a remote event rather than thrown, and
                ' the method returns False.
                If CLN__STD.SOLNONEXIstanziaDll(oApp.ServerDir, oApp.NetDir, "BNPRGNPV", "BEPRGNPV", oObj, strMessage, False) = False Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 130398749578661699, "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & strMessage & "|: non verrà eseguito l'aggiornamento dell'archivio provvigioni")))
                    oCleGnpv = Nothing
                    Return False
                Else
                    oCleGnpv = CType(oObj, CLEPRGNPV)
                    ' Hooked before Init so that messages raised during Init also reach this
                    ' object's listeners.
                    AddHandler oCleGnpv.RemoteEvent, AddressOf GestisciEventiEntityGnpv
                    If oCleGnpv.Init(oApp, oScript, oCleComm, "", False) = False Then
                        oCleGnpv = Nothing
                        Return False
                    End If

                    'gestione opzioni gnpv 
                    oCleGnpv.strUsaContoFattDoc = oCldPnfa.GetSettingBus("BSPRGNPV", "OPZIONI", ".", "UsaContoFattDoc", "0", " ", "0")
                    ' Both options are read from settings only when the engine is created, so
                    ' changing them takes effect only after the engine is recreated.
                    oCleGnpv.DDTEmessiNoSimulazione = oCldPnfa.GetSettingBus("BSPRGNPV", "OPZIONI", ".", "DDTEmessiNoSimulazione", "0", " ", "0")

                    oCldPnfa.ValCodiceDb(strDittaCorrente, strDittaCorrente, "ANADITAC", "S", "", dttPnfa)
                    ' Reads the company flag from the first returned row; only the value "S" turns
                    ' bProvvig2 on.
                    oCleGnpv.bProvvig2 = CLN__STD.NTSCStr(dttPnfa.Rows(0).Item("ac_provvig2")) = "S"

                    dttPnfa.Clear()

                End If
            End If

            '------------------------------------
            '- Verifica se documento NON emesso
            '------------------------------------
            If oCleGnpv.DDTEmessiNoSimulazione = False And CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "B" Then
                'puo accadere se documento evaso in data successiva 
                'al range degli evasi, ma documento non emesso
                Return True
            End If

            '------------------------------------------------------
            '- 09/09/2019
            '- Ricava le provvigioni da contabilizzare per il doc.
            '------------------------------------------------------\
            If oCldPnfa.GetProvvigDoc(strDittaCorrente, CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")), NTSCInt(dtrTm.Item("tm_anno")), CLN__STD.NTSCStr(dtrTm.Item("tm_serie")), NTSCInt(dtrTm.Item("tm_numdoc")), oDttEvasPnfa) = False Then
                ' A failed read of the existing commissions stops the whole operation before
                ' anything is changed.
                Return False
            End If

            ' With no stored rows, the comparison and paid/matured checks are skipped and the
            ' method goes straight to regeneration.
            If oDttEvasPnfa.Rows.Count > 0 Then 'Solo se ho trovato evas dal doc di incursione

                ' The agent on the first stored row is agent 1, whatever order the rows come in.
                intCodAge1 = CLN__STD.NTSCInt(oDttEvasPnfa.Rows(0).Item("pv_codage"))
                '----------------------------------------------------------------------
                '- verifico che agenti coinvolti siano uno o due
                '- sommatoria di importi su cui è stata calcolata la provvigione
                '- alla fine saranno confrontati con il totale del documento
                '----------------------------------------------------------------------
                For Each dtrRow In oDttEvasPnfa.Rows
                    If CLN__STD.NTSCInt(dtrRow.Item("pv_codage")) = intCodAge1 Then
                        decImpopvAge1 += CLN__STD.NTSCDec(dtrRow.Item("pv_impopv"))
                        decProvvigAge1 += CLN__STD.NTSCDec(dtrRow.Item("pv_provv"))
                    Else
                        decProvvigAge2 += CLN__STD.NTSCDec(dtrRow.Item("pv_provv"))
                    End If
                    ' Tracks a second distinct agent; a third aborts. Example: rows for agents 5,
                    ' 7, 5, 9 give agent 1 = 5 and agent 2 = 7, then 9 triggers the log and return
                    ' False.
                    If NTSCInt(dtrRow.Item("pv_codage")) <> intCodAge1 Then
                        If intCodAge2 = 0 Then
                            intCodAge2 = CLN__STD.NTSCInt(dtrRow.Item("pv_codage"))
                        Else
                            If CLN__STD.NTSCInt(dtrRow.Item("pv_codage")) <> intCodAge2 Then
                                LogWrite(oApp.Tr(Me, 130398074357136013, "Aggiornamento archivio provvigioni: per il documento |" & strEstremidoc & "| nell'archivio provvigioni sono presenti più di 2 agenti. Rielaborazione provvigioni non eseguita."), True)
                                Return False
                            End If
                        End If
                    End If
                Next
                '--------------------------------------------------
                '- estremizzazione provvigione documento testata
                '- 05/04/19
                '- Ricavo provv. doc. per totale testata
                '--------------------------------------------------\
                '- 09/10/24 - se totale testata coincide con totale evasioni
                '--------------------------------------------------------------
                '- per gestire arrotondamenti al centesimo 
                '- esempio provvigione in % calcolata su documento 9.991,95 €
                '- viene provigionato per intero e di se per se:
                '- pv_impogen  = 9.991,95
                '- pv_provv    = 299,76
                '- tm_impprov  = 9.991,94  
                '- tm_totprov  =   299,76
                '- estremizzarre al centesumo, in simulazione non è stata estremizzata
                '-----------------------------------------------------------\
                blnEliminaProverg = False
                ' And binds tighter than Or, so the agent test accepts the pair in either header
                ' slot. The first stored row must also match the date, account, document total,
                ' payment code and tm_totomag. The agent-1 base must be within 0.02 of tm_impprov.
                ' In the example above, 9,991.95 against 9,991.94 differs by 0.01, so it passes.
                If (CLN__STD.NTSCInt(dtrTm.Item("tm_codagen")) = intCodAge1 And CLN__STD.NTSCInt(dtrTm.Item("tm_codagen2")) = intCodAge2 Or _
                    CLN__STD.NTSCInt(dtrTm.Item("tm_codagen")) = intCodAge2 And CLN__STD.NTSCInt(dtrTm.Item("tm_codagen2")) = intCodAge1) And _
                    CLN__STD.NTSCDate(oDttEvasPnfa.Rows(0).Item("pv_datdoc")) = CLN__STD.NTSCDate(dtrTm.Item("tm_datdoc")) And _
                    CLN__STD.NTSCInt(oDttEvasPnfa.Rows(0).Item("pv_conto")) = CLN__STD.NTSCInt(dtrTm.Item("tm_conto")) And _
                    CLN__STD.NTSCDec(oDttEvasPnfa.Rows(0).Item("pv_totfatt")) = CLN__STD.NTSCDec(dtrTm.Item("tm_totdoc")) And _
                    CLN__STD.NTSCInt(oDttEvasPnfa.Rows(0).Item("pv_codpaga")) = CLN__STD.NTSCInt(dtrTm.Item("tm_codpaga")) And _
                    CLN__STD.NTSCDec(oDttEvasPnfa.Rows(0).Item("pv_totomag")) = CLN__STD.NTSCDec(dtrTm.Item("tm_totomag")) And _
                    Math.Abs(decImpopvAge1 - CLN__STD.NTSCDec(dtrTm.Item("tm_impprov"))) <= 0.02 Then
                    ' The first branch whose header slot holds a non-zero agent decides which
                    ' total is compared: tm_totprov for the first agent slot, tm_totprov2 for the
                    ' second.
                    If CLN__STD.NTSCInt(dtrTm.Item("tm_codagen")) = intCodAge1 And intCodAge1 <> 0 Then
                        ' The same 0.02 tolerance absorbs cent rounding; for example, 299.76
                        ' against 299.76 sets the flag.
                        If Math.Abs(decProvvigAge1 - CLN__STD.NTSCDec(dtrTm.Item("tm_totprov"))) <= 0.02 Then
                            blnEliminaProverg = True
                        End If
                    ElseIf CLN__STD.NTSCInt(dtrTm.Item("tm_codagen2")) = intCodAge1 And intCodAge1 <> 0 Then
                        If Math.Abs(decProvvigAge1 - CLN__STD.NTSCDec(dtrTm.Item("tm_totprov2"))) <= 0.02 Then
                            blnEliminaProverg = True
                        End If
                    ElseIf CLN__STD.NTSCInt(dtrTm.Item("tm_codagen")) = intCodAge2 And intCodAge2 <> 0 Then
                        If Math.Abs(decProvvigAge2 - CLN__STD.NTSCDec(dtrTm.Item("tm_totprov"))) <= 0.02 Then
                            blnEliminaProverg = True
                        End If
                    ElseIf CLN__STD.NTSCInt(dtrTm.Item("tm_codagen2")) = intCodAge2 And intCodAge2 <> 0 Then
                        If Math.Abs(decProvvigAge2 - CLN__STD.NTSCDec(dtrTm.Item("tm_totprov2"))) <= 0.02 Then
                            blnEliminaProverg = True
                        End If
                    End If
                End If

                ' Even after a full header match, one manual-origin row with pv_tippaga 1 or 2 and
                ' tb_tippro 'I' cancels the skip and forces regeneration.
                If blnEliminaProverg Then
                    '- 07/03/19 - JOB 7265
                    '- se esiste una banca diversa da RB il docvuento NON ha le cHiuse
                    '- e quindi NON ha senso controllare lo scadenziario
                    If oDttEvasPnfa.Select("pv_origine = 'M' AND pv_tippaga IN (1, 2) AND tb_tippro = 'I'").Length > 0 Then
                        blnEliminaProverg = False
                    End If
                End If

                '- JOB 7265
                '- verifica Scadenziario
                If blnEliminaProverg Then
                    ' Every row with origin 'T' must find an instalment in dttSC with the same
                    ' account, part year, alpha, number, instalment number, due date and amount;
                    ' the first miss forces regeneration.
                    ArrDr = oDttEvasPnfa.Select("pv_origine = 'T'")
                    For j = 0 To ArrDr.Length - 1
                        dtrRow = ArrDr(j)
                        If dttSC.Select("sc_conto = " & CLN__STD.NTSCInt(dtrRow.Item("pv_conto")) & _
                                        " AND sc_annpar = " & CLN__STD.NTSCInt(dtrRow.Item("pv_annpart")) & _
                                        " AND sc_alfpar = " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrRow.Item("pv_alfpart"))) & _
                                        " AND sc_numpar = " & CLN__STD.NTSCInt(dtrRow.Item("pv_numpart")) & _
                                        " AND sc_numrata = " & CLN__STD.NTSCInt(dtrRow.Item("pv_numrat")) & _
                                        " AND sc_datsca = " & CLN__STD.CDataSQL(CLN__STD.NTSCDate(dtrRow.Item("pv_datscad"))) & _
                                        " AND sc_importo = " & CLN__STD.CDblSQL(CLN__STD.NTSCDec(dtrRow.Item("pv_impscad")))).Length = 0 Then
                            blnEliminaProverg = False
                            Exit For
                        End If
                    Next
                End If

                ' Everything matched, so the stored commissions are kept untouched and no
                ' regeneration takes place.
                If blnEliminaProverg Then '35605
                    Return True
                End If

                '-------------------------------------------------------------------------------
                '- verifico che non ci siano provvigioni già pagate
                '-------------------------------------------------------------------------------
                If oDttEvasPnfa.Select("pv_impvpag > 0").Length > 0 Then
                    strAgentiCoinvolti = intCodAge1.ToString
                    If intCodAge2 <> 0 Then
                        strAgentiCoinvolti += ", " & intCodAge2.ToString
                    End If
                    LogWrite(oApp.Tr(Me, 130398071266990175, "Aggiornamento archivio provvigioni: per il documento |" & strEstremidoc & "| alcune provvigioni risultano PAGATE per l'agente/i |" & strAgentiCoinvolti & "|. Rielaborazione provvigioni non eseguita."), True)
                    Return False
                End If
                '-------------------------------------------------------------------------------
                '- verifico che non ci siano provvigioni già maturate
                '-------------------------------------------------------------------------------
                If oDttEvasPnfa.Select("pv_impvmat > 0").Length > 0 Then
                    strAgentiCoinvolti = intCodAge1.ToString
                    If intCodAge2 <> 0 Then
                        strAgentiCoinvolti += ", " & intCodAge2.ToString
                    End If
                    LogWrite(oApp.Tr(Me, 130398071068725138, "Aggiornamento archivio provvigioni: per il documento |" & strEstremidoc & "| alcune provvigioni risultano MATURATE per l'agente/i |" & strAgentiCoinvolti & "|. Al termine dell'elaborazione rilanciare l'elaborazione del maturato."), True)
                End If
            End If
            '-----------------------------------------------
            '- simulazione provvigioni solo relativamente
            '- al documento di movimento magazzino preso
            '- in determinazione
            '-----------------------------------------------
            strWhere = "testmag.tm_tipork = " + CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")))
            ' The key conditions of the single document are joined with "§" and passed as the same
            ' strWhere to both AggiornaStato and Elabora.
            strWhere += "§" + "testmag.tm_anno = " + CLN__STD.NTSCStr(dtrTm.Item("tm_anno"))
            strWhere += "§" + "testmag.tm_serie = " + CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrTm.Item("tm_serie")))
            strWhere += "§" + "testmag.tm_numdoc = " + CLN__STD.NTSCStr(dtrTm.Item("tm_numdoc"))
            ' The date bounds span 1900 to 2099 and the numeric bounds are 0 to 9999. Of the
            ' document-type flags, only the one equal to tm_tipork is True.
            If oCleGnpv.AggiornaStato(CLN__STD.NTSCDate(CLN__STD.IntSetDate("01/01/1900")).ToShortDateString, CLN__STD.NTSCDate(CLN__STD.IntSetDate("31/12/2099")).ToShortDateString, 0, 9999, _
                                      CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "A", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "D", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "E", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "N", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "C", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "F", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "S", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "P", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "B", _
                                      NTSCStr(dtrTm.Item("tm_tipork")) = "£", _
                                      True, 0, True, strWhere) = False Then
                Return False
            End If

            ' LogStart must come before Elabora so the engine's messages are collected; a failure
            ' here returns False, and Finally still calls LogStop.
            If oCleGnpv.LogStart("BNPRGNPV", "Generazione delle Provvigioni") = False Then
                Return False
            End If
            If oCleGnpv.Elabora(CLN__STD.NTSCDate(CLN__STD.IntSetDate("01/01/1900")).ToShortDateString, CLN__STD.NTSCDate(CLN__STD.IntSetDate("31/12/2099")).ToShortDateString, 0, 9999, _
                                CLN__STD.NTSCStr(dtrTm.Item("tm_tipork")) = "A", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "D", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "E", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "N", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "C", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "F", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "S", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "P", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "B", _
                                NTSCStr(dtrTm.Item("tm_tipork")) = "£", _
                                True, True, 0, "", 0, "M", False, strWhere) = False Then
                Return False
            End If
            ' Stopping the log closes it before LogError is checked and the log file is read back.
            oCleGnpv.LogStop()

            If oCleGnpv.LogError = True Then
                ' The whole engine log is read and copied into this object's log, labelled with
                ' the document number.
                objReader = New System.IO.StreamReader(oCleGnpv.LogFileName)
                strMessage = objReader.ReadToEnd
                objReader.Close()
                objReader = Nothing
                LogWrite(oApp.Tr(Me, 130398670475969989, "Generazione provvigioni per documento num. |" & dtrTm.Item("tm_numdoc").ToString & "|: messaggi dal log elaborativo:") & vbCrLf & strMessage, True)
            End If

            Return True
        Catch ex As Exception
            ' The engine is dropped, its log stopped first, so the next call sets it up again.
            If Not oCleGnpv Is Nothing Then oCleGnpv.LogStop()
            oCleGnpv = Nothing
            ' GestErrorCallThrow chooses between rethrowing a wrapped exception and raising it as
            ' an event; in the event case execution falls through to Return False.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "",
                                                 oApp.InfoError))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "",
                                                 oApp.InfoError)))
            End If
        Finally
            ' Runs on every exit, including early returns between LogStart and LogStop, so the
            ' engine log is never left open; on the success path LogStop runs a second time here.
            If Not oCleGnpv Is Nothing Then
                oCleGnpv.LogStop()
            End If
            ' Only the local tables are cleared; the engine and its settings are kept for the next
            ' document.
            dttPnfa.Clear()
            oDttEvasPnfa.Clear()
        End Try
        ' Reached only after an exception that was reported as an event instead of rethrown.
        Return False
    End Function
    ''' <summary>
    ''' Target of the handler added when the engine is created; it forwards each engine event to
    ''' this object's own listeners.
    ''' </summary>
    Public Overridable Sub GestisciEventiEntityGnpv(ByVal sender As Object, ByRef e As SOLNONEXEventArgs)
        Try
            ' Failures while forwarding are reported with the same throw-or-event rule as the
            ' other methods.
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "",
                                                 oApp.InfoError))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "",
                                                 oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Elimina le registrazioni contabili di movimenti di cassa
    ''' </summary>
    Public Overridable Function EliminaRegistrazioniMovimentiCassa() As Boolean
        Try
            Dim dtrRowChCa As DataRow

            ' Cash closures are looked up by company and by the strDatdocDa to strDatdocA range;
            ' an empty result deletes nothing and still returns True.
            Dim dttChCaDaEliminare As DataTable = oCldPnfa.TrovaChiusureDiCassa(strDittaCorrente, strDatdocDa, strDatdocA)
            ' Each closure's movements are looked up, and their entries deleted, one closure at a
            ' time.
            For Each dtrRowChCa In dttChCaDaEliminare.Rows
                'creo dttMovCa prima della chiamata perchè i file sono già stati cancellati
                oCldPnfa.EliminaRegistrazioniMovimentiCassa(strDittaCorrente, oCldPnfa.TrovaMovimentiDiCassa(dtrRowChCa, True))
            Next

            ' Returns True once every closure has been processed; any exception stops the loop
            ' partway and is reported below.
            Return True
        Catch ex As Exception
            ' The same throw-or-event rule applies; when an event is raised, the function ends
            ' without an explicit return value.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "",
                                                 oApp.InfoError))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "",
                                                 oApp.InfoError)))
            End If
        End Try
    End Function
End Class
