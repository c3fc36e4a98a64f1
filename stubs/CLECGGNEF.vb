' Stand-in for the ERP's effects generation entity (CLECGGNEF), which GeneraEffetti hands the
' unsettled bank-receipt due dates of a posted document to.
Public Class CLECGGNEF
    Inherits CLE__BASN

    Public dttAnaz As New DataTable
    Public bParc As Boolean
    Public bModPR As Boolean
    Public bBevepnfa As Boolean
    Public nEscompCorr As Integer
    Public dsPrinModel As DataSet
    Public nCountLog As Integer

    Public Function LeggiDatiDitta(ByVal strDitta As String, ByRef nCausale As Integer, ByRef lConto As Integer) As Boolean
        Throw New NotImplementedException("CLECGGNEF.LeggiDatiDitta: issue 6, Effects and commissions after posting")
    End Function

    Public Function edCausale_Validated(ByVal nCausale As Integer, ByRef strDescr As String, ByRef strErr As String) As Boolean
        Throw New NotImplementedException("CLECGGNEF.edCausale_Validated: issue 6, Effects and commissions after posting")
    End Function

    Public Function edConto_Validated(ByVal lConto As Integer, ByVal strFiller As String, ByRef strErr As String) As Boolean
        Throw New NotImplementedException("CLECGGNEF.edConto_Validated: issue 6, Effects and commissions after posting")
    End Function

    Public Overrides Function LogWrite(ByVal strText As String, ByVal bError As Boolean) As Boolean
        Throw New NotImplementedException("CLECGGNEF.LogWrite: issue 6, Effects and commissions after posting")
    End Function

    Public Function Elabora(ByVal nCausale As Integer, ByVal lConto As Integer, ByVal strDatreg As String, ByVal bFiller1 As Boolean,
                            ByVal dImpMin As Decimal, ByVal strDescr As String, ByVal nBancaDa As Integer, ByVal nBancaA As Integer,
                            ByVal strWhere As String, ByVal nFiller As Integer, ByVal strTipo As String, ByVal bFiller2 As Boolean) As Boolean
        Throw New NotImplementedException("CLECGGNEF.Elabora: issue 6, Effects and commissions after posting")
    End Function

End Class
