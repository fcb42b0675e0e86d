''' <summary>Jobs 13-14: the browser form as the program starts it, on the SMO stand-in.</summary>
Public Class DatabaseBrowserFormTests

    ''' <summary>
    ''' The node captions are returned in tree order, so Assert.Equal also checks the order of the
    ''' nodes.
    ''' </summary>
    Private Shared Function Texte(knoten As TreeNodeCollection) As IEnumerable(Of String)
        Return knoten.Cast(Of TreeNode).Select(Function(n) n.Text)
    End Function

    <Fact>
    Public Sub Start_listet_die_Datenbanken()
        Using form As New DatabaseBrowserForm
            form.Show()
            ' Showing the form is enough to fill lib_db. The test only requires wawi among the
            ' names.
            Assert.Contains("wawi", CType(form.Controls("lib_db"), ListBox).Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub Datenbank_zeigt_Tabellen_Sichten_und_Prozeduren()
        Using form As New DatabaseBrowserForm
            form.Show()
            ' Setting SelectedItem alone, without a click, is what fills ObjectTree for that
            ' database.
            CType(form.Controls("lib_db"), ListBox).SelectedItem = "wawi"
            Dim knoten = CType(form.Controls("ObjectTree"), TreeView).Nodes
            Assert.Equal({"Tabellen", "Sichten", "Gespeicherte Prozeduren"}, Texte(knoten))
            ' The table node is looked up by key, so it must be keyed by its name. Each column
            ' appears as "name (type)".
            Assert.Equal({"artnr (integer)", "lagnr (smallint)", "menge (integer)"}, Texte(knoten(0).Nodes("lagerstand").Nodes))
            Assert.Equal({"lager_sicht"}, Texte(knoten(1).Nodes))
            Assert.Equal({"buchen", "sp_test"}, Texte(knoten(2).Nodes))
        End Using
    End Sub

End Class
