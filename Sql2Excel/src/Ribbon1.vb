' A ribbon button click flips the visibility of every custom task pane the add-in holds, toggling
' each pane independently.
Imports Microsoft.Office.Tools.Ribbon

Namespace Sql2Excel
Partial Public Class Ribbon1

    Private Sub ShowOrHideTaskPane_Click(sender As Object, e As RibbonControlEventArgs) Handles ShowOrHideTaskPane.Click
        For Each ctp As Microsoft.Office.Tools.CustomTaskPane In Globals.ThisAddIn.CustomTaskPanes
            ctp.Visible = Not ctp.Visible
        Next
    End Sub
End Class
End Namespace
