namespace MMS.UCpanel
{
    partial class Item_Importer_UC
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Item_Importer_UC));
            this.type_combo = new System.Windows.Forms.ComboBox();
            this.model_combo = new System.Windows.Forms.ComboBox();
            this.barcode_box = new System.Windows.Forms.TextBox();
            this.barcode_lb = new System.Windows.Forms.Label();
            this.type_lb = new System.Windows.Forms.Label();
            this.model_lb = new System.Windows.Forms.Label();
            this.supplier_combo = new System.Windows.Forms.ComboBox();
            this.supplier_lb = new System.Windows.Forms.Label();
            this.originalPrice_lb = new System.Windows.Forms.Label();
            this.buyprice_box = new System.Windows.Forms.TextBox();
            this.saleprice_box = new System.Windows.Forms.TextBox();
            this.saleprice_lb = new System.Windows.Forms.Label();
            this.expire_datetime = new System.Windows.Forms.DateTimePicker();
            this.expiredate_lb = new System.Windows.Forms.Label();
            this.buyprice_cur_combo = new System.Windows.Forms.ComboBox();
            this.saleprice_cur_combo = new System.Windows.Forms.ComboBox();
            this.ogPrice_cur_lb = new System.Windows.Forms.Label();
            this.sPrice_cur_lb = new System.Windows.Forms.Label();
            this.tax_box = new System.Windows.Forms.TextBox();
            this.textamount_lb = new System.Windows.Forms.Label();
            this.textamount_cur_lb = new System.Windows.Forms.Label();
            this.tax_cur_combo = new System.Windows.Forms.ComboBox();
            this.name_box = new System.Windows.Forms.TextBox();
            this.name_lb = new System.Windows.Forms.Label();
            this.qty_unit_lb = new System.Windows.Forms.Label();
            this.unit_combo = new System.Windows.Forms.ComboBox();
            this.qty_box = new System.Windows.Forms.TextBox();
            this.quantity_lb = new System.Windows.Forms.Label();
            this.Import_table = new System.Windows.Forms.DataGridView();
            this.item_import_btn = new System.Windows.Forms.Button();
            this.edit_btn = new System.Windows.Forms.Button();
            this.checkbox_panel = new System.Windows.Forms.Panel();
            this.name_cb = new System.Windows.Forms.CheckBox();
            this.quantity_cb = new System.Windows.Forms.CheckBox();
            this.type_cb = new System.Windows.Forms.CheckBox();
            this.price_cb = new System.Windows.Forms.CheckBox();
            this.model_cb = new System.Windows.Forms.CheckBox();
            this.invoiceNo_cb = new System.Windows.Forms.CheckBox();
            this.outdate_cb = new System.Windows.Forms.CheckBox();
            this.tax_cb = new System.Windows.Forms.CheckBox();
            this.indate_cb = new System.Windows.Forms.CheckBox();
            this.barcode_cb = new System.Windows.Forms.CheckBox();
            this.curunit_cb = new System.Windows.Forms.CheckBox();
            this.unit_cb = new System.Windows.Forms.CheckBox();
            this.buydate_lb = new System.Windows.Forms.Label();
            this.buydate_box = new System.Windows.Forms.DateTimePicker();
            this.add_supplier_btn = new System.Windows.Forms.Button();
            this.add_unit_btn = new System.Windows.Forms.Button();
            this.add_currency_btn = new System.Windows.Forms.Button();
            this.add_type_btn = new System.Windows.Forms.Button();
            this.add_model_btn = new System.Windows.Forms.Button();
            this.TestBox_String = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.Import_table)).BeginInit();
            this.checkbox_panel.SuspendLayout();
            this.SuspendLayout();
            // 
            // type_combo
            // 
            this.type_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.type_combo.FormattingEnabled = true;
            this.type_combo.Location = new System.Drawing.Point(12, 314);
            this.type_combo.Name = "type_combo";
            this.type_combo.Size = new System.Drawing.Size(206, 29);
            this.type_combo.TabIndex = 9;
            this.type_combo.DropDownClosed += new System.EventHandler(this.type_combo_DropDownClosed);
            this.type_combo.TextChanged += new System.EventHandler(this.type_combo_TextChanged);
            // 
            // model_combo
            // 
            this.model_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.model_combo.FormattingEnabled = true;
            this.model_combo.Location = new System.Drawing.Point(12, 370);
            this.model_combo.Name = "model_combo";
            this.model_combo.Size = new System.Drawing.Size(206, 29);
            this.model_combo.TabIndex = 10;
            // 
            // barcode_box
            // 
            this.barcode_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.barcode_box.Location = new System.Drawing.Point(12, 38);
            this.barcode_box.Name = "barcode_box";
            this.barcode_box.Size = new System.Drawing.Size(206, 29);
            this.barcode_box.TabIndex = 1;
            // 
            // barcode_lb
            // 
            this.barcode_lb.AutoSize = true;
            this.barcode_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.barcode_lb.ForeColor = System.Drawing.Color.White;
            this.barcode_lb.Location = new System.Drawing.Point(10, 14);
            this.barcode_lb.Name = "barcode_lb";
            this.barcode_lb.Size = new System.Drawing.Size(63, 21);
            this.barcode_lb.TabIndex = 3;
            this.barcode_lb.Text = "Barcode";
            // 
            // type_lb
            // 
            this.type_lb.AutoSize = true;
            this.type_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.type_lb.ForeColor = System.Drawing.Color.White;
            this.type_lb.Location = new System.Drawing.Point(8, 290);
            this.type_lb.Name = "type_lb";
            this.type_lb.Size = new System.Drawing.Size(81, 21);
            this.type_lb.TabIndex = 4;
            this.type_lb.Text = "Categories";
            // 
            // model_lb
            // 
            this.model_lb.AutoSize = true;
            this.model_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.model_lb.ForeColor = System.Drawing.Color.White;
            this.model_lb.Location = new System.Drawing.Point(8, 346);
            this.model_lb.Name = "model_lb";
            this.model_lb.Size = new System.Drawing.Size(49, 21);
            this.model_lb.TabIndex = 4;
            this.model_lb.Text = "Model";
            // 
            // supplier_combo
            // 
            this.supplier_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.supplier_combo.FormattingEnabled = true;
            this.supplier_combo.Location = new System.Drawing.Point(12, 426);
            this.supplier_combo.Name = "supplier_combo";
            this.supplier_combo.Size = new System.Drawing.Size(206, 29);
            this.supplier_combo.TabIndex = 11;
            // 
            // supplier_lb
            // 
            this.supplier_lb.AutoSize = true;
            this.supplier_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.supplier_lb.ForeColor = System.Drawing.Color.White;
            this.supplier_lb.Location = new System.Drawing.Point(10, 402);
            this.supplier_lb.Name = "supplier_lb";
            this.supplier_lb.Size = new System.Drawing.Size(65, 21);
            this.supplier_lb.TabIndex = 4;
            this.supplier_lb.Text = "Supplier";
            // 
            // originalPrice_lb
            // 
            this.originalPrice_lb.AutoSize = true;
            this.originalPrice_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.originalPrice_lb.ForeColor = System.Drawing.Color.White;
            this.originalPrice_lb.Location = new System.Drawing.Point(10, 181);
            this.originalPrice_lb.Name = "originalPrice_lb";
            this.originalPrice_lb.Size = new System.Drawing.Size(100, 21);
            this.originalPrice_lb.TabIndex = 4;
            this.originalPrice_lb.Text = "Original Price";
            // 
            // buyprice_box
            // 
            this.buyprice_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.buyprice_box.Location = new System.Drawing.Point(12, 205);
            this.buyprice_box.Name = "buyprice_box";
            this.buyprice_box.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.buyprice_box.Size = new System.Drawing.Size(140, 29);
            this.buyprice_box.TabIndex = 5;
            this.buyprice_box.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.buyprice_box_KeyPress);
            // 
            // saleprice_box
            // 
            this.saleprice_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.saleprice_box.Location = new System.Drawing.Point(12, 261);
            this.saleprice_box.Name = "saleprice_box";
            this.saleprice_box.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.saleprice_box.Size = new System.Drawing.Size(140, 29);
            this.saleprice_box.TabIndex = 7;
            this.saleprice_box.TextChanged += new System.EventHandler(this.saleprice_box_TextChanged);
            // 
            // saleprice_lb
            // 
            this.saleprice_lb.AutoSize = true;
            this.saleprice_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.saleprice_lb.ForeColor = System.Drawing.Color.White;
            this.saleprice_lb.Location = new System.Drawing.Point(10, 237);
            this.saleprice_lb.Name = "saleprice_lb";
            this.saleprice_lb.Size = new System.Drawing.Size(77, 21);
            this.saleprice_lb.TabIndex = 4;
            this.saleprice_lb.Text = "Sale Price";
            // 
            // expire_datetime
            // 
            this.expire_datetime.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.expire_datetime.Location = new System.Drawing.Point(12, 482);
            this.expire_datetime.Name = "expire_datetime";
            this.expire_datetime.Size = new System.Drawing.Size(206, 29);
            this.expire_datetime.TabIndex = 12;
            // 
            // expiredate_lb
            // 
            this.expiredate_lb.AutoSize = true;
            this.expiredate_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.expiredate_lb.ForeColor = System.Drawing.Color.White;
            this.expiredate_lb.Location = new System.Drawing.Point(10, 458);
            this.expiredate_lb.Name = "expiredate_lb";
            this.expiredate_lb.Size = new System.Drawing.Size(86, 21);
            this.expiredate_lb.TabIndex = 4;
            this.expiredate_lb.Text = "Expire Date";
            // 
            // buyprice_cur_combo
            // 
            this.buyprice_cur_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.buyprice_cur_combo.FormattingEnabled = true;
            this.buyprice_cur_combo.Location = new System.Drawing.Point(152, 205);
            this.buyprice_cur_combo.Name = "buyprice_cur_combo";
            this.buyprice_cur_combo.Size = new System.Drawing.Size(66, 29);
            this.buyprice_cur_combo.TabIndex = 6;
            // 
            // saleprice_cur_combo
            // 
            this.saleprice_cur_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.saleprice_cur_combo.FormattingEnabled = true;
            this.saleprice_cur_combo.Location = new System.Drawing.Point(152, 261);
            this.saleprice_cur_combo.Name = "saleprice_cur_combo";
            this.saleprice_cur_combo.Size = new System.Drawing.Size(66, 29);
            this.saleprice_cur_combo.TabIndex = 8;
            // 
            // ogPrice_cur_lb
            // 
            this.ogPrice_cur_lb.AutoSize = true;
            this.ogPrice_cur_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ogPrice_cur_lb.ForeColor = System.Drawing.Color.White;
            this.ogPrice_cur_lb.Location = new System.Drawing.Point(148, 181);
            this.ogPrice_cur_lb.Name = "ogPrice_cur_lb";
            this.ogPrice_cur_lb.Size = new System.Drawing.Size(69, 21);
            this.ogPrice_cur_lb.TabIndex = 4;
            this.ogPrice_cur_lb.Text = "Currency";
            // 
            // sPrice_cur_lb
            // 
            this.sPrice_cur_lb.AutoSize = true;
            this.sPrice_cur_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.sPrice_cur_lb.ForeColor = System.Drawing.Color.White;
            this.sPrice_cur_lb.Location = new System.Drawing.Point(148, 237);
            this.sPrice_cur_lb.Name = "sPrice_cur_lb";
            this.sPrice_cur_lb.Size = new System.Drawing.Size(69, 21);
            this.sPrice_cur_lb.TabIndex = 4;
            this.sPrice_cur_lb.Text = "Currency";
            // 
            // tax_box
            // 
            this.tax_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tax_box.Location = new System.Drawing.Point(12, 600);
            this.tax_box.Name = "tax_box";
            this.tax_box.Size = new System.Drawing.Size(140, 29);
            this.tax_box.TabIndex = 14;
            // 
            // textamount_lb
            // 
            this.textamount_lb.AutoSize = true;
            this.textamount_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.textamount_lb.ForeColor = System.Drawing.Color.White;
            this.textamount_lb.Location = new System.Drawing.Point(9, 576);
            this.textamount_lb.Name = "textamount_lb";
            this.textamount_lb.Size = new System.Drawing.Size(89, 21);
            this.textamount_lb.TabIndex = 3;
            this.textamount_lb.Text = "Tax Amount";
            // 
            // textamount_cur_lb
            // 
            this.textamount_cur_lb.AutoSize = true;
            this.textamount_cur_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.textamount_cur_lb.ForeColor = System.Drawing.Color.White;
            this.textamount_cur_lb.Location = new System.Drawing.Point(149, 576);
            this.textamount_cur_lb.Name = "textamount_cur_lb";
            this.textamount_cur_lb.Size = new System.Drawing.Size(69, 21);
            this.textamount_cur_lb.TabIndex = 4;
            this.textamount_cur_lb.Text = "Currency";
            // 
            // tax_cur_combo
            // 
            this.tax_cur_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tax_cur_combo.FormattingEnabled = true;
            this.tax_cur_combo.Location = new System.Drawing.Point(152, 600);
            this.tax_cur_combo.Name = "tax_cur_combo";
            this.tax_cur_combo.Size = new System.Drawing.Size(66, 29);
            this.tax_cur_combo.TabIndex = 15;
            // 
            // name_box
            // 
            this.name_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.name_box.Location = new System.Drawing.Point(12, 93);
            this.name_box.Name = "name_box";
            this.name_box.Size = new System.Drawing.Size(206, 29);
            this.name_box.TabIndex = 2;
            // 
            // name_lb
            // 
            this.name_lb.AutoSize = true;
            this.name_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.name_lb.ForeColor = System.Drawing.Color.White;
            this.name_lb.Location = new System.Drawing.Point(10, 69);
            this.name_lb.Name = "name_lb";
            this.name_lb.Size = new System.Drawing.Size(47, 21);
            this.name_lb.TabIndex = 3;
            this.name_lb.Text = "Name";
            // 
            // qty_unit_lb
            // 
            this.qty_unit_lb.AutoSize = true;
            this.qty_unit_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.qty_unit_lb.ForeColor = System.Drawing.Color.White;
            this.qty_unit_lb.Location = new System.Drawing.Point(148, 125);
            this.qty_unit_lb.Name = "qty_unit_lb";
            this.qty_unit_lb.Size = new System.Drawing.Size(36, 21);
            this.qty_unit_lb.TabIndex = 4;
            this.qty_unit_lb.Text = "Unit";
            // 
            // unit_combo
            // 
            this.unit_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.unit_combo.FormattingEnabled = true;
            this.unit_combo.Location = new System.Drawing.Point(152, 149);
            this.unit_combo.Name = "unit_combo";
            this.unit_combo.Size = new System.Drawing.Size(66, 29);
            this.unit_combo.TabIndex = 4;
            // 
            // qty_box
            // 
            this.qty_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.qty_box.Location = new System.Drawing.Point(12, 149);
            this.qty_box.Name = "qty_box";
            this.qty_box.Size = new System.Drawing.Size(140, 29);
            this.qty_box.TabIndex = 3;
            // 
            // quantity_lb
            // 
            this.quantity_lb.AutoSize = true;
            this.quantity_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.quantity_lb.ForeColor = System.Drawing.Color.White;
            this.quantity_lb.Location = new System.Drawing.Point(10, 125);
            this.quantity_lb.Name = "quantity_lb";
            this.quantity_lb.Size = new System.Drawing.Size(65, 21);
            this.quantity_lb.TabIndex = 4;
            this.quantity_lb.Text = "Quantity";
            // 
            // Import_table
            // 
            this.Import_table.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.Import_table.BackgroundColor = System.Drawing.SystemColors.Highlight;
            this.Import_table.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.Import_table.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Zawgyi-One", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.Import_table.DefaultCellStyle = dataGridViewCellStyle1;
            this.Import_table.EnableHeadersVisualStyles = false;
            this.Import_table.Location = new System.Drawing.Point(237, 39);
            this.Import_table.MultiSelect = false;
            this.Import_table.Name = "Import_table";
            this.Import_table.ReadOnly = true;
            this.Import_table.RowHeadersVisible = false;
            this.Import_table.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Import_table.RowsDefaultCellStyle = dataGridViewCellStyle2;
            this.Import_table.RowTemplate.ReadOnly = true;
            this.Import_table.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.Import_table.Size = new System.Drawing.Size(1001, 590);
            this.Import_table.TabIndex = 18;
            // 
            // item_import_btn
            // 
            this.item_import_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.item_import_btn.BackColor = System.Drawing.Color.SpringGreen;
            this.item_import_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.item_import_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.item_import_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.item_import_btn.Image = ((System.Drawing.Image)(resources.GetObject("item_import_btn.Image")));
            this.item_import_btn.Location = new System.Drawing.Point(15, 662);
            this.item_import_btn.Name = "item_import_btn";
            this.item_import_btn.Size = new System.Drawing.Size(95, 45);
            this.item_import_btn.TabIndex = 16;
            this.item_import_btn.UseVisualStyleBackColor = false;
            this.item_import_btn.Click += new System.EventHandler(this.item_import_btn_Click);
            // 
            // edit_btn
            // 
            this.edit_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.edit_btn.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.edit_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.edit_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.edit_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.edit_btn.Image = ((System.Drawing.Image)(resources.GetObject("edit_btn.Image")));
            this.edit_btn.Location = new System.Drawing.Point(116, 662);
            this.edit_btn.Name = "edit_btn";
            this.edit_btn.Size = new System.Drawing.Size(102, 45);
            this.edit_btn.TabIndex = 17;
            this.edit_btn.UseVisualStyleBackColor = false;
            this.edit_btn.Click += new System.EventHandler(this.edit_btn_Click);
            // 
            // checkbox_panel
            // 
            this.checkbox_panel.Controls.Add(this.name_cb);
            this.checkbox_panel.Controls.Add(this.quantity_cb);
            this.checkbox_panel.Controls.Add(this.type_cb);
            this.checkbox_panel.Controls.Add(this.price_cb);
            this.checkbox_panel.Controls.Add(this.model_cb);
            this.checkbox_panel.Controls.Add(this.invoiceNo_cb);
            this.checkbox_panel.Controls.Add(this.outdate_cb);
            this.checkbox_panel.Controls.Add(this.tax_cb);
            this.checkbox_panel.Controls.Add(this.indate_cb);
            this.checkbox_panel.Controls.Add(this.barcode_cb);
            this.checkbox_panel.Controls.Add(this.curunit_cb);
            this.checkbox_panel.Controls.Add(this.unit_cb);
            this.checkbox_panel.Location = new System.Drawing.Point(237, 5);
            this.checkbox_panel.Name = "checkbox_panel";
            this.checkbox_panel.Size = new System.Drawing.Size(1001, 30);
            this.checkbox_panel.TabIndex = 20;
            // 
            // name_cb
            // 
            this.name_cb.AutoSize = true;
            this.name_cb.Checked = true;
            this.name_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.name_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.name_cb.Enabled = false;
            this.name_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.name_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.name_cb.Location = new System.Drawing.Point(6, 4);
            this.name_cb.Name = "name_cb";
            this.name_cb.Size = new System.Drawing.Size(64, 19);
            this.name_cb.TabIndex = 20;
            this.name_cb.Text = "Name";
            this.name_cb.UseVisualStyleBackColor = true;
            // 
            // quantity_cb
            // 
            this.quantity_cb.AutoSize = true;
            this.quantity_cb.Checked = true;
            this.quantity_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.quantity_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.quantity_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.quantity_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.quantity_cb.Location = new System.Drawing.Point(379, 4);
            this.quantity_cb.Name = "quantity_cb";
            this.quantity_cb.Size = new System.Drawing.Size(78, 19);
            this.quantity_cb.TabIndex = 20;
            this.quantity_cb.Text = "Quantity";
            this.quantity_cb.UseVisualStyleBackColor = true;
            // 
            // type_cb
            // 
            this.type_cb.AutoSize = true;
            this.type_cb.Checked = true;
            this.type_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.type_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.type_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.type_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.type_cb.Location = new System.Drawing.Point(76, 4);
            this.type_cb.Name = "type_cb";
            this.type_cb.Size = new System.Drawing.Size(56, 19);
            this.type_cb.TabIndex = 20;
            this.type_cb.Text = "Type";
            this.type_cb.UseVisualStyleBackColor = true;
            // 
            // price_cb
            // 
            this.price_cb.AutoSize = true;
            this.price_cb.Checked = true;
            this.price_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.price_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.price_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.price_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.price_cb.Location = new System.Drawing.Point(138, 4);
            this.price_cb.Name = "price_cb";
            this.price_cb.Size = new System.Drawing.Size(59, 19);
            this.price_cb.TabIndex = 20;
            this.price_cb.Text = "Price";
            this.price_cb.UseVisualStyleBackColor = true;
            // 
            // model_cb
            // 
            this.model_cb.AutoSize = true;
            this.model_cb.Checked = true;
            this.model_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.model_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.model_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.model_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.model_cb.Location = new System.Drawing.Point(463, 4);
            this.model_cb.Name = "model_cb";
            this.model_cb.Size = new System.Drawing.Size(66, 19);
            this.model_cb.TabIndex = 20;
            this.model_cb.Text = "Model";
            this.model_cb.UseVisualStyleBackColor = true;
            // 
            // invoiceNo_cb
            // 
            this.invoiceNo_cb.AutoSize = true;
            this.invoiceNo_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.invoiceNo_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.invoiceNo_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.invoiceNo_cb.Location = new System.Drawing.Point(258, 4);
            this.invoiceNo_cb.Name = "invoiceNo_cb";
            this.invoiceNo_cb.Size = new System.Drawing.Size(115, 19);
            this.invoiceNo_cb.TabIndex = 20;
            this.invoiceNo_cb.Text = "Incvoice Code";
            this.invoiceNo_cb.UseVisualStyleBackColor = true;
            // 
            // outdate_cb
            // 
            this.outdate_cb.AutoSize = true;
            this.outdate_cb.Checked = true;
            this.outdate_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.outdate_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.outdate_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.outdate_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.outdate_cb.Location = new System.Drawing.Point(535, 4);
            this.outdate_cb.Name = "outdate_cb";
            this.outdate_cb.Size = new System.Drawing.Size(82, 19);
            this.outdate_cb.TabIndex = 20;
            this.outdate_cb.Text = "Out Date";
            this.outdate_cb.UseVisualStyleBackColor = true;
            // 
            // tax_cb
            // 
            this.tax_cb.AutoSize = true;
            this.tax_cb.Checked = true;
            this.tax_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.tax_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.tax_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tax_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.tax_cb.Location = new System.Drawing.Point(203, 4);
            this.tax_cb.Name = "tax_cb";
            this.tax_cb.Size = new System.Drawing.Size(49, 19);
            this.tax_cb.TabIndex = 20;
            this.tax_cb.Text = "Tax";
            this.tax_cb.UseVisualStyleBackColor = true;
            // 
            // indate_cb
            // 
            this.indate_cb.AutoSize = true;
            this.indate_cb.Checked = true;
            this.indate_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.indate_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.indate_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.indate_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.indate_cb.Location = new System.Drawing.Point(623, 4);
            this.indate_cb.Name = "indate_cb";
            this.indate_cb.Size = new System.Drawing.Size(74, 19);
            this.indate_cb.TabIndex = 20;
            this.indate_cb.Text = "IN Date";
            this.indate_cb.UseVisualStyleBackColor = true;
            // 
            // barcode_cb
            // 
            this.barcode_cb.AutoSize = true;
            this.barcode_cb.Checked = true;
            this.barcode_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.barcode_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.barcode_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.barcode_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.barcode_cb.Location = new System.Drawing.Point(867, 4);
            this.barcode_cb.Name = "barcode_cb";
            this.barcode_cb.Size = new System.Drawing.Size(79, 19);
            this.barcode_cb.TabIndex = 20;
            this.barcode_cb.Text = "Barcode";
            this.barcode_cb.UseVisualStyleBackColor = true;
            // 
            // curunit_cb
            // 
            this.curunit_cb.AutoSize = true;
            this.curunit_cb.Checked = true;
            this.curunit_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.curunit_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.curunit_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.curunit_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.curunit_cb.Location = new System.Drawing.Point(779, 4);
            this.curunit_cb.Name = "curunit_cb";
            this.curunit_cb.Size = new System.Drawing.Size(82, 19);
            this.curunit_cb.TabIndex = 20;
            this.curunit_cb.Text = "Currency";
            this.curunit_cb.UseVisualStyleBackColor = true;
            // 
            // unit_cb
            // 
            this.unit_cb.AutoSize = true;
            this.unit_cb.Checked = true;
            this.unit_cb.CheckState = System.Windows.Forms.CheckState.Checked;
            this.unit_cb.Cursor = System.Windows.Forms.Cursors.Hand;
            this.unit_cb.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.unit_cb.ForeColor = System.Drawing.SystemColors.Control;
            this.unit_cb.Location = new System.Drawing.Point(703, 4);
            this.unit_cb.Name = "unit_cb";
            this.unit_cb.Size = new System.Drawing.Size(52, 19);
            this.unit_cb.TabIndex = 20;
            this.unit_cb.Text = "Unit";
            this.unit_cb.UseVisualStyleBackColor = true;
            // 
            // buydate_lb
            // 
            this.buydate_lb.AutoSize = true;
            this.buydate_lb.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.buydate_lb.ForeColor = System.Drawing.Color.White;
            this.buydate_lb.Location = new System.Drawing.Point(10, 520);
            this.buydate_lb.Name = "buydate_lb";
            this.buydate_lb.Size = new System.Drawing.Size(68, 21);
            this.buydate_lb.TabIndex = 4;
            this.buydate_lb.Text = "Buy Date";
            // 
            // buydate_box
            // 
            this.buydate_box.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.buydate_box.Location = new System.Drawing.Point(12, 544);
            this.buydate_box.Name = "buydate_box";
            this.buydate_box.Size = new System.Drawing.Size(206, 29);
            this.buydate_box.TabIndex = 13;
            // 
            // add_supplier_btn
            // 
            this.add_supplier_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.add_supplier_btn.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.add_supplier_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.add_supplier_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.add_supplier_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.add_supplier_btn.Font = new System.Drawing.Font("Zawgyi-One", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.add_supplier_btn.ForeColor = System.Drawing.Color.White;
            this.add_supplier_btn.Image = ((System.Drawing.Image)(resources.GetObject("add_supplier_btn.Image")));
            this.add_supplier_btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.add_supplier_btn.Location = new System.Drawing.Point(700, 662);
            this.add_supplier_btn.Name = "add_supplier_btn";
            this.add_supplier_btn.Size = new System.Drawing.Size(100, 45);
            this.add_supplier_btn.TabIndex = 18;
            this.add_supplier_btn.Text = "Supplier";
            this.add_supplier_btn.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.add_supplier_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.add_supplier_btn.UseVisualStyleBackColor = false;
            this.add_supplier_btn.Click += new System.EventHandler(this.add_supplier_btn_Click);
            // 
            // add_unit_btn
            // 
            this.add_unit_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.add_unit_btn.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.add_unit_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.add_unit_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.add_unit_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.add_unit_btn.Font = new System.Drawing.Font("Zawgyi-One", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.add_unit_btn.ForeColor = System.Drawing.Color.White;
            this.add_unit_btn.Image = ((System.Drawing.Image)(resources.GetObject("add_unit_btn.Image")));
            this.add_unit_btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.add_unit_btn.Location = new System.Drawing.Point(809, 662);
            this.add_unit_btn.Name = "add_unit_btn";
            this.add_unit_btn.Size = new System.Drawing.Size(100, 45);
            this.add_unit_btn.TabIndex = 18;
            this.add_unit_btn.Text = "Unit";
            this.add_unit_btn.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.add_unit_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.add_unit_btn.UseVisualStyleBackColor = false;
            this.add_unit_btn.Click += new System.EventHandler(this.add_unit_btn_Click);
            // 
            // add_currency_btn
            // 
            this.add_currency_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.add_currency_btn.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.add_currency_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.add_currency_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.add_currency_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.add_currency_btn.Font = new System.Drawing.Font("Zawgyi-One", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.add_currency_btn.ForeColor = System.Drawing.Color.White;
            this.add_currency_btn.Image = ((System.Drawing.Image)(resources.GetObject("add_currency_btn.Image")));
            this.add_currency_btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.add_currency_btn.Location = new System.Drawing.Point(918, 662);
            this.add_currency_btn.Name = "add_currency_btn";
            this.add_currency_btn.Size = new System.Drawing.Size(100, 45);
            this.add_currency_btn.TabIndex = 18;
            this.add_currency_btn.Text = "Currency";
            this.add_currency_btn.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.add_currency_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.add_currency_btn.UseVisualStyleBackColor = false;
            this.add_currency_btn.Click += new System.EventHandler(this.add_currency_btn_Click);
            // 
            // add_type_btn
            // 
            this.add_type_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.add_type_btn.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.add_type_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.add_type_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.add_type_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.add_type_btn.Font = new System.Drawing.Font("Zawgyi-One", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.add_type_btn.ForeColor = System.Drawing.Color.White;
            this.add_type_btn.Image = ((System.Drawing.Image)(resources.GetObject("add_type_btn.Image")));
            this.add_type_btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.add_type_btn.Location = new System.Drawing.Point(1027, 662);
            this.add_type_btn.Name = "add_type_btn";
            this.add_type_btn.Size = new System.Drawing.Size(100, 45);
            this.add_type_btn.TabIndex = 18;
            this.add_type_btn.Text = "Type";
            this.add_type_btn.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.add_type_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.add_type_btn.UseVisualStyleBackColor = false;
            this.add_type_btn.Click += new System.EventHandler(this.add_type_btn_Click);
            // 
            // add_model_btn
            // 
            this.add_model_btn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.add_model_btn.BackColor = System.Drawing.SystemColors.WindowFrame;
            this.add_model_btn.Cursor = System.Windows.Forms.Cursors.Hand;
            this.add_model_btn.FlatAppearance.BorderColor = System.Drawing.Color.Navy;
            this.add_model_btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.add_model_btn.Font = new System.Drawing.Font("Zawgyi-One", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.add_model_btn.ForeColor = System.Drawing.Color.White;
            this.add_model_btn.Image = ((System.Drawing.Image)(resources.GetObject("add_model_btn.Image")));
            this.add_model_btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.add_model_btn.Location = new System.Drawing.Point(1138, 662);
            this.add_model_btn.Name = "add_model_btn";
            this.add_model_btn.Size = new System.Drawing.Size(100, 45);
            this.add_model_btn.TabIndex = 18;
            this.add_model_btn.Text = "Model";
            this.add_model_btn.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.add_model_btn.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.add_model_btn.UseVisualStyleBackColor = false;
            this.add_model_btn.Click += new System.EventHandler(this.add_model_btn_Click);
            // 
            // TestBox_String
            // 
            this.TestBox_String.AutoSize = true;
            this.TestBox_String.Font = new System.Drawing.Font("Zawgyi-One", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.TestBox_String.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.TestBox_String.Location = new System.Drawing.Point(492, 678);
            this.TestBox_String.Name = "TestBox_String";
            this.TestBox_String.Size = new System.Drawing.Size(69, 31);
            this.TestBox_String.TabIndex = 21;
            this.TestBox_String.Text = "label1";
            // 
            // Item_Importer_UC
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.BackColor = System.Drawing.SystemColors.Highlight;
            this.Controls.Add(this.TestBox_String);
            this.Controls.Add(this.checkbox_panel);
            this.Controls.Add(this.add_model_btn);
            this.Controls.Add(this.add_type_btn);
            this.Controls.Add(this.add_currency_btn);
            this.Controls.Add(this.add_unit_btn);
            this.Controls.Add(this.add_supplier_btn);
            this.Controls.Add(this.edit_btn);
            this.Controls.Add(this.item_import_btn);
            this.Controls.Add(this.Import_table);
            this.Controls.Add(this.tax_cur_combo);
            this.Controls.Add(this.saleprice_cur_combo);
            this.Controls.Add(this.unit_combo);
            this.Controls.Add(this.buyprice_cur_combo);
            this.Controls.Add(this.buydate_box);
            this.Controls.Add(this.buydate_lb);
            this.Controls.Add(this.expire_datetime);
            this.Controls.Add(this.expiredate_lb);
            this.Controls.Add(this.textamount_cur_lb);
            this.Controls.Add(this.saleprice_lb);
            this.Controls.Add(this.qty_unit_lb);
            this.Controls.Add(this.sPrice_cur_lb);
            this.Controls.Add(this.ogPrice_cur_lb);
            this.Controls.Add(this.quantity_lb);
            this.Controls.Add(this.originalPrice_lb);
            this.Controls.Add(this.supplier_lb);
            this.Controls.Add(this.model_lb);
            this.Controls.Add(this.type_lb);
            this.Controls.Add(this.textamount_lb);
            this.Controls.Add(this.name_lb);
            this.Controls.Add(this.barcode_lb);
            this.Controls.Add(this.saleprice_box);
            this.Controls.Add(this.qty_box);
            this.Controls.Add(this.buyprice_box);
            this.Controls.Add(this.tax_box);
            this.Controls.Add(this.name_box);
            this.Controls.Add(this.barcode_box);
            this.Controls.Add(this.supplier_combo);
            this.Controls.Add(this.model_combo);
            this.Controls.Add(this.type_combo);
            this.Name = "Item_Importer_UC";
            this.Size = new System.Drawing.Size(1253, 726);
            this.Load += new System.EventHandler(this.Item_Importer_UC_Load);
            ((System.ComponentModel.ISupportInitialize)(this.Import_table)).EndInit();
            this.checkbox_panel.ResumeLayout(false);
            this.checkbox_panel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ComboBox type_combo;
        private System.Windows.Forms.ComboBox model_combo;
        private System.Windows.Forms.TextBox barcode_box;
        private System.Windows.Forms.Label barcode_lb;
        private System.Windows.Forms.Label type_lb;
        private System.Windows.Forms.Label model_lb;
        private System.Windows.Forms.ComboBox supplier_combo;
        private System.Windows.Forms.Label supplier_lb;
        private System.Windows.Forms.Label originalPrice_lb;
        private System.Windows.Forms.TextBox buyprice_box;
        private System.Windows.Forms.TextBox saleprice_box;
        private System.Windows.Forms.Label saleprice_lb;
        private System.Windows.Forms.DateTimePicker expire_datetime;
        private System.Windows.Forms.Label expiredate_lb;
        private System.Windows.Forms.ComboBox buyprice_cur_combo;
        private System.Windows.Forms.ComboBox saleprice_cur_combo;
        private System.Windows.Forms.Label ogPrice_cur_lb;
        private System.Windows.Forms.Label sPrice_cur_lb;
        private System.Windows.Forms.TextBox tax_box;
        private System.Windows.Forms.Label textamount_lb;
        private System.Windows.Forms.Label textamount_cur_lb;
        private System.Windows.Forms.ComboBox tax_cur_combo;
        private System.Windows.Forms.TextBox name_box;
        private System.Windows.Forms.Label name_lb;
        private System.Windows.Forms.Label qty_unit_lb;
        private System.Windows.Forms.ComboBox unit_combo;
        private System.Windows.Forms.TextBox qty_box;
        private System.Windows.Forms.Label quantity_lb;
        private System.Windows.Forms.DataGridView Import_table;
        private System.Windows.Forms.Button item_import_btn;
        private System.Windows.Forms.Button edit_btn;
        private System.Windows.Forms.Panel checkbox_panel;
        private System.Windows.Forms.CheckBox name_cb;
        private System.Windows.Forms.CheckBox quantity_cb;
        private System.Windows.Forms.CheckBox type_cb;
        private System.Windows.Forms.CheckBox price_cb;
        private System.Windows.Forms.CheckBox model_cb;
        private System.Windows.Forms.CheckBox invoiceNo_cb;
        private System.Windows.Forms.CheckBox outdate_cb;
        private System.Windows.Forms.CheckBox tax_cb;
        private System.Windows.Forms.CheckBox indate_cb;
        private System.Windows.Forms.CheckBox curunit_cb;
        private System.Windows.Forms.CheckBox unit_cb;
        private System.Windows.Forms.CheckBox barcode_cb;
        private System.Windows.Forms.Label buydate_lb;
        private System.Windows.Forms.DateTimePicker buydate_box;
        private System.Windows.Forms.Button add_supplier_btn;
        private System.Windows.Forms.Button add_unit_btn;
        private System.Windows.Forms.Button add_currency_btn;
        private System.Windows.Forms.Button add_type_btn;
        private System.Windows.Forms.Button add_model_btn;
        private System.Windows.Forms.Label TestBox_String;
    }
}
