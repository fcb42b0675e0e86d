<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ADONET
    Inherits System.Windows.Forms.Form

    'Overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ADONET))
        Me.txt_stk = New System.Windows.Forms.TextBox()
        Me.txt_lager = New System.Windows.Forms.TextBox()
        Me.txt_artikel = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_proz_output = New System.Windows.Forms.Button()
        Me.btn_proz_select = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txt_stk
        '
        Me.txt_stk.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_stk.Location = New System.Drawing.Point(122, 194)
        Me.txt_stk.Name = "txt_stk"
        Me.txt_stk.Size = New System.Drawing.Size(100, 23)
        Me.txt_stk.TabIndex = 10
        '
        'txt_lager
        '
        Me.txt_lager.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_lager.Location = New System.Drawing.Point(122, 150)
        Me.txt_lager.Name = "txt_lager"
        Me.txt_lager.Size = New System.Drawing.Size(100, 23)
        Me.txt_lager.TabIndex = 9
        '
        'txt_artikel
        '
        Me.txt_artikel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_artikel.Location = New System.Drawing.Point(122, 109)
        Me.txt_artikel.Name = "txt_artikel"
        Me.txt_artikel.Size = New System.Drawing.Size(100, 23)
        Me.txt_artikel.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(32, 197)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(61, 17)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Menge:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(32, 153)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 17)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Lager-Nr.:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(32, 112)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(87, 17)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Artikel-Nr.:"
        '
        'btn_proz_output
        '
        Me.btn_proz_output.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_proz_output.Location = New System.Drawing.Point(275, 177)
        Me.btn_proz_output.Name = "btn_proz_output"
        Me.btn_proz_output.Size = New System.Drawing.Size(172, 40)
        Me.btn_proz_output.TabIndex = 12
        Me.btn_proz_output.Text = "Buchung mit OUTPUT"
        Me.btn_proz_output.UseVisualStyleBackColor = True
        '
        'btn_proz_select
        '
        Me.btn_proz_select.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_proz_select.Location = New System.Drawing.Point(275, 109)
        Me.btn_proz_select.Name = "btn_proz_select"
        Me.btn_proz_select.Size = New System.Drawing.Size(172, 41)
        Me.btn_proz_select.TabIndex = 11
        Me.btn_proz_select.Text = "Buchung mit SELECT"
        Me.btn_proz_select.UseVisualStyleBackColor = True
        '
        'ADONET
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(496, 254)
        Me.Controls.Add(Me.txt_stk)
        Me.Controls.Add(Me.txt_lager)
        Me.Controls.Add(Me.txt_artikel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_proz_output)
        Me.Controls.Add(Me.btn_proz_select)
        Me.Name = "ADONET"
        Me.Text = "SQL Server 2014 - Lagerbuchung"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txt_stk As System.Windows.Forms.TextBox
    Friend WithEvents txt_lager As System.Windows.Forms.TextBox
    Friend WithEvents txt_artikel As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btn_proz_output As System.Windows.Forms.Button
    Friend WithEvents btn_proz_select As System.Windows.Forms.Button

End Class
