/*
 * Drives MainForm as a user would, against a SQL Server reached at localhost with login sa. Start
 * shows the form and, through a timer, answers the Connector dialog it opens; a test then reads
 * the database list, picks a database and table and reads the grid, or cancels. The last test
 * calls SqlHelper directly instead of going through the forms. Find is internal static so
 * ConnectorTests can share it.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using SqlMgmt.Common;
using Xunit;

// Windows Forms under Mono takes one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Sql2Excel
{
    /// <summary>
    /// The program's jobs, run as a user runs them against the SQL Server stand-in, whose sample has
    /// Sales: MainForm opens the Connector dialog, lists the databases, a database's tables and a
    /// table's rows.
    /// </summary>
    public class ProgramTests : IDisposable
    {
        private MainForm form = new MainForm();

        public void Dispose()
        {
            form.Dispose();
        }

        internal static T Find<T>(Control parent, string name) where T : Control
        {
            // The search includes nested controls. Single throws unless exactly one control under
            // the parent has the name.
            return (T)parent.Controls.Find(name, true).Single();
        }

        /// <summary>Shows MainForm and answers the Connector dialog that it opens, as a user would.</summary>
        private void Start(Action<Connector> answer)
        {
            // Each test asserts as soon as Start returns, so it relies on form.Show returning only
            // after the dialog was answered. The timer is started before Show so that its ticks
            // can find the dialog while it is open. The using block disposes the timer when Start
            // returns.
            using (Timer timer = new Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    Connector connector = Application.OpenForms.OfType<Connector>().FirstOrDefault();
                    if (connector != null)
                    {
                        // Stopping before answer means a later tick cannot answer the same dialog
                        // twice.
                        timer.Stop();
                        answer(connector);
                    }
                };
                timer.Start();
                form.Show();
            }
        }

        private static void SignIn(Connector connector)
        {
            // No password is typed. Connect still enables because a login under SQL authentication
            // is enough.
            Find<TextBox>(connector, "txtServer").Text = "localhost";
            Find<RadioButton>(connector, "optSQL").Checked = true;
            Find<TextBox>(connector, "txtLogin").Text = "sa";
            Find<Button>(connector, "btnConnect").PerformClick();
        }

        [Fact]
        public void StartShowsTheConnectorAndListsTheDatabases()
        {
            Start(SignIn);
            // Sorting with OrderBy makes the check independent of the order the list shows the
            // databases in.
            Assert.Equal(new[] { "master", "Sales" }, Find<ListBox>(form, "lstDatabases").Items.Cast<string>().OrderBy(n => n));
        }

        [Fact]
        public void CancelEndsTheProgram()
        {
            Start(connector => Find<Button>(connector, "btnCancel").PerformClick());
            Assert.True(form.IsDisposed);
        }

        [Fact]
        public void ChoosingADatabaseListsItsTablesAndATableShowsItsRows()
        {
            Start(SignIn);
            Find<ListBox>(form, "lstDatabases").SelectedItem = "Sales";
            ListBox tables = Find<ListBox>(form, "lstTables");
            // Table names come schema-qualified and bracketed. This list is compared unsorted, so
            // the order matters here.
            Assert.Equal(new[] { "[dbo].[Customers]", "[dbo].[Orders]" }, tables.Items.Cast<string>());
            tables.SelectedItem = "[dbo].[Customers]";
            DataTable rows = (DataTable)Find<DataGridView>(form, "gridTable").DataSource;
            Assert.Equal(new[] { "Contoso", "Fabrikam", "Northwind" }, rows.Rows.Cast<DataRow>().Select(r => r["Name"]));
        }

        [Fact]
        public void GetTableDataRefusesANameThatGetTableNamesDidNotGive()
        {
            SqlHelper sqlHelper = new SqlHelper(new SqlConnectionStringBuilder { DataSource = "localhost", UserID = "sa", InitialCatalog = "Sales" });
            // "Customers" lacks the "[dbo].[Customers]" form that the table list gives, and
            // GetTableData must throw ArgumentException for it.
            Assert.Throws<ArgumentException>(() => sqlHelper.GetTableData("Customers"));
        }
    }
}
