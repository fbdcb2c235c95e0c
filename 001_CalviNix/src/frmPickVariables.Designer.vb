<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPickVariables
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.VariablesCLB = New System.Windows.Forms.CheckedListBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.SelectAllCB = New System.Windows.Forms.CheckBox()
        Me.SelectionsLabel = New System.Windows.Forms.Label()
        Me.TotalFoundLabel = New System.Windows.Forms.Label()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.SelectedItemsText = New System.Windows.Forms.Label()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.FilterByLbl = New System.Windows.Forms.Label()
        Me.FindTextBox = New System.Windows.Forms.TextBox()
        Me.btnFilter = New System.Windows.Forms.Button()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.VariablesCLB)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(44, 148)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(617, 264)
        Me.Panel1.TabIndex = 131
        '
        'VariablesCLB
        '
        Me.VariablesCLB.CheckOnClick = True
        Me.VariablesCLB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VariablesCLB.FormattingEnabled = True
        Me.VariablesCLB.HorizontalScrollbar = True
        Me.VariablesCLB.Location = New System.Drawing.Point(0, 27)
        Me.VariablesCLB.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.VariablesCLB.Name = "VariablesCLB"
        Me.VariablesCLB.Size = New System.Drawing.Size(617, 237)
        Me.VariablesCLB.Sorted = True
        Me.VariablesCLB.TabIndex = 128
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.SelectAllCB)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(617, 27)
        Me.Panel2.TabIndex = 129
        '
        'SelectAllCB
        '
        Me.SelectAllCB.AutoSize = True
        Me.SelectAllCB.Location = New System.Drawing.Point(1, 2)
        Me.SelectAllCB.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.SelectAllCB.Name = "SelectAllCB"
        Me.SelectAllCB.Size = New System.Drawing.Size(88, 21)
        Me.SelectAllCB.TabIndex = 56
        Me.SelectAllCB.Text = "Select All"
        Me.SelectAllCB.UseVisualStyleBackColor = True
        '
        'SelectionsLabel
        '
        Me.SelectionsLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.SelectionsLabel.Location = New System.Drawing.Point(0, 37)
        Me.SelectionsLabel.Margin = New System.Windows.Forms.Padding(0, 4, 4, 4)
        Me.SelectionsLabel.Name = "SelectionsLabel"
        Me.SelectionsLabel.Size = New System.Drawing.Size(396, 25)
        Me.SelectionsLabel.TabIndex = 130
        '
        'TotalFoundLabel
        '
        Me.TotalFoundLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.TotalFoundLabel.Location = New System.Drawing.Point(0, 0)
        Me.TotalFoundLabel.Margin = New System.Windows.Forms.Padding(0, 0, 4, 0)
        Me.TotalFoundLabel.Name = "TotalFoundLabel"
        Me.TotalFoundLabel.Size = New System.Drawing.Size(396, 33)
        Me.TotalFoundLabel.TabIndex = 129
        '
        'cmdBack
        '
        Me.cmdBack.Location = New System.Drawing.Point(407, 37)
        Me.cmdBack.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(99, 25)
        Me.cmdBack.TabIndex = 131
        Me.cmdBack.Text = "< Back"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'SelectedItemsText
        '
        Me.SelectedItemsText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SelectedItemsText.Location = New System.Drawing.Point(44, 12)
        Me.SelectedItemsText.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.SelectedItemsText.Name = "SelectedItemsText"
        Me.SelectedItemsText.Padding = New System.Windows.Forms.Padding(0, 4, 4, 4)
        Me.SelectedItemsText.Size = New System.Drawing.Size(617, 52)
        Me.SelectedItemsText.TabIndex = 94
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 3
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 107.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 107.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.SelectionsLabel, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.TotalFoundLabel, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.cmdBack, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.cmdNext, 2, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(44, 420)
        Me.TableLayoutPanel3.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(617, 66)
        Me.TableLayoutPanel3.TabIndex = 130
        '
        'cmdNext
        '
        Me.cmdNext.Dock = System.Windows.Forms.DockStyle.Right
        Me.cmdNext.Location = New System.Drawing.Point(514, 37)
        Me.cmdNext.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(99, 25)
        Me.cmdNext.TabIndex = 126
        Me.cmdNext.Text = "Next >"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.SelectedItemsText, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel3, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 1, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 12.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 52.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 74.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(705, 490)
        Me.TableLayoutPanel1.TabIndex = 8
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 107.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.FilterByLbl, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.FindTextBox, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.btnFilter, 1, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(44, 74)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(617, 66)
        Me.TableLayoutPanel2.TabIndex = 129
        '
        'FilterByLbl
        '
        Me.FilterByLbl.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FilterByLbl.Location = New System.Drawing.Point(0, 5)
        Me.FilterByLbl.Margin = New System.Windows.Forms.Padding(0, 4, 4, 4)
        Me.FilterByLbl.Name = "FilterByLbl"
        Me.FilterByLbl.Size = New System.Drawing.Size(506, 16)
        Me.FilterByLbl.TabIndex = 100
        Me.FilterByLbl.Text = "Filter By:"
        '
        'FindTextBox
        '
        Me.FindTextBox.AcceptsReturn = True
        Me.FindTextBox.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FindTextBox.Location = New System.Drawing.Point(0, 40)
        Me.FindTextBox.Margin = New System.Windows.Forms.Padding(0, 4, 4, 4)
        Me.FindTextBox.Name = "FindTextBox"
        Me.FindTextBox.Size = New System.Drawing.Size(506, 22)
        Me.FindTextBox.TabIndex = 101
        '
        'btnFilter
        '
        Me.btnFilter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnFilter.Location = New System.Drawing.Point(514, 34)
        Me.btnFilter.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnFilter.Name = "btnFilter"
        Me.btnFilter.Size = New System.Drawing.Size(99, 28)
        Me.btnFilter.TabIndex = 102
        Me.btnFilter.Text = "Filter"
        Me.btnFilter.UseVisualStyleBackColor = True
        '
        'frmPickVariables
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(705, 490)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Name = "frmPickVariables"
        Me.Text = "frmPickVariables"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents VariablesCLB As System.Windows.Forms.CheckedListBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents SelectionsLabel As Label
    Friend WithEvents TotalFoundLabel As Label
    Friend WithEvents cmdBack As Button
    Friend WithEvents SelectedItemsText As Label
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents cmdNext As Button
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents FilterByLbl As Label
    Friend WithEvents FindTextBox As TextBox
    Friend WithEvents btnFilter As Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents SelectAllCB As CheckBox
End Class
