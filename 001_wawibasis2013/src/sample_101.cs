using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;
using System.Text.RegularExpressions; // Gibt Zugriff auf die Bibliothek regualere Ausdrücke
using System.IO;
using System.Text;

public class UserDefinedFunctions
{
    [Microsoft.SqlServer.Server.SqlFunction()]
    public static SqlString hallo()
    {
        return new SqlString("Hallo, ich komme aus der CLR ;-)");

    }

    /// <summary>
    /// Turns a formatted number whose sign trails (read from the second-to-last character) into
    /// money; dots are stripped before conversion, so they are treated as group separators.
    /// </summary>
    [Microsoft.SqlServer.Server.SqlFunction()]
    public static SqlMoney fn_neg_zahl(SqlString sql_wert)
    {
        // Hilfsvariable definieren
        decimal d = 0;

        // Ergebnisparameter
        SqlMoney retValue = new SqlMoney();

        // Hilfsvariabel für den String
        string HilfsString = null;

        // Globain Strint-Variable als SQL-Wert übergeben
        HilfsString = Convert.ToString (sql_wert);

        // Bei Minus am Ende, setze Minus vorne
        if (HilfsString.Length >= 2 && HilfsString.Substring(HilfsString.Length - 2, 1) == "-")
        {
            // All minus signs are removed and a single one is put in front, so the value is read
            // as negative.
            HilfsString = "-" + HilfsString.Replace("-", "");
        }

        // Punkte entfernen
        HilfsString = HilfsString.Replace(".", "");

        // In die Hilfsvariabe übertragen
        d = decimal.Parse(HilfsString, System.Globalization.NumberStyles.Currency);

        // Übertragen
        retValue = d;

        // Conversion failures from decimal.Parse propagate to the caller as an error.
        return retValue;

    }

    /// <summary>
    /// Accepts only addresses whose last label has 2 to 4 letters, so longer domain endings return
    /// false.
    /// </summary>
    [Microsoft.SqlServer.Server.SqlFunction()]
    public static SqlBoolean fn_mail_ok(SqlString email)
    {
        // Hilfsvariable
        String s = Convert.ToString(email);

        // Reguläre Ausdrücke definieren.
        Regex rgx = new Regex(@"^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,4}$");

        // Ist es ok?
        bool ergebnis = rgx.IsMatch(s);

        return ergebnis;
    }
};

/// <summary>
/// Four variants of the same stock booking that differ only in how the affected row count reaches
/// the caller: output parameter, message, return value or result set.
/// </summary>
public class StoredProcedures
{
    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void sp_lagerbuchung_clr_output(SqlInt32 artikel, SqlByte lager, SqlInt32 stk, out SqlInt32 anzahl)
    {
        string SqlBefehl = null;
        // The context connection runs inside the calling session and its transaction, so no
        // separate login or connection string is needed.
        SqlConnection cnn = new SqlConnection("context connection=true");
        SqlCommand cmd = null;

        // Open is required before ExecuteNonQuery; the context connection allows only one open
        // connection per call.
        cnn.Open();

        // ZUERST EIN UPDATE
        SqlBefehl = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        // AUF Context Connection Ausrichten
        cmd = new SqlCommand(SqlBefehl, cnn);

        // EINFÜGEN MIT STATEMENT
        cmd.Parameters.AddWithValue("@artikel", artikel);
        // The same parameters are reused by the INSERT below, so their names must match in both
        // statements.
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);

        // Jetzt ausführen
        anzahl = cmd.ExecuteNonQuery();


        // Ist ANZAHL 0? Dann passiert was!
        if (anzahl == 0)
        {
            // SCHNELL EINEN INSERT
            // Das Update routet auf einen neuen eintrag

            try
            {

                // Reached only when the UPDATE touched no row, meaning no stock row exists yet for
                // this item and warehouse.
                SqlBefehl = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";

                // AUF Context Connection Ausrichten
                cmd.CommandText = SqlBefehl;

                // Jetzt ausführen
                anzahl = cmd.ExecuteNonQuery ();
                
            }
            catch 
            {
                // Fehler, keine Inserts, nur UPDATE zulassen
                // Exceptionhandling in einer Parameterübergabe nicht möglich

                anzahl = -1;
            }

        }

