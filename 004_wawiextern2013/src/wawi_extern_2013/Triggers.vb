Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Server
Imports System.Transactions
Imports System.IO

Namespace wawi_extern_2013
Public Class Triggers
    ''' <summary>
    ''' Runs after inserts into uploads and, for each inserted row, moves the file named in Datei
    ''' from the upload folder into a folder for the Kunde value and today's date.
    ''' </summary>
    <Microsoft.SqlServer.Server.SqlTrigger(Name:="uploads_ins", Target:="uploads", [Event]:="FOR INSERT")> _
    Public Shared Sub uploads_ins()
        Dim command As SqlCommand
        Dim datei As String
        Dim conn As SqlConnection
        Dim reader As SqlDataReader
        Dim sql As String
        Dim sourceDir As String = "e:\inetpub\wwwroot\uploads\",
            source As String,
            projektordner As String = "d:\projekte\dateien\",
            projektnummer As String,
            subdir As String,
            heute As String = DateTime.Today.ToString("yyyy-MM-dd")


        ' The context connection runs inside the inserting statement, which is what makes the
        ' inserted pseudo-table readable.
        conn = New SqlConnection("context connection=true")          ' Host scope
        sql = "SELECT * FROM inserted;"

        conn.Open()                                                  ' Open the connection.
        command = New SqlCommand(sql, conn)                          ' Create a SqlCommand object
        reader = command.ExecuteReader()


        While reader.Read()                   ' Loop through the rows.
            datei = reader("Datei")
            projektnummer = reader("Kunde")
            source = sourceDir & datei
            ' A name equal to its own GetFileName has no folder part, so only files lying directly
            ' in sourceDir pass; "a.pdf" passes, "x\a.pdf" does not.
            If Path.GetFileName(datei) = datei AndAlso File.Exists(source) Then
                subdir = projektordner & projektnummer & "\" & heute
                If Not Directory.Exists(subdir) Then
                    Directory.CreateDirectory(subdir)
                End If
                subdir = subdir & "\" & datei
                ' Copy with overwrite and then delete acts as a move that replaces any same-named
                ' file already in that day's folder.
                File.Copy(source, subdir, True)
                File.Delete(source)
            Else
                Try
                    ' Rolls back the ambient transaction, which undoes the insert; the loop then
                    ' stops, and files moved for earlier rows stay where they were moved.
                    Transaction.Current.Rollback()
                Catch ex As SqlClient.SqlException
                End Try
                Exit While
            End If

        End While


        reader.Close()
        command.Dispose()
        conn.Close()
    End Sub
End Class
End Namespace
