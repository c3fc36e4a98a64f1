' The data layer's read of the commissions already stored for a document (GeneraProvvigioni).
Partial Public Class CLDVEPNFA
    Inherits CLD__BASE

    ''' <summary>The stored commission rows of a document (PROVVIG) with the commission type of their
    ''' agent (TABCAGE.tb_tippro, blank for an unknown agent), in order of origin, agent and instalment.</summary>
    Public Overridable Function GetProvvigDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttOut As DataTable) As Boolean
        dttOut = OpenRecordset("SELECT p.*, COALESCE(c.tb_tippro, ' ') AS tb_tippro FROM provvig p " &
                               "LEFT JOIN tabcage c ON c.codditt = p.codditt AND c.tb_codcage = p.pv_codage " &
                               "WHERE p.codditt = @p0 AND p.pv_tipork = @p1 AND p.pv_anno = @p2 AND p.pv_serie = @p3 AND p.pv_numdoc = @p4 " &
                               "ORDER BY p.pv_origine, p.pv_codage, p.pv_numrat", strDitta, strTipork, nAnno, strSerie, lNumdoc)
        Return True
    End Function

End Class
