' The start of the module: it does the host program's part. It creates the application object and the
' entity, hands it the company, runs one command and prints its result, the log and the remote events.
Imports System.Globalization

Module Program

    ''' <summary>
    ''' Printed when no command is given or the command is unknown. In both cases Main returns 2.
    ''' </summary>
    Private Sub Usage()
        Console.WriteLine("usage: Example [--ditta COMPANY] COMMAND ...")
        Console.WriteLine("  resolve TOKEN")
        Console.WriteLine("  doctype CODE")
        Console.WriteLine("  account ACCOUNT PAYCODE C|F|P FIXEDACCOUNT PCNAME")
        Console.WriteLine("  discount-account ACCOUNT I|P")
        Console.WriteLine("  post TYPES YEAR FROM-DATE TO-DATE [--serie FROM TO] [--numero FROM TO] [--tipobf N]")
        Console.WriteLine("       [--incassi] [--datreg DATE] [--deroga-iva DATE] [--escomp YEAR] [--rielab] [--anche-saldate] [--no-del-effetti]")
        Console.WriteLine("       [--parent BNREPNCO|BNPAPNPA]")
        Console.WriteLine("  post-one TYPE YEAR SERIES NUMBER DATE ACCOUNTING-YEAR")
        Console.WriteLine("  delete-cash FROM-DATE TO-DATE")
    End Sub

    ''' <summary>Removes an option and its nValues values from the arguments; Nothing when it is absent.</summary>
    Private Function TakeOption(ByVal lArgs As List(Of String), ByVal strName As String, ByVal nValues As Integer) As String()
        ' IndexOf finds only the first occurrence. For example, with lArgs = {post, X, --serie, A,
        ' B}, nPos is 2, GetRange(3, 2) yields {A, B}, and RemoveRange(2, 3) drops the option and
        ' both of its values.
        Dim nPos As Integer = lArgs.IndexOf(strName)
        If nPos < 0 Then Return Nothing
        ' GetRange throws when fewer than nValues items follow the option. With nValues 0 it
        ' returns an empty array rather than Nothing, so a flag counts as present when the result
        ' IsNot Nothing.
        Dim aValues() As String = lArgs.GetRange(nPos + 1, nValues).ToArray
        lArgs.RemoveRange(nPos, nValues + 1)
        Return aValues
    End Function

    ''' <summary>Sets the parameters of a run as the posting screen does, then runs it.</summary>
    Private Function Post(ByVal oCle As CLEVEPNFA, ByVal lArgs As List(Of String)) As Boolean
        ' Every option is removed before the positional arguments are read. After this, lArgs(1)
        ' to lArgs(4) are the types, year and date range, wherever the options stood.
        Dim aSerie() As String = TakeOption(lArgs, "--serie", 2)
        Dim aNumero() As String = TakeOption(lArgs, "--numero", 2)
        Dim aTipobf() As String = TakeOption(lArgs, "--tipobf", 1)
        Dim aDatreg() As String = TakeOption(lArgs, "--datreg", 1)
        Dim aDeroga() As String = TakeOption(lArgs, "--deroga-iva", 1)
        Dim aEscomp() As String = TakeOption(lArgs, "--escomp", 1)
        Dim bIncassi As Boolean = TakeOption(lArgs, "--incassi", 0) IsNot Nothing
        Dim bRielab As Boolean = TakeOption(lArgs, "--rielab", 0) IsNot Nothing
        Dim bAncheSaldate As Boolean = TakeOption(lArgs, "--anche-saldate", 0) IsNot Nothing
        Dim bNoDelEffetti As Boolean = TakeOption(lArgs, "--no-del-effetti", 0) IsNot Nothing
        Dim aParent() As String = TakeOption(lArgs, "--parent", 1)
        With oCle
            ' Indexing starts at 1 because lArgs(0) is still the command word.
            .strTiporks = lArgs(1)
            .nAnnoDoc = CInt(lArgs(2))
            .strDatdocDa = lArgs(3)
            .strDatdocA = lArgs(4)
            ' Without --escomp, the accounting year equals the document year.
            .nEscomp = If(aEscomp Is Nothing, .nAnnoDoc, CInt(aEscomp(0)))
            ' Without --serie or --numero, the ranges run from a space to "zzzzzzzzzz" and from 0
            ' to 999999999.
            .strSeriedocDa = If(aSerie Is Nothing, " ", aSerie(0))
            .strSeriedocA = If(aSerie Is Nothing, "zzzzzzzzzz", aSerie(1))
            .lNumdocDa = If(aNumero Is Nothing, 0, CInt(aNumero(0)))
            .lNumdocA = If(aNumero Is Nothing, 999999999, CInt(aNumero(1)))
            .nTipobf = If(aTipobf Is Nothing, 0, CInt(aTipobf(0)))
            .bIncassi = bIncassi
            .bRielab = bRielab
            .strDatregForm = If(aDatreg Is Nothing, "", aDatreg(0))
            ' --deroga-iva both turns the exception on and supplies its date. Without it, the date
            ' stays "".
            .bDerogaIva = aDeroga IsNot Nothing
            .strDtcomivaForm = If(aDeroga Is Nothing, "", aDeroga(0))
            ' These flags are fixed here and cannot be set from the command line.
            .bContIncDDT = False
            .bContCompensDDT = True
            .bContCompensNoteAcc = True
            ' --no-del-effetti is inverted, so the default is True.
            .bDelEffettiNoPres = Not bNoDelEffetti
            .bContabAncheConScadSald = bAncheSaldate
            .bAutorizzato = False
            .bCheckProtocolli = False
            ' bBnrepnco is True only when --parent is exactly "BNREPNCO". The default parent is
            ' "BNVEPNFA".
            .strPrgParent = If(aParent Is Nothing, "BNVEPNFA", aParent(0))
            .bBnrepnco = .strPrgParent = "BNREPNCO"
            Return .Elabora()
        End With
    End Function

    ''' <summary>
    ''' Prints each event the entity raises. The handler is attached before Init, so events raised
    ''' during Init appear too.
    ''' </summary>
    Private Sub OnRemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)
        Console.WriteLine("event " & e.strEvent & ": " & e.strMessage)
    End Sub

    Function Main(ByVal aArgs() As String) As Integer
        ' The culture is set for this thread and as the default for new threads, so CInt and the
        ' other conversions follow Italian formats.
        Dim oCulture As New CultureInfo("it-IT")
        CultureInfo.DefaultThreadCurrentCulture = oCulture
        CultureInfo.CurrentCulture = oCulture
        CultureInfo.CurrentUICulture = oCulture

        Dim lArgs As New List(Of String)(aArgs)
        Dim strDitta As String = "PROVA"
        ' --ditta is taken out before the command is read, so it may stand anywhere. Without a
        ' following value it is left in the list and the company stays "PROVA".
        Dim nPos As Integer = lArgs.IndexOf("--ditta")
        If nPos >= 0 AndAlso nPos + 1 < lArgs.Count Then
            strDitta = lArgs(nPos + 1)
            lArgs.RemoveRange(nPos, 2)
        End If
        If lArgs.Count = 0 Then
            Usage()
            Return 2
        End If

        ' Checked only after the arguments, so usage errors return 2 even when the variable is
        ' unset.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SYTAVAN_DB")) Then
            Console.WriteLine("SYTAVAN_DB is not set: see README.md")
            Return 1
        End If
        CLN__STD.bGestErrorCallThrow = False
        Dim oApp As New CLE__APP With {.Ditta = strDitta, .User = New CLE__APP.CLE__USER With {.Nome = Environment.UserName}}
        Dim oCle As New CLEVEPNFA
        AddHandler oCle.RemoteEvent, AddressOf OnRemoteEvent
        ' A failed Init ends with exit code 1, the same code as a missing SYTAVAN_DB.
        If Not oCle.Init(oApp, Nothing, New CLELBMENU, "", False, "", "") Then
            Console.WriteLine("Init failed")
            Return 1
        End If

        Dim oResult As Object
        ' Arguments are read by index with no count check, so a missing one throws
        ' ArgumentOutOfRangeException, and a non-numeric one makes CInt throw.
        Select Case lArgs(0)
            Case "resolve" : oResult = oCle.ResolveCTRL(lArgs(1))
            Case "doctype" : oResult = oCle.TipoDocumento(lArgs(1))
            Case "account" : oResult = oCle.DeterminaConto(CInt(lArgs(1)), CInt(lArgs(2)), lArgs(3), CInt(lArgs(4)), lArgs(5))
            Case "discount-account" : oResult = oCle.TrovaContoAbbuono(CInt(lArgs(1)), lArgs(2))
            Case "post" : oResult = Post(oCle, lArgs)
            ' The date range is set on the entity first, because
            ' EliminaRegistrazioniMovimentiCassa takes no arguments.
            Case "delete-cash"
                oCle.strDatdocDa = lArgs(1)
                oCle.strDatdocA = lArgs(2)
                oResult = oCle.EliminaRegistrazioniMovimentiCassa()
            ' The parent is always "BNVEPNFA" and the last argument always False.
            Case "post-one" : oResult = oCle.ElaboraSingoloDoc("BNVEPNFA", lArgs(1), CInt(lArgs(2)), lArgs(3), CInt(lArgs(4)), lArgs(5), CInt(lArgs(6)), False)
            Case Else
                Usage()
                Return 2
        End Select

        ' The exit code is 0 whatever the result, even a False from Post. The log lines follow the
        ' result.
        Console.WriteLine("result: " & CStr(oResult))
        For Each strLine As String In oCle.aLog
            Console.WriteLine("log: " & strLine)
        Next
        Return 0
    End Function

End Module
