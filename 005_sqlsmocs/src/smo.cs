using System;
using System.Windows.Forms;

using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

namespace sql_smo_cs
{
    public partial class smo : Form
    {
        ServerConnection server_conn = new ServerConnection();

        public smo()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Connects with Windows sign-in to a fixed server instance and fills the database list
        /// once at startup.
        /// </summary>
        private void smo_Load(object sender, EventArgs e)
        {
            server_conn.ServerInstance = "SRVSQL2014";
            server_conn.LoginSecure = true;
            datenbanken_einlesen(server_conn);
        }

        /// <summary>
        /// Datenbankobjekte einlesen und in der Listbox anzeigen
        /// </summary>
        /// <param name="srvconn"> Servereinstellungen </param>
        private void datenbanken_einlesen(ServerConnection srvconn)
        {
            // A new Server object is built per call from the same shared connection settings.
            Server srv = new Server(srvconn);
            String db_name = null;
            //keine Datenbanken in der Liste vorhanden
            lib_db.Items.Clear();

            // Every database the signed-in account can see is listed by name, system databases
            // included.
            foreach (Database db in srv.Databases)
            {
                db_name = db.Name;
                lib_db.Items.Add(db_name);
            }
        }

        /// <summary>
        /// Tabellen, Views mit Spaltenbezeichnung und gespeicherte Prozeduren einer
        /// ausgewählten Datenbank einlesen und in einer
        /// baumartigen Sturktur darstellen
        /// </summary>
        /// <param name="srvconn">Servereinstellungen </param>
        /// <param name="dbname">Name der Datenbank</param>
        private void tabellen_einlesen(ServerConnection srvconn, string dbname)
        {
            Server srv = new Server(srvconn);
            Database db = srv.Databases[dbname];
            string table_name = null, view_name = null, column_name = null, sp_name = null;
            TreeNode tn_hauptknoten = null;
            // Cleared first so that picking another database replaces the tree instead of adding
            // to it.
            tv_objekte.Nodes.Clear();
            tn_hauptknoten = new TreeNode("Tabellen");
            foreach (Table dbtable in db.Tables)
            {
                table_name = dbtable.Name;
                TreeNode tn_table = tn_hauptknoten.Nodes.Add(table_name, table_name);
                foreach (Column dbcol in dbtable.Columns)
                {
                    column_name = dbcol.Name;
                    // The column node goes under the table node added on the line before.
                    tn_table.Nodes.Add(column_name, column_name
                        + " (" + Convert.ToString(dbcol.DataType) + ")");
                }
            }
            //Hauptknoten Tabellen einfügen
            tv_objekte.Nodes.Add(tn_hauptknoten);
            // The variable is reused for each top-level node, so each node must be added to the
            // tree before it is reassigned.
            tn_hauptknoten = new TreeNode("Sichten");
            //Views einlesen
            foreach (Microsoft.SqlServer.Management.Smo.View dbview in db.Views)
            {
                // Leaves out the system views in the INFORMATION_SCHEMA and sys schemas.
                if (dbview.Schema != "INFORMATION_SCHEMA" & dbview.Schema != "sys")
                {
                    view_name = dbview.Name;
                    tn_hauptknoten.Nodes.Add(view_name, view_name);
                }
            }
            //Hauptknoten Views einfügen
            tv_objekte.Nodes.Add(tn_hauptknoten);
            //Stored Procedures einlesen
            tn_hauptknoten = new TreeNode("Gespeicherte Prozeduren");

            foreach (StoredProcedure dbsp in db.StoredProcedures)
            {
                sp_name = dbsp.Name;
                // Skips the sys schema and names whose third character is an underscore, such as
                // "sp_x". Names shorter than three characters are kept, and the || check stops
                // Substring from running on them.
                if (dbsp.Schema != "sys" & (sp_name.Length < 3 || sp_name.Substring(2, 1) != "_"))
                {
                    tn_hauptknoten.Nodes.Add(sp_name, sp_name);
                }
            }
            //Hauptknoten gespeicherte Prozeduren einfügen
            tv_objekte.Nodes.Add(tn_hauptknoten);
        }

        /// <summary>
        /// Each new selection rebuilds the tree for that database.
        /// </summary>
        private void lib_db_SelectedIndexChanged(object sender, EventArgs e)
        {
            tabellen_einlesen(server_conn, Convert.ToString(lib_db.SelectedItem));
        }
    }
}
