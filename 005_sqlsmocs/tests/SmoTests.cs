using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Xunit;

namespace sql_smo_cs.Tests
{
    /// <summary>Jobs 15-16: form smo as Program.Main starts it, on the SMO stand-in.</summary>
    public class SmoTests
    {
        /// <summary>
        /// Gives the nodes' texts in their order, so Assert.Equal also checks the order.
        /// </summary>
        static IEnumerable<string> Texte(TreeNodeCollection knoten) => knoten.Cast<TreeNode>().Select(n => n.Text);

        [Fact]
        public void Start_listet_die_Datenbanken()
        {
            using (var form = new smo())
            {
                form.Show();
                Assert.Contains("wawi", ((ListBox)form.Controls["lib_db"]).Items.Cast<string>());
            }
        }

        [Fact]
        public void Datenbank_zeigt_Tabellen_Sichten_und_Prozeduren()
        {
            using (var form = new smo())
            {
                form.Show();
                ((ListBox)form.Controls["lib_db"]).SelectedItem = "wawi";
                var knoten = ((TreeView)form.Controls["tv_objekte"]).Nodes;
                Assert.Equal(new[] { "Tabellen", "Sichten", "Gespeicherte Prozeduren" }, Texte(knoten));
                // The string index finds a child by its Name key, not its Text. The columns are
                // expected in table order, with PostgreSQL's type names.
                Assert.Equal(new[] { "artnr (integer)", "lagnr (smallint)", "menge (integer)" }, Texte(knoten[0].Nodes["lagerstand"].Nodes));
                Assert.Equal(new[] { "lager_sicht" }, Texte(knoten[1].Nodes));
                // sp_test is left out: its third character is "_".
                Assert.Equal(new[] { "buchen" }, Texte(knoten[2].Nodes));
            }
        }
    }
}
