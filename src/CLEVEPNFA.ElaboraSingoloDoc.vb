' Runs the processing of one stored document by loading the class's public fields with a selection
' that covers exactly that document, then calling Elabora. ElaboraSingoloDoc sets the year,
' series, number and date bounds and the fixed option flags before that call. TipoDocumento turns
' a document type code into a translated description. CoveAggControp shifts a code by nAggControp
' when the shifted code exists in TABCOVE. On error, each method either rethrows an NTSException
' or raises a remote event and returns a fallback, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLN
Imports SytaVan.CLN__CFG
Imports SytaVan.CLE__APP
Imports System.Globalization.CultureInfo
Imports SytaVan.CLNFRWRK
Imports SytaVan.CLDATTESNS
Imports SytaVan.BEVEP__BN1

Partial Public Class CLEVEPNFA
    Inherits CLE__BASN

    ''' <summary>
    ''' ElaboraSingoloDoc assigns these public fields before it calls Elabora, so their values hold
    ''' only for the current run.
    ''' </summary>
    Public nEscomp As Integer, strTiporks As String, strDatregForm As String, bDerogaIva As Boolean, strDtcomivaForm As String
    Public bAutorizzato As Boolean
    Public bRielab As Boolean
    Public bIncassi As Boolean
    Public nAnnoDoc As Integer, strDatdocDa As String, strDatdocA As String, strSeriedocDa As String, strSeriedocA As String, lNumdocDa As Integer, lNumdocA As Integer, nTipobf As Integer
    Public bInt As Boolean
    Public bContIncDDT As Boolean
    Public bContCompensDDT As Boolean
    Public bCheckProtocolli As Boolean
    ''' <summary>
    ''' This is the offset that CoveAggControp adds to a code; zero turns the shift off.
    ''' </summary>
    Public nAggControp As Integer
    ''' <summary>
    ''' CoveAggControp expects a TABCOVE table here whenever both nAggControp and the code passed in
    ''' are nonzero.
    ''' </summary>
    Public dsCove As DataSet
    Public bDelEffettiNoPres As Boolean
    Public bContabAncheConScadSald As Boolean
    Public bGenEffetti As Boolean
    Public bAggProvvig As Boolean

    ''' <summary>
    ''' Returns nCodcove plus nAggControp if TABCOVE has a row with that sum as tb_codcove, and
    ''' otherwise returns nCodcove unchanged. For example, with nAggControp 1000 and nCodcove 25 it
    ''' looks for 1025 and returns 1025 if found, or 25 if not.
    ''' </summary>
    Public Overridable Function CoveAggControp(ByVal nCodcove As Integer) As Integer
        Try
            If nAggControp = 0 Then
                Return nCodcove
            End If
            If nCodcove = 0 Then
                Return nCodcove
            End If
            If dsCove.Tables("TABCOVE").Rows.Count = 0 Then
                Return nCodcove
            End If
            ' In VB, & binds less tightly than +, so the integer sum is computed first and then
            ' appended, giving a filter such as "tb_codcove = 1025".
            If dsCove.Tables("TABCOVE").Select("tb_codcove = " & nAggControp + nCodcove).Length > 0 Then
                Return nAggControp + nCodcove
            Else
                Return nCodcove
            End If
        Catch ex As Exception
            ' If the error is not rethrown, the caller still gets the code it passed in.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            Return nCodcove
        End Try
    End Function

    ''' <summary>
    ''' Each known code maps to a description looked up by a numeric key through oApp.Tr, with the
    ''' Italian text as the default.
    ''' </summary>
    Public Overridable Function TipoDocumento(ByVal strTipork As String) As String
        Try
            Select Case strTipork
                Case "A"
                    Return oApp.Tr(Me, 128769423988141000, "Fattura immediata emessa")
                Case "B"
                    Return oApp.Tr(Me, 128769424314003000, "D.D.T. emesso")
                Case "C"
                    Return oApp.Tr(Me, 128769424326327000, "Corrispettivo emesso")
                Case "D"
                    Return oApp.Tr(Me, 128769424338963000, "Fattura differita emessa")
                Case "E"
                    Return oApp.Tr(Me, 128769424350819000, "Nota di addebito emessa")
                Case "F"
                    Return oApp.Tr(Me, 128769424362051000, "Ricevuta fiscale emessa")
                Case "I"
                    Return oApp.Tr(Me, 128769424370631000, "Riemissione ricevuta fiscale")
                Case "J"
                    Return oApp.Tr(Me, 128769424379523000, "Nota di accredito ricevuta")
                Case "K"
                    Return oApp.Tr(Me, 128769424401675000, "Fattura differita ricevuta")
                Case "L"
                    Return oApp.Tr(Me, 128769424411191000, "Fattura immediata ricevuta")
                Case "M"
                    Return oApp.Tr(Me, 128769424419927000, "D.D.T. ricevuto")
                Case "N"
                    Return oApp.Tr(Me, 128769424427727000, "Nota di accredito emessa")
                Case "P"
                    Return oApp.Tr(Me, 128769424440207000, "Fattura ricevuta fiscale differita")
                Case "S"
                    Return oApp.Tr(Me, 128769424450971000, "Fattura ricevuta fiscale emessa")
                Case "T"
                    Return oApp.Tr(Me, 128769424458927000, "Carico da produzione")
                Case "U"
                    Return oApp.Tr(Me, 128769424466727000, "Scarico a produzione")
                Case "Z"
                    Return oApp.Tr(Me, 128769424475307000, "Bolla di movimentazione interna")
                Case "£"
                    Return oApp.Tr(Me, 129243437335136719, "Nota accredito differita emessa")
                Case "("
                    Return oApp.Tr(Me, 129243437349052735, "Nota accredito differita ricevuta")
                Case "1"
                    Return oApp.Tr(Me, 129648742214746094, "Fattura/fattura di acconto (parcellazione)")
                Case "2"
                    Return oApp.Tr(Me, 129648742225546875, "Nota di accredito/storno fattura (parcellazione)")
                Case "3"
                    Return oApp.Tr(Me, 129648742235546875, "Avviso di parcella/notula (parcellazione)")
                Case "4"
                    Return oApp.Tr(Me, 129648742246914063, "Nota di accredito (parcellazione)")
                Case "5"
                    Return oApp.Tr(Me, 129648742258105469, "Corrispettivo (parcellazione)")
                ' An unknown code comes back as it was, so "X" returns "X".
                Case Else
                    Return strTipork
            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
            Return strTipork
        End Try
    End Function

    ''' <summary>
    ''' Sets up a single-document run and returns the result of Elabora.
    ''' </summary>
    Public Overridable Function ElaboraSingoloDoc(ByVal strParent As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strDatdoc As String, ByVal nEscompContab As Integer _
                 , ByVal bRielabora As Boolean) As Boolean
        Try
            ' Types B and C are reported as successful without any processing.
            If strTipork = "B" Or strTipork = "C" Then Return True
            If Not bModuliAcquistati Then bGenEffetti = False Else bGenEffetti = True
            ' These are bit tests on the company module masks. With Option Strict Off, any nonzero
            ' result counts as True.
            If ModuliDittaDitt(strDittaCorrente) And 8 Then bAggProvvig = True Else bAggProvvig = False
            If ModuliDittaDitt(strDittaCorrente) And 128 Then bCa = True Else bCa = False
            ' This line can only switch bCa on, so bit 128 set in either mask is enough.
            If ModuliSupDittaDitt(strDittaCorrente) And 128 Then bCa = True
            bInt = False

            nEscomp = nEscompContab

            strDatregForm = ""
            strTiporks = strTipork
            bDerogaIva = False
            strDtcomivaForm = ""
            bAutorizzato = False

            ' The From and To bounds are set to the same values, so the range matches exactly one
            ' document.
            nAnnoDoc = nAnno
            strDatdocDa = strDatdoc
            strDatdocA = strDatdoc
            strSeriedocDa = strSerie
            strSeriedocA = strSerie
            lNumdocDa = lNumdoc
            lNumdocA = lNumdoc
            nTipobf = 0

            bRielab = bRielabora

            bDelEffettiNoPres = True
            bContabAncheConScadSald = True
            bContIncDDT = False
            ' Type D turns off incassi and turns on DDT compensations; every other type does the
            ' opposite.
            If strTipork = "D" Then
                bIncassi = False
                bContCompensDDT = True
            Else
                bIncassi = True
                bContCompensDDT = False
            End If
            If strTipork = "N" Then
                bContCompensNoteAcc = True
            Else
                bContCompensNoteAcc = False
            End If

            bCheckProtocolli = False
            bBnrepnco = False

            ' strPrgParent is always set to this fixed value, whatever strParent holds.
            strPrgParent = "BNVEPNFA"


            Return Elabora()
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me))
            End If
            ' If the error is not rethrown, control reaches the end of the function, so it returns
            ' False, the default for Boolean.
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me)))
        End Try
    End Function

End Class
