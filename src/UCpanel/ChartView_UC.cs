/*
 * Sets up a product chart panel and an optional pop-up alert. The constructor checks the network
 * through the shared Connector, loads product names into the combo box, fixes the axis titles,
 * ranges and colours, adds the series returned by Connector.ChatView, and starts a timer that
 * calls Data. A failure in any of these steps is caught and written to the console, so the control
 * still appears with only the setup done before the failure. NotificationAlert reads JSON from
 * FirebaseData and shows its text in a balloon tip.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using MindFusion.Charting;
using MindFusion.Charting.WinForms;
using MindFusion.Drawing;
using MMS.Connection;
using MMS.PopupForms;
using MMS.UCpanel;
using Newtonsoft.Json;

namespace MMS.UCpanel
{
    public partial class ChartView_UC : UserControl
    {
        /// <summary>
        /// Only set after the network check and combo load succeed; stays null if either of them
        /// throws.
        /// </summary>
        Random ran = null;
        const string firebaseUrl = "https://sample-pos.example/";
        public void NotificationAlert()
        {

            FirebaseData fd = new FirebaseData();
            string json = fd.FbData();

            object userveryfication = new object();

            // Parsed without a target type, so the balloon title and text are both the ToString
            // form of whatever object Newtonsoft builds.
            object geting_data =
            JsonConvert.DeserializeObject(json);

            notifyIcon1.BalloonTipText = geting_data.ToString();
            notifyIcon1.BalloonTipTitle = geting_data.ToString();
            // The icon path is relative, so it resolves against the current working directory, and
            // nothing here catches a failed load.
            notifyIcon1.Icon = new Icon("icon.ico");
            notifyIcon1.Visible = true;
            notifyIcon1.ShowBalloonTip(3);

        }
        /// <summary>
        /// Shared by the constructor and GenerateData for every database call; field initializers
        /// run before the constructor body, so it exists by then.
        /// </summary>
        Connector connect = new Connector();
        public ChartView_UC()
        {
            InitializeComponent();
            FirebaseData fd = new FirebaseData();
            string json = fd.FbData();

            try
            {
                connect.NetworkStatus();
                ran = new Random();
                connect.ComboBoxDataLoad(product_name_combo, "items", "name", "name");
                // Index 0 picks the first loaded name when any names were loaded.
                if (product_name_combo.Items.Count > 0) product_name_combo.SelectedIndex = 0;
                LineChartView.XAxis.Title = "Time";
                LineChartView.YAxis.Title = "Amount";
                LineChartView.XAxis.MinValue = 0;
                LineChartView.XAxis.MinValue = 0.1;
                // The Y range starts at 0 to 15.
                LineChartView.YAxis.MinValue = 0;
                LineChartView.YAxis.MaxValue = 15;
                LineChartView.XAxis.NumberFormat = "N";
                LineChartView.ShowXCoordinates = false;
                LineChartView.GridType = GridType.Square;
                LineChartView.ShowZoomWidgets = true;
                LineChartView.PinGrid = true;

                LineChartView.BackColor = Color.LightSlateGray;
                LineChartView.ForeColor = Color.White;

                BarSeries barseries = connect.ChatView("Population Product", "id", "name", "buy_price", "import_date");
                LineChartView.Series.Add(barseries);
                // A Windows Forms timer raises Tick on the UI thread, here every 100000 ms, which
                // is 100 s.
                Timer tmr = new Timer();
                tmr.Tick += new EventHandler(Data);

                tmr.Interval = 100000;
                tmr.Start();
            }

            catch (Exception e)
            {


                Console.WriteLine(e.Message);

            }

        }
        private void Data(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Generates data.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
        private void GenerateData(object sender, EventArgs e)
        {
            // The query result goes into array_value, but only the current time is stored, so
            // dates grows by one entry per call.
            string[] array_value = connect.ReturnFromDB_StringArray("items", "*", "price", "");

            dates.Add(DateTime.Now);
        }
        // Declare new list.
        List<DateTime> dates = new List<DateTime>();
        // Declare new list.
        List<double> values = new List<double>();
    }
}
