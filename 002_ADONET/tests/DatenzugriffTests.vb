Imports System.Configuration

''' <summary>Jobs 11-12: the bookings as the form calls them, through the SQL Server stand-in over TDS.</summary>
Public Class DatenzugriffTests

    Private Const Verbindung = "server=127.0.0.1;database=wawi;User ID=sa;Password=wawi"

    Shared Sub New()
        ' What the README's start writes into ADONET.exe.config: My.Settings.wawi points at the stand-in.
        Dim settings = GetType(Datenzugriff).Assembly.GetType("ADONET.My.MySettings").GetProperty("Default").GetValue(Nothing)
        CType(settings, ApplicationSettingsBase)("wawi") = Verbindung
    End Sub

    Private Shared Function Sql(text As String) As Object
        Using con As New SqlConnection(Verbindung)
            con.Open()
            Return New SqlCommand(text, con).ExecuteScalar()
        End Using
    End Function

    Private Delegate Sub Buchung(artikel As Integer, lager As Short, stk As Integer, ByRef ok As Short)

    ''' <summary>Books 12 twice: the first booking inserts the row, the next adds to it.</summary>
    Private Shared Sub Buchen(buchung As Buchung, artnr As Integer)
        Dim ok As Short
        Sql($"DELETE FROM dbo.lagerstand WHERE artnr = {artnr}")
        buchung(artnr, 2, 12, ok)
        Assert.Equal(1S, ok)
        buchung(artnr, 2, 12, ok)
        Assert.Equal(1S, ok)
        Assert.Equal(24, Sql($"SELECT menge FROM dbo.lagerstand WHERE artnr = {artnr}"))
    End Sub

    <Fact>
    Public Sub Buchung_mit_SELECT()
        Buchen(AddressOf Datenzugriff.LagerbuchungSelect, 9200)
    End Sub

    <Fact>
    Public Sub Buchung_mit_OUTPUT()
        Buchen(AddressOf Datenzugriff.LagerbuchungAufruf, 9210)
    End Sub

    <Fact>
    Public Sub Fehler_der_Prozedur_kommt_als_SqlException()
        Dim ok As Short
        ' Lager-Nr. 300 does not fit the procedure's tinyint parameter.
        Assert.Throws(Of SqlException)(Sub() Datenzugriff.LagerbuchungAufruf(9220, 300, 12, ok))
        Assert.Null(Sql("SELECT menge FROM dbo.lagerstand WHERE artnr = 9220"))
    End Sub

    <Fact>
    Public Sub Falsche_Lager_Nr_wird_gemeldet()
        Dim titel As New List(Of String)
        Using form As New Global.ADONET.ADONET, meldungen As New Timer With {.Interval = 100}
            ' Closes each message box the form shows and keeps its title.
            AddHandler meldungen.Tick, Sub()
                                           For Each meldung In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList
                                               titel.Add(meldung.Text)
                                               meldung.Close()
                                           Next
                                       End Sub
            form.Show()
            meldungen.Start()
            form.Controls("txt_artikel").Text = "9230"
            form.Controls("txt_stk").Text = "12"
            ' 70000 is no Short; 300 is, but the procedure's tinyint refuses it.
            For Each lager In {"70000", "300"}
                form.Controls("txt_lager").Text = lager
                CType(form.Controls("btn_proz_select"), Button).PerformClick()
                CType(form.Controls("btn_proz_output"), Button).PerformClick()
            Next
        End Using
        Assert.Equal({"Eingabefehler", "Eingabefehler", "Fehler", "Fehler"}, titel)
    End Sub

End Class
