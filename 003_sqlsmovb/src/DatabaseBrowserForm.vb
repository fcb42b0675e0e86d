Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common

Public Class DatabaseBrowserForm
	Dim server_conn As New ServerConnection

	Private Sub datenbankobjekte_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		' Einstellungen vorbereiten
		server_conn.ServerInstance = "dbserver.example"
		' Windows sign-in, so no login name or password is set.
		server_conn.LoginSecure = True

		' Datenbanken einlesen
		datenbanken_einlesen(server_conn)
	End Sub

	Private Sub datenbanken_einlesen(srvconn As ServerConnection)
		Dim server As New Server(srvconn)
		Dim dbname As String

		' Datenbankliste leeren
		lib_db.Items.Clear()

		' Alle Datenbanken einlesen
		For Each datenbank As Database In server.Databases
			dbname = datenbank.Name
			lib_db.Items.Add(dbname)
		Next
	End Sub

	Private Sub tabellen_einlesen(srvconn As ServerConnection, dbname As String)
		Dim server As New Server(srvconn)
		Dim db = server.Databases(dbname)
		Dim hauptknoten As TreeNode
		Dim nodekey As String         ' schlüssel eines Nodes
		Dim nodetext As String        ' anzeigetext
		Dim spalte As Column
		Dim curview As String
		Dim curproc As String


		'Knoten vorbereite
		ObjectTree.Nodes.Clear()
		hauptknoten = New TreeNode("Tabellen")


		' Tabellen einlesen
		For Each tab As Table In db.Tables
			nodekey = tab.Name
			nodetext = tab.Name

			Dim tabellenknoten As TreeNode = hauptknoten.Nodes.Add(nodekey, nodetext)

			For Each spalte In tab.Columns
				Dim spaltenname = spalte.Name
				' The columns go under the node just added for this table, so two tables with the
				' same name in different schemas each keep their own columns.
				tabellenknoten.Nodes.Add(spaltenname, spaltenname & " (" & spalte.DataType.ToString & ")")

			Next
		Next

		' ----------------------------------------------------------
		ObjectTree.Nodes.Add(hauptknoten)
		' Each group is added to ObjectTree before hauptknoten points to the next group's node.
		hauptknoten = New TreeNode("Sichten")

		' Sichten einlesen
		For Each sicht As View In db.Views
			'  zwei Datenbank View von System ausgefiltert
			If sicht.Schema <> "INFORMATION_SCHEMA" And sicht.Schema <> "sys" Then
				curview = sicht.Name
				hauptknoten.Nodes.Add(curview, curview)
			End If
		Next

		ObjectTree.Nodes.Add(hauptknoten)

		hauptknoten = New TreeNode("Gespeicherte Prozeduren")

		' Gespeicherte Prozeduren einlesen
		For Each proc As StoredProcedure In db.StoredProcedures
			curproc = proc.Name
			' Only the sys schema is skipped here; views also skip INFORMATION_SCHEMA.
			If proc.Schema <> "sys" Then
				hauptknoten.Nodes.Add(curproc, curproc)
			End If
		Next

		ObjectTree.Nodes.Add(hauptknoten)
	End Sub

	Private Sub lib_db_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lib_db.SelectedIndexChanged
		tabellen_einlesen(server_conn, lib_db.SelectedItem.ToString)
	End Sub
End Class
