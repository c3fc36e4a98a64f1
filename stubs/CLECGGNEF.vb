' Stand-in for the ERP's effects generation entity (CLECGGNEF), which GeneraEffetti hands the
' unsettled bank-receipt due dates of a posted document to: it records each effect and posts its
' issue, the registration that moves the amount onto the effects account with a due date there.
Imports Npgsql

Public Class CLECGGNEF
    Inherits CLE__BASN

    Public dttAnaz As New DataTable
    Public bParc As Boolean
    Public bModPR As Boolean
    Public bBevepnfa As Boolean
    Public nEscompCorr As Integer
    Public dsPrinModel As DataSet
    Public nCountLog As Integer
    Private lConclrb As Integer

    ''' <summary>
    ''' The company's data (TABANAZ into dttAnaz), whether it issues effects without closing the
    ''' customer's item (bParc: ANADITAC.ac_effchiucli not S), and from its accounting settings
    ''' (TABPECG row 1) the cause of the effects and their account, and the "Clienti C/RB" account (each
    ''' counterpart or account); 0 when not set.
    ''' </summary>
    Public Function LeggiDatiDitta(ByVal strDitta As String, ByRef nCausale As Integer, ByRef lConto As Integer) As Boolean
        Dim dttAc As New DataTable
        Dim dttPecg As New DataTable
        Try
            ocldBase.ValCodiceDb(strDitta, strDitta, "TABANAZ", "S", "", dttAnaz)
            bParc = Not (ocldBase.ValCodiceDb(strDitta, strDitta, "ANADITAC", "S", "", dttAc) AndAlso NTSCStr(dttAc.Rows(0)("ac_effchiucli")) = "S")
            nCausale = 0
            lConto = 0
            If ocldBase.ValCodiceDb("1", strDitta, "TABPECG", "N", "", dttPecg) Then
                nCausale = NTSCInt(dttPecg.Rows(0)("tb_caueff"))
                lConto = ocldBase.TrovaContoDaContrEConto(strDitta, NTSCInt(dttPecg.Rows(0)("tb_contreff")), NTSCInt(dttPecg.Rows(0)("tb_coneff")))
                lConclrb = ocldBase.TrovaContoDaContrEConto(strDitta, NTSCInt(dttPecg.Rows(0)("tb_conclabpd")), NTSCInt(dttPecg.Rows(0)("tb_conclrb")))
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Whether the cause exists in TABCAUC: its description in strDescr, else the error in strErr.</summary>
    Public Function edCausale_Validated(ByVal nCausale As Integer, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Try
            strErr = ""
            If Not ocldBase.ValCodiceDb(nCausale.ToString, strDittaCorrente, "TABCAUC", "N", strDescr) Then
                strErr = oApp.Tr(Me, 0, "Causale contabile |" & nCausale.ToString & "| inesistente")
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Whether the account exists in ANAGRA, else the error in strErr.</summary>
    Public Function edConto_Validated(ByVal lConto As Integer, ByVal strFiller As String, ByRef strErr As String) As Boolean
        Try
            strErr = ""
            If Not ocldBase.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N") Then
                strErr = oApp.Tr(Me, 0, "Conto |" & lConto.ToString & "| inesistente")
                Return False
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The generation's log, the file oApp.Dir &amp; "\BSCGGNEF.log" that GeneraEffetti reads: "START" empties
    ''' it and zeroes nCountLog, "STOP" closes it, any other text is a message, counted in nCountLog.
    ''' </summary>
    Public Overrides Function LogWrite(ByVal strText As String, ByVal bError As Boolean) As Boolean
        Dim strFile As String = oApp.Dir & "\BSCGGNEF.log"
        Try
            Select Case strText
                Case "START"
                    nCountLog = 0
                    IO.File.WriteAllText(strFile, oApp.Tr(Me, 0, "Inizio generazione effetti: ") & Now.ToString & vbCrLf)
                Case "STOP"
                    IO.File.AppendAllText(strFile, oApp.Tr(Me, 0, "Fine generazione effetti: ") & Now.ToString & vbCrLf)
                Case Else
                    nCountLog += 1
                    IO.File.AppendAllText(strFile, If(bError, oApp.Tr(Me, 0, "ERRORE: "), "") & strText & vbCrLf)
            End Select
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Issues an effect for each due date of the company that meets every condition of strWhere (SQL on
    ''' scaden, separated by '§'), is not issued yet and has its bank in nBancaDa-nBancaA: numbered in
    ''' the year nEscompCorr by the numbering EA of its payment type, recorded in EFFETTI with issue
    ''' date strDatreg, cause nCausale and account lConto, and the due date marked issued (sc_fldis,
    ''' sc_anneff, sc_numeff). The issue is posted: a registration of cause nCausale on strDatreg,
    ''' numbered by LegAggRegcDitt, moves the amount from the customer's account (credit, first row) onto
    ''' lConto (debit, second row), and settles the customer's due date; without the closing of the
    ''' customer's item (bParc) the credit goes on the "Clienti C/RB" account and the customer's due date
    ''' stays open. The due date is copied onto lConto, open and carrying that registration. A due date
    ''' already on lConto has nothing to move. A due date under dImpMin gets a log message instead. One
    ''' transaction; False on an error.
    ''' </summary>
    Public Function Elabora(ByVal nCausale As Integer, ByVal lConto As Integer, ByVal strDatreg As String, ByVal bFiller1 As Boolean,
                            ByVal dImpMin As Decimal, ByVal strDescr As String, ByVal nBancaDa As Integer, ByVal nBancaA As Integer,
                            ByVal strWhere As String, ByVal nFiller As Integer, ByVal strTipo As String, ByVal bFiller2 As Boolean) As Boolean
        Dim strCond As String = String.Join(" AND ", strWhere.Split("§"c).Select(Function(s) "(" & s & ")"))
        Dim lNumeff As Integer
        Dim lNumreg As Integer
        Try
            Using oConn As NpgsqlConnection = ocldBase.OpenConnection
                Using oTrans As NpgsqlTransaction = oConn.BeginTransaction
                    Dim dttSc As DataTable = ocldBase.OpenRecordset(oConn, oTrans, "SELECT * FROM scaden WHERE codditt = @p0 AND sc_fldis <> 'S' " &
                                                                    "AND sc_codbanc BETWEEN @p1 AND @p2 AND " & strCond &
                                                                    " ORDER BY sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_integr, sc_numrata FOR UPDATE",
                                                                    strDittaCorrente, nBancaDa, nBancaA)
                    For Each dtrSc As DataRow In dttSc.Rows
                        If NTSCDec(dtrSc("sc_importo")) < dImpMin Then
                            LogWrite(oApp.Tr(Me, 0, "Scadenza del |" & NTSCDate(dtrSc("sc_datsca")).ToShortDateString & "| partita |" &
                                             NTSCStr(dtrSc("sc_annpar")) & "/" & NTSCStr(dtrSc("sc_alfpar")) & "/" & NTSCStr(dtrSc("sc_numpar")) &
                                             "| rata |" & NTSCStr(dtrSc("sc_numrata")) & "|: importo |" & NTSCDec(dtrSc("sc_importo")).ToString(oApp.FormatImporti) &
                                             "| inferiore al minimo |" & dImpMin.ToString(oApp.FormatImporti) & "|, effetto non emesso"), False)
                            Continue For
                        End If
                        lNumeff = NTSCInt(ocldBase.OpenRecordset(oConn, oTrans, "INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) " &
                                                                 "VALUES (@p0, 'EA', @p1, @p2, 1) ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numcodl) " &
                                                                 "DO UPDATE SET tb_numprog = tabnuma.tb_numprog + 1 RETURNING tb_numprog",
                                                                 strDittaCorrente, NTSCStr(dtrSc("sc_tippaga")), nEscompCorr).Rows(0)("tb_numprog"))
                        ocldBase.Execute(oConn, oTrans, "INSERT INTO effetti (codditt, ef_anno, ef_tippaga, ef_numeff, ef_datemis, ef_causale, ef_conto, " &
                                         "ef_importo, ef_datsca, ef_contocli, ef_annpar, ef_alfpar, ef_numpar, ef_integr, ef_numrata) " &
                                         "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                                         strDittaCorrente, nEscompCorr, dtrSc("sc_tippaga"), lNumeff, NTSCDate(strDatreg), nCausale, lConto,
                                         dtrSc("sc_importo"), dtrSc("sc_datsca"), dtrSc("sc_conto"), dtrSc("sc_annpar"), dtrSc("sc_alfpar"),
                                         dtrSc("sc_numpar"), dtrSc("sc_integr"), dtrSc("sc_numrata"))
                        lNumreg = 0
                        If NTSCInt(dtrSc("sc_conto")) <> lConto Then
                            lNumreg = ocldBase.LegAggRegcDitt(strDittaCorrente, strDatreg)
                            For Each aRiga As Object() In {New Object() {1, If(bParc, lConclrb, NTSCInt(dtrSc("sc_conto"))), "A", 0D, dtrSc("sc_importo")},
                                                           New Object() {2, lConto, "D", dtrSc("sc_importo"), 0D}}
                                ocldBase.Execute(oConn, oTrans, "INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_darave, pn_importo, pn_dare, " &
                                                 "pn_avere, pn_causale, pn_descauc, pn_annpar, pn_alfpar, pn_numpar, pn_integr, pn_escomp) " &
                                                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)",
                                                 strDittaCorrente, NTSCDate(strDatreg), lNumreg, aRiga(0), aRiga(1), aRiga(2), dtrSc("sc_importo"), aRiga(3),
                                                 aRiga(4), nCausale, strDescr, dtrSc("sc_annpar"), dtrSc("sc_alfpar"), dtrSc("sc_numpar"), dtrSc("sc_integr"), nEscompCorr)
                            Next
                            Dim dicScEff As Dictionary(Of String, Object) = dttSc.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) dtrSc(c))
                            dicScEff("sc_conto") = lConto : dicScEff("sc_controp") = dtrSc("sc_conto") : dicScEff("sc_datreg") = NTSCDate(strDatreg)
                            dicScEff("sc_numreg") = lNumreg : dicScEff("sc_causale") = nCausale : dicScEff("sc_fldis") = "S"
                            dicScEff("sc_anneff") = nEscompCorr : dicScEff("sc_numeff") = lNumeff
                            ocldBase.Execute(oConn, oTrans, "INSERT INTO scaden (" & String.Join(", ", dicScEff.Keys) & ") VALUES (" &
                                             String.Join(", ", dicScEff.Keys.Select(Function(k, i) "@p" & i.ToString)) & ")", dicScEff.Values.ToArray)
                        End If
                        ' Issued; with the closing of the customer's item, settled by the registration too.
                        ocldBase.Execute(oConn, oTrans, "UPDATE scaden SET sc_fldis = 'S', sc_anneff = @p6, sc_numeff = @p7" &
                                         If(lNumreg <> 0 And Not bParc, ", sc_flsaldato = 'S', sc_dtsaldato = @p9, sc_rgsaldato = @p10", "") & " WHERE codditt = @p0 " &
                                         "AND sc_conto = @p1 AND sc_annpar = @p2 AND sc_alfpar = @p3 AND sc_numpar = @p4 AND sc_integr = @p5 AND sc_numrata = @p8",
                                         strDittaCorrente, dtrSc("sc_conto"), dtrSc("sc_annpar"), dtrSc("sc_alfpar"), dtrSc("sc_numpar"),
                                         dtrSc("sc_integr"), nEscompCorr, lNumeff, dtrSc("sc_numrata"), NTSCDate(strDatreg), lNumreg)
                    Next
                    oTrans.Commit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

End Class
