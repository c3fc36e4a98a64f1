' Works out, for one document header row, the reference data and first-line account used when the
' document is posted, storing the results in public fields of the class. MemPartitaeDatdoc fills
' strDatdoc, strAlfdoc, lNumdoc, nAnnpar, strAlfpar and lNumpar from the row according to
' tm_tipork. TestDataRegistrazioneSuLgoRi checks a registration date against the date fields
' strDtineser, strDtfieser, strDtullg and strDtulaca. RitornaContoPrimaRiga picks the account for
' the first line, driven by strPrestserv, bTotinc, bParzinc, bNotinc and the lConc* accounts, then
' reads that account's an_scaden and an_tpsogiva. All these input fields must be set before the
' methods that read them are called.
Imports System.Data
Imports SytaVan.CLN__STD
Imports SytaVan.CLDP__STD
Imports SytaVan.CLE__PRIM
Imports SytaVan.CLE__STD
Imports SytaVan.CLN_DATI_FE

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' When True, type "N" rows always take year, series and number from the document itself, even
    ''' if tm_numpar is filled.
    ''' </summary>
    Public bContCompensNoteAcc As Boolean
    ''' <summary>
    ''' When True, every branch of MemPartitaeDatdoc ignores tm_numpar and uses the document's own
    ''' series and number.
    ''' </summary>
    Public bUsaNumdocPerNumpar As Boolean
    ''' <summary>
    ''' These four dates are held as strings and converted with NTSCDate each time
    ''' TestDataRegistrazioneSuLgoRi compares them.
    ''' </summary>
    Public strDtullg As String
    Public strDtulaca As String
    Public strDtineser As String
    Public strDtfieser As String
    ''' <summary>
    ''' The six fields below are outputs of MemPartitaeDatdoc; strDatdoc is formatted with
    ''' ToShortDateString, so its text follows the current culture.
    ''' </summary>
    Public strDatdoc As String
    Public strAlfdoc As String
    Public strAlfpar As String
    Public nAnnpar As Integer
    Public lNumdoc As Integer
    Public lNumpar As Integer
    ''' <summary>
    ''' "S" makes the not-collected case of RitornaContoPrimaRiga use lConcrrfp instead of
    ''' lConcrrfc.
    ''' </summary>
    Public strPrestserv As String
    ''' <summary>
    ''' bTotinc and bParzinc are tested before bNotinc, so bNotinc has effect only when both are
    ''' False.
    ''' </summary>
    Public bTotinc As Boolean
    Public bParzinc As Boolean
    Public bNotinc As Boolean
    ''' <summary>
    ''' Output of RitornaContoPrimaRiga; reset to "N" on each call and replaced only when the
    ''' account lookup finds a row.
    ''' </summary>
    Public strTipsogivaContoPrimaRiga As String
    ''' <summary>
    ''' Candidate accounts that RitornaContoPrimaRiga may substitute for the incoming account.
    ''' </summary>
    Public lConcrrfc As Integer
    Public lConcas As Integer
    Public lConcas2 As Integer

    ''' <summary>
    ''' Returns True even when tm_tipork matches no branch, in which case the output fields keep
    ''' whatever the previous call left in them.
    ''' </summary>
    Overridable Function MemPartitaeDatdoc(ByRef dtrTm As DataRow) As Boolean
        Dim strTipork As String
        Try
            strTipork = dtrTm("tm_tipork").ToString
            ' The K/L branch and the J/( branch apply the same rule: the date comes from tm_datpar
            ' when it is filled, otherwise from tm_datdoc.
            If strTipork = "K" OrElse strTipork = "L" Then
                If NTSCStr(dtrTm("tm_datpar")) = "" Then
                    strDatdoc = NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString
                Else
                    strDatdoc = NTSCDate((dtrTm("tm_datpar"))).ToShortDateString
                End If
                ' Here any non-zero tm_numpar counts, negative values included, whereas the N and
                ' 2/4 branches need it above zero. Example: tm_numpar 15 with the flag False gives
                ' lNumdoc = lNumpar = 15; tm_numpar 0 falls back to tm_numdoc.
                If NTSCInt(dtrTm("tm_numpar")) <> 0 And bUsaNumdocPerNumpar = False Then
                    strAlfdoc = NTSCStr(dtrTm("tm_alfpar"))
                    lNumdoc = NTSCInt(dtrTm("tm_numpar"))
                    nAnnpar = NTSCInt(dtrTm("tm_annpar"))
                    strAlfpar = NTSCStr(dtrTm("tm_alfpar"))
                    lNumpar = NTSCInt(dtrTm("tm_numpar"))
                Else
                    strAlfdoc = NTSCStr(dtrTm("tm_serie"))
                    lNumdoc = NTSCInt(dtrTm("tm_numdoc"))
                    nAnnpar = NTSCInt(dtrTm("tm_anno"))
                    strAlfpar = NTSCStr(dtrTm("tm_serie"))
                    lNumpar = NTSCInt(dtrTm("tm_numdoc"))
                End If
            ElseIf strTipork = "J" OrElse strTipork = "(" Then
                If NTSCStr(dtrTm("tm_datpar")) = "" Then
                    strDatdoc = NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString
                Else
                    strDatdoc = NTSCDate((dtrTm("tm_datpar"))).ToShortDateString
                End If
                If NTSCInt(dtrTm("tm_numpar")) <> 0 And bUsaNumdocPerNumpar = False Then
                    strAlfdoc = NTSCStr(dtrTm("tm_alfpar"))
                    lNumdoc = NTSCInt(dtrTm("tm_numpar"))
                    nAnnpar = NTSCInt(dtrTm("tm_annpar"))
                    strAlfpar = NTSCStr(dtrTm("tm_alfpar"))
                    lNumpar = NTSCInt(dtrTm("tm_numpar"))
                Else
                    strAlfdoc = NTSCStr(dtrTm("tm_serie"))
                    lNumdoc = NTSCInt(dtrTm("tm_numdoc"))
                    nAnnpar = NTSCInt(dtrTm("tm_anno"))
                    strAlfpar = NTSCStr(dtrTm("tm_serie"))
                    lNumpar = NTSCInt(dtrTm("tm_numdoc"))
                End If
            ElseIf strTipork = "A" OrElse strTipork = "D" _
                OrElse strTipork = "C" OrElse strTipork = "E" _
                OrElse strTipork = "B" OrElse strTipork = "F" _
                OrElse strTipork = "I" OrElse strTipork = "S" _
                OrElse strTipork = "P" Then
                ' For these types the date, series and number all come from the document itself,
                ' both for the document fields and for the item fields.
                strDatdoc = NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString()
                strAlfdoc = NTSCStr(dtrTm("tm_serie"))
                lNumdoc = NTSCInt(dtrTm("tm_numdoc"))
                nAnnpar = NTSCInt(dtrTm("tm_anno"))
                strAlfpar = NTSCStr(dtrTm("tm_serie"))
                lNumpar = NTSCInt(dtrTm("tm_numdoc"))
            ElseIf strTipork = "N" OrElse strTipork = "£" Then
                ' For N and £ only the year/series/number triple can come from tm_*par; strAlfdoc
                ' and lNumdoc always stay on the document's own series and number.
                strDatdoc = NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString
                strAlfdoc = NTSCStr(dtrTm("tm_serie"))
                lNumdoc = NTSCInt(dtrTm("tm_numdoc"))
                ' Example: tipork "N", tm_numpar 7 and bContCompensNoteAcc True fall to the Else
                ' branch, so lNumpar takes tm_numdoc; a "£" row is not affected by that flag.
                If (NTSCInt(dtrTm("tm_numpar")) > 0 And bUsaNumdocPerNumpar = False) And Not (dtrTm("tm_tipork").ToString = "N" And bContCompensNoteAcc) Then
                    nAnnpar = NTSCInt(dtrTm("tm_annpar"))
                    strAlfpar = NTSCStr(dtrTm("tm_alfpar"))
                    lNumpar = NTSCInt(dtrTm("tm_numpar"))

                Else
                    nAnnpar = NTSCInt(dtrTm("tm_anno"))
                    strAlfpar = NTSCStr(dtrTm("tm_serie"))
                    lNumpar = NTSCInt(dtrTm("tm_numdoc"))
                End If
            ElseIf strTipork = "1" OrElse strTipork = "5" OrElse strTipork = "3" Then
                strDatdoc = NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString
                strAlfdoc = NTSCStr(dtrTm("tm_serie"))
                lNumdoc = NTSCInt(dtrTm("tm_numdoc"))
                nAnnpar = NTSCInt(dtrTm("tm_anno"))
                strAlfpar = NTSCStr(dtrTm("tm_serie"))
                lNumpar = NTSCInt(dtrTm("tm_numdoc"))
            ElseIf strTipork = "2" OrElse strTipork = "4" Then
                ' Same rule as the N/£ branch, but without the bContCompensNoteAcc exception.
                strDatdoc = NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString
                strAlfdoc = NTSCStr(dtrTm("tm_serie"))
                lNumdoc = NTSCInt(dtrTm("tm_numdoc"))
                If NTSCInt(dtrTm("tm_numpar")) > 0 And bUsaNumdocPerNumpar = False Then
                    nAnnpar = NTSCInt(dtrTm("tm_annpar"))
                    strAlfpar = NTSCStr(dtrTm("tm_alfpar"))
                    lNumpar = NTSCInt(dtrTm("tm_numpar"))
                Else
                    nAnnpar = NTSCInt(dtrTm("tm_anno"))
                    strAlfpar = NTSCStr(dtrTm("tm_serie"))
                    lNumpar = NTSCInt(dtrTm("tm_numdoc"))
                End If
            End If
            Return True
        Catch Err As Exception
            ' Error handling: the exception is either rethrown as NTSException or raised as a
            ' remote event; in the latter case the function ends without a Return and yields
            ' False.
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try

    End Function
    ''' <summary>
    ''' The checks run in order and only the first failing one is logged, with False returned; the
    ''' year bounds are inclusive. Example: a date inside the year but before tm_datdoc logs the
    ''' second message only.
    ''' </summary>
    Overridable Function TestDataRegistrazioneSuLgoRi(ByVal strDatreg As String, ByRef dtrTm As DataRow) As Boolean
        Try
            If NTSCDate(strDatreg) < NTSCDate(strDtineser) Or _
                    NTSCDate(strDatreg) > NTSCDate(strDtfieser) Then
                LogWrite(oApp.Tr(Me, 128770069378868000, _
                              "Attenzione!" & vbCrLf & _
                              "Documento |" & strEstremidoc & "| non contabilizzato. La data di registrazione (|" & strDatreg & "|) NON è contenuta nell'esercizio selezionato."), True)
                Return False
            ElseIf NTSCDate(strDatreg) < NTSCDate(dtrTm("tm_datdoc")) Then
                LogWrite(oApp.Tr(Me, 128770069391036000, _
                               "Attenzione!" & vbCrLf & _
                              "Documento |" & strEstremidoc & "| non contabilizzato." & _
                              "La data di registrazione (|" & strDatreg & "|) è minore della data del documento (|" & _
                                      NTSCDate((dtrTm("tm_datdoc"))).ToShortDateString() & "|)"), True)
                Return False
            ElseIf (NTSCDate(strDtullg) > NTSCDate(strDatreg)) Then
                LogWrite(oApp.Tr(Me, 128770065278678000, _
                                   "Attenzione!" & vbCrLf & _
                                   "Data di registrazione anteriore  all'ultima stampa del Libro Giornale nel documento|" & strEstremidoc & "|. Documento non contabilizzato."), True)
                Return False
            ElseIf (NTSCDate(strDtulaca) > NTSCDate(strDatreg)) Then
                LogWrite(oApp.Tr(Me, 129278253569716796, _
                                 "Attenzione!" & vbCrLf & _
                                 "Data di registrazione anteriore  alla data ultimo aggiornamento di CA (memorizzata in anagrafica ditta) nel documento|" & strEstremidoc & "|. Documento non contabilizzato."), True)
                Return False
            Else
                Return True
            End If
        Catch Err As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the account to post on the first line and sets strAnscaden by reference, defaulting
    ''' to "S" when the lookup finds no row; on a non-rethrown error the value assigned so far is
    ''' returned.
    ''' </summary>
    Overridable Function RitornaContoPrimaRiga(ByVal lTmconto As Integer, ByRef dtrTm As DataRow, ByRef strAnscaden As String) As Integer
        'strPrestserv proviene dalla maschera.
        Dim dttConto As New DataTable
        Dim lConto As Integer = lTmconto
        Try
            strAnscaden = "S"
            strTipsogivaContoPrimaRiga = "N"
            ' Preset so an error before the final assignment still returns the incoming account.
            RitornaContoPrimaRiga = lTmconto
            ' Under this parent no substitution is made, but the account lookup below still runs.
            If strPrgParent = "BNPAPNPA" Then
                lConto = lTmconto
            Else
                ' a) TERZISTA CONTABILIZZATO IN POSITIVO NEGATIVO PREFISSA
                If (NTSCStr(dtrTm("tm_tipork")) = "C" Or NTSCStr(dtrTm("tm_tipork")) = "F") _
                     And NTSCInt(dtrTm("tm_numdoc")) = 0 And NTSCStr(dtrTm("xx_raggr")) = "S" Then
                    strAnscaden = "N"
                    RitornaContoPrimaRiga = NTSCInt(dtrTm("tm_conto"))
                    Exit Try
                ElseIf NTSCInt(dtrTm("tm_conto")) = lConclpriv Then
                    If strPrestserv <> "S" Then
                        'b) C/P privata
                        If dtrTm("tm_tipork").ToString = "I" Then
                            'ricerca fiscale = XX (setting bash)
                            If (CBool(oCldPnfa.GetSettingBus("Bsveboll", "Opzioni", ".", "RicFiscContoPrivNonInc", "0", " ", "0")) = False) Then
                                'Priv.fatt chiusura
                                If NTSCDec(dtrTm("tm_pagato")) = 0 And Not NTSCDec(dtrTm("tm_pagato2")) = 0 Then
                                    'crea ns.spesa
                                    lConto = lConcas2
                                Else
                                    lConto = lConcas
                                End If
                            End If
                        End If
                        ' Type F uses the same cash rule when collected fully or partly, lConcrrfc
                        ' when not collected, and keeps lTmconto when no flag is set.
                        If dtrTm("tm_tipork").ToString = "F" Then
                            '2) fatt C e D in abbuon parziale o totale 
                            If bTotinc Or bParzinc Then
                                If NTSCDec(dtrTm("tm_pagato")) = 0 And Not NTSCDec(dtrTm("tm_pagato2")) = 0 Then
                                    'crea ns.ricavo
                                    lConto = lConcas2
                                Else
                                    lConto = lConcas
                                End If
                            ElseIf bNotinc Then
                                'Privato non incassato
                                lConto = lConcrrfc
                            End If
                        End If
                    Else
                        ' Same logic as the branch above, except the not-collected account is
                        ' lConcrrfp.
                        If dtrTm("tm_tipork").ToString = "I" Then
                            'ricerca fiscale = XX (setting bash)
                            If (CBool(oCldPnfa.GetSettingBus("Bsveboll", "Opzioni", ".", "RicFiscContoPrivNonInc", "0", " ", "0")) = False) Then
                                'Priv.fatt chiusura
                                If NTSCDec(dtrTm("tm_pagato")) = 0 And Not NTSCDec(dtrTm("tm_pagato2")) = 0 Then
                                    'crea ns.spesa Imp
                                    lConto = lConcas2
                                Else
                                    lConto = lConcas
                                End If
                            End If
                        End If
                        If dtrTm("tm_tipork").ToString = "F" Then
                            '2) fatt C e D in abbuon parziale o totale 
                            If bTotinc Or bParzinc Then
                                If NTSCDec(dtrTm("tm_pagato")) = 0 And Not NTSCDec(dtrTm("tm_pagato2")) = 0 Then
                                    'crea ns.spesa Imp
                                    lConto = lConcas2
                                Else
                                    lConto = lConcas
                                End If
                            ElseIf bNotinc Then
                                'Privato non incassato
                                lConto = lConcrrfp
                            End If
                        End If
                    End If

                Else
                    ' For other accounts only an F row with bNotinc (and neither other flag)
                    ' changes the account; the empty branch keeps lTmconto.
                    If strPrestserv <> "S" Then
                        ' Fattura d'imposta a ricavo
                        If dtrTm("tm_tipork").ToString = "F" Then
                            '2) fatt C e D in abbuon parziale o totale 
                            If bTotinc Or bParzinc Then

                            ElseIf bNotinc Then
                                lConto = lConcrrfc
                            End If
                        End If
                    Else
                        ' Fattura d'imposta a ricavo
                        If dtrTm("tm_tipork").ToString = "F" Then
                            '2) fatt C e D in abbuon parziale o totale 
                            If bTotinc Or bParzinc Then

                            ElseIf bNotinc Then
                                lConto = lConcrrfp
                            End If
                        End If
                    End If
                End If
            End If

            ' Fills dttConto with the chosen account; with no row, strAnscaden stays "S" and
            ' strTipsogivaContoPrimaRiga stays "N".
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dttConto)
            If dttConto.Rows.Count > 0 Then
                strAnscaden = dttConto.Rows(0)("an_scaden").ToString()
                strTipsogivaContoPrimaRiga = dttConto.Rows(0)("an_tpsogiva").ToString()
            End If
            RitornaContoPrimaRiga = lConto
        Catch Err As Exception
            If GestErrorCallThrow() = True Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
            End If
        Finally
            ' Empties the table on every exit, including the Exit Try path.
            dttConto.Clear()
        End Try
    End Function
End Class
