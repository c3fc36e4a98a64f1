' Rebuilds a DataTable of documents so that each row with tm_valuta 0 and a zero balance is merged
' into one summary row per key, while every other row is copied through unchanged. The method
' first copies the incoming table into the ByRef original-table argument, then empties the
' incoming table and refills it row by row. Merging sums the totals and combines up to 8 VAT slots
' and 20 contra-account slots into the summary row. Each original row gets a running xx_dtttm
' number, and merged rows take their summary row's number, which keeps the two tables linked.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLE__CLN
Imports SytaVan.CLDP__STD
Imports System.Math

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN


    ''' <summary>
    ''' The method below has a parameter with this same name, which hides this field inside the
    ''' method, so the field does not drive its grouping.
    ''' </summary>
    Public bBnrepnco As Boolean

    ''' <summary>
    ''' This is the account written into new summary rows when the flag argument is False, so it
    ''' must be set before the call; if it is 0, grouping stops with an error.
    ''' </summary>
    Public lConclpriv As Integer


    ''' <summary>
    ''' Returns True once every row is placed. It returns False after raising an event when an
    ''' account is missing or slots overflow, and dttTm is then left partly refilled. If the
    ''' exception path only raises an event, execution falls through to the default return value,
    ''' False.
    ''' </summary>
    Public Overridable Function RaggruppaCorrIncassati(ByVal strTipork As String, ByRef dttTm As DataTable, ByRef dttTmOrig As DataTable, ByVal bBnrepnco As Boolean) As Boolean


        '17.14 In caso di report coi_report.xmr ------------------------------------
        'Passo in ingresso la DataTable già compilata con tutti i saldi contabili
        '----------------------------------------------------------------------------
        Dim blnOk As Boolean = False
        Dim indRighe As Integer = 0
        Dim indRigheIva As Integer = 0
        Dim ind As Integer


        Try
            ' Because the parameter is ByRef, the caller receives this snapshot and can later
            ' match its rows to the summary rows through xx_dtttm.
            dttTmOrig = dttTm.Copy		'Passo a DTT temporanea (solo come riferimento) la DataTable originale
            ' Clear drops the rows but keeps the columns, so the ImportRow calls below fit the
            ' same schema.
            dttTm.Clear()				'La svuoto

            'BNREPNCo (BS/COI_REPORT.XMR) ELIMINATO IL RAGGRUPPAMENTO COME PER EPNFA
            Dim drRighe As DataRow()
            Dim drwNc As DataRow
            Dim rowFind As DataRow
            Dim rowRaggr As DataRow

            ind = 0
            For Each dtr As DataRow In dttTmOrig.Rows
                ind = ind + 1
                ' The number is stored before any ImportRow, so an imported row keeps it. A
                ' summary row therefore carries the number of the first row that created it.
                dtr("xx_dtttm") = ind
                'Saldo a zero
                If NTSCInt(dtr("tm_valuta")) = 0 And NTSCDec(dtr("tm_totdoc")) - NTSCDec(dtr("tm_totomag")) - NTSCDec(dtr("tm_abbuono")) - NTSCDec(dtr("tm_pagato")) - NTSCDec(dtr("tm_pagato2")) + NTSCDec(dtr("tm_resto")) = 0 Then

                    ' This branch is reached only for fully settled rows, for example tm_totdoc
                    ' 100, tm_pagato 120 and tm_resto 20, since 100 - 120 + 20 = 0.
                    If bBnrepnco Then
                        ' Rows are grouped by tm_codntra, tb_codcauc, tm_codrepc and
                        ' mc_datapertura. Only summary rows match, because tm_numdoc is 0 and
                        ' xx_raggr is 'S'.
                        drRighe = dttTm.Select("xx_raggr = 'S' AND tm_numdoc = 0  AND tm_codntra = " & dtr("tm_codntra").ToString & " AND tb_codcauc = " & dtr("tb_codcauc").ToString & " AND tm_codrepc = '" & dtr("tm_codrepc").ToString & "'  AND mc_datapertura = " & CDataSQL(NTSCDate(dtr("mc_datapertura"))))
                    Else
                        ' Rows are grouped by tm_codntra, tb_codcauc, tm_serie and tm_datdoc.
                        drRighe = dttTm.Select("xx_raggr = 'S' AND tm_numdoc = 0  AND tm_codntra = " & dtr("tm_codntra").ToString & " AND tb_codcauc = " & dtr("tb_codcauc").ToString & " AND tm_serie = '" & dtr("tm_serie").ToString & "'  AND tm_datdoc = " & CDataSQL(NTSCDate(dtr("tm_datdoc"))))
                    End If

                    If drRighe.Length = 0 Then
                        'Clono la riga aggiungendola alla datatable
                        dttTm.ImportRow(dtr)
                        ' ImportRow appends at the end, so the last row is the copy just added,
                        ' and it becomes the new summary row.
                        drwNc = dttTm.Rows(dttTm.Rows.Count - 1)
                        drwNc("tm_numdoc") = 0
                        drwNc("xx_raggr") = "S"

                        If bBnrepnco Then
                            ' The summary row takes the opening date, so it is dated by the same
                            ' value that forms its key.
                            drwNc("tm_datdoc") = NTSCDate(dtr("mc_datapertura"))
                        End If

                        If bBnrepnco Then
                            ' The account comes from the row's tb_contocorrinc. A value of 0
                            ' aborts the whole run.
                            drwNc("tm_conto") = NTSCInt(dtr("tb_contocorrinc"))
                            If NTSCInt(drwNc("tm_conto")) = 0 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129592493918369140, "ATTENZIONE: errore in fase di raggruppamento corrispettivi/ric. fisc. emesse incassate: Nella tabella degli stabilimenti/filiali/negozi non è stato indicato il conto 'Corrispettivi incassati' per il negozio |" & NTSCInt(drwNc("tm_codstab")).ToString & "|. Elaborazione interrotta")))
                                Return False
                            End If
                        Else
                            drwNc("tm_conto") = lConclpriv
                            If NTSCInt(drwNc("tm_conto")) = 0 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129592494998525390, "ATTENZIONE: errore in fase di raggruppamento corrispettivi/ric. fisc. emesse incassate: Nella tabella di 'Personalizzazione vendite' non è stato indicato il 'Conto cliente privato'. Elaborazione interrotta")))
                                Return False
                            End If
                        End If

                        drwNc = Nothing
                    Else
                        rowRaggr = drRighe(0)
                        ' This links the source row in the original table to the summary row that
                        ' absorbed it.
                        dtr("xx_dtttm") = rowRaggr("xx_dtttm")
                        ' Only these totals are summed. Every other column keeps the value copied
                        ' from the first row of the group.
                        rowRaggr("tm_totlordo") = NTSCDec(rowRaggr("tm_totlordo")) + NTSCDec(dtr("tm_totlordo"))
                        rowRaggr("tm_totmerce") = NTSCDec(rowRaggr("tm_totmerce")) + NTSCDec(dtr("tm_totmerce"))
                        rowRaggr("tm_bolli") = NTSCDec(rowRaggr("tm_bolli")) + NTSCDec(dtr("tm_bolli"))
                        rowRaggr("tm_speinc") = NTSCDec(rowRaggr("tm_speinc")) + NTSCDec(dtr("tm_speinc"))
                        rowRaggr("tm_speacc") = NTSCDec(rowRaggr("tm_speacc")) + NTSCDec(dtr("tm_speacc"))
                        rowRaggr("tm_speimb") = NTSCDec(rowRaggr("tm_speimb")) + NTSCDec(dtr("tm_speimb"))
                        rowRaggr("tm_totomag") = NTSCDec(rowRaggr("tm_totomag")) + NTSCDec(dtr("tm_totomag"))
                        rowRaggr("tm_abbuono") = NTSCDec(rowRaggr("tm_abbuono")) + NTSCDec(dtr("tm_abbuono"))
                        rowRaggr("tm_totdoc") = NTSCDec(rowRaggr("tm_totdoc")) + NTSCDec(dtr("tm_totdoc"))
                        rowRaggr("tm_pagato") = NTSCDec(rowRaggr("tm_pagato")) + NTSCDec(dtr("tm_pagato"))
                        rowRaggr("tm_pagato2") = NTSCDec(rowRaggr("tm_pagato2")) + NTSCDec(dtr("tm_pagato2"))
                        rowRaggr("tm_resto") = NTSCDec(rowRaggr("tm_resto")) + NTSCDec(dtr("tm_resto"))

                        'Gestione codici IVA; 8 sullo stampato avanzate
                        For indRighe = 1 To 8
                            ' blnOk records whether this source slot found a place among the
                            ' summary's 8 slots.
                            blnOk = False
                            ' Source slots are read in order, and the first code of 0 marks the
                            ' end of the used slots.
                            If NTSCInt(dtr("tm_codiva_" & indRighe.ToString)) = 0 Then Exit For
                            'Cerco un codice IVA uguale a quello in esame
                            For indRigheIva = 1 To 8
                                ' Summary slots are filled without gaps, so reaching a free slot
                                ' means no earlier slot matched. The code goes into that slot with
                                ' its amounts, for example codes 22 and 10 followed by a new code
                                ' 4, which lands in slot 3.
                                If NTSCInt(drRighe(0)("tm_codiva_" & indRigheIva.ToString)) = 0 Then
                                    If Not blnOk Then
                                        'Se non l'ho trovato metto quello in esame nel primo casella libera
                                        drRighe(0)("tm_codiva_" & indRigheIva.ToString) = NTSCInt(dtr("tm_codiva_" & indRighe.ToString))
                                        drRighe(0)("tm_imponib_" & indRigheIva.ToString) = NTSCDec(dtr("tm_imponib_" & indRighe.ToString))
                                        drRighe(0)("tm_imposta_" & indRigheIva.ToString) = NTSCDec(dtr("tm_imposta_" & indRighe.ToString))
                                        blnOk = True
                                        Exit For
                                    End If
                                End If
                                ' When the code matches, amounts are added, for example slot 2
                                ' holding code 10 with 100 plus 50 from the source gives 150.
                                If NTSCInt(dtr("tm_codiva_" & indRighe.ToString)) = NTSCInt(drRighe(0)("tm_codiva_" & indRigheIva.ToString)) Then
                                    blnOk = True
                                    drRighe(0)("tm_imponib_" & indRigheIva.ToString) = NTSCDec(drRighe(0)("tm_imponib_" & indRigheIva.ToString)) + NTSCDec(dtr("tm_imponib_" & indRighe.ToString))
                                    drRighe(0)("tm_imposta_" & indRigheIva.ToString) = NTSCDec(drRighe(0)("tm_imposta_" & indRigheIva.ToString)) + NTSCDec(dtr("tm_imposta_" & indRighe.ToString))
                                    Exit For
                                End If
                            Next indRigheIva
                            ' This is reached only when all 8 summary slots hold other codes.
                            If Not blnOk Then
                                'Se non è stato aggiunto errore
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129591951569619141, "ATTENZIONE: errore in fase di raggruppamento corrispettivi/ric. fisc. emesse incassate: nel documento raggruppato dovrebbero essere presenti più di 8 codici IVA. Elaborazione interrotta.")))
                                Return False
                            End If
                        Next indRighe

                        'Gestione codici Contropartita
                        For indRighe = 1 To 20
                            blnOk = False
                            ' The contra-account merge follows the VAT logic, but uses 20 slots
                            ' and only one amount column.
                            If NTSCInt(dtr("tm_ccontr_" & indRighe.ToString)) = 0 Then Exit For
                            'Cerco un codice Contropartita  uguale a quello in esame
                            For indRigheIva = 1 To 20
                                If NTSCInt(drRighe(0)("tm_ccontr_" & indRigheIva.ToString)) = 0 Then
                                    If Not blnOk Then
                                        'Se non l'ho trovato metto quello in esame nel primo casella libera
                                        drRighe(0)("tm_ccontr_" & indRigheIva.ToString) = NTSCInt(dtr("tm_ccontr_" & indRighe.ToString))
                                        drRighe(0)("tm_impcont_" & indRigheIva.ToString) = NTSCDec(dtr("tm_impcont_" & indRighe.ToString))
                                        blnOk = True
                                        Exit For
                                    End If
                                End If
                                If NTSCInt(dtr("tm_ccontr_" & indRighe.ToString)) = NTSCInt(drRighe(0)("tm_ccontr_" & indRigheIva.ToString)) Then
                                    blnOk = True
                                    drRighe(0)("tm_impcont_" & indRigheIva.ToString) = NTSCDec(drRighe(0)("tm_impcont_" & indRigheIva.ToString)) + NTSCDec(dtr("tm_impcont_" & indRighe.ToString))
                                    Exit For
                                End If
                            Next indRigheIva
                            ' This is reached only when all 20 summary slots hold other accounts.
                            If Not blnOk Then
                                'Se non è stato aggiunto errore
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129591954177656250, "ATTENZIONE: errore in fase di raggruppamento corrispettivi/ric. fisc. emesse incassate: nel documento raggruppato dovrebbero essere presenti più di 20 codici CONTROPARTITE e non è settata l'opzione di registro 'BSVEPNFA/OPZIONI/GestDatecomp= -1'. Elaborazione interrotta.")))
                                Return False
                            End If
                        Next indRighe

                        rowRaggr = Nothing
                    End If
                Else
                    'Giro a dtt_stamp tutti gli altri documenti
                    dttTm.ImportRow(dtr)
                End If
            Next dtr

            ' AcceptChanges marks the edits to both tables as unchanged, so the row states do not
            ' show the imports and sums made here.
            dttTm.AcceptChanges()
            dttTmOrig.AcceptChanges()

            Return True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the formatted error is thrown to the caller or
            ' only raised as an event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
        End Try
    End Function

End Class
