namespace MMS.UCpanel
{
    partial class ChartView_UC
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
            this.components = new System.ComponentModel.Container();
            this.LineChartView = new MindFusion.Charting.WinForms.LineChart();
            this.product_name_combo = new System.Windows.Forms.ComboBox();
            this.filter_combo = new System.Windows.Forms.ComboBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
            this.SuspendLayout();
            // 
            // LineChartView
            // 
            this.LineChartView.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.LineChartView.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this.LineChartView.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.LineChartView.ForeColor = System.Drawing.Color.White;
            this.LineChartView.GridType = MindFusion.Charting.GridType.Square;
            this.LineChartView.LegendTitle = "Legend";
            this.LineChartView.LicenseKey = "000000000000000";
            this.LineChartView.LineType = MindFusion.Charting.LineType.Bezier;
            this.LineChartView.Location = new System.Drawing.Point(3, 62);
            this.LineChartView.Name = "LineChartView";
            this.LineChartView.Padding = new System.Windows.Forms.Padding(5);
            this.LineChartView.PinGrid = true;
            this.LineChartView.PlotImageAlign = MindFusion.Drawing.ImageAlign.Center;
            this.LineChartView.ShowLegend = true;
            this.LineChartView.Size = new System.Drawing.Size(1247, 537);
            this.LineChartView.SubtitleFontName = null;
            this.LineChartView.SubtitleFontSize = null;
            this.LineChartView.SubtitleFontStyle = null;
            this.LineChartView.TabIndex = 0;
            this.LineChartView.Text = "lineChart1";
            this.LineChartView.TitleBrush = new MindFusion.Drawing.LinearGradientBrush("360;#FF9ACD32;#FF9ACD32;0;0;0;0;");
            this.LineChartView.TitleFontName = null;
            this.LineChartView.TitleFontSize = null;
            this.LineChartView.TitleFontStyle = null;
            // 
            // product_name_combo
            // 
            this.product_name_combo.Font = new System.Drawing.Font("Zawgyi-One", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.product_name_combo.FormattingEnabled = true;
            this.product_name_combo.Location = new System.Drawing.Point(64, 13);
            this.product_name_combo.Name = "product_name_combo";
            this.product_name_combo.Size = new System.Drawing.Size(200, 29);
            this.product_name_combo.TabIndex = 1;
            // 
            // filter_combo
            // 
            this.filter_combo.FormattingEnabled = true;
            this.filter_combo.Location = new System.Drawing.Point(321, 13);
            this.filter_combo.Name = "filter_combo";
            this.filter_combo.Size = new System.Drawing.Size(121, 21);
            this.filter_combo.TabIndex = 15;
            // 
            // panel1
            // 
            this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.panel1.Location = new System.Drawing.Point(21, 52);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(1218, 10);
            this.panel1.TabIndex = 16;
            // 
            // notifyIcon1
            // 
            this.notifyIcon1.Text = "notifyIcon1";
            this.notifyIcon1.Visible = true;
            // 
            // ChartView_UC
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.LineChartView);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.filter_combo);
            this.Controls.Add(this.product_name_combo);
            this.Name = "ChartView_UC";
            this.Size = new System.Drawing.Size(1253, 726);
            this.ResumeLayout(false);

        }

        #endregion

        private MindFusion.Charting.WinForms.LineChart LineChartView;
        private System.Windows.Forms.ComboBox product_name_combo;
        private System.Windows.Forms.ComboBox filter_combo;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.NotifyIcon notifyIcon1;
    }
}
