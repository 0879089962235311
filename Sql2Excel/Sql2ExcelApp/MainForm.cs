/*
 * Lets the user browse a SQL Server: at load a Connector dialog supplies the connection settings
 * that one SqlHelper keeps, picking a database refills the table list, and picking a table shows
 * that table's data in the read-only grid.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SqlMgmt.Common;

namespace Sql2Excel
{
    public class MainForm : Form
    {
        private ListBox lstDatabases;
        private ListBox lstTables;
        private DataGridView gridTable;
        private SqlHelper sqlHelper;

        private void InitializeComponent()
        {
            lstDatabases = new ListBox();
            lstTables = new ListBox();
            gridTable = new DataGridView();
            ((ISupportInitialize)gridTable).BeginInit();
            SuspendLayout();
            // lstDatabases
            lstDatabases.Dock = DockStyle.Left;
            lstDatabases.Name = "lstDatabases";
            lstDatabases.Size = new Size(160, 450);
            lstDatabases.TabIndex = 0;
            lstDatabases.SelectedIndexChanged += new EventHandler(lstDatabases_SelectedIndexChanged);
            // lstTables
            lstTables.Dock = DockStyle.Left;
            lstTables.Name = "lstTables";
            lstTables.Size = new Size(200, 450);
            lstTables.TabIndex = 1;
            lstTables.SelectedIndexChanged += new EventHandler(lstTables_SelectedIndexChanged);
            // gridTable
            gridTable.Dock = DockStyle.Fill;
            gridTable.Name = "gridTable";
            gridTable.ReadOnly = true;
            gridTable.TabIndex = 2;
            // MainForm
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(800, 450);
            Controls.Add(gridTable);
            Controls.Add(lstTables);
            Controls.Add(lstDatabases);
            Name = "MainForm";
            Text = "SQL to Excel";
            Load += new EventHandler(MainForm_Load);
            ((ISupportInitialize)gridTable).EndInit();
            ResumeLayout(false);
        }

        public MainForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Asks for the server with the Connector dialog and lists its databases; Cancel ends the program.
        /// </summary>
        private void MainForm_Load(object sender, EventArgs e)
        {
            using (Connector connector = new Connector())
            {
                if (connector.ShowDialog(this) != DialogResult.OK)
                {
                    Close();
                    return;
                }
                sqlHelper = new SqlHelper(connector.ConnectionStringBuilder);
            }
            // The return after Close keeps this line from running when Cancel left sqlHelper
            // unset.
            lstDatabases.Items.AddRange(sqlHelper.GetDatabaseNames());
        }

        private void lstDatabases_SelectedIndexChanged(object sender, EventArgs e)
        {
            sqlHelper.ChangeDatabase((string)lstDatabases.SelectedItem);
            // Clearing before AddRange keeps the previous database's table names from staying in
            // the list.
            lstTables.Items.Clear();
            lstTables.Items.AddRange(sqlHelper.GetTableNames());
        }

        private void lstTables_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Clearing the list for another database leaves no table chosen.
            if (lstTables.SelectedItem == null)
            {
                return;
            }
            // Only the first DataTable of the returned set is shown.
            gridTable.DataSource = sqlHelper.GetTableData((string)lstTables.SelectedItem).Tables[0];
        }
    }
}