        // Marks the end of the command's use; the count in anzahl is 1 for an update or insert, 0
        // is never left, and -1 means the insert failed.
        cmd.Dispose();
        cnn.Close();
    }

    /// <summary>
    /// Sends the row count as a text message to the client instead of returning it.
    /// </summary>
    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void sp_lagerbuchung_clr_print(SqlInt32 artikel, SqlByte lager, SqlInt32 stk)
    {
        // Variable für den SQLBEFEHL 
        string SqlBefehl = null;

        // Variable für die Anzahl
        int anzahl = 0;

        SqlCommand cmd = null;

        SqlConnection cnn = new SqlConnection("context connection=true");


        // Connection Aufbauen
        cnn.Open();

        // ZUERST EIN UPDATE
        SqlBefehl = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        // AUF Context Connection Ausrichten
        cmd = new SqlCommand(SqlBefehl, cnn);

        // EINFÜGEN MIT STATEMENT
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);

        // Jetzt ausführen
        anzahl = cmd.ExecuteNonQuery();


        // Ist ANZAHL 0? Dann passiert was!
        if (anzahl == 0)
        {
            // SCHNELL EINEN INSERT
            // Das Update routet auf einen neuen eintrag

            try
            {

                SqlBefehl = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";

                // AUF Context Connection Ausrichten
                cmd.CommandText = SqlBefehl;

                // Jetzt ausführen
                anzahl = cmd.ExecuteNonQuery();

            }
            catch
            {
                // Fehler, keine Inserts, nur UPDATE zulassen
                // Exceptionhandling in einer Parameterübergabe nicht möglich

                anzahl = -1;
            }

        }

        // The message is sent after the command is released; the client sees -1 when the insert
        // failed.
        cmd.Dispose();
        cnn.Close();

        // Ausgabe der Proc
        SqlContext.Pipe.Send(Convert.ToString(anzahl));
    }

    [Microsoft.SqlServer.Server.SqlProcedure]
    public static SqlInt32 sp_lagerbuchung_clr_return(SqlInt32 artikel, SqlByte lager, SqlInt32 stk)
    {
        // Variable für den SQLBEFEHL 
        string SqlBefehl = null;

        // VAriablen, muss addiert werden in einem
        // TSQL-Batch
        SqlCommand cmd = null;        
        int anzahl = 0;

        SqlConnection cnn = new SqlConnection("context connection=true");

        // Connection Aufbauen
        cnn.Open();

        // ZUERST EIN UPDATE
        SqlBefehl = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        // AUF Context Connection Ausrichten
        cmd = new SqlCommand(SqlBefehl, cnn);

        // EINFÜGEN MIT STATEMENT
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);

        // Jetzt ausführen
        anzahl = cmd.ExecuteNonQuery();

        // Ist ANZAHL 0? Dann passiert was!
        if (anzahl == 0)
        {
            // SCHNELL EINEN INSERT
            // Das Update routet auf einen neuen eintrag

            try
            {

                SqlBefehl = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";

                // AUF Context Connection Ausrichten
                cmd.CommandText = SqlBefehl;

                // Jetzt ausführen
                anzahl = cmd.ExecuteNonQuery();

            }
            catch
            {
                // Fehler, keine Inserts, nur UPDATE zulassen
                // Exceptionhandling in einer Parameterübergabe nicht möglich

                anzahl = -1;
            }

        }

        cmd.Dispose();
        cnn.Close();

        // -1 signals a failed insert because the catch block swallows the exception.
        return anzahl;
    }

    /// <summary>
    /// Returns the row count as a one-row, one-column result set named Ergebnis.
    /// </summary>
    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void sp_lagerbuchung_clr_select(SqlInt32 artikel, SqlByte lager, SqlInt32 stk)
    {
        // Variable für den SQLBEFEHL 
        string SqlBefehl = null;

        // VAriablen, muss addiert werden in einem
        // TSQL-Batch
        SqlCommand cmd = null;
        int anzahl = 0;

        SqlConnection cnn = new SqlConnection("context connection=true");

        // Column metadata must be defined before the record, and SetValue index 0 refers to this
        // single column.
        SqlMetaData spalte = new SqlMetaData("Ergebnis", SqlDbType.Int);
        // This is the data record that will get sent back to the client
        
        SqlDataRecord record = new SqlDataRecord(new SqlMetaData[] { spalte });

        // Connection Aufbauen
        cnn.Open();

        // ZUERST EIN UPDATE
        SqlBefehl = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        // AUF Context Connection Ausrichten
        cmd = new SqlCommand(SqlBefehl, cnn);

        // EINFÜGEN MIT STATEMENT
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);

        // Jetzt ausführen
        anzahl = cmd.ExecuteNonQuery();


        // Ist ANZAHL 0? Dann passiert was!
        if (anzahl == 0)
        {
            // SCHNELL EINEN INSERT
            // Das Update routet auf einen neuen eintrag

            try
            {

                SqlBefehl = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";

                // AUF Context Connection Ausrichten
                cmd.CommandText = SqlBefehl;

                // Jetzt ausführen
                anzahl = cmd.ExecuteNonQuery();

            }
            catch
            {
                // Fehler, keine Inserts, nur UPDATE zulassen
                // Exceptionhandling in einer Parameterübergabe nicht möglich

                anzahl = -1;
            }

        }

        cmd.Dispose();
        cnn.Close();

        record.SetValue(0, anzahl);
        // Start, row and end must be sent in this order to produce one complete result set.
        SqlContext.Pipe.SendResultsStart(record);
        SqlContext.Pipe.SendResultsRow(record);
        SqlContext.Pipe.SendResultsEnd();
    }
}

