' GeneraEffetti runs effect generation for a posted document through an entity that is loaded by
' name with NTSIstanziaDll. The entity is created, initialised and validated once, then cached in
' oCleGnef together with the causale, account, minimum amount and causale description. Later calls
' skip that setup and only run Elabora on the open schedule rows for the document's party. Events
' the entity raises are forwarded through GestisciEventiEntityGnef. Every failure path sets
' oCleGnef to Nothing, so the next call repeats the whole setup.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN


    ''' <summary>
    ''' Nothing means setup is still pending; once set, it is reused on every later call together
    ''' with the four fields below.
    ''' </summary>
    Public oCleGnef As CLECGGNEF
    ''' <summary>
    ''' nCausaleEff and lContoEff are passed to LeggiDatiDitta and checked for zero right after it;
    ''' if either is zero, setup stops.
    ''' </summary>
    Public nCausaleEff As Integer
    Public lContoEff As Integer
    Public dImpMinEff As Decimal
    Public strDescaucEff As String

    ''' <summary>
    ''' Returns True when there is nothing to do (no PN rows, or no matching schedule rows) and
    ''' after a completed run. It returns False when setup or the START log write fails. dtrTm is
    ''' read only for tm_numdoc in the log message.
    ''' </summary>
    Public Overridable Function GeneraEffetti(ByRef dtrTm As DataRow, ByRef dttPN As DataTable, ByRef dttSC As DataTable, ByVal strEstremidoc As String) As Boolean
        Dim strText As String = ""
        Dim strWhere As String = ""
        Dim objGenericReturn As Object
        Dim strMessage As String
        Dim srLog As System.IO.StreamReader
        Try
            If dttPN.Rows.Count = 0 Then
                Return True
            End If

            'Controllo che siano presenti scadenze da saldare per effetti

            If dttSC.Select("sc_darave = 'D' AND sc_tippaga = 2 AND sc_flsaldato = 'N' AND sc_codincdiff=0").Length = 0 Then
                Return True
            End If

            If oCleGnef Is Nothing Then
                strMessage = ""
                objGenericReturn = Nothing
                If Not CLN__STD.NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BNCGGNEF", "BECGGNEF", _
                                     objGenericReturn, strMessage, False, "", "") Then

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128244110439910996, _
                                "ERRORE in fase di creazione Entity:" & vbCrLf & _
                                "|" & strMessage & "|: " & _
                                "non verrà eseguita la generazione degli effetti")))


                    oCleGnef = Nothing
                    Return False
                Else
                    oCleGnef = objGenericReturn
                    ' The handler is attached before Init, so events raised from Init onward
                    ' already reach this object's listeners.
                    AddHandler oCleGnef.RemoteEvent, AddressOf GestisciEventiEntityGnef
                End If

                If Not oCleGnef.Init(oApp, oScript, oCleComm, "", False, "", "") Then
                    oCleGnef = Nothing
                    Return False
                End If
                oCleGnef.bModPR = (ModuliDittaDitt(strDittaCorrente) And 8) <> 0


                If Not oCleGnef.LeggiDatiDitta(strDittaCorrente, nCausaleEff, lContoEff) Then
                    oCleGnef = Nothing
                    Return False
                End If

                If nCausaleEff = 0 Or lContoEff = 0 Then
                    LogWrite(oApp.Tr(Me, 130397994479442180, _
                                "Generazione effetti: l'operazione non è stata eseguita perchè in personalizzazione CG non sono stati " & _
                                "indicati il conto/controp. effetti e/o la causale di emissione effetti"), True)

                    oCleGnef = Nothing
                    Return False
                End If

                ' Reads only the first row of dttAnaz, and rejects the combination of tb_azprofes
                ' = "S" with bParc off.
                If oCleGnef.dttAnaz.Rows(0).Item("tb_azprofes").ToString = "S" And Not oCleGnef.bParc Then
                    LogWrite(oApp.Tr(Me, 130398749441706586, _
                            "Generazione effetti: Impossibile operare con ditta professionista con giro effetti con chiusura cliente ! " & _
                            "Modificare apposita scelta in dati aggiuntivi contabili della ditta!"), True)

                    oCleGnef = Nothing
                    Return False
                End If

                ' The setting is read as a string with a default of "0" and then converted; a
                ' negative value is raised to zero further down.
                dImpMinEff = NTSCDec(oCldPnfa.GetSettingBus("BSVEPNFA", "OPZIONI", ".", "GnefImMin", "0", " ", "0"))


                If Not oCleGnef.edCausale_Validated(nCausaleEff, strDescaucEff, strText) Then
                    LogWrite(oApp.Tr(Me, 130397995111635636, "Generazione effetti: ") & strText, True)
                    oCleGnef = Nothing
                    Return False
                End If

                If Not oCleGnef.edConto_Validated(lContoEff, "", strText) Then
                    LogWrite(oApp.Tr(Me, 130398749364642008, "Generazione effetti: ") & strText, True)
                    oCleGnef = Nothing
                    Return False
                End If

                oCleGnef.bBevepnfa = True
                oCleGnef.dsPrinModel = New DataSet
                ' Clone copies only the structure of dttPN, so the entity gets an empty table with
                ' matching columns.
                oCleGnef.dsPrinModel.Tables.Add(dttPN.Clone)
            End If

            ' Runs on every call, so a stored value of -5 is used as 0.
            If dImpMinEff < 0 Then
                dImpMinEff = 0
            End If

            ' Refreshed on each call because the cached entity outlives a single document.
            oCleGnef.nEscompCorr = nEscomp
            Dim drMastSc As DataRow = dttSC.Rows(0)
            ' Conditions are separated by §. The party comes from schedule row 0 only: conto 1001,
            ' annpar 2023, alfpar A, numpar 15 yields "...§sc_conto = 1001§sc_annpar =
            ' 2023§sc_alfpar = 'A'§sc_numpar = 15". Only alfpar is quoted through CStrSQL.
            strWhere = "sc_darave = 'D'§sc_tippaga = 2§sc_flsaldato = 'N'§sc_codincdiff=0§sc_conto = " & drMastSc.Item("sc_conto").ToString & _
                                                "§sc_annpar = " & drMastSc.Item("sc_annpar").ToString & _
                                                "§sc_alfpar = " & CStrSQL(drMastSc.Item("sc_alfpar").ToString) & _
                                                "§sc_numpar = " & drMastSc.Item("sc_numpar").ToString
            drMastSc = Nothing

            ' START and STOP bracket the run in the entity's log.
            If Not oCleGnef.LogWrite("START", False) Then
                oCleGnef = Nothing
                Return False
            End If
            ' The date passed is the registration date of the first PN row, formatted as a short
            ' date string. The return value of Elabora is not checked.
            oCleGnef.Elabora(nCausaleEff, lContoEff, _
                                NTSCDate(dttPN.Rows(0).Item("pn_datreg")).ToShortDateString, _
                                    False, dImpMinEff, strDescaucEff, 0, 9999, strWhere, 0, "T", False)

            oCleGnef.LogWrite("STOP", False)

            ' The log file is read from the application directory only when the entity counted
            ' messages. Its whole content is appended to this object's log under the document
            ' number.
            If oCleGnef.nCountLog > 0 Then

                srLog = New System.IO.StreamReader(oApp.Dir & "\BSCGGNEF.log")
                strText = srLog.ReadToEnd
                srLog.Close()
                srLog = Nothing

                LogWrite(oApp.Tr(Me, 130397997625633929, "Generazione effetti per documento num. |" & dtrTm("tm_numdoc").ToString & "|: messaggi dal log elaborativo:") & _
                        vbCrLf & strText, True)
            End If

            Return True

        Catch Err As Exception
            ' The entity is dropped, so the next call sets it up and validates again.
            oCleGnef = Nothing
            ' GestErrorCallThrow chooses between rethrowing the error and raising it as an event
            ' followed by returning False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else

                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))

                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Relays each entity event unchanged to this object's listeners. Errors follow the same
    ''' throw-or-event rule as GeneraEffetti.
    ''' </summary>
    Public Overridable Sub GestisciEventiEntityGnef(sender As Object, ByRef e As NTSEventArgs)
        Try
            ThrowRemoteEvent(e)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else

                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
End Class
