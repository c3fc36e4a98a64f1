' Stand-in for the ERP framework's base of data layers (CLD__BASE): the PostgreSQL connection named by
' the environment variable SYTAVAN_DB and the generic reads and writes that every module's data layer
' inherits (codes, currencies, settings, counterparts, numbering, conversions).
Imports Npgsql

Public Class CLD__BASE

    ''' <summary>The company whose rows the reads and writes without a company argument use.</summary>
    Public strDittaCorrente As String = ""
    Private ReadOnly dicNdec As New Dictionary(Of Integer, Integer)

    Public Overridable Function OpenConnection() As NpgsqlConnection
        Dim oConn As New NpgsqlConnection(Environment.GetEnvironmentVariable("SYTAVAN_DB"))
        oConn.Open()
        Return oConn
    End Function

    Protected Function NewCommand(ByVal oConn As NpgsqlConnection, ByVal oTrans As NpgsqlTransaction, ByVal strSQL As String,
                                  ByVal aParams() As Object) As NpgsqlCommand
        Dim oCmd As New NpgsqlCommand(strSQL, oConn, oTrans)
        For i As Integer = 0 To aParams.Length - 1
            oCmd.Parameters.AddWithValue("p" & i.ToString, If(aParams(i), DBNull.Value))
        Next
        Return oCmd
    End Function

    ''' <summary>Runs a query whose values are the parameters @p0, @p1, ... and returns its rows.</summary>
    Public Function OpenRecordset(ByVal strSQL As String, ByVal ParamArray aParams() As Object) As DataTable
        Using oConn As NpgsqlConnection = OpenConnection()
            Return OpenRecordset(oConn, Nothing, strSQL, aParams)
        End Using
    End Function

    Public Function OpenRecordset(ByVal oConn As NpgsqlConnection, ByVal oTrans As NpgsqlTransaction, ByVal strSQL As String,
                                  ByVal ParamArray aParams() As Object) As DataTable
        Dim dttOut As New DataTable
        Using oAdapter As New NpgsqlDataAdapter(NewCommand(oConn, oTrans, strSQL, aParams))
            oAdapter.Fill(dttOut)
        End Using
        Return dttOut
    End Function

    Public Function Execute(ByVal strSQL As String, ByVal ParamArray aParams() As Object) As Integer
        Using oConn As NpgsqlConnection = OpenConnection()
            Return Execute(oConn, Nothing, strSQL, aParams)
        End Using
    End Function

    Public Function Execute(ByVal oConn As NpgsqlConnection, ByVal oTrans As NpgsqlTransaction, ByVal strSQL As String,
                            ByVal ParamArray aParams() As Object) As Integer
        Using oCmd As NpgsqlCommand = NewCommand(oConn, oTrans, strSQL, aParams)
            Return oCmd.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>The key column of a code table: TABxxxx is keyed by tb_codxxxx, ANAGRA by an_conto,
    ''' ANAGCA by ac_conto, the company's own data (ANADITAC, TABANAZ) by the company itself.</summary>
    Private Shared Function KeyColumn(ByVal strTabella As String) As String
        Select Case strTabella
            Case "anagra" : Return "an_conto"
            Case "anagca" : Return "ac_conto"
            Case "anaditac", "tabanaz" : Return "codditt"
            Case Else : Return "tb_cod" & strTabella.Substring(3)
        End Select
    End Function

    ''' <summary>Reads the row of code strCodice from table strTabella (strTipo N: numeric key, S: text
    ''' key) into dttOut, which it replaces, and its description into strDescr. Returns whether it exists.</summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String,
                                            ByVal strTipo As String, Optional ByRef strDescr As String = "",
                                            Optional ByRef dttOut As DataTable = Nothing, Optional ByVal strFiller1 As String = "",
                                            Optional ByVal strFiller2 As String = "", Optional ByVal strFiller3 As String = "") As Boolean
        strTabella = strTabella.ToLower
        If Not Text.RegularExpressions.Regex.IsMatch(strTabella, "^[a-z][a-z0-9_]*$") Then Throw New ArgumentException(strTabella)
        Dim oKey As Object = If(strTipo = "N", CObj(CLN__STD.NTSCInt(strCodice)), CObj(strCodice))
        Dim dttRead As DataTable = OpenRecordset("SELECT * FROM " & strTabella & " WHERE codditt = @p0 AND " & KeyColumn(strTabella) & " = @p1",
                                                 strDitta, oKey)
        dttOut = dttRead
        strDescr = ""
        If dttRead.Rows.Count = 0 Then Return False
        For Each strCol As String In {"tb_des" & strTabella.Substring(3), "an_descr1"}
            If dttRead.Columns.Contains(strCol) Then strDescr = CLN__STD.NTSCStr(dttRead.Rows(0)(strCol))
        Next
        Return True
    End Function

    ''' <summary>Decimals of a currency (0: the company's own, the euro) from TABVALU.</summary>
    Public Overridable Function TrovaNdec(Optional ByVal nValuta As Integer = 0) As Integer
        Dim nDec As Integer
        If Not dicNdec.TryGetValue(nValuta, nDec) Then
            Dim dttValu As DataTable = OpenRecordset("SELECT tb_ndec FROM tabvalu WHERE codditt = @p0 AND tb_codvalu = @p1", strDittaCorrente, nValuta)
            nDec = If(dttValu.Rows.Count = 0, 2, CLN__STD.NTSCInt(dttValu.Rows(0)("tb_ndec")))
            dicNdec(nValuta) = nDec
        End If
        Return nDec
    End Function

    ''' <summary>An option of a program's settings, or strDefault when it is not set.</summary>
    Public Overridable Function GetSettingBus(ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosezione As String,
                                              ByVal strChiave As String, ByVal strDefault As String, ByVal strFiller As String,
                                              ByVal strDefault2 As String) As String
        Dim dttSet As DataTable = OpenRecordset("SELECT st_valore FROM settbus WHERE codditt = @p0 AND upper(st_programma) = upper(@p1) " &
                                                "AND upper(st_sezione) = upper(@p2) AND st_sottosezione = @p3 AND upper(st_chiave) = upper(@p4)",
                                                strDittaCorrente, strProgramma, strSezione, strSottosezione, strChiave)
        If dttSet.Rows.Count = 0 Then Return strDefault
        Return CLN__STD.NTSCStr(dttSet.Rows(0)("st_valore"))
    End Function

    ''' <summary>The account of a counterpart code of TABCOVE, 0 when the code is 0 or unknown.</summary>
    Public Overridable Function TrovaContoDaCodcontr(ByVal strDitta As String, ByVal nCodcontr As Integer) As Integer
        If nCodcontr = 0 Then Return 0
        Dim dttCove As DataTable = OpenRecordset("SELECT tb_concove FROM tabcove WHERE codditt = @p0 AND tb_codcove = @p1", strDitta, nCodcontr)
        If dttCove.Rows.Count = 0 Then Return 0
        Return CLN__STD.NTSCInt(dttCove.Rows(0)("tb_concove"))
    End Function

    ''' <summary>The account of the counterpart code when one is given, else the explicit account.</summary>
    Public Overridable Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal nCodcontr As Integer, ByVal lConto As Integer) As Integer
        If nCodcontr <> 0 Then Return TrovaContoDaCodcontr(strDitta, nCodcontr)
        Return lConto
    End Function

    ''' <summary>The next number of a numbering (type, series, year) of TABNUMA; when it does not exist,
    ''' 1 if bPropone, else 0.</summary>
    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer,
                                        ByVal bPropone As Boolean) As Integer
        Dim dttNuma As DataTable = OpenRecordset("SELECT tb_numprog FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numcodl = @p3",
                                                 strDitta, strTipo, strSerie, nAnno)
        If dttNuma.Rows.Count = 0 Then Return If(bPropone, 1, 0)
        Return CLN__STD.NTSCInt(dttNuma.Rows(0)("tb_numprog")) + 1
    End Function

    ''' <summary>Records lNumero as taken in a numbering of TABNUMA, creating it when missing; the last
    ''' number only grows. Returns lNumero; an error goes into strErr.</summary>
    Public Overridable Function AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer,
                                        ByVal lNumero As Integer, ByVal bFiller1 As Boolean, ByVal bFiller2 As Boolean, ByRef strErr As String,
                                        ByVal oTrans As Object) As Integer
        Try
            strErr = ""
            Dim strSQL As String = "INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, @p1, @p2, @p3, @p4) " &
                                   "ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numcodl) DO UPDATE SET tb_numprog = greatest(tabnuma.tb_numprog, excluded.tb_numprog)"
            If TypeOf oTrans Is NpgsqlTransaction Then
                Execute(CType(oTrans, NpgsqlTransaction).Connection, CType(oTrans, NpgsqlTransaction), strSQL, strDitta, strTipo, strSerie, nAnno, lNumero)
            Else
                Execute(strSQL, strDitta, strTipo, strSerie, nAnno, lNumero)
            End If
        Catch ex As Exception
            strErr = ex.Message
        End Try
        Return lNumero
    End Function

    ''' <summary>Takes the next registration number of the company for the year of strDatreg.</summary>
    Public Overridable Function LegAggRegcDitt(ByVal strDitta As String, ByVal strDatreg As String) As Integer
        Dim dttNum As DataTable = OpenRecordset("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, 'RC', ' ', @p1, 1) " &
                                                "ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numcodl) DO UPDATE SET tb_numprog = tabnuma.tb_numprog + 1 " &
                                                "RETURNING tb_numprog", strDitta, CLN__STD.NTSCDate(strDatreg).Year)
        Return CLN__STD.NTSCInt(dttNum.Rows(0)("tb_numprog"))
    End Function

    ''' <summary>Converts an amount at the exchange rate dCambio (units of the currency for one euro; 0:
    ''' the rate of TABVALU): from the currency into euro, or the other way when bInValuta.</summary>
    Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bInValuta As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer,
                                              ByVal dtData As Date, ByVal dCambio As Decimal, ByVal bFiller As Boolean) As Decimal
        If dCambio = 0 Then
            Dim dttValu As DataTable = OpenRecordset("SELECT tb_cambio FROM tabvalu WHERE codditt = @p0 AND tb_codvalu = @p1", strDitta, nValuta)
            If dttValu.Rows.Count > 0 Then dCambio = CLN__STD.NTSCDec(dttValu.Rows(0)("tb_cambio"))
            If dCambio = 0 Then dCambio = 1
        End If
        If bInValuta Then Return CLN__STD.ArrDbl(dImporto * dCambio, TrovaNdec(nValuta))
        Return CLN__STD.ArrDbl(dImporto / dCambio, TrovaNdec(0))
    End Function

    ''' <summary>Splits an amount that includes VAT of code nCodiva (TABCIVA) into taxable and tax.</summary>
    Public Overridable Function Scorporo(ByVal dLordo As Decimal, ByVal nCodiva As Integer, ByRef dImponib As Decimal, ByRef dImposta As Decimal,
                                         ByVal nDec As Integer) As Boolean
        Dim dttCiva As DataTable = OpenRecordset("SELECT tb_aliq FROM tabciva WHERE codditt = @p0 AND tb_codciva = @p1", strDittaCorrente, nCodiva)
        Dim dAliq As Decimal = If(dttCiva.Rows.Count = 0, 0, CLN__STD.NTSCDec(dttCiva.Rows(0)("tb_aliq")))
        Dim dNetto As Decimal = CLN__STD.ArrDbl(dLordo * 100 / (100 + dAliq), nDec)
        dImposta = dLordo - dNetto
        dImponib = dNetto
        Return True
    End Function

End Class
