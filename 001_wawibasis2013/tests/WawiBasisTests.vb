Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>Jobs 1-8: wawi_basis_2013 as the SQL Server stand-in registers and runs it.</summary>
Public Class WawiBasisTests

    ''' <summary>
    ''' Registering the procedure assembly in the shared constructor runs once, before any test in
    ''' the class, so dbo.hallo, the fn_ functions and the sp_lagerbuchung procedures are all
    ''' available to every Run call.
    ''' </summary>
    Shared Sub New()
        Host.Register(GetType(wawi_basis_2013.StoredProcedures).Assembly)
    End Sub

    ''' <summary>
    ''' Each call opens its own session, runs the statements in order and returns all their printed
    ''' results as one string, which the tests search with Contains or regex patterns.
    ''' </summary>
    Private Shared Function Run(ParamArray statements As String()) As String
        Dim text As New StringWriter
        Using session As New Session(New TextResults(text))
            Host.Run(session, statements)
        End Using
        Return text.ToString
    End Function

    <Fact>
    Public Sub Hallo_gruesst()
        Assert.Contains("Hallo, ich komme aus der CLR!", Run("SELECT dbo.hallo()"))
    End Sub

    <Fact>
    Public Sub Neg_zahl_liest_das_Minus_an_seiner_Stelle()
        ' With de-DE as the current culture, the expected values show a decimal comma. The four
        ' inputs cover a trailing minus after a space, a trailing minus with no space, a minus
        ' behind a currency sign, and no minus at all.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Dim text = Run("SELECT dbo.fn_neg_zahl('1.234,50 -')", "SELECT dbo.fn_neg_zahl('7-')",
                       "SELECT dbo.fn_neg_zahl('€-1,20')", "SELECT dbo.fn_neg_zahl('5')")
        ' Each value is expected with four decimals, and the ".*" parts skip whatever the text
        ' results print between the four results.
        Assert.Matches("-1234,5000\s+.*\s+-7,0000\s+.*\s+-1,2000\s+.*\s+5,0000", text)
    End Sub

    <Fact>
    Public Sub Mail_ok_prueft_die_Adresse()
        ' Only the address with a dotted domain passes, so True must come before False.
        Assert.Matches("True\s+.*\s+False", Run("SELECT dbo.fn_mail_ok('einkauf@wawi.de')", "SELECT dbo.fn_mail_ok('einkauf@wawi')"))
    End Sub

    <Fact>
    Public Sub Liste_verkettet_die_Werte()
        ' The NULL row is dropped from the aggregate: "a;b;c" has no empty entry and keeps the row
        ' order.
        Assert.Matches("\sa;b;c\s", Run("SELECT dbo.fn_liste(x) FROM (VALUES ('a'), (NULL), ('b'), ('c')) v(x)"))
    End Sub

    <Fact>
    Public Sub Liste_aus_nur_NULL_ist_NULL()
        Assert.Matches("\sNULL\s", Run("SELECT dbo.fn_liste(x) FROM (VALUES (NULL::text), (NULL)) v(x)"))
    End Sub

    ''' <summary>Books 12 twice (insert, then update to 24), then NULL for a new article, whose insert fails.</summary>
    Private Shared Sub Buchen(proc As String, artnr As Integer, muster As String, Optional output As String = "")
        ' The DELETE resets the article so the first EXEC inserts. With artnr + 1 and a NULL
        ' quantity the third EXEC targets a new article, and the final SELECT reads only the
        ' original one.
        Dim text = Run($"DELETE FROM dbo.lagerstand WHERE artnr = {artnr}",
                       $"EXEC dbo.{proc} {artnr}, 2, 12{output}",
                       $"EXEC dbo.{proc} {artnr}, 2, 12{output}",
                       $"EXEC dbo.{proc} {artnr + 1}, 2, NULL{output}",
                       $"SELECT menge FROM dbo.lagerstand WHERE artnr = {artnr}")
        ' Group 1 of muster pulls each procedure's report out of the three EXECs: 1, 1, then -1
        ' for the failed insert.
        Assert.Equal({"1", "1", "-1"}, Regex.Matches(text, muster).Select(Function(m) m.Groups(1).Value))
        ' 12 + 12 = 24 shows that the second booking added to the inserted row.
        Assert.Matches("menge\s+24\s", text)
    End Sub

    <Fact>
    Public Sub Buchung_mit_OUTPUT()
        Buchen("sp_lagerbuchung_clr_output", 9100, "@anzahl = (-?\d+)", ", @anzahl OUTPUT")
    End Sub

    <Fact>
    Public Sub Buchung_mit_Meldung()
        ' The pattern only takes a 1 or -1 that stands alone on its own line, as a printed
        ' message.
        Buchen("sp_lagerbuchung_clr_print", 9110, "(?m)^(-?1)$")
    End Sub

    <Fact>
    Public Sub Buchung_mit_Rueckgabewert()
        Buchen("sp_lagerbuchung_clr_return", 9120, "Rückgabewert: (-?\d+)")
    End Sub

    <Fact>
    Public Sub Buchung_mit_Ergebnis()
        Buchen("sp_lagerbuchung_clr_select", 9130, "Ergebnis\s+(-?\d+)")
    End Sub

End Class
