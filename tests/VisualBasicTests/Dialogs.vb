Imports System.Windows.Forms
Imports Xunit

' Windows Forms under Mono takes one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal dialogs that an action opens, as a user would: types the next answer into the
''' dialog's text box, if it has one, and presses OK. Gives the text that each dialog showed.
''' </summary>
Friend Module Dialogs
    Function Answer(action As Action, ParamArray answers() As String) As List(Of String)
        Dim shown As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                    If dialog Is Nothing Then Return
                    Dim controls = AllControls(dialog)
                    shown.Add(String.Join(" ", controls.OfType(Of Label)().Select(Function(l) l.Text).DefaultIfEmpty(dialog.Text)))
                    For Each box In controls.OfType(Of TextBox)()
                        box.Text = pending.Dequeue()
                    Next
                    controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    Function AllControls(parent As Control) As List(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) AllControls(c).Prepend(c)).ToList()
    End Function
End Module
