<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPickGeo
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
        Me.SelectedItemsText = New System.Windows.Forms.Label()
        Me.GeoLevelCB = New System.Windows.Forms.ComboBox()
        Me.GeoUnitsCLB = New System.Windows.Forms.CheckedListBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.SelectionsLabel = New System.Windows.Forms.Label()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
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
        'GeoLevelCB
        '
        Me.GeoLevelCB.Dock = System.Windows.Forms.DockStyle.Top
        Me.GeoLevelCB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GeoLevelCB.Location = New System.Drawing.Point(0, 60)
        Me.GeoLevelCB.Name = "GeoLevelCB"
        Me.GeoLevelCB.Size = New System.Drawing.Size(705, 24)
        Me.GeoLevelCB.TabIndex = 1
        '
        'GeoUnitsCLB
        '
        Me.GeoUnitsCLB.CheckOnClick = True
        Me.GeoUnitsCLB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GeoUnitsCLB.FormattingEnabled = True
        Me.GeoUnitsCLB.HorizontalScrollbar = True
        Me.GeoUnitsCLB.Location = New System.Drawing.Point(0, 84)
        Me.GeoUnitsCLB.Name = "GeoUnitsCLB"
        Me.GeoUnitsCLB.Size = New System.Drawing.Size(705, 362)
        Me.GeoUnitsCLB.Sorted = True
        Me.GeoUnitsCLB.TabIndex = 2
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
        Me.cmdNext.Text = "Next >"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'FrmPickGeo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(705, 490)
        Me.Controls.Add(Me.GeoUnitsCLB)
        Me.Controls.Add(Me.GeoLevelCB)
        Me.Controls.Add(Me.SelectedItemsText)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "FrmPickGeo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FrmPickGeo"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SelectedItemsText As Label
    Friend WithEvents GeoLevelCB As ComboBox
    Friend WithEvents GeoUnitsCLB As CheckedListBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents SelectionsLabel As Label
    Friend WithEvents cmdBack As Button
    Friend WithEvents cmdNext As Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
End Class
