// Stand-in for Excel's interop types (Microsoft.Office.Interop.Excel): Excel is a host program that
// can't run here, so this is a plain in-memory Excel with only the members the project calls. Its
// queries go to the server that the connection string names, through System.Data.SqlClient, with SQL
// authentication under the user's name (Windows authentication can't work on this machine).
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlListObjectSourceType { xlSrcRange, xlSrcQuery }
    public enum XlCmdType { xlCmdSql }
    public enum XlCellInsertionMode { xlInsertDeleteCells }
    public enum XlPivotTableSourceType { xlExternal }
    public enum XlPivotTableVersionList { xlPivotTableVersion10 }
    public enum XlFileFormat { xlCSV, xlOpenXMLWorkbook }

    public delegate void WorkbookOpenEventHandler(Workbook Wb);
    public delegate void WindowActivateEventHandler(Workbook Wb, Window Wn);

    public class Application
    {
        public Application()
        {
            Workbooks = new Workbooks(this);
            Workbooks.Add();
        }

        public Workbooks Workbooks { get; }
        public Window ActiveWindow { get; internal set; }
        public Workbook ActiveWorkbook => ActiveWindow?.Workbook;
        public object Selection => ActiveWindow?.Selection;

        public event WorkbookOpenEventHandler WorkbookOpen;
        public event WindowActivateEventHandler WindowActivate;

        /// <summary>Opens a CSV file as a new active workbook named after it.</summary>
        internal Workbook Open(string path)
        {
            var wb = Workbooks.Add(Path.GetFileName(path), Path.GetFileNameWithoutExtension(path));
            var lines = File.ReadAllLines(path);
            for (int r = 0; r < lines.Length; r++)
            {
                var fields = lines[r].Split(',');
                // Every comma splits a field, with no handling of quotes, unlike Excel, which
                // reads a quoted field that holds commas as one cell.
                for (int c = 0; c < fields.Length; c++) wb.ActiveSheet.Set(r + 1, c + 1, fields[c] == "" ? null : fields[c]);
            }
            WorkbookOpen?.Invoke(wb);
            return wb;
        }

        /// <summary>The user brings a window to the front.</summary>
        public void Activate(Window wn)
        {
            ActiveWindow = wn;
            WindowActivate?.Invoke(wn.Workbook, wn);
        }
    }

    public class Workbooks : List<Workbook>
    {
        readonly Application app;
        internal Workbooks(Application app) => this.app = app;

        public Workbook Add() => Add("Book" + (Count + 1), "Sheet1");

        internal Workbook Add(string name, string sheetName)
        {
            var wb = new Workbook(app, name, sheetName);
            base.Add(wb);
            app.ActiveWindow = wb.Windows[0];
            return wb;
        }
    }

    public class Workbook
    {
        internal Workbook(Application app, string name, string sheetName)
        {
            Application = app;
            Name = name;
            ActiveSheet = new Worksheet(sheetName);
            Windows = new List<Window> { new Window(this) };
        }

        public Application Application { get; }
        public string Name { get; }
        public Worksheet ActiveSheet { get; }
        public List<Window> Windows { get; }
        public PivotCaches PivotCaches => new PivotCaches(this);

        /// <summary>Writes the active sheet's used cells as comma-separated lines, whatever the format.</summary>
        public void SaveAs(object Filename, object FileFormat = null)
        {
            var sheet = ActiveSheet;
            // Values are joined without quoting, and xlOpenXMLWorkbook still gives text here,
            // where Excel writes an .xlsx workbook and quotes CSV values that hold commas.
            File.WriteAllLines((string)Filename, Enumerable.Range(1, sheet.UsedRows).Select(r =>
                string.Join(",", Enumerable.Range(1, sheet.UsedColumns).Select(c => Convert.ToString(sheet.Get(r, c), CultureInfo.InvariantCulture)))));
        }
    }

    public class Window
    {
        static int nextHwnd = 1;
        internal Window(Workbook wb)
        {
            Workbook = wb;
            SelectedRange = () => wb.ActiveSheet["A1"];
        }

        public int Hwnd { get; } = nextHwnd++;
        internal Workbook Workbook { get; }
        public object Selection => SelectedRange();
        internal Func<Range> SelectedRange { get; set; }
        internal bool IsClosed { get; private set; }

        internal void Close()
        {
            IsClosed = true;
            Workbook.Windows.Remove(this);
            var app = Workbook.Application;
            if (Workbook.Windows.Count == 0) app.Workbooks.Remove(Workbook);
            if (app.ActiveWindow == this) app.ActiveWindow = app.Workbooks.SelectMany(wb => wb.Windows).FirstOrDefault();
        }
    }

    public class Worksheet
    {
        readonly Dictionary<(int Row, int Column), object> cells = new Dictionary<(int, int), object>();

        internal Worksheet(string name)
        {
            Name = name;
            ListObjects = new ListObjects(this);
            QueryTables = new QueryTables();
        }

        public string Name { get; }
        public ListObjects ListObjects { get; }
        public QueryTables QueryTables { get; }
        internal event Action Changed;

        /// <summary>A cell or block by its A1 address, such as "B2" or "A1:C3".</summary>
        public Range this[string address]
        {
            get
            {
                var corners = address.Split(':').Select(a => Regex.Match(a.ToUpperInvariant(), "^([A-Z]+)([0-9]+)$")).ToArray();
                var rows = corners.Select(m => int.Parse(m.Groups[2].Value)).ToArray();
                var columns = corners.Select(m => m.Groups[1].Value.Aggregate(0, (n, ch) => n * 26 + ch - 'A' + 1)).ToArray();
                return new Range(this, rows.Min(), columns.Min(), rows.Max() - rows.Min() + 1, columns.Max() - columns.Min() + 1);
            }
        }

        internal int UsedRows => cells.Keys.Select(k => k.Row).DefaultIfEmpty().Max();
        internal int UsedColumns => cells.Keys.Select(k => k.Column).DefaultIfEmpty().Max();

        internal object Get(int row, int column) => cells.TryGetValue((row, column), out var v) ? v : null;

        internal void Set(int row, int column, object value)
        {
            if (value == null || value is DBNull) cells.Remove((row, column));
            else cells[(row, column)] = value;
            Changed?.Invoke();
        }
    }

    public class Range
    {
        readonly int rowCount, columnCount;

        internal Range(Worksheet sheet, int row, int column, int rows = 1, int columns = 1)
        {
            Worksheet = sheet;
            Row = row;
            Column = column;
            rowCount = rows;
            columnCount = columns;
        }

        internal Worksheet Worksheet { get; }
        internal int Row { get; }
        internal int Column { get; }
        public Range Cells => this;
        public Ranges Columns => new Ranges(Enumerable.Range(1, columnCount).Select(c => new Range(Worksheet, Row, Column + c - 1, rowCount)));
        public Ranges Areas => new Ranges(new[] { this });

        /// <summary>A cell counted from this range's top left, both 1-based.</summary>
        public Range this[object RowIndex, object ColumnIndex] =>
            new Range(Worksheet, Row + Convert.ToInt32(RowIndex) - 1, Column + Convert.ToInt32(ColumnIndex) - 1);

        /// <summary>One cell's value, or a block's values as a 1-based two-dimensional array.</summary>
        public object Value
        {
            get
            {
                if (rowCount == 1 && columnCount == 1) return Worksheet.Get(Row, Column);
                var values = (object[,])Array.CreateInstance(typeof(object), new[] { rowCount, columnCount }, new[] { 1, 1 });
                for (int r = 1; r <= rowCount; r++)
                    for (int c = 1; c <= columnCount; c++) values[r, c] = Worksheet.Get(Row + r - 1, Column + c - 1);
                return values;
            }
            set
            {
                if (!(value is object[,] values)) { Worksheet.Set(Row, Column, value); return; }
                for (int r = 0; r < values.GetLength(0); r++)
                    for (int c = 0; c < values.GetLength(1); c++)
                        Worksheet.Set(Row + r, Column + c, values[r + values.GetLowerBound(0), c + values.GetLowerBound(1)]);
            }
        }
    }

    public class Ranges
    {
        readonly List<Range> items;
        internal Ranges(IEnumerable<Range> items) => this.items = items.ToList();
        public int Count => items.Count;
        public Range this[int Index] => items[Index - 1];
    }

    public class ListObjects : List<ListObject>
    {
        readonly Worksheet sheet;
        internal ListObjects(Worksheet sheet) => this.sheet = sheet;

        public ListObject Add(XlListObjectSourceType SourceType, object Source, object LinkSource = null, object XlListObjectHasHeaders = null, Range Destination = null)
        {
            var list = new ListObject();
            // SourceType, LinkSource and the headers flag are ignored and Source always becomes
            // the query's connection, unlike Excel, which takes Source as a range for xlSrcRange.
            list.QueryTable = new QueryTable(Source, Destination ?? sheet["A1"], list);
            Add(list);
            return list;
        }

        public ListObject this[string name] => this.First(l => l.DisplayName == name);
    }

    public class ListObject
    {
        public QueryTable QueryTable { get; internal set; }
        public string DisplayName { get; set; }
        public object TableStyle { get; set; }
    }

    public class QueryTables : List<QueryTable>
    {
        public QueryTable Add(object Connection, Range Destination, object Sql = null)
        {
            // The Sql argument is ignored, so CommandText stays null until set, unlike Excel,
            // which uses Sql as the query text.
            var qt = new QueryTable(Connection, Destination);
            Add(qt);
            return qt;
        }
    }

    public class QueryTable
    {
        readonly object connection;
        readonly Range destination;

        internal QueryTable(object connection, Range destination, ListObject listObject = null)
        {
            this.connection = connection;
            this.destination = destination;
            ListObject = listObject;
        }

        public ListObject ListObject { get; }
        public XlCmdType CommandType { get; set; }
        public object CommandText { get; set; }
        public string Name { get; set; }
        public bool FieldNames { get; set; } = true;
        public bool RowNumbers { get; set; }
        public bool FillAdjacentFormulas { get; set; }
        public bool PreserveFormatting { get; set; }
        public bool RefreshOnFileOpen { get; set; }
        public bool BackgroundQuery { get; set; }
        public XlCellInsertionMode RefreshStyle { get; set; }
        public bool SavePassword { get; set; }
        public bool SaveData { get; set; }
        public bool AdjustColumnWidth { get; set; }
        public int RefreshPeriod { get; set; }
        public bool PreserveColumnInfo { get; set; }

        /// <summary>Runs the query and writes its field names and rows from the destination cell.</summary>
        public void Refresh(object BackgroundQuery = null)
        {
            // The query always runs at once, whatever BackgroundQuery says, and rows overwrite the
            // cells below the destination without inserting or deleting any, so a shorter result
            // leaves earlier rows in place; Excel runs in the background when asked and, under
            // xlInsertDeleteCells, inserts or deletes rows to fit.
            var table = Server.Query(connection, (string)CommandText);
            var sheet = destination.Worksheet;
            int row = destination.Row;
            for (int c = 0; c < table.Columns.Count && FieldNames; c++) sheet.Set(row, destination.Column + c, table.Columns[c].ColumnName);
            if (FieldNames) row++;
            foreach (DataRow dataRow in table.Rows)
            {
                for (int c = 0; c < table.Columns.Count; c++) sheet.Set(row, destination.Column + c, dataRow[c]);
                row++;
            }
        }
    }

    public class PivotCaches
    {
        readonly Workbook wb;
        internal PivotCaches(Workbook wb) => this.wb = wb;
        public PivotCache Add(XlPivotTableSourceType SourceType, object SourceData = null) => new PivotCache(wb);
    }

    public class PivotCache
    {
        readonly Workbook wb;
        internal PivotCache(Workbook wb) => this.wb = wb;

        public object Connection { get; set; }
        public XlCmdType CommandType { get; set; }
        public object CommandText { get; set; }

        /// <summary>Runs the query and puts the pivot table's name at its R1C1 destination on the active sheet.</summary>
        public void CreatePivotTable(object TableDestination, object TableName = null, object ReadData = null, object DefaultVersion = null)
        {
            // Only the table name is written to the destination cell, where Excel builds the pivot
            // table there; a Range destination, which Excel also takes, fails the string cast
            // here.
            Server.Query(Connection, (string)CommandText);
            var m = Regex.Match((string)TableDestination, "^R([0-9]+)C([0-9]+)$");
            wb.ActiveSheet.Set(int.Parse(m.Groups[1].Value), int.Parse(m.Groups[2].Value), TableName);
        }
    }

    static class Server
    {
        /// <summary>
        /// Runs the SQL on the SERVER (and DATABASE, if named) of an "ODBC;..." connection string,
        /// logged in with SQL authentication under the user's name.
        /// </summary>
        internal static DataTable Query(object connection, string sql)
        {
            var odbc = new DbConnectionStringBuilder { ConnectionString = Regex.Replace((string)connection, "^ODBC;", "") };
            var sqlClient = new SqlConnectionStringBuilder { DataSource = (string)odbc["SERVER"], UserID = Environment.UserName };
            if (odbc.TryGetValue("DATABASE", out var database)) sqlClient.InitialCatalog = (string)database;
            var table = new DataTable();
            using (var adapter = new SqlDataAdapter(sql, sqlClient.ConnectionString)) adapter.Fill(table);
            return table;
        }
    }
}
