' Turns a fixed set of bracketed placeholder tokens into values computed from the current date and
' time: a year number, a month number or a short date string. Any other input is returned
' unchanged. Errors are reported through the shared error handling, and the input is returned when
' no exception is thrown.
Option Strict Off
Option Explicit On

Imports System
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STD.ClientDataTable
Imports SytaVan.CLDP_NFTIPDOC
Imports SytaVan.CLEVEPNFA

Partial Public Class CLEVEPNFA
	Inherits CLE__BASN
	'------------------------------------------------------------------------------------------------------------------------------------------
	Public Overridable Function ResolveCTRL(ByVal strIn As String) As String

		Dim oData As Date

		Try

            ' The default result is the input itself, so a token matching no Case below passes
            ' through untouched.
            ResolveCTRL = strIn

			Select Case strIn
				' This case and "[#ANNO CORRENTE]" return the same value.
				Case "[#ANNO ATTUALE]"
					oData = Date.Now
					ResolveCTRL = oData.Year.ToString
				Case "[#ANNO SCORSO]"
					' The "yyyy" interval moves one calendar year; a leap day such as 29 February
					' becomes 28 February.
					oData = DateAdd("yyyy", -1, Date.Now)
					ResolveCTRL = oData.Year.ToString
				Case "[#ANNO CORRENTE]"
					oData = Date.Now
					ResolveCTRL = oData.Year.ToString
				Case "[#ANNO CORRENTE-1]"
					oData = DateAdd("yyyy", -1, Date.Now)
					ResolveCTRL = oData.Year.ToString
				Case "[#ANNO CORRENTE+1]"
					oData = DateAdd("yyyy", 1, Date.Now)
					ResolveCTRL = oData.Year.ToString

				Case "[#MESE ATTUALE]"
					oData = Date.Now
					' Month.ToString has no leading zero, so March gives "3".
					ResolveCTRL = oData.Month.ToString
				Case "[#MESE SCORSO]"
					oData = DateAdd("m", -1, Date.Now)
					ResolveCTRL = oData.Month.ToString
				Case "[#DATA ODIERNA]"
					oData = Date.Now
					' ToShortDateString formats using the current culture, so the output text
					' depends on the machine's regional settings.
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA+1M]"
					' The "m" interval adds calendar months and clamps the day to the month's end,
					' so 31 January plus one month gives the last day of February.
					oData = DateAdd("m", 1, Date.Now)
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA+2M]"
					oData = DateAdd("m", 2, Date.Now)
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA+3M]"
					oData = DateAdd("m", 3, Date.Now)
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA+4M]"
					oData = DateAdd("m", 4, Date.Now)
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA+5M]"
					oData = DateAdd("m", 5, Date.Now)
					ResolveCTRL = oData.ToShortDateString

				Case "[#DATA ODIERNA-7]"
					' The -7 and -15 tokens subtract real days.
					oData = DateAdd("d", -7, Date.Now())
					ResolveCTRL = oData.ToShortDateString

				Case "[#DATA ODIERNA-15]"
					oData = DateAdd("d", -15, Date.Now())
					ResolveCTRL = oData.ToShortDateString

				Case "[#DATA ODIERNA-30]"
					' From here on the number in the token maps to whole months, so -30 subtracts
					' one month and -360 subtracts twelve. For example, 31 March gives the last
					' day of February rather than 1 March.
					oData = DateAdd("m", -1, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-60]"
					oData = DateAdd("m", -2, Date.Now())

					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-90]"
					oData = DateAdd("m", -3, Date.Now())
					ResolveCTRL = oData.ToShortDateString

				Case "[#DATA ODIERNA-120]"
					oData = DateAdd("m", -4, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-150]"
					oData = DateAdd("m", -5, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-180]"
					oData = DateAdd("m", -6, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-210]"

					oData = DateAdd("m", -7, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-240]"

					oData = DateAdd("m", -8, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-270]"

					oData = DateAdd("m", -9, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-300]"

					oData = DateAdd("m", -10, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-330]"

					oData = DateAdd("m", -11, Date.Now())
					ResolveCTRL = oData.ToShortDateString
				Case "[#DATA ODIERNA-360]"

					oData = DateAdd("m", -12, Date.Now())
					ResolveCTRL = oData.ToShortDateString
			End Select
		Catch ex As Exception
			' When GestErrorCallThrow returns true, the error is rethrown wrapped in NTSException
			' and the lines after it do not run.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			ResolveCTRL = strIn
		End Try
	End Function
End Class
