Imports BEPRGNPV
Imports BE__FRWK
Imports BD__BASE
Imports BN__STD
Imports System.Reflection.MethodBase
Imports BELBMENU
Imports BECGGNEF
Imports BDVEPNFA

Partial Public Class CLEVEPNFA
	Inherits CLE__BASN

	Public Overridable Function LeggiTabpevePeacPecgConto(ByVal lConto As Integer) As Boolean


		Dim myErr As System.Exception

        Dim aPar As ArrayList
        Dim aRetFun As Object
        Dim bRetFun As Boolean
        Try
            ' Controllo preventivo di CustomFunction
            ' Parametri elencati in alfabetico, riportare nome parametro e tipi
            ' aRetFun è il valore di ritorno
            aRetFun = Nothing
            Dim aObj(0) As Object
            aObj(0) = lConto
            aPar = New ArrayList(aObj)
            ' When the hook reports True, its aRetFun becomes the result and the standard read
            ' below is skipped entirely.
            bRetFun = CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, GetCurrentMethod, aPar, aRetFun)
            If bRetFun Then
                ' aRetFun is converted to Boolean here; Nothing yields False, and a
                ' non-convertible value throws into the Catch below.
                LeggiTabpevePeacPecgConto = aRetFun
                Exit Function
            End If
            ' Fine del controllo di CustomFunction
            LeggiTabpevePeacPecgConto = LeggiTabpevePeacPecgConto(lConto, "")


        Catch myErr

            If CLN__STD.GestErrorCallThrow Then
                Throw New NTSException(CLN__STD.GestError(myErr, Me)) 'Rilancia l'eccezione nello stack ...
            Else
                ' Nothing is rethrown in this branch, so the caller receives False.
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(myErr, Me))) 'Rilancia l'eccezione sotto forma di evento ... (chi la cattura?)
            End If
        End Try

    End Function

End Class
