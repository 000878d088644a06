namespace MMS.UCpanel
{
    partial class Database_UC
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Database_UC));
            this.db_backup_btn = new System.Windows.Forms.Button();
            this.db_restore_btn = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // db_backup_btn
            // 
            this.db_backup_btn.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.db_backup_btn.BackColor = System.Drawing.Color.DodgerBlue;
            this.db_backup_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.db_backup_btn.FlatAppearance.BorderSize = 0;
            this.db_backup_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.db_backup_btn.Font = new System.Drawing.Font("Zawgyi-One", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.db_backup_btn.ForeColor = System.Drawing.Color.White;
            this.db_backup_btn.Image = ((System.Drawing.Image)(resources.GetObject("db_backup_btn.Image")));
            this.db_backup_btn.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.db_backup_btn.Location = new System.Drawing.Point(652, 391);
            this.db_backup_btn.Name = "db_backup_btn";
            this.db_backup_btn.Size = new System.Drawing.Size(121, 76);
            this.db_backup_btn.TabIndex = 1;
            this.db_backup_btn.Text = "BACKUP";
            this.db_backup_btn.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.db_backup_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage;
            this.db_backup_btn.UseVisualStyleBackColor = false;
            this.db_backup_btn.Click += new System.EventHandler(this.db_backup_btn_Click);
            // 
            // db_restore_btn
            // 
            this.db_restore_btn.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.db_restore_btn.BackColor = System.Drawing.Color.DodgerBlue;
            this.db_restore_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.db_restore_btn.FlatAppearance.BorderSize = 0;
            this.db_restore_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.db_restore_btn.Font = new System.Drawing.Font("Zawgyi-One", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.db_restore_btn.ForeColor = System.Drawing.Color.White;
            this.db_restore_btn.Image = ((System.Drawing.Image)(resources.GetObject("db_restore_btn.Image")));
            this.db_restore_btn.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.db_restore_btn.Location = new System.Drawing.Point(652, 500);
            this.db_restore_btn.Name = "db_restore_btn";
            this.db_restore_btn.Size = new System.Drawing.Size(121, 76);
            this.db_restore_btn.TabIndex = 1;
            this.db_restore_btn.Text = "RESTORE";
            this.db_restore_btn.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.db_restore_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage;
            this.db_restore_btn.UseVisualStyleBackColor = false;
            // 
            // Database_UC
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 21F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Highlight;
            this.Controls.Add(this.db_restore_btn);
            this.Controls.Add(this.db_backup_btn);
            this.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Margin = new System.Windows.Forms.Padding(3, 5, 3, 5);
            this.Name = "Database_UC";
            this.Size = new System.Drawing.Size(1462, 1060);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button db_backup_btn;
        private System.Windows.Forms.Button db_restore_btn;
    }
}
