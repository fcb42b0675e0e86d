Imports System.IO

''' <summary>Jobs 9-10: wawi_extern_2013 as the SQL Server stand-in registers and runs it.</summary>
Public Class WawiExternTests

    ''' <summary>
    ''' The trigger assembly is registered once for all tests. A fresh temporary working directory
    ''' means files left from earlier runs cannot affect the File.Exists checks.
    ''' </summary>
    Shared Sub New()
        Host.Register(GetType(wawi_extern_2013.Triggers).Assembly)
        ' The trigger's Windows paths name files in the working directory.
        Directory.SetCurrentDirectory(Directory.CreateTempSubdirectory().FullName)
    End Sub

    ''' <summary>
    ''' One session per call, with the statements run in order and all output returned as one
    ''' string.
    ''' </summary>
    Private Shared Function Run(ParamArray statements As String()) As String
        Dim text As New StringWriter
        Using session As New Session(New TextResults(text))
            Host.Run(session, statements)
        End Using
        Return text.ToString
    End Function

    <Fact>
    Public Sub Pfad_auslesen_listet_die_Dateien()
        ' A separate temp folder holding exactly two files makes the expected row count 2.
        Dim ordner = Directory.CreateTempSubdirectory().FullName
        File.WriteAllText(Path.Combine(ordner, "rechnung.pdf"), "")
        File.WriteAllText(Path.Combine(ordner, "lieferschein.pdf"), "")
        Dim text = Run($"EXEC dbo.sp_pfad_auslesen '{ordner}'")
        ' The pattern allows the two pdf names in either order under the Dateiname header. The
        ' Contains checks then pin down both names.
        Assert.Matches("Dateiname\s+\w+\.pdf\s+\w+\.pdf\s+\(2 Zeile", text)
        Assert.Contains("rechnung.pdf", text)
        Assert.Contains("lieferschein.pdf", text)
    End Sub

    <Fact>
    Public Sub Upload_kommt_in_den_Projektordner()
        ' The file has to exist before the INSERT, since the trigger moves it when the row
        ' arrives.
        File.WriteAllText("e:\inetpub\wwwroot\uploads\plan.dwg", "Plan")
        ' Removing earlier plan.dwg rows first keeps the count at exactly 1.
        Dim text = Run("DELETE FROM dbo.uploads WHERE datei = 'plan.dwg'",
                       "INSERT INTO dbo.uploads (datei, kunde) VALUES ('plan.dwg', 4711)",
                       "SELECT count(*) FROM dbo.uploads WHERE datei = 'plan.dwg'")
        ' The target path is built from kunde 4711 and today's date as yyyy-MM-dd. The file's
        ' content must carry over.
        Assert.Equal("Plan", File.ReadAllText($"d:\projekte\dateien\4711\{Date.Today:yyyy-MM-dd}\plan.dwg"))
        ' The source file is gone, so the upload was moved, not copied.
        Assert.False(File.Exists("e:\inetpub\wwwroot\uploads\plan.dwg"))
        Assert.Matches("count\s+1\s", text)
    End Sub

    <Fact>
    Public Sub Fehlende_Datei_rollt_den_Insert_zurueck()
        File.WriteAllText("e:\inetpub\wwwroot\uploads\skizze.dwg", "Skizze")
        ' fehlt.dwg has no file to move. Because both rows come in one INSERT, its failure ends
        ' the transaction in the trigger and neither row remains.
        Dim text = Run("INSERT INTO dbo.uploads (datei, kunde) VALUES ('fehlt.dwg', 4711), ('skizze.dwg', 4711)",
                       "SELECT count(*) FROM dbo.uploads WHERE datei IN ('fehlt.dwg', 'skizze.dwg')")
        Assert.Contains("Die Transaktion endete im Trigger", text)
        Assert.Matches("count\s+0\s", text)
        ' The rolled-back row's file stays where it was.
        Assert.True(File.Exists("e:\inetpub\wwwroot\uploads\skizze.dwg"))
    End Sub

End Class
