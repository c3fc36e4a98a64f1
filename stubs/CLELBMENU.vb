' Stand-in for the ERP framework's common entity (CLELBMENU) that the host hands to every entity:
' here, the due-date calculation of a payment code.
Public Class CLELBMENU

    Public Class ParamCalcScad
        Public nCodpaga As Integer
        Public strDatrif As String = ""
        Public dTotfat As Decimal
        Public dTotfatval As Decimal
        Public dIva As Decimal
        Public dIvaval As Decimal
        Public dSpese As Decimal
        Public dSpeseval As Decimal
        Public strDatsca() As String = New String(60) {}
        Public dImpsca() As Decimal = New Decimal(60) {}
        Public dImpscaval() As Decimal = New Decimal(60) {}
    End Class

    Public Overridable Function CalcolaScad(ByVal strDitta As String, ByVal nCodpaga As Integer, ByVal strDatrif As String,
                                            ByVal dTotfat As Decimal, ByVal dTotfatval As Decimal, ByVal dIva As Decimal,
                                            ByVal dIvaval As Decimal, ByVal dSpese As Decimal, ByVal dSpeseval As Decimal,
                                            ByRef strDatsca() As String, ByRef dImpsca() As Decimal, ByRef dImpscaval() As Decimal,
                                            ByRef nTippaga() As Integer, ByRef strErr As String, ByVal nValuta As Integer,
                                            ByVal lConto As Integer) As Integer
        Throw New NotImplementedException("CalcolaScad: issue 3, Post documents")
    End Function

End Class
