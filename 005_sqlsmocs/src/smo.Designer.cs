namespace sql_smo_cs
{
    partial class smo
    {
        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            this.lib_db = new System.Windows.Forms.ListBox();
            this.tv_objekte = new System.Windows.Forms.TreeView();
            this.SuspendLayout();
            // 
            // lib_db
            // 
            this.lib_db.FormattingEnabled = true;
            this.lib_db.Location = new System.Drawing.Point(13, 12);
            this.lib_db.Name = "lib_db";
            this.lib_db.Size = new System.Drawing.Size(390, 95);
            this.lib_db.TabIndex = 5;
            this.lib_db.SelectedIndexChanged += new System.EventHandler(this.lib_db_SelectedIndexChanged);
            // 
            // tv_objekte
            // 
            this.tv_objekte.Location = new System.Drawing.Point(13, 113);
            this.tv_objekte.Name = "tv_objekte";
            this.tv_objekte.Size = new System.Drawing.Size(390, 370);
            this.tv_objekte.TabIndex = 4;
            // 
            // smo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(416, 494);
            this.Controls.Add(this.lib_db);
            this.Controls.Add(this.tv_objekte);
            this.Name = "smo";
            this.Text = "SQL Server 2014 - Objekte";
            this.Load += new System.EventHandler(this.smo_Load);
            this.ResumeLayout(false);

        }

        #endregion

        internal System.Windows.Forms.ListBox lib_db;
        internal System.Windows.Forms.TreeView tv_objekte;
    }
}
