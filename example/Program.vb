' The start of the module: it does the host program's part. It creates the application object and the
' entity, hands it the company, runs one command and prints its result, the log and the remote events.
Imports System.Globalization

Module Program

    Private Sub Usage()
        Console.WriteLine("usage: Example [--ditta COMPANY] COMMAND ...")
        Console.WriteLine("  resolve TOKEN")
        Console.WriteLine("  doctype CODE")
        Console.WriteLine("  account ACCOUNT PAYCODE C|F|P FIXEDACCOUNT PCNAME")
        Console.WriteLine("  discount-account ACCOUNT I|P")
    End Sub

    Private Sub OnRemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs)
        Console.WriteLine("event " & e.strEvent & ": " & e.strMessage)
    End Sub

    Function Main(ByVal aArgs() As String) As Integer
        Dim oCulture As New CultureInfo("it-IT")
        CultureInfo.DefaultThreadCurrentCulture = oCulture
        CultureInfo.CurrentCulture = oCulture
        CultureInfo.CurrentUICulture = oCulture

        Dim lArgs As New List(Of String)(aArgs)
        Dim strDitta As String = "PROVA"
        Dim nPos As Integer = lArgs.IndexOf("--ditta")
        If nPos >= 0 AndAlso nPos + 1 < lArgs.Count Then
            strDitta = lArgs(nPos + 1)
            lArgs.RemoveRange(nPos, 2)
        End If
        If lArgs.Count = 0 Then
            Usage()
            Return 2
        End If

        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SYTAVAN_DB")) Then
            Console.WriteLine("SYTAVAN_DB is not set: see README.md")
            Return 1
        End If
        CLN__STD.bGestErrorCallThrow = False
        Dim oApp As New CLE__APP With {.Ditta = strDitta, .User = New CLE__APP.CLE__USER With {.Nome = Environment.UserName}}
        Dim oCle As New CLEVEPNFA
        AddHandler oCle.RemoteEvent, AddressOf OnRemoteEvent
        If Not oCle.Init(oApp, Nothing, New CLELBMENU, "", False, "", "") Then
            Console.WriteLine("Init failed")
            Return 1
        End If

        Dim oResult As Object
        Select Case lArgs(0)
            Case "resolve" : oResult = oCle.ResolveCTRL(lArgs(1))
            Case "doctype" : oResult = oCle.TipoDocumento(lArgs(1))
            Case "account" : oResult = oCle.DeterminaConto(CInt(lArgs(1)), CInt(lArgs(2)), lArgs(3), CInt(lArgs(4)), lArgs(5))
            Case "discount-account" : oResult = oCle.TrovaContoAbbuono(CInt(lArgs(1)), lArgs(2))
            Case Else
                Usage()
                Return 2
        End Select

        Console.WriteLine("result: " & CStr(oResult))
        For Each strLine As String In oCle.aLog
            Console.WriteLine("log: " & strLine)
        Next
        Return 0
    End Function

End Module
