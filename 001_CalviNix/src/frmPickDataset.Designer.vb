<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPickDataset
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
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.SelectionsLabel = New System.Windows.Forms.Label()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.ApplyFilter = New System.Windows.Forms.Button()
        Me.FilterByLbl = New System.Windows.Forms.Label()
        Me.FilterTB = New System.Windows.Forms.TextBox()
        Me.DataSetsGridView = New System.Windows.Forms.DataGridView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.CrumbLabel = New System.Windows.Forms.Label()
        Me.TimeSeriesOnlyCB = New System.Windows.Forms.CheckBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TotalFoundLabel = New System.Windows.Forms.Label()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.DataSetsGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer2
        '
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 3
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 68.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 92.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.SelectionsLabel, 0, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.TotalFoundLabel, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.btnNext, 2, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(33, 335)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(463, 51)
        Me.TableLayoutPanel3.TabIndex = 130
        '
        'SelectionsLabel
        '
        Me.SelectionsLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.SelectionsLabel.Location = New System.Drawing.Point(0, 28)
        Me.SelectionsLabel.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.SelectionsLabel.Name = "SelectionsLabel"
        Me.SelectionsLabel.Size = New System.Drawing.Size(297, 20)
        Me.SelectionsLabel.TabIndex = 130
        Me.SelectionsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnNext
        '
        Me.btnNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnNext.Location = New System.Drawing.Point(386, 28)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(74, 20)
        Me.btnNext.TabIndex = 126
        Me.btnNext.Text = "Next >"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.ApplyFilter, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.FilterByLbl, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.FilterTB, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(33, 58)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(463, 46)
        Me.TableLayoutPanel2.TabIndex = 129
        '
        'ApplyFilter
        '
        Me.ApplyFilter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ApplyFilter.Location = New System.Drawing.Point(386, 23)
        Me.ApplyFilter.Name = "ApplyFilter"
        Me.ApplyFilter.Size = New System.Drawing.Size(74, 20)
        Me.ApplyFilter.TabIndex = 102
        Me.ApplyFilter.Text = "Filter"
        Me.ApplyFilter.UseVisualStyleBackColor = True
        '
        'FilterByLbl
        '
        Me.FilterByLbl.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FilterByLbl.Location = New System.Drawing.Point(3, 7)
        Me.FilterByLbl.Name = "FilterByLbl"
        Me.FilterByLbl.Size = New System.Drawing.Size(377, 13)
        Me.FilterByLbl.TabIndex = 100
        Me.FilterByLbl.Text = "Filter By:"
        '
        'FilterTB
        '
        Me.FilterTB.AcceptsReturn = True
        Me.FilterTB.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FilterTB.Location = New System.Drawing.Point(0, 23)
        Me.FilterTB.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.FilterTB.Name = "FilterTB"
        Me.FilterTB.Size = New System.Drawing.Size(380, 20)
        Me.FilterTB.TabIndex = 101
        '
        'DataSetsGridView
        '
        Me.DataSetsGridView.AllowUserToAddRows = False
        Me.DataSetsGridView.AllowUserToDeleteRows = False
        Me.DataSetsGridView.AllowUserToResizeRows = False
        Me.DataSetsGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.DataSetsGridView.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DataSetsGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataSetsGridView.Dock = System.Windows.Forms.DockStyle.Top
        Me.DataSetsGridView.GridColor = System.Drawing.SystemColors.ButtonFace
        Me.DataSetsGridView.Location = New System.Drawing.Point(33, 110)
        Me.DataSetsGridView.MultiSelect = False
        Me.DataSetsGridView.Name = "DataSetsGridView"
        Me.DataSetsGridView.ReadOnly = True
        Me.DataSetsGridView.RowHeadersVisible = False
        Me.DataSetsGridView.RowTemplate.Height = 30
        Me.DataSetsGridView.RowTemplate.ReadOnly = True
        Me.DataSetsGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataSetsGridView.Size = New System.Drawing.Size(463, 205)
        Me.DataSetsGridView.TabIndex = 128
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoScroll = True
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.DataSetsGridView, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel3, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel4, 1, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 45.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 52.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 57.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 9.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(529, 398)
        Me.TableLayoutPanel1.TabIndex = 4
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.ColumnCount = 1
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.Controls.Add(Me.CrumbLabel, 0, 0)
        Me.TableLayoutPanel4.Controls.Add(Me.TimeSeriesOnlyCB, 0, 2)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(33, 13)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 3
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(463, 39)
        Me.TableLayoutPanel4.TabIndex = 132
        '
        'CrumbLabel
        '
        Me.CrumbLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.CrumbLabel.Location = New System.Drawing.Point(0, 0)
        Me.CrumbLabel.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.CrumbLabel.Name = "CrumbLabel"
        Me.CrumbLabel.Size = New System.Drawing.Size(460, 13)
        Me.CrumbLabel.TabIndex = 132
        '
        'TimeSeriesOnlyCB
        '
        Me.TimeSeriesOnlyCB.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TimeSeriesOnlyCB.AutoSize = True
        Me.TimeSeriesOnlyCB.Location = New System.Drawing.Point(3, 21)
        Me.TimeSeriesOnlyCB.Name = "TimeSeriesOnlyCB"
        Me.TimeSeriesOnlyCB.Size = New System.Drawing.Size(132, 15)
        Me.TimeSeriesOnlyCB.TabIndex = 133
        Me.TimeSeriesOnlyCB.Text = "Show TimeSeries Only"
        Me.TimeSeriesOnlyCB.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        '
        'TotalFoundLabel
        '
        Me.TotalFoundLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.TotalFoundLabel.Location = New System.Drawing.Point(0, 0)
        Me.TotalFoundLabel.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.TotalFoundLabel.Name = "TotalFoundLabel"
        Me.TotalFoundLabel.Padding = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.TotalFoundLabel.Size = New System.Drawing.Size(297, 25)
        Me.TotalFoundLabel.TabIndex = 129
        '
        'frmPickDataset
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(529, 398)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "frmPickDataset"
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        CType(Me.DataSetsGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer2 As Timer
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents SelectionsLabel As Label
    Friend WithEvents btnNext As Button
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents ApplyFilter As Button
    Friend WithEvents FilterByLbl As Label
    Friend WithEvents FilterTB As TextBox
    Friend WithEvents DataSetsGridView As DataGridView
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Timer1 As Timer
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents CrumbLabel As Label
    Friend WithEvents TimeSeriesOnlyCB As CheckBox
    Friend WithEvents TotalFoundLabel As Label
End Class
