Imports SytaVan.CLN__STD
Imports System.Data
Imports System.Data.SqlClient


Imports BEPRGNPV
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    Public Overridable Function DeterminaConto(ByVal lConto As Integer, ByVal lCodPaga As Integer, _
                                               ByVal strTipo As String, ByVal lContoFisso As Integer, _
                                               ByVal strNomePC As String) As Integer
        ' Determina Conto Valido in fase di Movimentazione in Prima Nota Automatica
        ' Serve per casi tipo 3 per capire o il conto da movimentare in prima nota
        ' Prelevandolo direttamente dalla Tabella dei Termini di Pagamento
        ' Oppure utilizzando il semplice conto scritto nella testata della Prima Nota Automatica
        Dim rsConti As New DataTable
        Dim lContoPaga As Integer

        Try

            Select Case strTipo
                Case "C" ' Prende Conto Contropartita Impostato nella Testata della Registrazione 
                    Return lConto

                Case "F" ' Prende Conto Contropartita Impostato nella Testata della Registrazione 
                    Return lContoFisso

                Case "P" ' Prende Conto Collegato al Termine di Pagamento Indicato anch'esso in Testata
                    lContoPaga = 0
                    lContoPaga = oCldPnfa.GetContropFromRepcpaga(strDittaCorrente, strNomePC, lCodPaga)

                    ' Zero means the payment terms gave no counterpart, so the code falls back to
                    ' the payment table's tb_concassp field; if that code is not found, 0 is
                    ' returned.
                    If lContoPaga = 0 Then
                        Call oCldPnfa.ValCodiceDb(CLN__STD.NTSCStr(lCodPaga), strDittaCorrente, "TABPAGA", "N", "", rsConti, "", "", "")
                        If rsConti.Rows.Count = 0 Then Return 0
                        lContoPaga = CLN__STD.NTSCInt(rsConti.Rows(0)("tb_concassp"))
                    End If

                    ' The payment terms give a counterpart code, which is converted here into the
                    ' account to post.
                    Return ocldBase.TrovaContoDaCodcontr(strDittaCorrente, lContoPaga)

            End Select

        Catch ex As Exception

            ' When errors are not rethrown, they are raised as an event and the function returns
            ' 0.
            If CLN__STD.GestErrorCallThrow() = True Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

        ' Reached for any strTipo other than "C", "F" or "P", and after an error reported as an
        ' event rather than thrown.
        Return 0

    End Function

    Public Overridable Function TrovaContoAbbuono(ByVal lConto As Integer, ByVal strTipo As String) As Integer

        Dim rsConti As New DataTable
        Dim strCampoAbb As String, strTabOaz As String

        Try

            Call oCldPnfa.ValCodiceDb(CLN__STD.NTSCStr(lConto), strDittaCorrente, "ANAGRA", "N", "", rsConti, "", "", "")

            ' Any an_tipo other than "C" is treated as a supplier and reads the purchase table
            ' tabpeac.
            If CLN__STD.NTSCStr(rsConti.Rows(0)("an_tipo")) = "C" Then
                strTabOaz = "tabpeve"
                ' Only "I" selects the first field; any other value selects the second.
                If strTipo = "I" Then
                    strCampoAbb = "tb_conabpa"
                Else
                    strCampoAbb = "tb_conabat"
                End If
            Else
                strTabOaz = "tabpeac"
                If strTipo = "I" Then
                    strCampoAbb = "tb_aconabpa"
                Else
                    strCampoAbb = "tb_aconabat"
                End If
            End If

            ' Reads the record with code "1" into the same rsConti table.
            Call oCldPnfa.ValCodiceDb("1", strDittaCorrente, strTabOaz, "N", "", rsConti, "", "", "")

            TrovaContoAbbuono = CLN__STD.NTSCInt(rsConti.Rows(0)(strCampoAbb))

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() = True Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

            Return 0

        End Try

    End Function

End Class
