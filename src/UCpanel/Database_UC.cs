/*
 * Offers backup and restore buttons; a backup click passes the work to Connector.Backup.
 */
using System;
using System.Windows.Forms;
using MMS.Connection;
using MMS.PopupForms;
using MMS.UCpanel;

namespace MMS.UCpanel
{
    public partial class Database_UC : UserControl
    {

        private Connector connector = new Connector();

        public Database_UC()
        {
            InitializeComponent();
           

        }

        private void db_backup_btn_Click(object sender, EventArgs e)
        {
            connector.Backup();
            
            
        }
    }
}
