Imports System
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.Server
Imports System.Data.SqlTypes
Namespace wawi_basis_2013


Public Class UserDefinedFunctions

	< SqlFunction() > _
	Public Shared Function fn_mail_ok(ByVal email As SqlString) As SqlBoolean
		' klassischer "dummy" test
		Dim mail As String = email.ToString
		' Only a top-level part of 2 to 4 letters after the last dot matches, so longer endings
		' are rejected.
		Dim regex As Regex = New Regex("^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,4}$")
		Dim ok As Boolean = regex.IsMatch(mail)
		Return New SqlBoolean(ok)
	End Function

	' negative zahl AUCH im Format "¤ 1,20 -" bzw. "¤-1,20" erzeugen
	< SqlFunction() > _
Public Shared Function fn_neg_zahl(ByVal sql_wert As SqlString) As SqlMoney

		Dim zahl As Decimal
		Dim wert As String

		' A value shorter than two characters has no second one to check.
		wert = sql_wert.ToString

		' testen, ob an zweiter Stelle ein "-" steht
		If wert.Length > 1 AndAlso wert.Substring(1, 1) = "-" Then wert = "-" & wert.Replace("-", "")

		' Punkte rausnehmen:
		wert = wert.Replace(".", "")

		' Every "-" was removed and one put in front, and dots were taken out as thousands
		' separators, so "1.234,50 -" becomes "-1234,50". Whether the comma counts as a decimal
		' mark depends on the current culture.
		zahl = Decimal.Parse(wert, Globalization.NumberStyles.Currency)

		Return zahl

	End Function

	< SqlFunction() > _
	Public Shared Function hallo() As SqlString

		Return New SqlString("Hallo, ich komme aus der CLR!")

	End Function

End Class
End Namespace