// clr_agg_fn_zahl_liste
[Serializable]
[Microsoft.SqlServer.Server.SqlUserDefinedAggregate(Format.UserDefined, IsInvariantToNulls = true, IsInvariantToDuplicates = false, IsInvariantToOrder = true, IsNullIfEmpty = true, MaxByteSize = 8000)]
public struct fn_liste : IBinarySerialize
{
    private StringBuilder Ergebnis;

    public void Init()
    {
        Ergebnis = new StringBuilder();    
    }

    public void Accumulate(SqlString value)
    {
        if (!value.IsNull)
        {
            // Every value is prefixed with ";", so the built text always starts with a separator,
            // e.g. "a","b" gives ";a;b".
            Ergebnis.Append(";" + Convert.ToString(value));
        }
    }

    public void Merge(fn_liste value)
    {
        // The other partial result already carries its leading ";", so plain appending keeps the
        // separators intact.
        Ergebnis.Append(value.Ergebnis);
    }

    public SqlString Terminate()
    {
        // No non-null value was accumulated; returning NULL matches IsNullIfEmpty = true.
        if (Convert.ToString(Ergebnis).Length == 0)
        {
            return SqlString.Null;
        }

        // Erst alle umwandeln
        // 3; 4; 5 bzw. in das Format
        // 3;4;5
        string retValue = null;
        retValue = Convert.ToString(Ergebnis);
        // Drops the leading separator, turning ";a;b" into "a;b".
        retValue = retValue.Substring(1);
        return new SqlString(retValue);
    }

    public void Read(System.IO.BinaryReader r)
    {
        // The whole state is the joined string, so Read must mirror Write exactly; the serialized
        // form is limited by MaxByteSize = 8000.
        Ergebnis = new StringBuilder(r.ReadString());
    }

    public void Write(System.IO.BinaryWriter w)
    {
        w.Write(Ergebnis.ToString());
    }
}
