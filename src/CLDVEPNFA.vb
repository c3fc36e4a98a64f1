' The data layer of this module: the reads and writes of posting documents into accounting.
Partial Public Class CLDVEPNFA
    Inherits CLD__BASE

    ''' <summary>The counterpart code of a payment code on a cash register (REPCPAGA), 0 if none.</summary>
    Public Overridable Function GetContropFromRepcpaga(ByVal strDitta As String, ByVal strCodrepc As String, ByVal lCodpaga As Integer) As Integer
        Dim dttRepc As DataTable = OpenRecordset("SELECT rp_controp FROM repcpaga WHERE codditt = @p0 AND rp_codrepc = @p1 AND rp_codpaga = @p2",
                                                 strDitta, strCodrepc, lCodpaga)
        If dttRepc.Rows.Count = 0 Then Return 0
        Return NTSCInt(dttRepc.Rows(0)("rp_controp"))
    End Function

    ''' <summary>Whether the company issues effects with the closing of the customer's item (ANADITAC).</summary>
    Public Overridable Function DittaConEmissioneEffettiChiusuraCliente(ByVal strDitta As String) As Boolean
        Dim dttAc As DataTable = OpenRecordset("SELECT ac_effchiucli FROM anaditac WHERE codditt = @p0", strDitta)
        Return dttAc.Rows.Count > 0 AndAlso NTSCStr(dttAc.Rows(0)("ac_effchiucli")) = "S"
    End Function

    ''' <summary>The company's additional parcel data (ANADITPA).</summary>
    Public Overridable Function GetAnaditpa(ByVal strDitta As String, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT * FROM anaditpa WHERE codditt = @p0", strDitta)
        Return True
    End Function

    ''' <summary>Every row of the company in a table, in a DataTable named as the table.</summary>
    Public Overridable Function GetTabella(ByVal strDitta As String, ByVal strTabella As String) As DataTable
        If Not Text.RegularExpressions.Regex.IsMatch(strTabella, "^[A-Za-z][A-Za-z0-9_]*$") Then Throw New ArgumentException(strTabella)
        Dim dttOut As DataTable = OpenRecordset("SELECT * FROM " & strTabella.ToLower & " WHERE codditt = @p0", strDitta)
        dttOut.TableName = strTabella
        Return dttOut
    End Function

    Public Overridable Function GetDocumentiDaContab(ByVal strDitta As String, ByVal strTipork As String, ByVal strTipoSel As String, ByVal nAnno As Integer, ByVal strDatdocDa As String, ByVal strDatdocA As String, ByVal strSerieDa As String, ByVal strSerieA As String, ByVal lNumdocDa As Integer, ByVal lNumdocA As Integer, ByVal bRielab As Boolean, ByVal nTipobf As Integer, ByRef dttDoc As DataTable, ByVal bBnrepnco As Boolean) As Boolean
        Throw New NotImplementedException("GetDocumentiDaContab: issue 3, Post documents")
    End Function

    Public Overridable Function GetDocumentiDaContabParcelle(ByVal strDitta As String, ByVal strTipork As String, ByVal strUsaContoFattDoc As String, ByVal nAnno As Integer, ByVal strDatdocDa As String, ByVal strDatdocA As String, ByVal strSerieDa As String, ByVal strSerieA As String, ByVal lNumdocDa As Integer, ByVal lNumdocA As Integer, ByVal bRielab As Boolean, ByVal nTipobf As Integer, ByRef dttDoc As DataTable) As Boolean
        Throw New NotImplementedException("GetDocumentiDaContabParcelle: issue 4, Re-posting, grouped receipts and parcels")
    End Function

    Public Overridable Function TestNewDoc(ByVal strDitta As String, ByVal lConto As Integer, ByVal bInt As Boolean, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer) As Boolean
        Throw New NotImplementedException("TestNewDoc: issue 3, Post documents")
    End Function

    Public Overridable Function GetNumregivaFromTabnuma(ByVal strDitta As String, ByVal strTiponuma As String, ByVal strSerie As String, ByVal nAnno As Integer, ByRef nNumregiva As Integer, ByRef strTregiva As String) As Boolean
        Throw New NotImplementedException("GetNumregivaFromTabnuma: issue 3, Post documents")
    End Function

    Public Overridable Function GetTabduriTabatti(ByVal strDitta As String, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByVal nAnno As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetTabduriTabatti: issue 3, Post documents")
    End Function

    Public Overridable Function GetSerieFromTabnuma(ByVal strDitta As String, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByVal nAnno As Integer, ByRef strSerie As String) As Boolean
        Throw New NotImplementedException("GetSerieFromTabnuma: issue 3, Post documents")
    End Function

    Public Overridable Function GetAlfproFromTabnuma(ByVal strDitta As String, ByVal strTiponuma As String, ByVal strSerie As String, ByVal nAnno As Integer) As String
        Throw New NotImplementedException("GetAlfproFromTabnuma: issue 3, Post documents")
    End Function

    Public Overridable Function CheckCausaleSplitPaymentFromTpbf(ByVal strDitta As String, ByVal nTipobf As Integer) As Boolean
        Throw New NotImplementedException("CheckCausaleSplitPaymentFromTpbf: issue 3, Post documents")
    End Function

    Public Overridable Function ImpostaTiposeqrid(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAbi As Integer, ByVal strIdMandato As String) As String
        Throw New NotImplementedException("ImpostaTiposeqrid: issue 3, Post documents")
    End Function

    Public Overridable Function DescrizioneScadenza(ByVal strDitta As String, ByVal nCoddest As Integer, ByVal lConto As Integer) As String
        Throw New NotImplementedException("DescrizioneScadenza: issue 3, Post documents")
    End Function

    Public Overridable Function GetRifribaFromClibanc(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAbi As Integer, ByVal nCab As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetRifribaFromClibanc: issue 3, Post documents")
    End Function

    Public Overridable Function GetScadenFattura(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal bSoloAperte As Boolean, ByVal strInteg As String, ByVal nValuta As Integer, ByRef dttOut As DataTable, Optional ByVal strDatreg As String = "", Optional ByVal lNumreg As Integer = 0, Optional ByVal nNumrata As Integer = 0) As Boolean
        Throw New NotImplementedException("GetScadenFattura: issue 3, Post documents")
    End Function

    Public Overridable Function GetScadenFromDDTsFattDiffEm(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strInteg As String, ByVal nValuta As Integer, ByVal strUsaContoFattDoc As String, ByVal bUsaContoFatt As Boolean) As Boolean
        Throw New NotImplementedException("GetScadenFromDDTsFattDiffEm: issue 3, Post documents")
    End Function

    Public Overridable Function GetDdtPerStornoAcconti(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetDdtPerStornoAcconti: issue 3, Post documents")
    End Function

    Public Overridable Function GetDettaglioControp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable, ByVal bGestDatecomp As Boolean) As Boolean
        Throw New NotImplementedException("GetDettaglioControp: issue 3, Post documents")
    End Function

    Public Overridable Function GetDettaglioContropRagg(ByVal strDitta As String, ByVal nDtttm As Integer, ByRef dttTmOrig As DataTable, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetDettaglioContropRagg: issue 3, Post documents")
    End Function

    Public Overridable Function AggSottocontiIvaInded(ByVal strDitta As String, ByRef dttControp As DataTable) As Boolean
        Throw New NotImplementedException("AggSottocontiIvaInded: issue 3, Post documents")
    End Function

    Public Overridable Function GetContoCassaRepcpaga(ByVal strDitta As String, ByVal strCodrepc As String) As Integer
        Throw New NotImplementedException("GetContoCassaRepcpaga: issue 3, Post documents")
    End Function

    Public Overridable Function CreaFatturaFigurativa(ByVal strDitta As String, ByVal strDatreg As String, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByVal lContoiva As Integer, ByVal nCausale As Integer, ByVal lContoCf As Integer, ByRef dtrTm As DataRow, ByRef bOk As Boolean) As Boolean
        Throw New NotImplementedException("CreaFatturaFigurativa: issue 3, Post documents")
    End Function

    Public Overridable Function InvalidaLiqIVA(ByVal strDitta As String, ByVal strData As String, ByVal oTrans As Object) As Boolean
        Throw New NotImplementedException("InvalidaLiqIVA: issue 3, Post documents")
    End Function

    Public Overridable Function GetContoPerWripn(ByVal strDitta As String, ByVal lConto As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetContoPerWripn: issue 3, Post documents")
    End Function

    Public Overridable Function EsisteBudget(ByVal strDitta As String, ByVal strTipo As String, ByVal lConto As Integer, ByVal nCena As Integer, ByVal strFami As String, ByVal nComm As Integer, ByVal strSubc As String, ByVal nEscomp As Integer, ByRef bTestBudget As Boolean) As Boolean
        Throw New NotImplementedException("EsisteBudget: issue 3, Post documents")
    End Function

    Public Overridable Function GetScadenNumMaxRata(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal strInteg As String) As Integer
        Throw New NotImplementedException("GetScadenNumMaxRata: issue 3, Post documents")
    End Function

    Public Overridable Function GetMaxCodivaMovmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Integer
        Throw New NotImplementedException("GetMaxCodivaMovmag: issue 3, Post documents")
    End Function

    Public Overridable Function GetAccontiPerDifferenzeDiCambio(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetAccontiPerDifferenzeDiCambio: issue 3, Post documents")
    End Function

    Public Overridable Function GetPrinotFromPartita(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByRef dsOut As DataSet) As Boolean
        Throw New NotImplementedException("GetPrinotFromPartita: issue 3, Post documents")
    End Function

    Public Overridable Function RitornaAcFlciDitt(ByVal strDitta As String, ByVal lConto As Integer) As String
        Throw New NotImplementedException("RitornaAcFlciDitt: issue 3, Post documents")
    End Function

    Public Overridable Function GetFirstAnalinkFromContoCG(ByVal strDitta As String, ByVal lConto As Integer) As Integer
        Throw New NotImplementedException("GetFirstAnalinkFromContoCG: issue 3, Post documents")
    End Function

    Public Overridable Function GetContoCaDaContoCGFromTabcove(ByVal strDitta As String, ByVal lConto As Integer) As Integer
        Throw New NotImplementedException("GetContoCaDaContoCGFromTabcove: issue 3, Post documents")
    End Function

    Public Overridable Function GetMovmagCA2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nCodcove As Integer, ByVal strDtIniz As String, ByVal strDtFin As String, ByRef dttOut As DataTable, ByVal strRaggr As String, ByVal nDtttm As Integer, ByRef dttTmOrig As DataTable, ByVal bRaggruppaCorr As Boolean) As Boolean
        Throw New NotImplementedException("GetMovmagCA2: issue 3, Post documents")
    End Function

    Public Overridable Function TestrielabAndRielab(ByVal strDitta As String, ByRef dtrTm As DataRow, ByVal lConto As Integer, ByVal strScaden As String, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal bInt As Boolean, ByVal bGestStanziamenti As Boolean, ByRef lContoOld As Integer, ByRef nAnnparOld As Integer, ByRef strAlfparOld As String, ByRef lNumparOld As Integer, ByRef strErr As String, ByVal bContIncDDT As Boolean, ByVal bGiroEffettiNoChisCli As Boolean, ByVal bProfes As Boolean) As Integer
        Throw New NotImplementedException("TestrielabAndRielab: issue 4, Re-posting, grouped receipts and parcels")
    End Function

    Public Overridable Function RielabGetNumpro2FromPrinot(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strTregiva As String, ByVal nNumregiva As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("RielabGetNumpro2FromPrinot: issue 4, Re-posting, grouped receipts and parcels")
    End Function

    Public Overridable Function GetRegPrinot(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByVal strInteg As String, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetRegPrinot: issue 4, Re-posting, grouped receipts and parcels")
    End Function

    Public Overridable Function TrovaChiusureDiCassa(ByVal strDitta As String, ByVal strDatDa As String, ByVal strDatA As String) As DataTable
        Throw New NotImplementedException("TrovaChiusureDiCassa: issue 5, Delete the postings of cash movements")
    End Function

    Public Overridable Function TrovaMovimentiDiCassa(ByVal dtrChiusura As DataRow, ByVal bFiller As Boolean) As DataTable
        Throw New NotImplementedException("TrovaMovimentiDiCassa: issue 5, Delete the postings of cash movements")
    End Function

    Public Overridable Function EliminaRegistrazioniMovimentiCassa(ByVal strDitta As String, ByVal dttMovimenti As DataTable) As Boolean
        Throw New NotImplementedException("EliminaRegistrazioniMovimentiCassa: issue 5, Delete the postings of cash movements")
    End Function

    Public Overridable Function GetProvvigDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetProvvigDoc: issue 6, Effects and commissions after posting")
    End Function

    ''' <summary>Saves in one transaction what a document produced: journal, VAT, due-date and analytic rows,
    ''' the document's posting marks and the protocol numbering it took.</summary>
    Public Overridable Function CreaRegistrazione(ByVal strDitta As String, ByRef dttPN As DataTable, ByRef dttMO As DataTable, ByRef dttSC As DataTable,
                                                  ByRef dttCA As DataTable, ByVal strDatreg As String, ByRef dtrTm As DataRow, ByVal strInteg As String,
                                                  ByVal strDatregEf As String, ByVal lNumregEf As Integer, ByVal strDatregIn As String, ByVal lNumregIn As Integer,
                                                  ByVal strDatregOm As String, ByVal lNumregOm As Integer, ByVal bGestStanziamenti As Boolean,
                                                  ByVal lContoOld As Integer, ByVal nAnnparOld As Integer, ByVal strAlfparOld As String, ByVal lNumparOld As Integer,
                                                  ByVal bStornoStanz As Boolean, ByVal lNumregStanziamenti As Integer, ByVal nCauststanz As Integer,
                                                  ByVal strStornoStanz As String, ByRef strErr As String, ByVal nAnnoDoc As Integer, ByVal strAlfdoc As String,
                                                  ByVal lNumdoc As Integer, ByVal bAggProt As Boolean, ByVal strKeyProt As String, ByVal lNumprotNuma As Integer,
                                                  ByVal bAggProt2 As Boolean, ByVal strKeyProt2 As String, ByVal lNumprotNuma2 As Integer,
                                                  ByVal strTipoNumdoc As String, ByRef dttCA2 As DataTable, ByVal bCa2 As Boolean, ByRef dttCorr As DataTable,
                                                  ByVal bProfes As Boolean, ByVal strFattRevCharge As String, ByRef dttScadSald As DataTable,
                                                  ByVal bGiroEffettiNoChisCli As Boolean, ByVal lConEff As Integer, ByVal bModuloCollegaMgDi As Boolean,
                                                  ByVal bCollega_MG_DI As Boolean, ByRef dsCove As DataSet, ByVal nAggControp As Integer,
                                                  ByVal bRevChargeNumdocDaPartita As Boolean) As Boolean
        Throw New NotImplementedException("CreaRegistrazione: issue 3, Post documents")
    End Function

End Class
