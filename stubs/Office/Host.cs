// Stand-in for Excel starting an add-in, as Office does it: loads the add-in's assembly, runs its
// AddInBase class's life and creates its ribbons, then shows one window per workbook window: the
// ribbon's buttons, the active sheet as an editable grid whose selection is Application.Selection,
// and that window's visible task panes at its side.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Office.Tools.Excel;
using Microsoft.Office.Tools.Ribbon;

namespace Microsoft.Office.Tools
{
    public static class Host
    {
        /// <summary>Usage: Office.exe add-in.dll [file.csv ...]</summary>
        [STAThread]
        static void Main(string[] args)
        {
            // As Office does, an error that an add-in leaves unhandled is shown, and Excel goes on.
            System.Windows.Forms.Application.ThreadException += (s, e) => MessageBox.Show(e.Exception.Message);
            Start(Assembly.LoadFrom(args[0]), args.Skip(1).ToArray());
            System.Windows.Forms.Application.Run();
        }

        /// <summary>Starts Excel with a blank Book1 and the add-in, then opens each CSV file as a workbook.</summary>
        public static Interop.Excel.Application Start(Assembly addIn, params string[] csvFiles)
        {
            var app = new Interop.Excel.Application();
            var factory = new ApplicationFactory(app);
            var addInType = addIn.GetTypes().Single(t => t.IsSubclassOf(typeof(AddInBase)));
            var addInObject = (AddInBase)Activator.CreateInstance(addInType, factory, null);
            addInObject.Start();
            var ribbons = addIn.GetTypes().Where(t => t.IsSubclassOf(typeof(RibbonBase))).Select(t => (RibbonBase)Activator.CreateInstance(t)).ToList();
            ShowWindow(app.ActiveWindow, factory, ribbons, addInObject);
            foreach (var file in csvFiles) ShowWindow(app.Open(file).Windows[0], factory, ribbons, addInObject);
            return app;
        }

        static void ShowWindow(Interop.Excel.Window wn, ApplicationFactory factory, List<RibbonBase> ribbons, AddInBase addIn)
        {
            var app = wn.Workbook.Application;
            var sheet = wn.Workbook.ActiveSheet;
            var form = new Form { Text = wn.Workbook.Name, Size = new Size(900, 520) };
            var ribbonBar = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
            foreach (var button in ribbons.SelectMany(r => r.Tabs).SelectMany(t => t.Groups).SelectMany(g => g.Items))
            {
                var control = new Button { Text = button.Label, AutoSize = true };
                control.Click += (s, e) => button.PerformClick();
                ribbonBar.Controls.Add(control);
            }
            var side = new Panel { Dock = DockStyle.Right, Width = 240 };
            var grid = new DataGridView { Dock = DockStyle.Fill, VirtualMode = true, ColumnCount = 26, RowCount = 100, SelectionMode = DataGridViewSelectionMode.CellSelect };
            for (int c = 0; c < 26; c++) grid.Columns[c].HeaderText = ((char)('A' + c)).ToString();
            grid.CellValueNeeded += (s, e) => e.Value = sheet.Get(e.RowIndex + 1, e.ColumnIndex + 1);
            grid.CellValuePushed += (s, e) => sheet.Set(e.RowIndex + 1, e.ColumnIndex + 1, e.Value);
            wn.SelectedRange = () =>
            {
                var cells = grid.SelectedCells.Cast<DataGridViewCell>().DefaultIfEmpty(grid[0, 0]).ToList();
                int top = cells.Min(c => c.RowIndex), left = cells.Min(c => c.ColumnIndex);
                return new Interop.Excel.Range(sheet, top + 1, left + 1, cells.Max(c => c.RowIndex) - top + 1, cells.Max(c => c.ColumnIndex) - left + 1);
            };
            sheet.Changed += () =>
            {
                grid.RowCount = Math.Max(100, sheet.UsedRows + 1);
                grid.Invalidate();
            };
            Action layoutPanes = () =>
            {
                side.Controls.Clear();
                foreach (var pane in factory.TaskPanes.Where(p => p.Visible && p.BoundWindow == wn))
                {
                    pane.Control.Dock = DockStyle.Fill;
                    side.Controls.Add(pane.Control);
                }
                side.Visible = side.Controls.Count > 0;
            };
            factory.TaskPanes.Changed += layoutPanes;
            form.Activated += (s, e) => app.Activate(wn);
            form.FormClosed += (s, e) =>
            {
                factory.TaskPanes.Changed -= layoutPanes;
                wn.Close();
                if (app.Workbooks.Count > 0) return;
                addIn.Stop();
                if (System.Windows.Forms.Application.MessageLoop) System.Windows.Forms.Application.ExitThread();
            };
            form.Controls.Add(grid);
            form.Controls.Add(side);
            form.Controls.Add(ribbonBar);
            layoutPanes();
            form.Show();
            app.Activate(wn);
        }
    }
}
