/*
 * Collects one item's details from the text boxes, combos and date pickers, writes them through
 * Connector.Inserter, then refreshes the grid and clears the inputs. Which columns the grid shows
 * depends on the ticked checkboxes in checkbox_panel, read by DgvReload. The combos are filled
 * from database tables on Load and refilled when an add dialog closes with OK. After each insert a
 * modal success dialog is shown, and a timer started beforehand closes it after 800 ms and resets
 * the inputs. Picking a category reloads the model choices for it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using MMS.Connection;
using MMS.DL;
using MMS.Properties;
using MMS.Function;

namespace MMS.UCpanel
{
    public partial class Item_Importer_UC : UserControl
    {
        /// <summary>
        /// Assigned in Import just before ShowDialog. The timer's tick runs on the UI thread only
        /// once the dialog's message loop pumps, so by then this refers to the dialog just created.
        /// </summary>
        private Success_DL success_dl;


        /// <summary>
        /// Each add dialog is created once with the control and reused, so every button click shows
        /// the same instance again.
        /// </summary>
        Add_Supplier_DL add_supplier_dl = new Add_Supplier_DL();
        Add_Unit_DL add_unit_dl = new Add_Unit_DL();
        Add_Currency_DL add_currency_dl = new Add_Currency_DL();
        Add_Type_DL add_type_dl = new Add_Type_DL();
        Add_Model_DL add_model_dl = new Add_Model_DL();

        RemoveComma removeComma = new RemoveComma();

        Connector connect = new Connector();

        //For Timer Setting to Close Dialog

        System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();

        /// <summary>
        /// Most column checkboxes start ticked, invoiceNo_cb starts unticked, and name_cb is
        /// disabled. The first DgvReload on Load uses those states.
        /// </summary>
        public Item_Importer_UC()
        {
            InitializeComponent();
            checkbox_panel.Visible = true;
        }

        /// <summary>
        /// Setting DialogResult on a modal form closes it, which ends the ShowDialog call in
        /// Import. Disposing the timer stops further ticks, and any exception is swallowed.
        /// </summary>
        public void timer_Trick(object sender, EventArgs e)
        {
            try
            {
                success_dl.DialogResult = DialogResult.OK;
                InputReset();
                timer.Dispose();
            }
            catch { }

        }

        /// <summary>
        /// TableColumnsShow turns the checkbox states into a column list, and Selector loads the
        /// items table with those columns into Import_table. RowStatusChecking must come after
        /// Selector because it works on the rows just loaded.
        /// </summary>
        public void DgvReload()
        {
            String userReportSelection = String.Empty;
            string column = connect.TableColumnsShow(name_cb, price_cb, curunit_cb, type_cb, quantity_cb, tax_cb, invoiceNo_cb, barcode_cb, model_cb, outdate_cb, indate_cb, unit_cb, userReportSelection);
            connect.Selector("items", column, "type", userReportSelection, Import_table);
            CheckRowStatus cHeck = new CheckRowStatus();
            cHeck.RowStatusChecking(Import_table);
        }

        /// <summary>
        /// Only the combos' text is cleared; their item lists stay loaded. Both date pickers go
        /// back to today.
        /// </summary>
        public void InputReset()
        {
            barcode_box.Text = "";
            name_box.Text = "";
            qty_box.Text = "";
            unit_combo.Text = "";
            saleprice_box.Text = "";
            saleprice_cur_combo.Text = "";
            buyprice_box.Text = "";
            buyprice_cur_combo.Text = "";
            supplier_combo.Text = "";
            buyprice_box.Text = "";
            buyprice_cur_combo.Text = "";

            type_combo.Text = "";
            supplier_combo.Text = "";
            model_combo.Text = "";

            expire_datetime.Value = DateTime.Today;
            buydate_box.Value = DateTime.Today;

            tax_box.Text = "";
            tax_cur_combo.Text = "";
        }
        /// <summary>
        /// Runs after the constructor and loads the grid once, with its row status check. Each currency
        /// combo is filled separately from the same currency table.
        /// </summary>
        private void Item_Importer_UC_Load(object sender, EventArgs e)
        {
            DgvReload();

            connect.ComboBoxDataLoad(supplier_combo, "supplier_table", "*", "name");
            connect.ComboBoxDataLoad(unit_combo, "unit_table", "*", "sign");
            connect.ComboBoxDataLoad(type_combo, "categories", "*", "cat_name");
            connect.ComboBoxDataLoad(model_combo, "model_table", "*", "value");

            connect.ComboBoxDataLoad(saleprice_cur_combo, "currency_table", "*", "sign");
            connect.ComboBoxDataLoad(buyprice_cur_combo, "currency_table", "*", "sign");
            connect.ComboBoxDataLoad(tax_cur_combo, "currency_table", "*", "sign");

        }

        
        
        /// <summary>
        /// Runs the whole import on the UI thread: read the inputs, insert, reload, reset, then
        /// block on the success dialog until the timer closes it.
        /// </summary>
        private void Import()
        {
            try
            {
// For Dialog Box Appearance before Close
                timer.Interval = 800;
                // The timer is started before the insert, but its tick is handled only once
                // ShowDialog's message loop runs, so the 800 ms mostly elapses while the dialog is
                // visible.
                timer.Enabled = true;
                timer.Start();
                timer.Tick += new EventHandler(timer_Trick);

                string barcode = barcode_box.Text.ToString();
                string name = name_box.Text.ToString();
                string quantity = qty_box.Text;
                string unit = unit_combo.Text.ToString();
                // Both price boxes are reformatted by AddComma in their handlers, so their text
                // goes through removeComma.Remove before the insert. Quantity and tax text are
                // taken as typed.
                string buyprice = removeComma.Remove(buyprice_box.Text.ToString());
                string buypricecurrency = buyprice_cur_combo.Text.ToString();
                string saleprice = removeComma.Remove(saleprice_box.Text.ToString());
                string salepricecurrency = saleprice_cur_combo.Text.ToString();
                string type = type_combo.Text.ToString();
                string model = model_combo.Text.ToString();
                string supplier = supplier_combo.Text.ToString();
                // Only the day part of each picker is kept, as year-month-day text; the time of
                // day is dropped.
                string expire = expire_datetime.Value.ToString("yyyy-MM-dd");
                string buy = buydate_box.Value.ToString("yyyy-MM-dd");
                string tax = tax_box.Text.ToString();
                string tax_cur = tax_cur_combo.Text.ToString();

                DateTime localDate = DateTime.Now;
                int year = localDate.Year;
                int month = localDate.Month;
                int date = localDate.Day;
                int hours = localDate.Hour;
                int minute = localDate.Minute;
                int sec = localDate.Second;
                int milli = localDate.Millisecond;

                // H gives a 24-hour hour without a leading zero, so five past nine at night gives
                // 21:05:00 and five past nine in the morning gives 9:05:00, after the date part.
                string currentTime = string.Format("{0:yyyy-MM-dd H:mm:ss}", DateTime.Now).ToString();

                // Arguments are positional: the buy date comes before the expire date, the barcode
                // is second to last and the timestamp last.
                connect.Inserter(name, saleprice, salepricecurrency, model, type, quantity, unit, buyprice, buypricecurrency, buy, expire, supplier,barcode, currentTime);

                // The reload and reset happen before the dialog opens, so the new row is already
                // in the grid behind it. If Inserter throws, neither runs and the typed values
                // remain for another try.
                DgvReload();
                InputReset();

                //Dialog Box Appearance before Closed
                Image icon_valid_green = Resources.icon_valid_green;
                Image ic_brightness = Resources.ic_brightness_1_white_48dp;
                success_dl = new Success_DL("Record Success", icon_valid_green, ic_brightness, Color.LightGreen);
                success_dl.ShowDialog(this);
                if (success_dl.DialogResult == DialogResult.OK)
                {
                    timer.Dispose();
                }
            }
            catch (Exception ee)
            {
                // Stopping the timer keeps a later tick from resetting the inputs, and the message
                // includes the full exception text.
                timer.Stop();
                MessageBox.Show("Please check server connection! \n\n\n" + ee);
            }
            
        }

        private void item_import_btn_Click(object sender, EventArgs e)
        {
            Import();
        }

        #region AddButtons

        private void add_supplier_btn_Click(object sender, EventArgs e)
        {
            // The result is read from the dialog's DialogResult property after the modal call
            // returns.
            add_supplier_dl.ShowDialog();

            if (add_supplier_dl.DialogResult == System.Windows.Forms.DialogResult.OK)
            {
                connect.ComboBoxDataLoad(supplier_combo, "supplier_table", "name", "name");
            }
        }

        private void add_unit_btn_Click(object sender, EventArgs e)
        {
            add_unit_dl.ShowDialog();

            if (add_unit_dl.DialogResult == System.Windows.Forms.DialogResult.OK)
            {
                connect.ComboBoxDataLoad (unit_combo, "unit_table", "*", "sign");
            }
        }

        private void add_currency_btn_Click(object sender, EventArgs e)
        {
            add_currency_dl.ShowDialog();

            if (add_currency_dl.DialogResult == DialogResult.OK)
            {
                // All three currency combos read the same table, so each is refilled after a
                // currency is added.
                connect.ComboBoxDataLoad (saleprice_cur_combo, "currency_table", "*", "sign");
                connect.ComboBoxDataLoad (buyprice_cur_combo, "currency_table", "*", "sign");
                connect.ComboBoxDataLoad (tax_cur_combo, "currency_table", "*", "sign");
            }
        }

        private void add_type_btn_Click(object sender, EventArgs e)
        {
            add_type_dl.ShowDialog();

            if (add_type_dl.DialogResult == DialogResult.OK)
            {
                connect.ComboBoxDataLoad (type_combo, "categories", "*", "cat_name");
            }
        }

        private void add_model_btn_Click(object sender, EventArgs e)
        {
            add_model_dl.ShowDialog();

            if (add_model_dl.DialogResult == DialogResult.OK)
            {
                connect.ComboBoxDataLoad(model_combo, "model_table", "*", "value");
            }
        }

        #endregion
        /// <summary>
        /// KeyPress fires before the typed character is inserted, so the formatting and
        /// NumFieldTextBox see the text as it was before this key. The event is not marked handled
        /// here.
        /// </summary>
        private void buyprice_box_KeyPress(object sender, KeyPressEventArgs e)
        {
            AddComma comma = new AddComma();

            comma.NonDecimal(buyprice_box);

            NumFieldTextBox nfieldbox = new NumFieldTextBox();

            nfieldbox.NumbBox(buyprice_box);

        }

        /// <summary>
        /// The sale price is reformatted after every text change, unlike the buy price, which is
        /// reformatted on key press.
        /// </summary>
        private void saleprice_box_TextChanged(object sender, EventArgs e)
        {

            AddComma comma = new AddComma();

            comma.NonDecimal(saleprice_box);
        }

        private void type_combo_DropDownClosed(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// When the text is typed rather than picked, SelectedItem is null, ToString throws and the
        /// empty catch leaves model_combo unchanged. When an item is picked, its text is the value
        /// passed to ComboBoxPointDataLoad.
        /// </summary>
        private void type_combo_TextChanged(object sender, EventArgs e)
        {
            try
            {
                string optid = type_combo.SelectedItem.ToString();

                connect.ComboBoxPointDataLoad(model_combo, "type_table", "model_table", "opt_id", "value", "value", "opt_id", optid);
            }
            catch { }
        }

        private void edit_btn_Click(object sender, EventArgs e)
        {
            // A new Edit_DL is created and shown modally on each click, and its result is not read
            // here.
            Edit_DL edit_dl = new Edit_DL();
            edit_dl.ShowDialog();
        }
    }
}
