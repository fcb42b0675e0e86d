' Books stock movements from a Windows Forms dialog through two stored procedures. Each button
' handler checks three text boxes, converts them implicitly to Integer, Short and Integer, then
' calls a shared Datenzugriff method. That method opens a connection from the wawi setting, runs
' its procedure with parameters and returns a status through the ByRef ok argument. One path reads
' the status from the first column of the first result row, the other from an output parameter.
' Only SqlException is caught around the call, so a refused booking leaves ok at its default 0 and
' the form reports failure.
Imports System.Data.SqlClient

Public Class ADONET

    Private Sub btn_proz_select_Click(sender As Object, e As EventArgs) Handles btn_proz_select.Click

        ' Empty fields are rejected in field order, so focus lands on the first empty box. Text that
        ' does not convert to a number is reported as an input error too.
        Dim artikel As Integer
        Dim lager As Short
        Dim stk As Integer
        ' ok starts at 0 and changes only when the data-access method assigns it through ByRef, so
        ' a call that fails before that point reports failure.
        Dim ok As Short

        'Abfrage auf Eingabefehler
        If txt_artikel.Text = "" Then
            MessageBox.Show("Geben Sie eine Artikelnummer ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txt_artikel.Focus()
        ElseIf txt_lager.Text = "" Then
            MessageBox.Show("Geben Sie eine Lagernummer ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txt_lager.Focus()
        ElseIf txt_stk.Text = "" Then
            MessageBox.Show("Geben Sie bitte eine Menge ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txt_stk.Focus()
        Else
            'Aufruf der SP mittels SELECT in Funktion schreiben
            Try
                artikel = txt_artikel.Text
                ' The text converts implicitly. Non-numeric text throws, and a warehouse number
                ' outside -32768..32767 overflows the Short; both are shown as an input error.
                lager = txt_lager.Text
                ' Negative text such as "-5" converts without error, so whether a negative
                ' quantity is accepted is left to the procedure.
                stk = txt_stk.Text
            Catch ex As Exception
                MessageBox.Show("Geben Sie gültige Zahlen ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try

            Try
                ' Any exception other than SqlException propagates out of this handler.
                Datenzugriff.LagerbuchungSelect(artikel, lager, stk, ok)
            Catch ex As SqlException
                ' The server refused the booking, e.g. a Lager-Nr. above 255; ok stays 0.
            End Try

            ' Only statuses 1 and 2 count as success here; 0, negative or any other value shows
            ' the failure message.
            Select Case ok
                Case 1
                    MessageBox.Show("Buchung erfolgreich! (Update)", "Lagerbuchung", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case 2
                    MessageBox.Show("Buchung erfolgreich! (Insert)", "Lagerbuchung", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Case Else
                    MessageBox.Show("Buchung nicht erfolgreich!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Validates and converts exactly like the select handler, but books through the
    ''' output-parameter procedure and cannot tell an update from an insert.
    ''' </summary>
    Private Sub btn_proz_output_Click(sender As Object, e As EventArgs) Handles btn_proz_output.Click
        Dim artikel As Integer
        Dim lager As Short
        Dim stk As Integer
        Dim ok As Short

        'Abfrage auf Eingabefehler
        If txt_artikel.Text = "" Then
            MessageBox.Show("Geben Sie eine Artikelnummer ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txt_artikel.Focus()
        ElseIf txt_lager.Text = "" Then
            MessageBox.Show("Geben Sie eine Lagernummer ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txt_lager.Focus()
        ElseIf txt_stk.Text = "" Then
            MessageBox.Show("Geben Sie bitte eine Menge ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txt_stk.Focus()
        Else
            'Aufruf der SP mit OUTPUT in Funktion schreiben
            Try
                artikel = txt_artikel.Text
                lager = txt_lager.Text
                stk = txt_stk.Text
            Catch ex As Exception
                MessageBox.Show("Geben Sie gültige Zahlen ein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try

            Try
                Datenzugriff.LagerbuchungAufruf(artikel, lager, stk, ok)
            Catch ex As SqlException
                ' The server refused the booking; ok stays 0.
            End Try

            ' Any positive status succeeds here, so a returned 3 would show success in this
            ' handler but failure in the select handler.
            If ok > 0 Then
                MessageBox.Show("Buchung erfolgreich!", "Lagerbuchung", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Buchung nicht erfolgreich!", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    Private Sub ADONET_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class

''' <summary>
''' Each shared method opens its own connection per call and closes it in Finally, so no connection
''' state is kept between calls.
''' </summary>
Public Class Datenzugriff

    Public Shared Sub LagerbuchungSelect(ByVal artikel As Integer, ByVal lager As Short, ByVal stk As Integer, ByRef ok As Short)
        Dim con As SqlConnection
        Dim sqlstr As String
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader
        Dim constr As String

        con = New SqlConnection()
        constr = My.Settings.wawi
        con.ConnectionString = constr
        ' Open runs before the Try, so if it fails there is no open connection to close; once
        ' open, Finally closes it even when execution throws.
        con.Open()

        'Aufruf der SP mittels SELECT
        sqlstr = "EXEC dbo.sp_lagerbuchung_clr_select @artikel, @lager, @stk"
        cmd = New SqlCommand(sqlstr, con)
        ' AddWithValue infers the SQL type from the .NET type, so Integer arguments go as int and
        ' the Short as smallint.
        cmd.Parameters.AddWithValue("@artikel", artikel)
        cmd.Parameters.AddWithValue("@lager", lager)
        cmd.Parameters.AddWithValue("@stk", stk)

        Try
            reader = cmd.ExecuteReader
            ' If the procedure returns no row, Read returns False and reader(0) throws, and that
            ' exception is not a SqlException.
            reader.Read()
            ' The first column arrives as Object and converts implicitly to Short, so a DBNull or
            ' an out-of-range value throws here.
            ok = reader(0)
            reader.Close()

            cmd.Dispose()
        Finally
            con.Close()
        End Try
    End Sub

    Public Shared Sub LagerbuchungAufruf(ByVal artikel As Integer, ByVal lager As Short, ByVal stk As Integer, ByRef ok As Short)

        Dim con As SqlConnection
        Dim sqlstr As String
        Dim cmd As SqlCommand
        Dim constr As String

        con = New SqlConnection()
        constr = My.Settings.wawi
        con.ConnectionString = constr
        con.Open()

        'Aufruf als SP mit OUTPUT
        sqlstr = "EXEC dbo.sp_lagerbuchung_clr_output @artikel, @lager, @stk, @ok OUTPUT"
        cmd = New SqlCommand(sqlstr, con)
        cmd.Parameters.AddWithValue("@artikel", artikel)
        cmd.Parameters.AddWithValue("@lager", lager)
        cmd.Parameters.AddWithValue("@stk", stk)
        ' The 0 only lets AddWithValue infer an int type; once Direction is Output, the value is
        ' not sent.
        cmd.Parameters.AddWithValue("@ok", 0)
        cmd.Parameters("@ok").Direction = ParameterDirection.Output

        Try
            cmd.ExecuteNonQuery()
            ' Value holds what the procedure assigned to @ok, converted implicitly to Short; a
            ' DBNull here would fail the conversion.
            ok = cmd.Parameters("@ok").Value

            cmd.Dispose()
        Finally
            con.Close()
        End Try
    End Sub

End Class
