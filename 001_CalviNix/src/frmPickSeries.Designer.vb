<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPickSeries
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
        Me.SelectedItemsText = New System.Windows.Forms.Label()
        Me.SeriesCLB = New System.Windows.Forms.CheckedListBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.SelectionsLabel = New System.Windows.Forms.Label()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SelectedItemsText
        '
        Me.SelectedItemsText.Dock = System.Windows.Forms.DockStyle.Top
        Me.SelectedItemsText.Location = New System.Drawing.Point(0, 0)
        Me.SelectedItemsText.Name = "SelectedItemsText"
        Me.SelectedItemsText.Padding = New System.Windows.Forms.Padding(4)
        Me.SelectedItemsText.Size = New System.Drawing.Size(705, 60)
        Me.SelectedItemsText.TabIndex = 0
        '
        'SeriesCLB
        '
        Me.SeriesCLB.CheckOnClick = True
        Me.SeriesCLB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SeriesCLB.FormattingEnabled = True
        Me.SeriesCLB.HorizontalScrollbar = True
        Me.SeriesCLB.Location = New System.Drawing.Point(0, 60)
        Me.SeriesCLB.Name = "SeriesCLB"
        Me.SeriesCLB.Size = New System.Drawing.Size(705, 386)
        Me.SeriesCLB.Sorted = True
        Me.SeriesCLB.TabIndex = 2
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.SelectionsLabel)
        Me.Panel1.Controls.Add(Me.cmdBack)
        Me.Panel1.Controls.Add(Me.cmdNext)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 446)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(705, 44)
        Me.Panel1.TabIndex = 3
        '
        'SelectionsLabel
        '
        Me.SelectionsLabel.Location = New System.Drawing.Point(8, 12)
        Me.SelectionsLabel.Name = "SelectionsLabel"
        Me.SelectionsLabel.Size = New System.Drawing.Size(396, 25)
        Me.SelectionsLabel.TabIndex = 0
        '
        'cmdBack
        '
        Me.cmdBack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdBack.Location = New System.Drawing.Point(490, 10)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(99, 25)
        Me.cmdBack.TabIndex = 1
        Me.cmdBack.Text = "< Back"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'cmdNext
        '
        Me.cmdNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNext.Location = New System.Drawing.Point(597, 10)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(99, 25)
        Me.cmdNext.TabIndex = 2
        Me.cmdNext.Text = "Finish"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'frmPickSeries
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(705, 490)
        Me.Controls.Add(Me.SeriesCLB)
        Me.Controls.Add(Me.SelectedItemsText)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "frmPickSeries"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmPickSeries"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SelectedItemsText As Label
    Friend WithEvents SeriesCLB As CheckedListBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents SelectionsLabel As Label
    Friend WithEvents cmdBack As Button
    Friend WithEvents cmdNext As Button
End Class
