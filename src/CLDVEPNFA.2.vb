' The data layer of this module: the analytic links, movement details and journal reads behind the licence check.
Partial Public Class CLDVEPNFA
    Inherits CLD__BASE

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

    Public Overridable Function GetDettaglioControp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable, ByVal bGestDatecomp As Boolean) As Boolean
        Throw New NotImplementedException("GetDettaglioControp: issue 3, Post documents")
    End Function

    Public Overridable Function GetDettaglioContropRagg(ByVal strDitta As String, ByVal nDtttm As Integer, ByRef dttTmOrig As DataTable, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException("GetDettaglioContropRagg: issue 3, Post documents")
    End Function

    Public Overridable Function AggSottocontiIvaInded(ByVal strDitta As String, ByRef dttControp As DataTable) As Boolean
        Throw New NotImplementedException("AggSottocontiIvaInded: issue 3, Post documents")
    End Function

End Class
