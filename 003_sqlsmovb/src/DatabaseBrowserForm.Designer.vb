<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatabaseBrowserForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lib_db = New System.Windows.Forms.ListBox()
        Me.ObjectTree = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'lib_db
        '
        Me.lib_db.FormattingEnabled = True
        Me.lib_db.Location = New System.Drawing.Point(12, 12)
        Me.lib_db.Name = "lib_db"
        Me.lib_db.Size = New System.Drawing.Size(390, 95)
        Me.lib_db.TabIndex = 3
        '
        'ObjectTree
        '
        Me.ObjectTree.Location = New System.Drawing.Point(12, 113)
        Me.ObjectTree.Name = "ObjectTree"
        Me.ObjectTree.Size = New System.Drawing.Size(390, 370)
        Me.ObjectTree.TabIndex = 2
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(416, 494)
        Me.Controls.Add(Me.lib_db)
        Me.Controls.Add(Me.ObjectTree)
        Me.Name = "Form1"
        Me.Text = "SQL Server 2014 - Objekte"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lib_db As System.Windows.Forms.ListBox
    Friend WithEvents ObjectTree As System.Windows.Forms.TreeView

End Class
