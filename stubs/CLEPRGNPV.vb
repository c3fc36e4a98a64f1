' Stand-in for the ERP's commissions generation entity (CLEPRGNPV), which GeneraProvvigioni hands a
' posted document to.
Imports Npgsql

Public Class CLEPRGNPV

    Public Event RemoteEvent(ByVal sender As Object, ByRef e As SOLNONEXEventArgs)

    Public strUsaContoFattDoc As String = "0"
    Public DDTEmessiNoSimulazione As Boolean
    Public bProvvig2 As Boolean
    Public LogError As Boolean
    Public LogFileName As String = ""

    Private oApp As CLE__APP
    Private strDittaCorrente As String = ""
    Private ocldBase As CLD__BASE
    Private bLogAperto As Boolean

    ''' <summary>Takes the application object, the current company and the data access.</summary>
    Public Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As Object, ByRef oCleLbmenu As Object, ByVal strTabella As String,
                         ByVal bFiller1 As Boolean) As Boolean
        oApp = App
        strDittaCorrente = App.Ditta
        ocldBase = New CLD__BASE With {.strDittaCorrente = App.Ditta}
        Return True
    End Function

    ''' <summary>
    ''' The conditions on testmag shared by AggiornaStato and Elabora: the company (@p0), the
    ''' document dates (@p1, @p2), the types whose flags are set (@p3) and every condition of
    ''' strWhere (separated by '§').
    ''' </summary>
    Private Shared Function FiltroDocumenti(ByVal strWhere As String) As String
        Return "testmag.codditt = @p0 AND testmag.tm_datdoc BETWEEN @p1 AND @p2 AND testmag.tm_tipork = ANY(@p3)" &
               String.Concat(strWhere.Split("§"c).Select(Function(s) " AND (" & s & ")"))
    End Function

    ''' <summary>The document types whose flags are set, in the order of the flags.</summary>
    Private Shared Function Tipi(ByVal ParamArray aFlag() As Boolean) As String()
        Dim aTipi() As String = {"A", "D", "E", "N", "C", "F", "S", "P", "B", "£"}
        Return aTipi.Where(Function(s, i) aFlag(i)).ToArray
    End Function

    ''' <summary>
    ''' Updates the state of the stored, unpaid commissions of the documents selected as in Elabora: a
    ''' commission on a due date is matured (pv_impvmat) in full when that due date is settled, else not.
    ''' </summary>
    Public Function AggiornaStato(ByVal strDatDa As String, ByVal strDatA As String, ByVal nAgenteDa As Integer, ByVal nAgenteA As Integer,
                                  ByVal bFatture As Boolean, ByVal bFattDiff As Boolean, ByVal bFattAcc As Boolean, ByVal bNoteCred As Boolean,
                                  ByVal bCorrisp As Boolean, ByVal bFattRicFisc As Boolean, ByVal bFattAccRicFisc As Boolean,
                                  ByVal bRicFisc As Boolean, ByVal bDDT As Boolean, ByVal bNoteAddeb As Boolean, ByVal bFiller1 As Boolean,
                                  ByVal nFiller As Integer, ByVal bFiller2 As Boolean, ByVal strWhere As String) As Boolean
        Try
            ocldBase.Execute("UPDATE provvig SET pv_impvmat = CASE WHEN scaden.sc_flsaldato = 'S' THEN provvig.pv_provv ELSE 0 END FROM scaden, testmag " &
                             "WHERE provvig.codditt = @p0 AND provvig.pv_impvpag = 0 AND provvig.pv_codage BETWEEN @p4 AND @p5 " &
                             "AND scaden.codditt = provvig.codditt AND scaden.sc_conto = provvig.pv_conto AND scaden.sc_annpar = provvig.pv_annpart " &
                             "AND scaden.sc_alfpar = provvig.pv_alfpart AND scaden.sc_numpar = provvig.pv_numpart AND scaden.sc_numrata = provvig.pv_numrat " &
                             "AND testmag.tm_tipork = provvig.pv_tipork AND testmag.tm_anno = provvig.pv_anno AND testmag.tm_serie = provvig.pv_serie " &
                             "AND testmag.tm_numdoc = provvig.pv_numdoc AND " & FiltroDocumenti(strWhere),
                             strDittaCorrente, NTSCDate(strDatDa), NTSCDate(strDatA),
                             Tipi(bFatture, bFattDiff, bFattAcc, bNoteCred, bCorrisp, bFattRicFisc, bFattAccRicFisc, bRicFisc, bDDT, bNoteAddeb),
                             nAgenteDa, nAgenteA)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError))
            RaiseEvent RemoteEvent(Me, New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            Return False
        End Try
    End Function

    ''' <summary>Starts the log strProgramma.log in oApp.Dir (LogFileName) with its title.</summary>
    Public Function LogStart(ByVal strProgramma As String, ByVal strTitolo As String) As Boolean
        Try
            LogFileName = IO.Path.Combine(oApp.Dir, strProgramma & ".log")
            LogError = False
            IO.File.WriteAllText(LogFileName, strTitolo & ": " & Now.ToString & vbCrLf)
            bLogAperto = True
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError))
            RaiseEvent RemoteEvent(Me, New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            Return False
        End Try
    End Function

    ''' <summary>Closes the log when it is open; a second call does nothing.</summary>
    Public Sub LogStop()
        If Not bLogAperto Then Return
        bLogAperto = False
        IO.File.AppendAllText(LogFileName, oApp.Tr(Me, 0, "Fine elaborazione: ") & Now.ToString & vbCrLf)
    End Sub

    ''' <summary>
    ''' Writes again the commissions (PROVVIG, origin strTipo) of the documents of the company dated
    ''' strDatDa-strDatA, of the types whose flags are set, that meet every condition of strWhere (SQL on
    ''' testmag, separated by '§'): for each, its commissions of the agents in nAgenteDa-nAgenteA are
    ''' replaced by one row for its agent (tm_codagen, tm_totprov) and, with bProvvig2, one for its
    ''' second agent (tm_codagen2, tm_totprov2), on the base tm_impprov. An agent missing from TABCAGE
    ''' is logged as an error (LogError) and gets no row. One transaction; False on an error.
    ''' </summary>
    Public Function Elabora(ByVal strDatDa As String, ByVal strDatA As String, ByVal nAgenteDa As Integer, ByVal nAgenteA As Integer,
                            ByVal bFatture As Boolean, ByVal bFattDiff As Boolean, ByVal bFattAcc As Boolean, ByVal bNoteCred As Boolean,
                            ByVal bCorrisp As Boolean, ByVal bFattRicFisc As Boolean, ByVal bFattAccRicFisc As Boolean,
                            ByVal bRicFisc As Boolean, ByVal bDDT As Boolean, ByVal bNoteAddeb As Boolean, ByVal bFiller1 As Boolean,
                            ByVal bFiller2 As Boolean, ByVal nFiller1 As Integer, ByVal strFiller1 As String, ByVal nFiller2 As Integer,
                            ByVal strTipo As String, ByVal bFiller3 As Boolean, ByVal strWhere As String) As Boolean
        Try
            Using oConn As NpgsqlConnection = ocldBase.OpenConnection
                Using oTrans As NpgsqlTransaction = oConn.BeginTransaction
                    Dim dttDoc As DataTable = ocldBase.OpenRecordset(oConn, oTrans, "SELECT testmag.*, COALESCE(tabpaga.tb_tippaga, 0) AS tb_tippaga FROM testmag " &
                                                                     "LEFT JOIN tabpaga ON tabpaga.codditt = testmag.codditt AND tabpaga.tb_codpaga = testmag.tm_codpaga " &
                                                                     "WHERE " & FiltroDocumenti(strWhere),
                                                                     strDittaCorrente, NTSCDate(strDatDa), NTSCDate(strDatA),
                                                                     Tipi(bFatture, bFattDiff, bFattAcc, bNoteCred, bCorrisp, bFattRicFisc, bFattAccRicFisc, bRicFisc, bDDT, bNoteAddeb))
                    For Each dtrTm As DataRow In dttDoc.Rows
                        ocldBase.Execute(oConn, oTrans, "DELETE FROM provvig WHERE codditt = @p0 AND pv_tipork = @p1 AND pv_anno = @p2 AND pv_serie = @p3 " &
                                         "AND pv_numdoc = @p4 AND pv_codage BETWEEN @p5 AND @p6", strDittaCorrente, dtrTm("tm_tipork"), dtrTm("tm_anno"),
                                         dtrTm("tm_serie"), dtrTm("tm_numdoc"), nAgenteDa, nAgenteA)
                        For Each aAgente As Object() In {New Object() {dtrTm("tm_codagen"), dtrTm("tm_totprov")},
                                                         New Object() {If(bProvvig2, dtrTm("tm_codagen2"), 0), dtrTm("tm_totprov2")}}
                            Dim nAgente As Integer = NTSCInt(aAgente(0))
                            If nAgente = 0 OrElse nAgente < nAgenteDa OrElse nAgente > nAgenteA Then Continue For
                            If Not ocldBase.ValCodiceDb(nAgente.ToString, strDittaCorrente, "TABCAGE", "N") Then
                                LogError = True
                                IO.File.AppendAllText(LogFileName, oApp.Tr(Me, 0, "ERRORE: documento |" & NTSCStr(dtrTm("tm_tipork")) & " " &
                                                      NTSCStr(dtrTm("tm_anno")) & "/" & NTSCStr(dtrTm("tm_serie")) & "/" & NTSCStr(dtrTm("tm_numdoc")) &
                                                      "|: agente |" & nAgente.ToString & "| inesistente, provvigioni non generate") & vbCrLf)
                                Continue For
                            End If
                            ocldBase.Execute(oConn, oTrans, "INSERT INTO provvig (codditt, pv_tipork, pv_anno, pv_serie, pv_numdoc, pv_codage, pv_impopv, pv_provv, " &
                                             "pv_datdoc, pv_conto, pv_totfatt, pv_codpaga, pv_totomag, pv_origine, pv_tippaga, pv_annpart, pv_alfpart, pv_numpart) " &
                                             "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17)",
                                             strDittaCorrente, dtrTm("tm_tipork"), dtrTm("tm_anno"), dtrTm("tm_serie"), dtrTm("tm_numdoc"), nAgente,
                                             dtrTm("tm_impprov"), aAgente(1), dtrTm("tm_datdoc"),
                                             If(strUsaContoFattDoc <> "0" AndAlso NTSCInt(dtrTm("tm_contfatt")) <> 0, dtrTm("tm_contfatt"), dtrTm("tm_conto")),
                                             dtrTm("tm_totdoc"), dtrTm("tm_codpaga"), dtrTm("tm_totomag"), strTipo, dtrTm("tb_tippaga"),
                                             dtrTm("tm_annpar"), dtrTm("tm_alfpar"), dtrTm("tm_numpar"))
                        Next
                    Next
                    oTrans.Commit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError))
            RaiseEvent RemoteEvent(Me, New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            Return False
        End Try
    End Function

End Class
