' Builds the single ledger rows for a document's side amounts: the conversion difference, a
' withholding and its offset, a second contribution and its offset, general expenses, a
' professional fund amount and stamp duties. Each ScriviRigaNNNN method picks an account, an
' amount and a side from the temporary row dtrTm and the account fields below. It then hands them
' to ScriviRigaSpeseVarie, which advances the shared row counter lRiga, checks the account, writes
' the row through Wripn and can add analytic rows. Rows 6500, 6600 and 7000 then also call
' ParcellazAddControp with the same account and amount. The number passed as lRigaMsg tags each
' row in log messages and selects its analytic description and code.
Imports SytaVan.CLN__STD
Imports SytaVan.CLDPNFA
Imports SytaVan.CLS__LOG
Imports SytaVan.CLN_STR3
Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' Account codes read by the row writers below. lCondaconv and lCondfconv serve row 6000,
    ''' chosen by sign and document type. lConRitenut serves row 6200 and is the counter-account of
    ''' 6250. lConAltriprev does the same for 6300 and 6350. lConspegen serves 6500, lConcascom
    ''' 6600, and lConribo or lAconribo serve 7000. This file only reads them, so they need to hold
    ''' valid accounts before any ScriviRiga method runs.
    ''' </summary>
    Public lConribo As Integer
    Public lConRitenut As Integer
    Public lConAltriprev As Integer
    Public lConspegen As Integer
    Public lConcascom As Integer
    Public lAconribo As Integer
    Public lCondaconv As Integer
    Public lCondfconv As Integer

    ''' <summary>
    ''' Scrive le righe spese varie nella prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle chiusure contabili</param>
    ''' <param name="lRigaMsg">Numero identificativo della riga per richiamare l'ID del messaggio dall resx</param>
    ''' <param name="strDescrErr"></param>
    ''' <param name="strDarave"></param>
    ''' <param name="lConto"></param>
    ''' <param name="dImporto"></param>
    ''' <param name="dImpVal"></param>
    ''' <param name="lControp"></param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRigaSpeseVarie(ByRef dtrTm As DataRow, _
                                              ByVal lRigaMsg As Integer, _
                                              ByVal strDescrErr As String, _
                                              ByVal strDarave As String, _
                                              ByVal lConto As Integer, _
                                              ByVal dImporto As Decimal, _
                                              ByVal dImpVal As Decimal, _
                                              Optional ByVal lControp As Integer = -1) As Boolean

        Dim strRifanag As String = " "
        Dim strEta As String = ""
        Dim bWriPnOk As Boolean
        Dim strDescrRiga As String = " "
        Dim dttConto As New DataTable

        ' Analytic code default; the Select below also falls back to "1" for any row id it does
        ' not list.
        Dim strcfaut As String = "1"

        Dim strDescrRigaAna As String = ""
        Dim dImpvalAna As Decimal = 0
        Dim dImportoAna As Decimal = 0

        Try

            ' The arguments are packed in parameter order for a custom override. If
            ' CheckInvokeCustomFunction reports that it handled the call, dtrTm is taken back from
            ' element 0 because it is ByRef. The result becomes oCustRes cast to Boolean, and all
            ' standard logic below is skipped.
            Dim aCustArgs As New ArrayList(New Object() {dtrTm, lRigaMsg, strDescrErr, strDarave, lConto, dImporto, dImpVal, lControp})
            Dim oCustRes As Object = Nothing

            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, Reflection.MethodBase.GetCurrentMethod(), aCustArgs, oCustRes) Then
                dtrTm = aCustArgs(0)
                ScriviRigaSpeseVarie = CBool(oCustRes)
                Exit Function
            End If

            'Se i moduli IVA e/o CONTABILITA non sono acquisiti 
            If bModuliAcquistati = False Then Return True

            ' The row counter is advanced before any check, so a call that later returns False has
            ' still moved lRiga. The new value is the one given to both Wripn and WriPriana2.
            lRiga = lRiga + 1

            strRifanag = " "

            ' When the caller omits lControp (default -1), the counter-account is the document
            ' account tm_conto. Rows 6250 and 6350 pass lConRitenut or lConAltriprev instead.
            If lControp = -1 Then lControp = NTSCInt(dtrTm("tm_conto"))

            ' Analytic amounts passed to Wripn are zero here; analytic rows are written afterwards
            ' through WriPrianaAcc or WriPriana2.
            dImportoAna = 0
            dImpvalAna = 0

            ' These are class-level fields shared with other row writers, so they are reset here
            ' to keep values left by an earlier row out of this one.
            lNumprot = lNewnumprot

            nNregiva = 0
            strEta = " "

            nCodIva = 0

            'Tratto solo i conti normali senza partite
            oCldPnfa.GetContoPerWripn(strDittaCorrente, lConto, dttConto)

            'Recupero i dati del conto
            If dttConto.Rows.Count = 0 Then
                ' The account was not found. The log message carries the row id, the document
                ' reference and the caller's strDescrErr, which names the configuration setting
                ' holding the account. Rows 6250 and 6350 pass an empty text.
                LogWrite(oApp.Tr(Me, 128771756844784000, "(|" & lRigaMsg & "|) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. ") & strDescrErr, True)
                Return False
            End If

            ' The an_scaden check is skipped when the row is posted on the document account
            ' itself, which 6250 and 6350 can do through lContoPrimaRiga. Any other account
            ' flagged "S" stops the whole posting.
            If lConto <> NTSCInt(dtrTm("tm_conto")) Then 'solo se non tratta riga lordo 
                If dttConto.Rows(0)("an_scaden").ToString = "S" Then
                    LogWrite(oApp.Tr(Me, 128771756808124000, "(|" & lRigaMsg & "|) Operazione interrotta elaborando il documento |" & strEstremidoc & "|. Conto di contropartita |" & lConto & "| gestito  a partite/scadenze"), True)
                    Return False
                End If
            End If

            ' The row takes the account's an_partite and an_scaden flags from the lookup. Date,
            ' registration number, causal code and alpha protocol come from class-level fields,
            ' and an empty strRifanag is passed as the reference.
            bWriPnOk = Wripn(lRigaMsg, _
                             dtrTm, _
                             strDatreg, _
                             lNumreg, _
                             lRiga, _
                             lConto, _
                             dttConto.Rows(0)("an_partite").ToString, _
                             dttConto.Rows(0)("an_scaden").ToString, _
                             strRifanag, _
                             nCausale, _
                             dImporto, _
                             strDarave, nNregiva, strEta, nCodIva, _
                             dImportoAna, _
                             lNumprot, _
                             dImpVal, _
                             dImpvalAna, _
                             lControp, _
                             "", _
                             "", _
                             strAlfpro, _
                             lRigaiva)


            If Not bWriPnOk Then
                LogWrite(oApp.Tr(Me, 128771756733868000, "(|" & lRigaMsg & "|) Operazione interrotta elaborando il documento |" & strEstremidoc & "|."), True)
                Return False
            End If

            ' In this mode the description is used only in the failure message below. Each known
            ' row id gets its own text; any other id is shown as its number.
            If bCa Then

                Select Case lRigaMsg
                    Case 6000
                        strDescrRigaAna = oApp.Tr(Me, 129593337558408203, "DIFFERENZE DI CONVERSIONE VALUTA / EURO")
                    Case 6200
                        strDescrRigaAna = oApp.Tr(Me, 129651368387714843, "PARCELLAZIONE - RITENUTA")
                    Case 6250
                        strDescrRigaAna = oApp.Tr(Me, 129651368400351562, "PARCELLAZIONE - CLIENTE PER STORNO RITENUTA")
                    Case 6300
                        strDescrRigaAna = oApp.Tr(Me, 129651368411708984, "PARCELLAZIONE - ENASARCO")
                    Case 6350
                        strDescrRigaAna = oApp.Tr(Me, 129651368423154297, "PARCELLAZIONE - CLIENTE PER STORNO ENASARCO")
                    Case 6500
                        strDescrRigaAna = oApp.Tr(Me, 129651319537695312, "PARCELLAZIONE - SPESE GENERALI")
                    Case 6600
                        strDescrRigaAna = oApp.Tr(Me, 129651319554970703, "CASSA COMMERCIALISTI")
                    Case 7000
                        strDescrRigaAna = oApp.Tr(Me, 129593337801406250, "BOLLI")
                    Case 8000
                        strDescrRigaAna = oApp.Tr(Me, 129593337814121093, "SPESE INCASSO")
                    Case 9000
                        strDescrRigaAna = oApp.Tr(Me, 129593337830917968, "SPESE TRASPORTO")
                    Case 10000
                        strDescrRigaAna = oApp.Tr(Me, 129593337845400390, "SPESE IMBALLO")
                    Case Else
                        strDescrRigaAna = oApp.Tr(Me, 129593337946835937, "Identificativo riga: |" & lRigaMsg & "|")
                End Select

                ' The analytic write receives the last row of dttPN. If dttPN were empty, the
                ' index would be -1 and the exception would go to the Catch block.
                bWriPnOk = WriPrianaAcc(lConto, strDarave, dImporto, dImpVal, dttPN.Rows(dttPN.Rows.Count - 1), dtrTm)

                If Not bWriPnOk Then
                    LogWrite(oApp.Tr(Me, 128771756748844000, "(|" & lRigaMsg & "|) Operazione interrotta elaborando la contabilità analitica (|" & strDescrRigaAna & "|) del documento |" & strEstremidoc & "|."), True)
                    Return False
                End If

            End If

            'Gestione analitici
            If Not CLN__STD.NTSCStr(dttConto.Rows(0)("an_flci")).Trim = "" And bCa2 Then

                ' Maps the row id to the analytic code passed to WriPriana2. For example, 7000
                ' gives "8", 9000 gives "5", and an unlisted id such as 6700 gives "1".
                Select Case lRigaMsg
                    Case 6000
                        strcfaut = "1"
                    Case 6200
                        strcfaut = "10"
                    Case 6250
                        strcfaut = "11"
                    Case 6300
                        strcfaut = "12"
                    Case 6350
                        strcfaut = "13"
                    Case 6500
                        strcfaut = "14"
                    Case 6600
                        strcfaut = "15"
                    Case 7000
                        strcfaut = "8"
                    Case 8000
                        strcfaut = "3"
                    Case 9000
                        strcfaut = "5"
                    Case 10000
                        strcfaut = "4"
                    Case Else
                        strcfaut = "1"
                End Select

                ' The analytic row is keyed by the same lNumreg and lRiga just used for the ledger
                ' row.
                bWriPnOk = WriPriana2(lRigaMsg, dtrTm, lNumreg, lRiga, strcfaut, 0, Nothing, 0)

                If Not bWriPnOk Then
                    LogWrite(oApp.Tr(Me, 129278282792441406, "(|" & lRigaMsg & "|) Operazione interrotta elaborando la Contabilità analitica del documento |" & strEstremidoc & "|."), True)
                    Return False
                End If

            End If

            Return True

        Catch Err As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown wrapped or raised as a
            ' remote event. In the second case the function returns the Boolean default False,
            ' since no result was assigned.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))

            End If
        Finally

            ' Runs on every exit, including the custom-hook exit and early returns, so the account
            ' lookup table is emptied each time.
            dttConto.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga delle differenze attive passive in prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili </param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6000(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim lConto As Integer = 0
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim strDare As String = "D"


        Try

            'Trovo il conto in base al segno della  differenza
            If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "N" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "£" Then
                ' The amount posted is always positive, and only the account and side depend on
                ' the sign. For tm_tipork K, N, L or £, a positive tm_diffda goes to lCondfconv on
                ' "D"; otherwise it goes to lCondaconv on "A", and other types reverse this.
                ' Example: tipork "A" with tm_diffda -1.25 takes the Else branch and posts 1.25 on
                ' lCondfconv in "D". A zero difference also takes the Else branch and posts 0.
                If CLN__STD.NTSCDec(dtrTm("tm_diffda")) > 0 Then
                    lConto = lCondfconv
                    strDare = "D"
                    dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_diffda")), oCldPnfa.TrovaNdec(0))
                Else
                    lConto = lCondaconv
                    strDare = "A"
                    dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_diffda")) * -1, oCldPnfa.TrovaNdec(0))
                End If
            Else
                If CLN__STD.NTSCDec(dtrTm("tm_diffda")) > 0 Then
                    lConto = lCondaconv
                    strDare = "A"
                    dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_diffda")), oCldPnfa.TrovaNdec(0))
                Else
                    lConto = lCondfconv
                    strDare = "D"
                    dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_diffda")) * -1, oCldPnfa.TrovaNdec(0))
                End If
            End If

            ' No currency amount is posted for this row; only the rounded amount goes to the
            ' ledger.
            dImpVal = 0

            ' This text is not a reference; it reaches ScriviRigaSpeseVarie as strDescrErr and is
            ' logged only if the account is not found.
            strRifanag = oApp.Tr(Me, 128771767221436000, "Conto differenze attive e/o passive di conversione indicato in 'Personalizzazione contabilità generale' inesistente")

6000:
            ScriviRiga6000 = ScriviRigaSpeseVarie(dtrTm, 6000, strRifanag, strDare, lConto, dImp, dImpVal)


        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga delle ritenute in prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6200(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim lConto As Integer = 0

        Try

            ' Posts the rounded tm_ritenut on lConRitenut. Its side comes from strDAConto, whereas
            ' the offset row 6250 uses strDAControp.
            lConto = lConRitenut
            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_ritenut")), oCldPnfa.TrovaNdec(0))
            dImpVal = 0

            strDare = strDAConto

            strRifanag = oApp.Tr(Me, 129651362092978515, "Conto 'Ritenuta' non indicato 'personalizzazione parcellazione'")

            ' These class-level flags are not passed as arguments, so they must be set before the
            ' call for the row writer to see them. Rows 6200 to 6350 use type 0, while 6500, 6600
            ' and 7000 use type 1.
            nWriPnTipologia = 0
            bWripnIncassato = False

6200:
            ScriviRiga6200 = ScriviRigaSpeseVarie(dtrTm, 6200, strRifanag, strDare, lConto, dImp, dImpVal)

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga dello storno ritenuta in preferita in  prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6250(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim lConto As Integer = 0

        Try

            ' Posts the same tm_ritenut amount as 6200 but on lContoPrimaRiga, with strDAControp
            ' as side and lConRitenut as counter-account. The empty error text means a missing
            ' account is logged without extra detail.
            lConto = lContoPrimaRiga
            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_ritenut")), oCldPnfa.TrovaNdec(0))
            dImpVal = 0

            strDare = strDAControp

            strRifanag = ""

            nWriPnTipologia = 0
            bWripnIncassato = False

6250:
            ScriviRiga6250 = ScriviRigaSpeseVarie(dtrTm, 6250, strRifanag, strDare, lConto, dImp, dImpVal, lConRitenut)

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga delle ENASARCO in prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6300(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImpVal As Decimal = 0
        Dim dImp As Decimal = 0
        Dim lConto As Integer = 0

        Try


            ' Same pattern as 6200, using tm_altriprev on lConAltriprev with side strDAConto.
            lConto = lConAltriprev
            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_altriprev")), oCldPnfa.TrovaNdec(0))
            dImpVal = 0
            strDare = strDAConto

            strRifanag = oApp.Tr(Me, 129651366481650390, "Conto 'Enasarco' non indicato 'personalizzazione parcellazione'")

            nWriPnTipologia = 0
            bWripnIncassato = False

6300:
            ScriviRiga6300 = ScriviRigaSpeseVarie(dtrTm, 6300, strRifanag, strDare, lConto, dImp, dImpVal)

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga dello storno ENASARCO in preferita in  prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6350(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImpVal As Decimal = 0
        Dim dImp As Decimal = 0
        Dim lConto As Integer = 0

        Try

            ' Posts the tm_altriprev amount on lContoPrimaRiga with strDAControp as side and
            ' lConAltriprev as counter-account, offsetting row 6300.
            lConto = lContoPrimaRiga
            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_altriprev")), oCldPnfa.TrovaNdec(0))
            dImpVal = 0

            strDare = strDAControp

            strRifanag = ""

            nWriPnTipologia = 0
            bWripnIncassato = False

6350:
            ScriviRiga6350 = ScriviRigaSpeseVarie(dtrTm, 6350, strRifanag, strDare, lConto, dImp, dImpVal, lConAltriprev)

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga dele spese generali in preferita in  prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6500(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim lConto As Integer = 0

        Try

            lConto = lConspegen
            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_spegen")), oCldPnfa.TrovaNdec(0))
            dImpVal = 0

            strDare = strDAControp

            ' A negative amount is turned positive and the side is flipped. For example, tm_spegen
            ' -10.00 with strDAControp "D" posts 10.00 in "A". dImpVal is 0 here, so negating it
            ' has no effect.
            If dImp < 0 Then
                dImp *= -1
                dImpVal *= -1

                If strDare = "D" Then
                    strDare = "A"
                Else
                    strDare = "D"
                End If
            End If

            'per ora ho un conto di appoggio: lConspegen 

            strRifanag = oApp.Tr(Me, 129651317147226562, "Conto 'Spese generali' non indicato in anagrafica ditta -> personalizzazione parcellazione")

            nWriPnTipologia = 1
            bWripnIncassato = False

6500:
            ' The ledger row is written first, and ParcellazAddControp runs only if it succeeded.
            ' ParcellazAddControp gets the same account and the sign-adjusted amounts, with
            ' strDatreg for all four dates.
            If Not ScriviRigaSpeseVarie(dtrTm, 6500, strRifanag, strDare, lConto, dImp, dImpVal) Then
                ScriviRiga6500 = False
                Exit Function
            End If


            If Not ParcellazAddControp(lConto _
                                       , dImp _
                                       , dImpVal _
                                       , strDatreg _
                                       , strDatreg _
                                       , strDatreg _
                                       , strDatreg) Then
                ScriviRiga6500 = False
                Exit Function
            End If

            ' True only when both the ledger row and ParcellazAddControp succeeded.
            ScriviRiga6500 = True

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga della cassa dei commecialisti in prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga6600(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim lConto As Integer = 0

        Try

            lConto = lConcascom
            ' Same pattern as 6500, posting the rounded tm_nonsoggiva on lConcascom with
            ' strDAControp as the starting side.
            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_nonsoggiva")), oCldPnfa.TrovaNdec(0))
            dImpVal = 0

            strDare = strDAControp

            ' A negative amount is made positive and the side flipped, for example -4.00 with "A"
            ' becomes 4.00 in "D".
            If dImp < 0 Then
                dImp *= -1
                dImpVal *= -1

                If strDare = "D" Then
                    strDare = "A"
                Else
                    strDare = "D"
                End If
            End If

            strRifanag = oApp.Tr(Me, 129651319238818359, "Conto 'Cassa commercialisti' non indicato in anagrafica ditta -> personalizzazione parcellazione")

            nWriPnTipologia = 1
            bWripnIncassato = False

6600:
            ' The row is written before ParcellazAddControp, and a failure of either gives False.
            If Not ScriviRigaSpeseVarie(dtrTm, 6600, strRifanag, strDare, lConto, dImp, dImpVal) Then
                ScriviRiga6600 = False
                Exit Function
            End If

            If Not ParcellazAddControp(lConto _
                                     , dImp _
                                     , dImpVal _
                                     , strDatreg _
                                     , strDatreg _
                                     , strDatreg _
                                     , strDatreg) Then
                ScriviRiga6600 = False
                Exit Function
            End If

            ScriviRiga6600 = True

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Scrive la riga dei bolli  in preferita in  prima nota 
    ''' </summary>
    ''' <param name="dtrTm">Record della tabella temporanea delle Chisure contabili</param>
    ''' <returns>True o False</returns>
    ''' <remarks></remarks>
    Overridable Function ScriviRiga7000(ByRef dtrTm As DataRow) As Boolean

        Dim strRifanag As String = " "
        Dim strDare As String
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim lConto As Integer = 0

        Try

            ' The account depends only on the document type. tm_tipork K, J, L or ( uses
            ' lAconribo; every other type uses lConribo.
            If dtrTm("tm_tipork").ToString = "K" Or dtrTm("tm_tipork").ToString = "J" Or dtrTm("tm_tipork").ToString = "L" Or dtrTm("tm_tipork").ToString = "(" Then
                lConto = lAconribo
            Else
                lConto = lConribo
            End If


            dImp = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_bolli")), oCldPnfa.TrovaNdec(0))
            ' Unlike the other rows, this one also posts a currency amount, tm_bolliv. It is
            ' rounded to the decimals returned for the document's tm_valuta, while dImp uses
            ' TrovaNdec(0).
            dImpVal = CLN__STD.ArrDbl(CLN__STD.NTSCDec(dtrTm("tm_bolliv")), oCldPnfa.TrovaNdec(CLN__STD.NTSCInt(dtrTm("tm_valuta"))))
            strDare = strDAControp

            ' Both amounts are negated together so they keep the same sign, and the side is
            ' flipped. For example, -2.00 and -2.00 on "D" become 2.00 and 2.00 on "A".
            If dImp < 0 Then

                dImp *= -1
                dImpVal *= -1

                If strDare = "D" Then
                    strDare = "A"
                Else
                    strDare = "D"
                End If
            End If

            strRifanag = oApp.Tr(Me, 128771782643350000, "Conto 'Spese bolli' in 'Personalizzazione acquisti' e/o 'Ricavi da bolli' in 'Personalizzazione vendite' inesistente")

            nWriPnTipologia = 1
            bWripnIncassato = False

7000:
            ' The ledger row goes first. ParcellazAddControp runs only after it succeeds, with the
            ' same account and the sign-adjusted amounts.
            If Not ScriviRigaSpeseVarie(dtrTm, 7000, strRifanag, strDare, lConto, dImp, dImpVal) Then
                ScriviRiga7000 = False
                Exit Function
            End If

            If Not ParcellazAddControp(lConto _
                                                                         , dImp _
                                                                         , dImpVal _
                                                                         , strDatreg _
                                                                         , strDatreg _
                                                                         , strDatreg _
                                                                         , strDatreg) _
                                                                         Then
                ScriviRiga7000 = False
                Exit Function
            End If

            ' True only when both steps succeeded; an exception instead ends in the Catch block.
            ScriviRiga7000 = True

        Catch Err As Exception
            If CLN__STD.GestErrorCallThrow() Then
                Throw New SOLNONEXException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function

End Class
