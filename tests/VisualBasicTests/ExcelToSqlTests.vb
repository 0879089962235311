Imports Sql2Excel2010
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The rules that Copy Script rests on: each column's type from its cells, and how the script writes
''' text, dates, empty cells and the text "null".
''' </summary>
Public Class ExcelToSqlTests
    ''' <summary>
    ''' Writes the array at A1 of a new sheet, scripts that range, and hands back ExcelToSql's
    ''' DataTable through ByRef.
    ''' </summary>
    Private Shared Function Script(cells As Object(,), ByRef table As DataTable) As String
        Dim sheet = New Excel.Application().ActiveWorkbook.ActiveSheet
        ' The last column is A plus the column count minus one, and the last row is the row count.
        ' A 3×5 array gives A1:E3. Single letters limit this helper to 26 columns.
        Dim range = sheet("A1:" & ChrW(AscW("A") + cells.GetLength(1) - 1) & cells.GetLength(0))
        range.Value = cells
        Using target As New ExcelToSql(range)
            table = target.DataTable
            Return target.Script
        End Using
    End Function

    <Fact>
    Public Sub EachColumnTakesTheFirstTypeThatFitsEveryCell()
        Dim table As DataTable = Nothing
        Script(New Object(,) {{"i", "f", "d", "s", "e"},
                              {"1", "1", "2024-01-02", "ab", Nothing},
                              {"2", "2.5", Nothing, "abcd", Nothing}}, table)
        ' "2.5" moves f to Double. The date text moves d to Date, and "abcd" makes s a String. The
        ' all-empty column e keeps Integer, the first candidate.
        Assert.Equal({GetType(Integer), GetType(Double), GetType(Date), GetType(String), GetType(Integer)},
                     table.Columns.Cast(Of DataColumn)().Select(Function(c) c.DataType))
        ' MaxLength is the longest text in the column: "abcd" has 4 characters.
        Assert.Equal(4, table.Columns("s").MaxLength)
    End Sub

    <Fact>
    Public Sub TextIsQuotedAndEmptyCellsAndTheTextNullAreNull()
        Dim table As DataTable = Nothing
        ' An empty cell and the text "Null" both become an unquoted NULL.
        Dim lines = Script(New Object(,) {{"n", "s"}, {"1", "O'Neil"}, {Nothing, "Null"}}, table).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"create table #t1([n] int" & vbLf & ",[s] varchar(6))",
                      " insert #t1 values (1,'O''Neil')",
                      " insert #t1 values (NULL,NULL)",
                      "select * from #t1"}, lines)
    End Sub

    <Fact>
    Public Sub NumbersAndDatesAreWrittenAlikeInEveryCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim table As DataTable = Nothing, lines As String() = Nothing
            ' Answer collects any dialog, so the empty list proves none appeared. Under de-DE the
            ' number still uses a dot and the date is written in ISO form.
            Assert.Empty(Answer(Sub() lines = Script(New Object(,) {{"f", "d"}, {2.5, New Date(2024, 1, 2)}}, table).Split({vbCrLf}, StringSplitOptions.None)))
            Assert.Equal(" insert #t1 values (2.5,'2024-01-02T00:00:00')", lines(1))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
