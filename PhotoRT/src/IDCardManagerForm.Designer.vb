Namespace PhotoRT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IDCardManagerForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IDCardManagerForm))
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.OpenCard_DDBtn = New DropDownButton()
        Me.AUID_Btn = New System.Windows.Forms.Button()
        Me.Search_Btn = New System.Windows.Forms.Button()
        Me.Search_TB = New System.Windows.Forms.TextBox()
        Me.Export_DDBtn = New DropDownButton()
        Me.Import_DDBtn = New DropDownButton()
        Me.SetStatus_DDBtn = New DropDownButton()
        Me.Filter_DDBtn = New DropDownButton()
        Me.Delete_DDBtn = New DropDownButton()
        Me.SortByDistanceFrom_Btn = New System.Windows.Forms.Button()
        Me.CustomScrollBar1 = New CustomScrollBar()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGV
        '
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Location = New System.Drawing.Point(-1, 0)
        Me.DGV.Name = "DGV"
        Me.DGV.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DGV.Size = New System.Drawing.Size(1253, 533)
        Me.DGV.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.OpenCard_DDBtn)
        Me.Panel1.Controls.Add(Me.AUID_Btn)
        Me.Panel1.Controls.Add(Me.Search_Btn)
        Me.Panel1.Controls.Add(Me.Search_TB)
        Me.Panel1.Controls.Add(Me.Export_DDBtn)
        Me.Panel1.Controls.Add(Me.Import_DDBtn)
        Me.Panel1.Controls.Add(Me.SetStatus_DDBtn)
        Me.Panel1.Controls.Add(Me.Filter_DDBtn)
        Me.Panel1.Controls.Add(Me.Delete_DDBtn)
        Me.Panel1.Controls.Add(Me.SortByDistanceFrom_Btn)
        Me.Panel1.Location = New System.Drawing.Point(-1, 531)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1272, 80)
        Me.Panel1.TabIndex = 6
        '
        'OpenCard_DDBtn
        '
        Me.OpenCard_DDBtn.AutoSize = True
        Me.OpenCard_DDBtn.Location = New System.Drawing.Point(676, 11)
        Me.OpenCard_DDBtn.Name = "OpenCard_DDBtn"
        Me.OpenCard_DDBtn.ShowSplit = True
        Me.OpenCard_DDBtn.Size = New System.Drawing.Size(145, 23)
        Me.OpenCard_DDBtn.TabIndex = 18
        Me.OpenCard_DDBtn.Text = "Open"
        Me.OpenCard_DDBtn.UseVisualStyleBackColor = True
        '
        'AUID_Btn
        '
        Me.AUID_Btn.Location = New System.Drawing.Point(496, 44)
        Me.AUID_Btn.Margin = New System.Windows.Forms.Padding(2)
        Me.AUID_Btn.Name = "AUID_Btn"
        Me.AUID_Btn.Size = New System.Drawing.Size(145, 22)
        Me.AUID_Btn.TabIndex = 17
        Me.AUID_Btn.Text = "Retrieve AUID"
        Me.AUID_Btn.UseVisualStyleBackColor = True
        '
        'Search_Btn
        '
        Me.Search_Btn.FlatAppearance.BorderSize = 0
        Me.Search_Btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Search_Btn.Image = CType(resources.GetObject("Search_Btn.Image"), System.Drawing.Image)
        Me.Search_Btn.Location = New System.Drawing.Point(130, 12)
        Me.Search_Btn.Name = "Search_Btn"
        Me.Search_Btn.Size = New System.Drawing.Size(20, 20)
        Me.Search_Btn.TabIndex = 16
        Me.Search_Btn.UseVisualStyleBackColor = True
        '
        'Search_TB
        '
        Me.Search_TB.Location = New System.Drawing.Point(0, 12)
        Me.Search_TB.Name = "Search_TB"
        Me.Search_TB.Size = New System.Drawing.Size(124, 20)
        Me.Search_TB.TabIndex = 14
        '
        'Export_DDBtn
        '
        Me.Export_DDBtn.AutoSize = True
        Me.Export_DDBtn.Location = New System.Drawing.Point(856, 45)
        Me.Export_DDBtn.Name = "Export_DDBtn"
        Me.Export_DDBtn.ShowSplit = True
        Me.Export_DDBtn.Size = New System.Drawing.Size(145, 23)
        Me.Export_DDBtn.TabIndex = 13
        Me.Export_DDBtn.Text = "Export"
        Me.Export_DDBtn.UseVisualStyleBackColor = True
        '
        'Import_DDBtn
        '
        Me.Import_DDBtn.AutoSize = True
        Me.Import_DDBtn.Location = New System.Drawing.Point(676, 45)
        Me.Import_DDBtn.Name = "Import_DDBtn"
        Me.Import_DDBtn.ShowSplit = True
        Me.Import_DDBtn.Size = New System.Drawing.Size(145, 23)
        Me.Import_DDBtn.TabIndex = 12
        Me.Import_DDBtn.Text = "Import"
        Me.Import_DDBtn.UseVisualStyleBackColor = True
        '
        'SetStatus_DDBtn
        '
        Me.SetStatus_DDBtn.AutoSize = True
        Me.SetStatus_DDBtn.Location = New System.Drawing.Point(856, 10)
        Me.SetStatus_DDBtn.Name = "SetStatus_DDBtn"
        Me.SetStatus_DDBtn.ShowSplit = True
        Me.SetStatus_DDBtn.Size = New System.Drawing.Size(145, 23)
        Me.SetStatus_DDBtn.TabIndex = 10
        Me.SetStatus_DDBtn.Text = "Set status"
        Me.SetStatus_DDBtn.UseVisualStyleBackColor = True
        '
        'Filter_DDBtn
        '
        Me.Filter_DDBtn.AutoSize = True
        Me.Filter_DDBtn.Location = New System.Drawing.Point(316, 10)
        Me.Filter_DDBtn.Name = "Filter_DDBtn"
        Me.Filter_DDBtn.ShowSplit = True
        Me.Filter_DDBtn.Size = New System.Drawing.Size(145, 23)
        Me.Filter_DDBtn.TabIndex = 9
        Me.Filter_DDBtn.Text = "Filter"
        Me.Filter_DDBtn.UseVisualStyleBackColor = True
        '
        'Delete_DDBtn
        '
        Me.Delete_DDBtn.AutoSize = True
        Me.Delete_DDBtn.Location = New System.Drawing.Point(316, 44)
        Me.Delete_DDBtn.Name = "Delete_DDBtn"
        Me.Delete_DDBtn.ShowSplit = True
        Me.Delete_DDBtn.Size = New System.Drawing.Size(145, 23)
        Me.Delete_DDBtn.TabIndex = 8
        Me.Delete_DDBtn.Text = "Delete"
        Me.Delete_DDBtn.UseVisualStyleBackColor = True
        '
        'SortByDistanceFrom_Btn
        '
        Me.SortByDistanceFrom_Btn.Location = New System.Drawing.Point(496, 10)
        Me.SortByDistanceFrom_Btn.Margin = New System.Windows.Forms.Padding(2)
        Me.SortByDistanceFrom_Btn.Name = "SortByDistanceFrom_Btn"
        Me.SortByDistanceFrom_Btn.Size = New System.Drawing.Size(145, 22)
        Me.SortByDistanceFrom_Btn.TabIndex = 5
        Me.SortByDistanceFrom_Btn.Text = "Sort by distance from..."
        Me.SortByDistanceFrom_Btn.UseVisualStyleBackColor = True
        '
        'CustomScrollBar1
        '
        Me.CustomScrollBar1.Location = New System.Drawing.Point(1250, 0)
        Me.CustomScrollBar1.Name = "CustomScrollBar1"
        Me.CustomScrollBar1.Orientation = CustomScrollBarBaseUI.GControlOrientation.Vertical
        Me.CustomScrollBar1.Size = New System.Drawing.Size(21, 533)
        Me.CustomScrollBar1.TabIndex = 7
        Me.CustomScrollBar1.Value = 100
        '
        'IDCardManagerForm
        '
        Me.AcceptButton = Me.Search_Btn
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1272, 609)
        Me.Controls.Add(Me.CustomScrollBar1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.DGV)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "IDCardManagerForm"
        Me.Text = "IDCardManager"
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV As System.Windows.Forms.DataGridView
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents SortByDistanceFrom_Btn As System.Windows.Forms.Button
    Friend WithEvents CustomScrollBar1 As CustomScrollBar
    Friend WithEvents Delete_DDBtn As DropDownButton
    Friend WithEvents Filter_DDBtn As DropDownButton
    Friend WithEvents SetStatus_DDBtn As DropDownButton
    Friend WithEvents Export_DDBtn As DropDownButton
    Friend WithEvents Import_DDBtn As DropDownButton
    Friend WithEvents Search_TB As System.Windows.Forms.TextBox
    Friend WithEvents Search_Btn As System.Windows.Forms.Button
    Friend WithEvents AUID_Btn As System.Windows.Forms.Button
    Friend WithEvents OpenCard_DDBtn As DropDownButton
End Class
End Namespace
