Namespace Sql2Excel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TaskPane
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.MainTab = New System.Windows.Forms.TabPage
        Me.cmdCopyScript = New System.Windows.Forms.Button
        Me.cmdSaveFileAsUnique = New System.Windows.Forms.Button
        Me.cmdSaveAsCsv = New System.Windows.Forms.Button
        Me.cmdForgetSqlServerName = New System.Windows.Forms.Button
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel
        Me.cmdMakePivot = New System.Windows.Forms.Button
        Me.cmdMakeTable = New System.Windows.Forms.Button
        Me.sqlCommandText = New System.Windows.Forms.RichTextBox
        Me.TabControl1.SuspendLayout()
        Me.MainTab.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.MainTab)
        Me.TabControl1.Location = New System.Drawing.Point(3, 3)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(227, 386)
        Me.TabControl1.TabIndex = 9
        '
        'MainTab
        '
        Me.MainTab.Controls.Add(Me.cmdCopyScript)
        Me.MainTab.Controls.Add(Me.cmdSaveFileAsUnique)
        Me.MainTab.Controls.Add(Me.cmdSaveAsCsv)
        Me.MainTab.Controls.Add(Me.cmdForgetSqlServerName)
        Me.MainTab.Controls.Add(Me.TableLayoutPanel2)
        Me.MainTab.Controls.Add(Me.sqlCommandText)
        Me.MainTab.Location = New System.Drawing.Point(4, 22)
        Me.MainTab.Name = "MainTab"
        Me.MainTab.Padding = New System.Windows.Forms.Padding(3)
        Me.MainTab.Size = New System.Drawing.Size(219, 360)
        Me.MainTab.TabIndex = 1
        Me.MainTab.Text = "SQL 2 Excel"
        Me.MainTab.UseVisualStyleBackColor = True
        '
        'cmdCopyScript
        '
        Me.cmdCopyScript.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCopyScript.Location = New System.Drawing.Point(131, 332)
        Me.cmdCopyScript.Name = "cmdCopyScript"
        Me.cmdCopyScript.Size = New System.Drawing.Size(79, 23)
        Me.cmdCopyScript.TabIndex = 3
        Me.cmdCopyScript.Text = "Copy Script"
        Me.cmdCopyScript.UseVisualStyleBackColor = True
        '
        'cmdSaveFileAsUnique
        '
        Me.cmdSaveFileAsUnique.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveFileAsUnique.Location = New System.Drawing.Point(6, 331)
        Me.cmdSaveFileAsUnique.Name = "cmdSaveFileAsUnique"
        Me.cmdSaveFileAsUnique.Size = New System.Drawing.Size(119, 23)
        Me.cmdSaveFileAsUnique.TabIndex = 2
        Me.cmdSaveFileAsUnique.Text = "Save as Unique File"
        Me.cmdSaveFileAsUnique.UseVisualStyleBackColor = True
        '
        'cmdSaveAsCsv
        '
        Me.cmdSaveAsCsv.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveAsCsv.Location = New System.Drawing.Point(131, 302)
        Me.cmdSaveAsCsv.Name = "cmdSaveAsCsv"
        Me.cmdSaveAsCsv.Size = New System.Drawing.Size(79, 23)
        Me.cmdSaveAsCsv.TabIndex = 5
        Me.cmdSaveAsCsv.Text = "Save as CSV"
        Me.cmdSaveAsCsv.UseVisualStyleBackColor = True
        '
        'cmdForgetSqlServerName
        '
        Me.cmdForgetSqlServerName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdForgetSqlServerName.Location = New System.Drawing.Point(6, 302)
        Me.cmdForgetSqlServerName.Name = "cmdForgetSqlServerName"
        Me.cmdForgetSqlServerName.Size = New System.Drawing.Size(119, 23)
        Me.cmdForgetSqlServerName.TabIndex = 4
        Me.cmdForgetSqlServerName.Text = "Forget SQL Server name"
        Me.cmdForgetSqlServerName.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.cmdMakePivot, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.cmdMakeTable, 1, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(6, 6)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(207, 32)
        Me.TableLayoutPanel2.TabIndex = 1
        '
        'cmdMakePivot
        '
        Me.cmdMakePivot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdMakePivot.Location = New System.Drawing.Point(3, 3)
        Me.cmdMakePivot.Name = "cmdMakePivot"
        Me.cmdMakePivot.Size = New System.Drawing.Size(97, 26)
        Me.cmdMakePivot.TabIndex = 0
        Me.cmdMakePivot.Text = "Make Pivot"
        Me.cmdMakePivot.UseVisualStyleBackColor = True
        '
        'cmdMakeTable
        '
        Me.cmdMakeTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdMakeTable.Location = New System.Drawing.Point(106, 3)
        Me.cmdMakeTable.Name = "cmdMakeTable"
        Me.cmdMakeTable.Size = New System.Drawing.Size(98, 26)
        Me.cmdMakeTable.TabIndex = 1
        Me.cmdMakeTable.Text = "Make Table"
        Me.cmdMakeTable.UseVisualStyleBackColor = True
        '
        'sqlCommandText
        '
        Me.sqlCommandText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.sqlCommandText.Location = New System.Drawing.Point(6, 44)
        Me.sqlCommandText.Name = "sqlCommandText"
        Me.sqlCommandText.Size = New System.Drawing.Size(207, 252)
        Me.sqlCommandText.TabIndex = 0
        Me.sqlCommandText.Text = ""
        '
        'TaskPane
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "TaskPane"
        Me.Size = New System.Drawing.Size(234, 396)
        Me.TabControl1.ResumeLayout(False)
        Me.MainTab.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents MainTab As System.Windows.Forms.TabPage
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents cmdMakePivot As System.Windows.Forms.Button
    Friend WithEvents cmdMakeTable As System.Windows.Forms.Button
    Friend WithEvents sqlCommandText As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdSaveFileAsUnique As System.Windows.Forms.Button
    Friend WithEvents cmdCopyScript As System.Windows.Forms.Button
    Friend WithEvents cmdSaveAsCsv As System.Windows.Forms.Button
    Friend WithEvents cmdForgetSqlServerName As System.Windows.Forms.Button
End Class
End Namespace
