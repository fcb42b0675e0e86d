using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;
using System.IO;
using System.Transactions;

public class StoredProcedures
{
    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void sp_pfad_auslesen(SqlString pfad)
    {
        SqlMetaData column = new SqlMetaData("Dateiname", SqlDbType.NVarChar, 100);
        SqlDataRecord rekord = new SqlDataRecord(column);
        DirectoryInfo verzeichnis = new DirectoryInfo(Convert.ToString(pfad));
        SqlContext.Pipe.SendResultsStart(rekord);
        if (verzeichnis.Exists) //prüft die Existenz eines Verzeichnisses
        {
            foreach (FileInfo datei in verzeichnis.GetFiles()) //listet die Dateien im Verzeichnis auf
            {
                rekord.SetValue(0, datei.Name);
                SqlContext.Pipe.SendResultsRow(rekord);
            }
        }
        SqlContext.Pipe.SendResultsEnd();
    }
};
public class Triggers
{
    [Microsoft.SqlServer.Server.SqlTrigger(Name = "uploads_ins", Target = "uploads", Event = "FOR INSERT")]
    public static void uploads_ins()
    {
        string datei = null;
        string kunde = null;
        string quellpfad = null;
        string zielpfad = null;
        string quelldatei = null;
        string neuPfad = null;
        SqlCommand cmd = null;
        SqlConnection verbindung = new SqlConnection(@"context connection=true");
        SqlDataReader reader = null;
        string abfrage = null;
        quellpfad = @"c:\inetpub\wwwroot\uploads\";
        zielpfad = @"d:\projekte\dateien\";

        verbindung.Open();
        abfrage = @"SELECT datei, kunde FROM inserted;";

        cmd = new SqlCommand(abfrage, verbindung);
        reader = cmd.ExecuteReader();
        datei = "leer";

        while (reader.Read())
        {
            datei = reader.GetString(0);
            kunde = Convert.ToString(reader.GetInt32(1));
            quelldatei = quellpfad + datei;
            neuPfad = zielpfad + kunde + @"\" + DateTime.Today.ToString("yyyy-MM-dd"); //erzeugt den Zielpfad in Abhängigkeit von der Kundennummer und setzt darunter einen Ordner im Format YYYY-MM-DD (JAHR-MONAT-TAG)
            if (LiegtInnerhalb(quellpfad, quelldatei) && LiegtInnerhalb(neuPfad + @"\", neuPfad + @"\" + datei) && File.Exists(quelldatei)) //prüft die Existenz der Datei im Dateispeicher auf dem Webserver
            {
                if (!Directory.Exists(neuPfad)) //prüft die Existenz eines Verzeichnisses
                {
                    Directory.CreateDirectory(neuPfad); //erstellt den Ordner, falls noch nicht vorhanden
                }
                neuPfad = neuPfad + @"\" + datei;
                File.Copy(quelldatei, neuPfad, true); //kopiert die gewünschte Datei in den neuen Zielordner
                File.Delete(quelldatei); //löscht die kopierte Datei im Ursprungsordner
            }
            else
            {
                Transaction.Current.Rollback();//macht die Einfügeoperation zurück, wenn die Datei nicht existiert
                break;
            }
        }
        reader.Close();
        cmd.Dispose();
        verbindung.Close();
    }

    private static bool LiegtInnerhalb(string basis, string pfad)
    {
        string basisVoll = Path.GetFullPath(basis);
        if (!basisVoll.EndsWith(@"\"))
        {
            basisVoll = basisVoll + @"\";
        }
        string pfadVoll = Path.GetFullPath(pfad);
        return pfadVoll.StartsWith(basisVoll, StringComparison.OrdinalIgnoreCase) && pfadVoll.Length > basisVoll.Length;
    }
};
