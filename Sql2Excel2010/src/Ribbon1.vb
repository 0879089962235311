' Flips each custom task pane's visibility on its own, so panes that are in different states stay
' different.
Imports Microsoft.Office.Core

Public Class Ribbon1

	Private Sub ShowOrHideTaskPane_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ShowOrHideTaskPane.Click
		For Each ctp In Globals.ThisAddIn.CustomTaskPanes
			ctp.Visible = Not ctp.Visible
		Next
	End Sub


End Class
