Namespace Sql2Excel
Public Class TaskPane

    ''' <summary>
    ''' Handlers of MakePivot and MakeTable get the query text as sender, a String; for SaveAsUnique
    ''' and CopyScript sender is Nothing. e is always Nothing.
    ''' </summary>
    Public Event MakePivot As EventHandler
    Public Event MakeTable As EventHandler
    Public Event SaveAsUnique As EventHandler
    Public Event CopyScript As EventHandler


    Private Sub cmdMakePivot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMakePivot.Click
        RaiseEvent MakePivot(sqlCommandText.Text, Nothing)
    End Sub

    Private Sub cmdMakeTable_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdMakeTable.Click
        RaiseEvent MakeTable(sqlCommandText.Text, Nothing)
    End Sub

    Private Sub cmdSaveFileAsUnique_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveFileAsUnique.Click
        RaiseEvent SaveAsUnique(Nothing, Nothing)
    End Sub

    Private Sub cmdCopyScript_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCopyScript.Click
        RaiseEvent CopyScript(Nothing, Nothing)
    End Sub

End Class
End Namespace
