' Pulls SQL query results into Excel sheets through ODBC, in one of three forms: a query-backed
' table, a plain query range, or a pivot table fed by an external pivot cache. The constructor
' fixes the connection string once, and all three fill paths share it. On first use, when the
' saved setting is empty, it asks for a server name and saves a trusted-connection string. List
' and range fills refresh in the foreground, so their data is in place when the call returns.
Imports Microsoft.Office.Interop.Excel

Public Class ExcelHelper
	Implements IDisposable
	Private connectionString As String

	Sub New()
		If My.Settings.ConnectionString = "" Then
			Dim sqlServerName = InputBox("What SQL Server do you want to use?")
			' A cancelled or blank answer saves nothing and leaves the connection string empty, so
			' the prompt appears again on the next construction.
			If sqlServerName <> String.Empty Then
				' For server SQL1 this gives ODBC;DRIVER=SQL
				' Server;SERVER=SQL1;Trusted_Connection=Yes, which uses Windows authentication
				' instead of a stored password.
				My.Settings.ConnectionString = String.Format("ODBC;DRIVER=SQL Server;SERVER={0};Trusted_Connection=Yes", sqlServerName)
				My.Settings.Save()
			End If
		End If
		connectionString = My.Settings.ConnectionString
	End Sub

	Public Sub FillList(ByVal actSheet As Worksheet, ByVal sqlCommandText As String)
		FillList(actSheet, sqlCommandText, "A1")
	End Sub


	Public Sub FillList(ByVal actSheet As Worksheet, ByVal sqlCommandText As String, ByVal homeRange As String)
		' homeRange is an A1-style address of the upper-left cell of the result.
		Dim top As Range = actSheet(homeRange)
		Try

			Dim qt As QueryTable = actSheet.ListObjects.Add(XlListObjectSourceType.xlSrcQuery, _
								  connectionString, , , top).QueryTable

			qt.CommandType = XlCmdType.xlCmdSql
			qt.CommandText = sqlCommandText
			qt.RowNumbers = False
			qt.FillAdjacentFormulas = False
			qt.PreserveFormatting = True
			qt.RefreshOnFileOpen = False
			qt.BackgroundQuery = True
			' On refresh, cells are inserted or deleted to fit the result, so neighbouring data
			' shifts rather than being overwritten.
			qt.RefreshStyle = XlCellInsertionMode.xlInsertDeleteCells
			qt.SavePassword = False
			qt.SaveData = True
			qt.AdjustColumnWidth = True
			qt.RefreshPeriod = 0
			qt.PreserveColumnInfo = True

			' For sheet "My Data" this gives Table_on_My_Data; the styling step below looks the
			' table up by the same expression.
			qt.ListObject.DisplayName = "Table_on_" + Replace(actSheet.Name, " ", "_")

			' A foreground refresh overrides the background setting for this call, so the table
			' holds data before it is styled.
			qt.Refresh(BackgroundQuery:=False)
			qt = Nothing
			actSheet.ListObjects("Table_on_" + Replace(actSheet.Name, " ", "_")).TableStyle = "TableStyleLight9"

		Catch ex As Exception
			' Any failure in adding, refreshing or naming is shown to the user and not rethrown.
			MsgBox(ex.Message)
		End Try
	End Sub

	Public Sub FillRange(ByVal actSheet As Worksheet, ByVal sqlCommandText As String)
		FillRange(actSheet, sqlCommandText, "A1")
	End Sub

	Public Sub FillRange(ByVal actSheet As Worksheet, ByVal sqlCommandText As String, ByVal homeRange As String)
		' only the Upper leftcell
		Dim top As Range = actSheet(homeRange)
		Dim qt As QueryTable
		' Unlike FillList, no table object is created, so the result is plain cells with field
		' names as the header row.
		qt = actSheet.QueryTables.Add(connectionString, top)
		With qt
			.CommandText = sqlCommandText
			.Name = "Query from SQLSERVER"
			.FieldNames = True
			.RowNumbers = False
			.FillAdjacentFormulas = False
			.PreserveFormatting = True
			.RefreshOnFileOpen = False
			.BackgroundQuery = False
			.RefreshStyle = XlCellInsertionMode.xlInsertDeleteCells
			.SavePassword = False
			.SaveData = True
			.AdjustColumnWidth = True
			.RefreshPeriod = 0
			.PreserveColumnInfo = True
			.Refresh(BackgroundQuery:=False)
		End With
		qt = Nothing
	End Sub

	Public Sub fillPivot(ByVal activeWorkBook As Workbook, sqlCommandText As String)
		' Empty query text creates nothing.
		If sqlCommandText <> String.Empty Then
			Dim pvtCache As PivotCache = activeWorkBook.PivotCaches.Add(SourceType:=XlPivotTableSourceType.xlExternal)

			pvtCache.Connection = connectionString
			pvtCache.CommandType = XlCmdType.xlCmdSql
			pvtCache.CommandText = sqlCommandText

			' R3C1 is cell A3; the table is always named PivotTable1.
			pvtCache.CreatePivotTable(TableDestination:="R3C1", TableName:="PivotTable1",
									  DefaultVersion:=XlPivotTableVersionList.xlPivotTableVersion10)

			pvtCache = Nothing
		End If
	End Sub

#Region "IDisposable Support"
	''' <summary>
	''' The class holds only a connection string, so disposal just sets this flag.
	''' </summary>
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not disposedValue Then
		End If
		disposedValue = True
	End Sub
	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
