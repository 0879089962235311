Namespace Sql2Excel
''' <summary>
''' Set by ThisAddIn as Office starts it; read by the ribbon and the pane handlers.
''' </summary>
Friend NotInheritable Class Globals
    Friend Shared Factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory
    Friend Shared ThisAddIn As ThisAddIn
End Class
End Namespace
