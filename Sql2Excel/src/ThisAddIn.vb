' Attaches one task pane to each Excel window and routes the pane's events to workbook actions.
' Startup subscribes to the workbook-open and window-activate events, and both call InitCtp.
' InitCtp adds a pane only when no live pane with the fixed title is bound to that window's
' handle. The pane's events then act on the active workbook, sheet or selection.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Sql2Excel
Partial Public NotInheritable Class ThisAddIn
    Private tp As TaskPane
    Private ctp As Microsoft.Office.Tools.CustomTaskPane

    Private Sub InitCtp(wn As Excel.Window)
        Dim hasPane As Boolean = False
        Const gone As String = "The taskpane has been deleted or is otherwise no longer valid."
        ' Walks the panes backwards and compares window handles, so a window that already owns a
        ' pane does not get a second one. A pane whose window has closed throws a COMException
        ' with the fixed message; that exception is swallowed and the scan continues.
        For i = Me.CustomTaskPanes.Count - 1 To 0 Step -1
            Try
                If Me.CustomTaskPanes.Item(i).Title = "SQL To Excel Task Pane" Then
                    Try
                        If CType(CustomTaskPanes(i).Window, Excel.Window).Hwnd = wn.Hwnd Then hasPane = True
                    Catch ex As System.Runtime.InteropServices.COMException When ex.Message = gone
                    End Try
                End If
            Catch ex As System.Runtime.InteropServices.COMException When ex.Message = gone
            End Try
        Next
        ' The handlers are wired before the pane is added. The tp and ctp fields hold only the
        ' most recently created pane.
        If Not hasPane Then
            tp = New TaskPane
            AddHandler tp.MakeTable, AddressOf tp_MakeTable
            AddHandler tp.MakePivot, AddressOf tp_MakePivot
            AddHandler tp.CopyScript, AddressOf tp_CopyScript
            AddHandler tp.SaveAsUnique, AddressOf tp_SaveAsUnique
            AddHandler tp.SaveAsCsv, AddressOf tp_SaveAsCsv
            AddHandler tp.ForgetSqlServerName, AddressOf tp_ForgetSqlServerName
            ctp = Me.CustomTaskPanes.Add(tp, "SQL To Excel Task Pane", wn)
            ctp.Visible = True
        End If
    End Sub

    Private Sub ThisAddIn_Startup() Handles Me.Startup
        AddHandler Application.WorkbookOpen, AddressOf WorkbookOpen
        AddHandler Application.WindowActivate, AddressOf WindowActivate
    End Sub

    Private Sub WorkbookOpen(wb As Excel.Workbook)
        For Each wn As Excel.Window In wb.Windows
            InitCtp(wn)
        Next
    End Sub

    Private Sub WindowActivate(wb As Excel.Workbook, wn As Excel.Window)
        InitCtp(wn)
    End Sub

    Private ReadOnly Property TheActiveWorkbook As Excel.Workbook
        Get
            ' Creates a blank workbook when none is open, so callers get a workbook rather than
            ' Nothing.
            If Globals.ThisAddIn.Application.ActiveWorkbook Is Nothing Then Globals.ThisAddIn.Application.Workbooks.Add()
            Return Globals.ThisAddIn.Application.ActiveWorkbook
        End Get
    End Property

    Private ReadOnly Property TheActiveWorksheet As Excel.Worksheet
        Get
            Return TheActiveWorkbook.ActiveSheet
        End Get
    End Property

    Private ReadOnly Property TheSelection As Excel.Range
        Get
            ' A multi-area selection, such as two separate blocks picked with Ctrl, yields Nothing
            ' instead of one block.
            If CType(Globals.ThisAddIn.Application.Selection, Excel.Range).Areas.Count = 1 Then
                Return CType(Globals.ThisAddIn.Application.Selection, Excel.Range).Areas(1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private Sub tp_MakeTable(sender As Object, e As EventArgs)
        ' The sender is converted to a string and passed on together with the active sheet.
        Call New ExcelHelper().FillList(Me.TheActiveWorksheet, CStr(sender))
    End Sub

    Private Sub tp_MakePivot(sender As Object, e As EventArgs)
        Call New ExcelHelper().fillPivot(Me.TheActiveWorkbook, CStr(sender))
    End Sub

    Private Sub tp_SaveAsUnique(sender As Object, e As EventArgs)
        ' A fresh GUID names each file, so repeated saves to Documents do not collide.
        Dim strName As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\" & Guid.NewGuid.ToString & ".xlsx"
        TheActiveWorkbook.SaveAs(filename:=strName,
                    fileformat:=Excel.XlFileFormat.xlOpenXMLWorkbook)
    End Sub

    Private Sub tp_SaveAsCsv(sender As Object, e As EventArgs)
        Dim strName As String = My.Computer.FileSystem.SpecialDirectories.Desktop & "\" & Guid.NewGuid.ToString & ".csv"
        TheActiveWorkbook.SaveAs(filename:=strName,
                    fileformat:=Excel.XlFileFormat.xlCSV)
    End Sub

    Private Sub tp_CopyScript(sender As Object, e As EventArgs)
        ' Uses the raw selection rather than TheSelection, so a multi-area range reaches
        ' ExcelToSql unchanged.
        Dim rng As Excel.Range = Me.Application.Selection
        Dim s As String = New ExcelToSql(rng).Script
        My.Computer.Clipboard.SetText(s)
    End Sub

    Private Sub tp_ForgetSqlServerName(sender As Object, e As EventArgs)
        ' Saving after blanking the setting makes the cleared connection string persist across
        ' sessions.
        My.Settings.ConnectionString = String.Empty
        My.Settings.Save()
    End Sub
End Class
End Namespace
