Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Tools
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in's jobs, run as a user runs them: the Excel stand-in's host starts the add-in, and the
''' tests click its ribbon and task pane against the SQL Server stand-in, whose sample has Sales.
''' </summary>
Public Class AddInTests
    Implements IDisposable

    ''' <summary>
    ''' The exact prompt text. Answer joins a dialog's label texts with spaces, so the tests compare
    ''' each dialog against this string and any change to the prompt's wording must be made here
    ''' too.
    ''' </summary>
    Private Const Prompt As String = "What SQL Server do you want to use?"
    ''' <summary>
    ''' The text typed into the prompt. FirstUseAsksForTheServerAndSavesIt expects typing it to save
    ''' exactly SalesConnection, which puts the typed text between the ODBC driver prefix and the
    ''' trusted-connection suffix.
    ''' </summary>
    Private Const SalesServer As String = "localhost;DATABASE=Sales"
    Private Const SalesConnection As String = "ODBC;DRIVER=SQL Server;SERVER=localhost;DATABASE=Sales;Trusted_Connection=Yes"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temp folder for CSV
    ''' files and Dispose removes it.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
    Private app As Excel.Application

    ''' <summary>
    ''' Returns every open form after start-up. The tests expect one window with no files and two
    ''' with one CSV, and they use index 1 for the CSV's window.
    ''' </summary>
    Private Function Start(ParamArray csvFiles() As String) As List(Of Form)
        app = Host.Start(GetType(Sql2Excel.ThisAddIn).Assembly, csvFiles)
        Return Application.OpenForms.Cast(Of Form)().ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList takes a snapshot because closing a form changes OpenForms. Closing everything
        ' also clears windows left behind by a failed test.
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Writes the lines into this test's folder and returns the full path. With no lines, the file
    ''' is empty.
    ''' </summary>
    Private Function Csv(name As String, ParamArray lines() As String) As String
        Dim file = Path.Combine(folder, name)
        System.IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>
    ''' Searches all descendants. The tests expect 0 or 1, so a repeated pane shows up as 2.
    ''' </summary>
    Private Shared Function Panes(window As Form) As Integer
        Return window.Controls.Find("TaskPane", True).Length
    End Function

    Private Shared Sub Query(window As Form, sql As String)
        ' Single fails the test if the window has no SQL box or more than one.
        window.Controls.Find("sqlCommandText", True).Single().Text = sql
    End Sub

    ''' <summary>Clicks a button of the window's ribbon or pane; gives the dialogs that it showed.</summary>
    Private Shared Function Click(window As Form, name As String, ParamArray answers() As String) As List(Of String)
        ' Pane buttons match by Name and the ribbon button by its Text. Answer runs the click
        ' while it answers any dialogs with the given answers, in order.
        Dim button = AllControls(window).OfType(Of Button)().Single(Function(b) b.Name = name OrElse b.Text = name)
        Return Answer(AddressOf button.PerformClick, answers)
    End Function

    Private Shared Function Cells(sheet As Excel.Worksheet, address As String) As Object()
        ' A multi-cell Value is a 2-D array, and Cast flattens it row by row. For example, A1:B5
        ' gives A1, B1, A2, B2 and so on, with Nothing for empty cells.
        Return CType(sheet(address).Value, Object(,)).Cast(Of Object)().ToArray()
    End Function

    ''' <summary>
    ''' Reads and writes the library's settings object, the same one My.Settings returns. This lets
    ''' tests preset or inspect what the add-in saved.
    ''' </summary>
    Private Shared Property SavedConnection As String
        Get
            Return Sql2Excel2010.MySettings.Default.ConnectionString
        End Get
        Set(value As String)
            Sql2Excel2010.MySettings.Default.ConnectionString = value
        End Set
    End Property

    <Fact>
    Public Sub EachWindowGetsOnePane()
        Dim windows = Start(Csv("data.csv", "a,b"))
        Assert.Equal(2, windows.Count)
        ' Activating each workbook's window must not add a second pane to a window that already
        ' has one.
        For Each wb As Excel.Workbook In app.Workbooks
            app.Activate(wb.Windows(0))
        Next
        Assert.All(windows, Sub(w) Assert.Equal(1, Panes(w)))
    End Sub

    <Fact>
    Public Sub AClosedWindowsPaneIsSkipped()
        Dim windows = Start(Csv("data.csv", "a,b"))
        ' The CSV's window is closed before activation. This checks that its pane is skipped and
        ' the remaining window keeps exactly one pane.
        windows(1).Close()
        app.Activate(app.Workbooks(0).Windows(0))
        Assert.Equal(1, Panes(windows(0)))
    End Sub

    <Fact>
    Public Sub RibbonButtonFlipsEachPane()
        Dim windows = Start(Csv("data.csv", "a,b"))
        ' One click hides the panes of every window, and a click from the other window shows them
        ' all again. The visibility is shared, not kept per window.
        Assert.Empty(Click(windows(0), "Show or Hide Task Pane"))
        Assert.All(windows, Sub(w) Assert.Equal(0, Panes(w)))
        Assert.Empty(Click(windows(1), "Show or Hide Task Pane"))
        Assert.All(windows, Sub(w) Assert.Equal(1, Panes(w)))
    End Sub

    <Fact>
    Public Sub FirstUseAsksForTheServerAndSavesIt()
        Dim window = Start().Single()
        ' An empty saved connection makes the add-in ask. An empty answer saves nothing,
        ' SalesServer saves the full connection string, and a third click shows no prompt.
        SavedConnection = ""
        Query(window, "")
        Assert.Equal({Prompt}, Click(window, "cmdMakePivot", ""))
        Assert.Equal("", SavedConnection)
        Assert.Equal({Prompt}, Click(window, "cmdMakePivot", SalesServer))
        Assert.Equal(SalesConnection, SavedConnection)
        Assert.Empty(Click(window, "cmdMakePivot"))
    End Sub

    <Fact>
    Public Sub ForgetMakesTheNextUseAskAgain()
        Dim window = Start().Single()
        SavedConnection = SalesConnection
        ' Forgetting raises no dialog and clears the saved setting, so the next pivot asks again.
        Assert.Empty(Click(window, "cmdForgetSqlServerName"))
        Assert.Equal("", SavedConnection)
        Query(window, "")
        Assert.Equal({Prompt}, Click(window, "cmdMakePivot", SalesServer))
    End Sub

    <Fact>
    Public Sub MakeTableNamesTheTableAfterTheSheet()
        ' The CSV's name becomes the sheet name. The table name is expected with the space
        ' replaced: Table_on_Sales_Q1.
        Dim windows = Start(Csv("Sales Q1.csv"))
        SavedConnection = SalesConnection
        Query(windows(1), "select Name, City from Customers order by CustomerId")
        Assert.Empty(Click(windows(1), "cmdMakeTable"))
        Dim sheet = app.ActiveWorkbook.ActiveSheet
        ' Header plus three customers fill A1:B4. The empty row 5 shows nothing was written past
        ' the results.
        Assert.Equal({"Name", "City", "Contoso", "Seattle", "Fabrikam", "Berlin", "Northwind", "London", Nothing, Nothing}, Cells(sheet, "A1:B5"))
        Assert.Equal("TableStyleLight9", sheet.ListObjects("Table_on_Sales_Q1").TableStyle)
    End Sub

    <Fact>
    Public Sub MakePivotPutsPivotTable1AtA3()
        Dim window = Start().Single()
        SavedConnection = SalesConnection
        Dim sheet = app.ActiveWorkbook.ActiveSheet
        Query(window, "")
        ' With the server saved and an empty query, no dialog appears and A3 stays empty, so no
        ' pivot was made.
        Assert.Empty(Click(window, "cmdMakePivot"))
        Assert.Null(sheet("A3").Value)
        Query(window, "select * from Orders")
        Assert.Empty(Click(window, "cmdMakePivot"))
        Assert.Equal("PivotTable1", sheet("A3").Value)
    End Sub

    <Fact>
    Public Sub CopyScriptPutsTheSelectionsScriptOnTheClipboard()
        Dim window = Start().Single()
        ' The pane's grid mirrors the sheet, so selecting its four cells selects the header and
        ' the one data row.
        app.ActiveWorkbook.ActiveSheet("A1:B2").Value = New Object(,) {{"id", "name"}, {"7", "O'Neil"}}
        Dim grid = AllControls(window).OfType(Of DataGridView)().Single()
        grid.ClearSelection()
        For Each cell In {grid(0, 0), grid(1, 0), grid(0, 1), grid(1, 1)}
            cell.Selected = True
        Next
        Assert.Empty(Click(window, "cmdCopyScript"))
        ' "7" fits int. O'Neil is six characters, hence varchar(6), and its quote is doubled. The
        ' column list breaks with LF and the statements with CRLF.
        Assert.Equal("create table #t1([id] int" & vbLf & ",[name] varchar(6))" & vbCrLf &
                     " insert #t1 values (7,'O''Neil')" & vbCrLf & "select * from #t1", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub SaveAsUniqueFileWritesAGuidXlsxToMyDocuments()
        AssertSavedAs("cmdSaveFileAsUnique", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ".xlsx")
    End Sub

    <Fact>
    Public Sub SaveAsCsvWritesAGuidCsvToTheDesktop()
        AssertSavedAs("cmdSaveAsCsv", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), ".csv")
    End Sub

    Private Sub AssertSavedAs(button As String, target As String, extension As String)
        Dim window = Start(Csv("data.csv", "a,b", "1,2"))(1)
        ' Makes sure the folder exists so GetFiles works on a machine without it.
        Directory.CreateDirectory(target)
        ' The new file is found by difference. Single fails if no file or more than one file
        ' appeared.
        Dim before = Directory.GetFiles(target)
        Assert.Empty(Click(window, button))
        Dim saved = Directory.GetFiles(target).Except(before).Single()
        Try
            ' Lowercase hyphenated GUID followed by the escaped extension.
            Assert.Matches("^[0-9a-f]{8}(-[0-9a-f]{4}){3}-[0-9a-f]{12}\" & extension & "$", Path.GetFileName(saved))
            Assert.Equal({"a,b", "1,2"}, System.IO.File.ReadAllLines(saved))
        Finally
            ' Deleted in Finally so the user folder ends as it began even when an assertion fails.
            System.IO.File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub FillRangeWritesTheRowsFromTheGivenCell()
        Start()
        SavedConnection = SalesConnection
        Dim sheet = app.ActiveWorkbook.ActiveSheet
        ' Calls the library directly. Results start at B2 with headers, and numbers come back as
        ' Long and Double.
        Using helper As New Sql2Excel2010.ExcelHelper
            helper.FillRange(sheet, "select OrderId, Amount from Orders where CustomerId = 1 order by OrderId", "B2")
        End Using
        Assert.Equal({"OrderId", "Amount", 10L, 120.5, 11L, 80.0}, Cells(sheet, "B2:C4"))
        ' A1 stays empty, so nothing is written above or left of the given cell.
        Assert.Null(sheet("A1").Value)
    End Sub

    <Fact>
    Public Sub GetNumberThroughCreateObject()
        ' Late-bound through the COM ProgID, so GetNumber is resolved at run time.
        Assert.Equal(42, CreateObject("Sql2Excel.Functions").GetNumber())
    End Sub
End Class
