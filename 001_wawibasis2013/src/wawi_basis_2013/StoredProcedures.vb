Imports System
Imports Microsoft.SqlServer.Server
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Namespace wawi_basis_2013
''' <summary>
''' All four procedures book stock the same way and differ only in how the row count reaches the
''' caller.
''' </summary>
Public Class StoredProcedures

	''' <summary>
	''' The count comes back through the ByRef parameter, which is an OUTPUT parameter in SQL.
	''' </summary>
	<SqlProcedure()> _
	Public Shared Sub sp_lagerbuchung_clr_output(ByVal artikel As SqlInt32, _
													 ByVal lager As SqlByte, _
													 ByVal stk As SqlInt32, _
													 ByRef anzahl As SqlInt32)

		' Verbindung mit WAWI-DB öffnen
		Dim cn As SqlConnection = New SqlConnection("context connection=true")
		' The context connection runs inside the calling session, so no connection string or login
		' is needed.
		cn.Open()

		' dbo.lagerstand ändern
		Dim sql_str As String = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;"
		Dim cmd As SqlCommand = New SqlCommand(sql_str, cn)

		cmd.Parameters.AddWithValue("@artikel", artikel)
		cmd.Parameters.AddWithValue("@lager", lager)
		cmd.Parameters.AddWithValue("@stk", stk)

		' Ausgabe: anzahl der geänderten Bestände
		anzahl = cmd.ExecuteNonQuery()

		' Bestand wurde noch nie angefasst, am lagerstand gibt es noch keinen Eintrag
		If anzahl = 0 Then
			' The insert runs only when no row was updated. It reuses the command and its three
			' parameters, so a negative stk becomes a negative starting quantity, e.g. stk = -3
			' gives menge = -3.
			Try
				sql_str = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);"
				cmd.CommandText = sql_str
				anzahl = cmd.ExecuteNonQuery()

			Catch ex As Exception
				' -1 tells a failed insert apart from 0. The exception itself does not reach the
				' caller.
				anzahl = -1		' Fehler beim Einfügen aufgetreten
			End Try
		End If

		' auch bei Fehler !
		cmd.Dispose()
		cn.Close()

	End Sub

	''' <summary>
	''' The count goes out as a message, not as a result set.
	''' </summary>
	< Microsoft.SqlServer.Server.SqlProcedure()> _
	Public Shared Sub sp_lagerbuchung_clr_print(ByVal artikel As SqlInt32, _
													 ByVal lager As SqlByte, _
													 ByVal stk As SqlInt32)


		' Verbindung mit WAWI-DB öffnen
		Dim cn As SqlConnection = New SqlConnection("context connection=true")
		cn.Open()

		' dbo.lagerstand ändern
		Dim sql_str As String = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;"
		Dim cmd As SqlCommand = New SqlCommand(sql_str, cn)

		cmd.Parameters.AddWithValue("@artikel", artikel)
		cmd.Parameters.AddWithValue("@lager", lager)
		cmd.Parameters.AddWithValue("@stk", stk)

		Dim anzahl As Integer

		' Ausgabe: anzahl der geänderten Bestände
		anzahl = cmd.ExecuteNonQuery()

		' Bestand wurde noch nie angefasst, am lagerstand gibt es noch keinen Eintrag
		If anzahl = 0 Then
			Try
				sql_str = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);"
				cmd.CommandText = sql_str
				anzahl = cmd.ExecuteNonQuery()

			Catch ex As Exception
				anzahl = -1		' Fehler beim Einfügen aufgetreten
			End Try
		End If

		' auch bei Fehler !
		cmd.Dispose()
		cn.Close()

		' Ausgabe: Geänderte_Zeilen
		Microsoft.SqlServer.Server.SqlContext.Pipe.Send(anzahl.ToString)

	End Sub

	''' <summary>
	''' The count goes out as the return value, so the caller needs no OUTPUT parameter.
	''' </summary>
	< Microsoft.SqlServer.Server.SqlProcedure()> _
	Public Shared Function sp_lagerbuchung_clr_return(ByVal artikel As SqlInt32, _
													 ByVal lager As SqlByte, _
													 ByVal stk As SqlInt32) As SqlInt32

		' Verbindung mit WAWI-DB öffnen
		Dim cn As SqlConnection = New SqlConnection("context connection=true")
		cn.Open()

		' dbo.lagerstand ändern
		Dim sql_str As String = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;"
		Dim cmd As SqlCommand = New SqlCommand(sql_str, cn)

		cmd.Parameters.AddWithValue("@artikel", artikel)
		cmd.Parameters.AddWithValue("@lager", lager)
		cmd.Parameters.AddWithValue("@stk", stk)

		Dim anzahl As Integer

		' Ausgabe: anzahl der geänderten Bestände
		anzahl = cmd.ExecuteNonQuery()

		' Bestand wurde noch nie angefasst, am lagerstand gibt es noch keinen Eintrag
		If anzahl = 0 Then
			Try
				sql_str = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);"
				cmd.CommandText = sql_str
				anzahl = cmd.ExecuteNonQuery()

			Catch ex As Exception
				anzahl = -1		' Fehler beim Einfügen aufgetreten
			End Try
		End If

		' auch bei Fehler !
		cmd.Dispose()
		cn.Close()

		' Ausgabe: ohne im Aufruf zu definieren
		' EXEC @return_value = [dbo].[sp_lagerbuchung_clr_return]
		'		@artikel = 7,
		'		@lager = 2,
		'		@stk = 12
		' SELECT	'Return Value' = @return_value
		Return New SqlInt32(anzahl)

	End Function


	''' <summary>
	''' The count goes out as a one-row result set with the int column "Ergebnis".
	''' </summary>
	< Microsoft.SqlServer.Server.SqlProcedure()> _
	Public Shared Sub sp_lagerbuchung_clr_select(ByVal artikel As SqlInt32, _
													 ByVal lager As SqlByte, _
													 ByVal stk As SqlInt32)

		Dim anzahl As Integer

		' Verbindung mit WAWI-DB öffnen
		Dim cn As SqlConnection = New SqlConnection("context connection=true")

		' Daten definieren:
		Dim col_meta As New SqlMetaData("Ergebnis", SqlDbType.Int)
		Dim record As New SqlDataRecord(New SqlMetaData() {col_meta})

		' öffnen
		cn.Open()

		' dbo.lagerstand ändern
		Dim sql_str As String = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;"
		Dim cmd As SqlCommand = New SqlCommand(sql_str, cn)

		cmd.Parameters.AddWithValue("@artikel", artikel)
		cmd.Parameters.AddWithValue("@lager", lager)
		cmd.Parameters.AddWithValue("@stk", stk)

		' Ausgabe: anzahl der geänderten Bestände
		anzahl = cmd.ExecuteNonQuery()

		' Bestand wurde noch nie angefasst, am lagerstand gibt es noch keinen Eintrag
		If anzahl = 0 Then
			Try
				sql_str = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);"
				cmd.CommandText = sql_str
				anzahl = cmd.ExecuteNonQuery()

			Catch ex As Exception
				anzahl = -1		' Fehler beim Einfügen aufgetreten
			End Try
		End If

		' auch bei Fehler !
		cmd.Dispose()
		cn.Close()

		' Ausgabe: Ergebnis als Datensatz
		record.SetValue(0, anzahl)
		' SendResultsStart sends only the column layout, and the row follows separately, so this
		' order is required.
		Microsoft.SqlServer.Server.SqlContext.Pipe.SendResultsStart(record)
		Microsoft.SqlServer.Server.SqlContext.Pipe.SendResultsRow(record)
		Microsoft.SqlServer.Server.SqlContext.Pipe.SendResultsEnd()

	End Sub

End Class
End Namespace
