' Works out the posting settings for a document and its non-deductible VAT. DeterminaCampiVari
' maps a document-type code onto a causale, a numbering type, a VAT-register code and a set of
' "D"/"A" side flags, reading the configured causale fields below. It leaves its results in
' nCausale, strDAControp and the public fields here. CalcolaIvaInded sums the non-deductible share
' of the VAT held in the eight numbered code/amount columns of a header row. The one-argument
' Calcolacontropartite only forwards to its two-argument overload.
Imports SytaVan.CLN__STD
Imports System.Data.OleDb
Imports SytaVan.CLN_SQL

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' When this equals "S", the document types that check it take the autotr variant of the
    ''' causale, for example nCauemftat in place of nCauemft.
    ''' </summary>
    Public strAutotr As String
    Public strTiponuma As String
    Public strMemtregiva As String
    Public strDAConto As String
    Public strDAIva As String
    Public strDAContoinc As String
    Public strDACassainc As String
    ''' <summary>
    ''' Configured causale codes; DeterminaCampiVari copies exactly one of them into nCausale for
    ''' each recognised document type.
    ''' </summary>
    Public nCauemft As Int32 'emissione fattura immediata
    Public nCaunoac As Int32 'NonConta  acquisto
    Public nCaucorr As Int32 ' Fattura corrispettivi/ricevimento
    Public nCauemftat As Int32 'emissione fattura autotrasportatori
    Public nCaunoacat As Int32 ' NonConta acquisto autotrasportatori
    Public nCaunoacsf As Int32 'NonConta acquisto senza fornitore
    Public nCaurcft As Int32 ' Emiss. immediata fattura da deposito
    Public nCaurcna As Int32 ' Vendita non conta da deposito
    ''' <summary>
    ''' These eight codes are used only for types "F" and "I", picked by strPrestserv together with
    ''' the flags bTotinc and bParzinc.
    ''' </summary>
    Public nCaurfincc As Int32    'Incassati con corrispettivi
    Public nCaurfparc As Int32    'Incassati parzialmente con corrispettivi
    Public nCaurfnonc As Int32    'Non Incassati con corrispettivi
    Public nCaurfriec As Int32    'Ricevuta non fatturabile con corrispettivi
    Public nCaurfincp As Int32 'Incassati con prime note
    Public nCaurfparp As Int32  'incassati Parzialmente con prime note
    Public nCaurfnonp As Int32  'Non INcassati con prime note
    Public nCaurfriep As Int32  'ricevuta con prime note


    ''' <summary>
    ''' Fills the settings for strTipork. In every case strDAConto and strDACassainc get one letter
    ''' while strDAControp, strDAIva and strDAContoinc get the other, so changing a case should keep
    ''' that split. A code that matches no case changes nothing, keeps the previous values and still
    ''' returns True. Example: "A" with strAutotr = "S" gives nCausale = nCauemftat, strTiponuma "A"
    ''' and strMemtregiva "V".
    ''' </summary>
    Public Overridable Function DeterminaCampiVari(ByVal strTipork As String) As Boolean
        Try
            Select Case strTipork
                Case "A"  ' Fattura accompagnatoria
                    ' IIf evaluates both arguments and returns Object, so NTSCInt converts the
                    ' chosen code back to an integer.
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCauemftat, nCauemft))
                    strTiponuma = "A"
                    strMemtregiva = "V"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                ' Both "N" and "£" share this mapping, with the side flags reversed compared with
                ' "A".
                Case "N", "£"   ' DDT in uscita
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCaunoacat, nCaunoac))
                    strTiponuma = "A"
                    strMemtregiva = "V"
                    strDAConto = "A"
                    strDAControp = "D"
                    strDAIva = "D"
                    strDAContoinc = "D"
                    strDACassainc = "A"
                Case "D"  ' Fattura differita
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCauemftat, nCauemft))
                    strTiponuma = "A"
                    strMemtregiva = "V"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                Case "E"  ' Fattura elettronica
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCauemftat, nCauemft))
                    strTiponuma = "A"
                    strMemtregiva = "V"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                ' Types "C" and "B" ignore strAutotr and share the nCaucorr causale and numbering
                ' type "C".
                Case "C"
                    nCausale = nCaucorr
                    strTiponuma = "C" ' fiscale
                    strMemtregiva = "C"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                Case "L" ' Vendita da deposito
                    nCausale = nCaurcft
                    strTiponuma = "L"
                    strMemtregiva = "A"
                    strDAConto = "A"
                    strDAControp = "D"
                    strDAIva = "D"
                    strDAContoinc = "D"
                    strDACassainc = "A"
                Case "K"  ' Fattura immediata
                    nCausale = nCaurcft
                    strTiponuma = "L"
                    strMemtregiva = "A"
                    strDAConto = "A"
                    strDAControp = "D"
                    strDAIva = "D"
                    strDAContoinc = "D"
                    strDACassainc = "A"
                ' Both "J" and "(" map to nCaurcna; numbering "L" and register "A" go with the
                ' same side flags as "A".
                Case "J", "("    ' Non contabilizzato
                    nCausale = nCaurcna
                    strTiponuma = "L"
                    strMemtregiva = "A"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                Case "B"  ' Non fiscale - Ricevimento
                    nCausale = nCaucorr
                    strTiponuma = "C" ' fiscale
                    strMemtregiva = "C"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                Case "S", "P"
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCauemftat, nCauemft))
                    strTiponuma = "S"
                    strMemtregiva = "V"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                Case "F"
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCauemftat, nCauemft))
                    strTiponuma = "F"
                    strMemtregiva = "C"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                    ' The collection flags are tested in order, so bTotinc wins over bParzinc.
                    ' With neither set, the "not collected" causale is used.
                    If strPrestserv <> "S" Then
                        If bTotinc = True Then
                            strMemtregiva = "C"
                            nCausale = nCaurfincc
                        ElseIf bParzinc = True Then
                            strMemtregiva = "C"
                            nCausale = nCaurfparc
                        Else
                            strMemtregiva = "C"
                            nCausale = nCaurfnonc
                        End If
                    Else
                        If bTotinc = True Then
                            strMemtregiva = "C"
                            nCausale = nCaurfincp
                        ElseIf bParzinc = True Then
                            strMemtregiva = "C"
                            nCausale = nCaurfparp
                        Else
                            ' Only this branch, for a not-collected document with strPrestserv =
                            ' "S", leaves the register code blank.
                            strMemtregiva = " "
                            nCausale = nCaurfnonp
                        End If
                    End If
                Case "I"  ' Riceuta
                    nCausale = NTSCInt(IIf(strAutotr = "S", nCauemftat, nCauemft))
                    strTiponuma = "F"
                    strMemtregiva = "C"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                    ' The test here is the opposite of the one for "F". strPrestserv = "S" keeps
                    ' register "C" with nCaurfriep, and any other value blanks it with nCaurfriec.
                    If strPrestserv = "S" Then
                        strMemtregiva = "C"
                        nCausale = nCaurfriep
                    Else
                        strMemtregiva = " "
                        nCausale = nCaurfriec
                    End If
                ' Types "1", "2" and "4" all use numbering "P1" and never look at strAutotr.
                Case "1" 'reg emissione prn da fattura
                    nCausale = nCauemft
                    strTiponuma = "P1"
                    strMemtregiva = "V"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
                Case "2" 'reg NON contab senza fornitore
                    nCausale = nCaunoacsf
                    strTiponuma = "P1"
                    strMemtregiva = "V"
                    strDAConto = "A"
                    strDAControp = "D"
                    strDAIva = "D"
                    strDAContoinc = "D"
                    strDACassainc = "A"
                Case "4" 'reg NON contab PN
                    nCausale = nCaunoac
                    strTiponuma = "P1"
                    strMemtregiva = "V"
                    strDAConto = "A"
                    strDAControp = "D"
                    strDAIva = "D"
                    strDAContoinc = "D"
                    strDACassainc = "A"
                Case "5" 'fattura da  corrispettivo
                    nCausale = nCaucorr
                    strTiponuma = "P3"
                    strMemtregiva = "C"
                    strDAConto = "D"
                    strDAControp = "A"
                    strDAIva = "A"
                    strDAContoinc = "A"
                    strDACassainc = "D"
            End Select
            ' Returned for every input that raised no exception, including an unrecognised code.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing as NTSException and raising a remote
            ' event. On the event path the function ends without a Return, so it yields the
            ' Boolean default False.
            If GestErrorCallThrow() Then
                Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Both outputs are reset to zero and then built up slot by slot. Example: tm_imposta_3 = 220
    ''' with tb_inded = 40 adds 220 * 40 / 100 = 88 to dIvaInded. The currency amount in
    ''' tm_impostav_3 goes the same way into dIvaIndedVal.
    ''' </summary>
    Public Overridable Function CalcolaIvaInded(ByRef dtrTm As DataRow, ByRef dIvaInded As Decimal, ByRef dIvaIndedVal As Decimal) As Boolean
        ' One table is reused for every slot. GetTabcivaRow refills it, and the Finally block
        ' clears it.
        Dim Tabciva As New DataTable
        Dim j As Integer = 0

        Try
            dIvaInded = 0
            dIvaIndedVal = 0

            ' The header row must contain the columns tm_codiva_1 to tm_codiva_8 and the matching
            ' tm_imposta_ and tm_impostav_ columns.
            For j = 1 To 8
                ' A VAT code of zero marks an unused slot and is skipped.
                If NTSCInt(dtrTm("tm_codiva_" & j.ToString)) <> 0 Then
                    'ottenere la riga della tabella iva partendo dal codice iva
                    GetTabcivaRow(NTSCInt(dtrTm("tm_codiva_" & j.ToString)), Tabciva)
                    ' An unknown VAT code is logged with strEstremidoc and stops the loop with
                    ' False. The outputs keep whatever earlier slots had already added.
                    If Tabciva.Rows.Count = 0 Then
                        LogWrite(oApp.Tr(Me, 128770296863400000, "Attenzione!" & vbCrLf & _
                                         "Codice Iva |" & dtrTm("tm_codiva_" & j.ToString).ToString & "| inesistente" & vbCrLf & _
                                         "per il documento |" & strEstremidoc & "|."), True)
                        Return False
                    End If
                    ' A zero percentage adds nothing, so rounding is skipped for that slot.
                    If NTSCDec(Tabciva.Rows(0).Item("tb_inded")) <> 0 Then
                        ' Each slot's share is rounded on its own, using the decimals TrovaNdec
                        ' gives for 0 for the base amount and for tm_valuta for the currency
                        ' amount.
                        dIvaInded += ArrDblEcc(NTSCDec(dtrTm("tm_imposta_" & j.ToString)) * NTSCDec(Tabciva.Rows(0).Item("tb_inded")) / 100, oCldPnfa.TrovaNdec(0))
                        dIvaIndedVal += ArrDblEcc(NTSCDec(dtrTm("tm_impostav_" & j.ToString)) * NTSCDec(Tabciva.Rows(0).Item("tb_inded")) / 100, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
                    End If
                End If
            Next
            ' The totals get one final rounding with the same decimal counts used for the slots.
            dIvaInded = ArrDbl(dIvaInded, oCldPnfa.TrovaNdec(0))
            dIvaIndedVal = ArrDbl(dIvaIndedVal, oCldPnfa.TrovaNdec(NTSCInt(dtrTm("tm_valuta"))))
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            Tabciva.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Calls the two-argument overload with Nothing as the second argument, so it can be used where
    ''' no second value is available.
    ''' </summary>
    Public Overridable Function Calcolacontropartite(ByRef dtrTm As DataRow) As Boolean
        Try
            Return Calcolacontropartite(dtrTm, Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SytaVan.NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
