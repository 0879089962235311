''' <summary>
''' Treats the first row of the range as column names and the rest as data, then scripts it as a
''' temporary table.
''' </summary>
Public Class ExcelToSql
	Implements IDisposable

	Private _range As Microsoft.Office.Interop.Excel.Range
	Private _dt As New DataTable

	Sub New(ByVal target As Microsoft.Office.Interop.Excel.Range)

		_range = target
		' The range is read once, here. Later edits to the sheet do not reach DataTable or
		' Script.
		PopulateDataTable()
	End Sub

	Private Sub PopulateDataTable()
		Try

			Dim dataArray As Object(,)
			Dim totRows As Integer
			Dim totColumns As Integer
			Dim row As Integer
			Dim column As Integer

			' Discover the data type of each column and create
			' a matching DataColumn in the DataTable.
			For column = 1 To _range.Columns.Count
				Dim colDataType As Type = ColumnDataType(_range, column)
				' Duplicate header texts make DataTable throw. The catch below then leaves the
				' table with only the columns added so far.
				_dt.Columns.Add(New DataColumn(CStr(_range.Cells(1, column).Value)))
				With _dt.Columns(column - 1)
					.DataType = colDataType
					.AllowDBNull = True

					' We need to set a Max length for string columns otherwise we will get 
					' ntext columns when we create the table which should be nvarchar(max)
					' values.  That is nvarchar(4000) which can
					' be a problem for strings that are longer than 8000 characters when it
					' is converted to a varchar(max) string.
					If colDataType Is GetType(String) Then
						_dt.Columns(_dt.Columns.Count - 1).MaxLength = MaxStringLength(_range, column)

					End If

				End With
			Next

			' Add the data for each row to the DataTable.
			dataArray = _range.Value
			' Range.Value gives a 1-based two-dimensional array, with row 1 as the header.
			totColumns = dataArray.GetUpperBound(1)
			totRows = dataArray.GetUpperBound(0)
			For row = 2 To totRows
				Dim newRow As DataRow = _dt.NewRow()
				For column = 1 To totColumns
					' rely on the DataTable to set the correct type.
					If dataArray(row, column) IsNot Nothing Then
						' The DataTable converts the cell to the column type. A failed
						' conversion throws and stops filling at this row.
						newRow(column - 1) = dataArray(row, column)

					End If
				Next
				_dt.Rows.Add(newRow)
			Next
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Tries the types in the order Integer, Double, Date, String, and the first one that fits
	''' every non-empty cell wins. A column with only empty cells counts as Integer. Values 1
	''' and 2.5 give Double.
	''' </summary>
	Private Function ColumnDataType(ByVal target As Microsoft.Office.Interop.Excel.Range, ByVal columnNumber As Integer) As Type
		' Loop through all the cells in a single column of data, 
		' assume a data type until proven otherwise. 
		Dim isInteger As Boolean = True
		Dim isFloat As Boolean = True
		Dim isDate As Boolean = True

		Dim dataArray As Object(,)
		dataArray = target.Value
		For row As Integer = 2 To dataArray.GetUpperBound(0)
			Dim cellValue As Integer
			If Not Int32.TryParse(dataArray(row, columnNumber), cellValue) Then
				If dataArray(row, columnNumber) IsNot Nothing Then
					isInteger = False
					Exit For
				End If
			End If
		Next

		' Only test for Float if it is not Integer
		If Not isInteger Then
			For row As Integer = 2 To dataArray.GetUpperBound(0)
				Dim cellValue As Double
				' No group separators, so that a date such as 02.01.2024 is no number where "." groups digits.
				If Not Double.TryParse(dataArray(row, columnNumber), Globalization.NumberStyles.Float, Nothing, cellValue) Then
					If dataArray(row, columnNumber) IsNot Nothing Then
						isFloat = False
						Exit For
					End If
				End If
			Next

		End If

		' Only test for Date if it is not Integer or Float
		If Not isInteger AndAlso Not isFloat Then
			For row As Integer = 2 To dataArray.GetUpperBound(0)
				Dim cellValue As Date
				If Not Date.TryParse(dataArray(row, columnNumber), cellValue) Then
					If dataArray(row, columnNumber) IsNot Nothing Then
						isDate = False
						Exit For
					End If
				End If
			Next
		End If

		dataArray = Nothing

		If isInteger Then
			Return GetType(Integer)
		ElseIf isFloat Then
			Return GetType(Double)
		ElseIf isDate Then
			Return GetType(Date)
		Else
			Return GetType(String)
		End If
	End Function

	''' <summary>
	''' Gives the longest cell text among the data rows, at least 1. Cells "ab" and "abcd" give
	''' 4, and an all-empty column gives 1.
	''' </summary>
	Private Function MaxStringLength(ByVal target As Microsoft.Office.Interop.Excel.Range, ByVal columnNumber As Integer) As Integer

		Dim dataArray As Object(,)
		dataArray = target.Value
		MaxStringLength = 1
		Dim rowLength As Integer
		For row As Integer = 2 To dataArray.GetUpperBound(0)

			If dataArray(row, columnNumber) IsNot Nothing Then
				rowLength = CType(dataArray(row, columnNumber), String).Length
				If rowLength > MaxStringLength Then
					MaxStringLength = rowLength
				End If

			End If

		Next

		Return MaxStringLength
	End Function

	Public ReadOnly Property DataTable() As DataTable
		Get
			Return _dt
		End Get
	End Property


	''' <summary>
	''' Builds a script that creates #t1, adds one insert per row and ends by selecting it. Text
	''' and dates are quoted with inner quotes doubled, so O'Neil becomes 'O''Neil'. The text
	''' "null" in any case becomes NULL.
	''' </summary>
	Public ReadOnly Property Script() As String
		Get
			Dim scriptColumns As New List(Of String)
			For c As Integer = 0 To _dt.Columns.Count - 1
				' A "]" in a header is doubled, so the name stays one bracketed identifier.
				Dim columnName As String = _dt.Columns(c).ColumnName.Replace("]", "]]")
				Select Case _dt.Columns(c).DataType
					Case GetType(Integer)
						scriptColumns.Add(String.Format("[{0}] int", columnName))
					Case GetType(Double)
						scriptColumns.Add(String.Format("[{0}] float", columnName))
					Case GetType(Date)
						scriptColumns.Add(String.Format("[{0}] datetime", columnName))
					Case GetType(String)
						' varchar takes at most 8000 characters; longer text needs varchar(max).
						scriptColumns.Add(String.Format("[{0}] varchar({1})", columnName, If(_dt.Columns(c).MaxLength > 8000, "max", _dt.Columns(c).MaxLength.ToString())))
					Case Else
						Throw New Exception("Unsupported Type")
				End Select
			Next

			Dim sb As New System.Text.StringBuilder
			Dim quoteMe = Function(s As String) String.Format("'{0}'", s.Replace("'", "''"))
			' Joins with a newline and a leading comma, for example "[a] int", newline, ",[b]
			' float". Aggregate throws on a table with no columns.
			sb.Append(String.Format("create table #t1({0})", scriptColumns.Aggregate(Function(x, y) String.Concat(x, vbLf, ",", y))))
			Dim cols = _dt.Columns.Count
			sb.Append(vbCrLf)

			For r As Integer = 0 To _dt.Rows.Count - 1
				sb.Append(" insert #t1 values (")
				For c As Integer = 0 To cols - 1
					If TypeOf _dt.Rows(r)(c) Is DBNull Then
						sb.Append("NULL")
						' The comma goes only between values, never after the last one.
						If c <> (cols - 1) Then
							sb.Append(",")
						End If
					Else
						If (_dt.Columns(c).DataType Is GetType(String)) Or (_dt.Columns(c).DataType Is GetType(Date)) Then
							If _dt.Rows(r)(c).ToString().ToUpper() = "NULL" Then
								sb.Append("NULL")
							Else
								' Dates go as yyyy-mm-ddThh:mm:ss, which SQL Server reads alike in every language.
								sb.Append(quoteMe(If(TypeOf _dt.Rows(r)(c) Is Date, CDate(_dt.Rows(r)(c)).ToString("s"), _dt.Rows(r)(c))))
							End If
						Else
							' Numbers take a decimal point whatever the machine's culture.
							sb.Append(Convert.ToString(_dt.Rows(r)(c), Globalization.CultureInfo.InvariantCulture))
						End If
						If c <> (cols - 1) Then
							sb.Append(",")
						End If
					End If

				Next
				sb.Append(")")
				sb.Append(vbCrLf)
			Next
			sb.Append("select * from #t1")
			Return sb.ToString
		End Get
	End Property

#Region "IDisposable Support"
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				_dt = Nothing
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
