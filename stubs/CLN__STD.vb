' Stand-in for the ERP framework's module of shared functions (CLN__STD): conversions, rounding,
' SQL literals, dates, error handling, custom-function hooks and entity creation, with the
' members that this module calls.
Imports System.Globalization
Imports System.Reflection

Public Module CLN__STD

    Public Function NTSCStr(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString
    End Function

    Public Function NTSCInt(ByVal oValue As Object) As Integer
        Return CInt(Math.Truncate(NTSCDec(oValue)))
    End Function

    Public Function NTSCDec(ByVal oValue As Object) As Decimal
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        If TypeOf oValue Is String AndAlso Not IsNumeric(oValue) Then Return 0
        Return CDec(oValue)
    End Function

    ''' <summary>A blank or invalid value gives 01/01/1900, the framework's empty date.</summary>
    Public Function NTSCDate(ByVal oValue As Object) As Date
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return New Date(1900, 1, 1)
        If TypeOf oValue Is Date Then Return CDate(oValue)
        Dim dtValue As Date
        If Date.TryParse(oValue.ToString, CultureInfo.CurrentCulture, DateTimeStyles.None, dtValue) Then Return dtValue
        Return New Date(1900, 1, 1)
    End Function

    ''' <summary>A date given as dd/MM/yyyy, returned in the current culture's short form.</summary>
    Public Function IntSetDate(ByVal strDate As String) As String
        Return Date.ParseExact(strDate, "dd/MM/yyyy", CultureInfo.InvariantCulture).ToShortDateString
    End Function

    Public Function FineMese(ByVal strDate As String) As String
        Dim dtDate As Date = NTSCDate(strDate)
        Return New Date(dtDate.Year, dtDate.Month, Date.DaysInMonth(dtDate.Year, dtDate.Month)).ToShortDateString
    End Function

    ''' <summary>Rounds half away from zero to nDec decimals.</summary>
    Public Function ArrDbl(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
        Return Math.Round(dValue, nDec, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Rounds up, away from zero, to nDec decimals.</summary>
    Public Function ArrDblEcc(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
        Dim dFactor As Decimal = CDec(10 ^ nDec)
        Dim dRound As Decimal = ArrDbl(dValue, nDec)
        If Math.Abs(dRound) < Math.Abs(dValue) Then dRound += Math.Sign(dValue) / dFactor
        Return dRound
    End Function

    ' The literals below are valid both in PostgreSQL and in DataTable.Select filters.
    Public Function CStrSQL(ByVal oValue As Object) As String
        Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
    End Function

    Public Function CDblSQL(ByVal oValue As Object) As String
        Return NTSCDec(oValue).ToString(CultureInfo.InvariantCulture)
    End Function

    Public Function CDataSQL(ByVal oValue As Object) As String
        Return "'" & NTSCDate(oValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>The framework's switch: True rethrows errors, False turns them into remote events.</summary>
    Public Property bGestErrorCallThrow As Boolean = False

    Public Function GestErrorCallThrow() As Boolean
        Return bGestErrorCallThrow
    End Function

    ''' <summary>The text of an error (an Exception or Visual Basic's Err), with where it happened.</summary>
    Public Function GestError(ByVal oErr As Object, ByVal oSender As Object, Optional ByVal strFiller1 As String = "",
                                     Optional ByVal strInfoError As String = "", Optional ByVal strFiller2 As String = "",
                                     Optional ByVal bFiller As Boolean = False) As String
        Dim strMsg As String = If(TypeOf oErr Is Exception, CType(oErr, Exception).Message, NTSCStr(oErr.Description))
        Dim strWhere As String = If(oSender Is Nothing, "", oSender.GetType.Name)
        If TypeOf oErr Is Exception Then
            ' The method of the sender where the error arose, from the exception's stack.
            For Each oFrame As StackFrame In New StackTrace(CType(oErr, Exception)).GetFrames
                Dim oMethod As MethodBase = oFrame.GetMethod
                If oMethod IsNot Nothing AndAlso oSender IsNot Nothing AndAlso oMethod.DeclaringType IsNot Nothing AndAlso
                   oMethod.DeclaringType.IsAssignableFrom(oSender.GetType) Then
                    strWhere = oSender.GetType.Name & "." & oMethod.Name
                    Exit For
                End If
            Next
        End If
        Return strWhere & ": " & strMsg & If(strInfoError <> "", " " & strInfoError, "")
    End Function

    ''' <summary>When a custom class is set and has a public method named as the caller's, invokes it
    ''' with the caller's arguments (copied back into aPar) and returns True.</summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustomClass As Object, ByVal oCaller As Object, ByVal oMethod As MethodBase,
                                                     ByRef aPar As ArrayList, ByRef oRetFun As Object) As Boolean
        If oCustomClass Is Nothing Then Return False
        Dim oCustom As MethodInfo = oCustomClass.GetType.GetMethod(oMethod.Name, BindingFlags.Public Or BindingFlags.Instance)
        If oCustom Is Nothing Then Return False
        Dim aArgs() As Object = aPar.ToArray
        oRetFun = oCustom.Invoke(oCustomClass, aArgs)
        aPar = New ArrayList(aArgs)
        Return True
    End Function

    ''' <summary>Creates the entity named strEntity (BExxxxxx stands for the class CLExxxxxx) among the
    ''' loaded assemblies of this program.</summary>
    Public Function NTSIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strUIName As String,
                                          ByVal strEntity As String, ByRef oObj As Object, ByRef strErr As String,
                                          ByVal bFiller As Boolean, Optional ByVal strFiller1 As String = "",
                                          Optional ByVal strFiller2 As String = "") As Boolean
        Dim strClass As String = "SytaVan.CL" & strEntity.Substring(1)
        For Each oAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies
            Dim oType As Type = oAssembly.GetType(strClass, False, True)
            If oType IsNot Nothing Then
                oObj = Activator.CreateInstance(oType)
                Return True
            End If
        Next
        strErr = strClass
        Return False
    End Function

    Public Function SOLNONEXIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strUIName As String,
                                               ByVal strEntity As String, ByRef oObj As Object, ByRef strErr As String,
                                               ByVal bFiller As Boolean) As Boolean
        Return NTSIstanziaDll(strServerDir, strNetDir, strUIName, strEntity, oObj, strErr, bFiller)
    End Function

End Module
