Namespace Sql2Excel
''' <summary>
''' Relays each button click as one of its own events and does no work itself, so every action
''' happens in handlers attached to these events; with no handler attached, a click does nothing.
''' </summary>
Public Class TaskPane

    ''' <summary>
    ''' Handlers of MakePivot and MakeTable get the query text as sender, a String; for SaveAsUnique,
    ''' CopyScript, SaveAsCsv and ForgetSqlServerName sender is Nothing. e is always Nothing.
    ''' </summary>
    Public Event MakePivot As EventHandler
    Public Event MakeTable As EventHandler
    Public Event SaveAsUnique As EventHandler
    Public Event CopyScript As EventHandler
    Public Event SaveAsCsv As EventHandler
    Public Event ForgetSqlServerName As EventHandler


    Private Sub cmdMakePivot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMakePivot.Click
        ' The query text is read at click time and passed as is, so an empty box sends an empty
        ' String; nothing here checks it before raising.
        RaiseEvent MakePivot(sqlCommandText.Text, Nothing)
    End Sub

    Private Sub cmdMakeTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMakeTable.Click
        ' Reads the same text box as MakePivot, so both events carry the same query and only the
        ' event raised differs.
        RaiseEvent MakeTable(sqlCommandText.Text, Nothing)
    End Sub

    Private Sub cmdSaveFileAsUnique_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveFileAsUnique.Click
        RaiseEvent SaveAsUnique(Nothing, Nothing)
    End Sub

    Private Sub cmdCopyScript_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCopyScript.Click
        RaiseEvent CopyScript(Nothing, Nothing)
    End Sub

    Private Sub cmdSaveAsCsv_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveAsCsv.Click
        RaiseEvent SaveAsCsv(Nothing, Nothing)
    End Sub

    Private Sub cmdForgetSqlServerName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdForgetSqlServerName.Click
        ' The pane holds no server name itself, so forgetting it is left to the handler.
        RaiseEvent ForgetSqlServerName(Nothing, Nothing)
    End Sub

End Class
End Namespace
