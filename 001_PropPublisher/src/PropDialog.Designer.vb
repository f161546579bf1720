<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PropDialog
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PropDialog))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.LblUserInfo = New System.Windows.Forms.Label()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.BtnOK = New System.Windows.Forms.Button()
        Me.BtnFrom3D = New System.Windows.Forms.Button()
        Me.InnerTableLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.BtnGetFromFilename = New System.Windows.Forms.Button()
        Me.ImagesButton = New System.Windows.Forms.ImageList(Me.components)
        Me.LblMatTabs = New System.Windows.Forms.Label()
        Me.ContextMenuMaterialTables = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.LblFileInfo = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.InnerTableLayout.SuspendLayout()
        Me.ContextMenuMaterialTables.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.LblUserInfo, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnCancel, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnOK, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.BtnFrom3D, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.InnerTableLayout, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.LblFileInfo, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(486, 535)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'LblUserInfo
        '
        Me.LblUserInfo.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.LblUserInfo, 3)
        Me.LblUserInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblUserInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblUserInfo.Location = New System.Drawing.Point(4, 446)
        Me.LblUserInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblUserInfo.Name = "LblUserInfo"
        Me.LblUserInfo.Size = New System.Drawing.Size(478, 35)
        Me.LblUserInfo.TabIndex = 2
        Me.LblUserInfo.Text = "User Info"
        Me.LblUserInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(394, 485)
        Me.BtnCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(88, 26)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.TabStop = False
        Me.BtnCancel.Text = "Cancel Button"
        Me.BtnCancel.UseVisualStyleBackColor = True
        '
        'BtnOK
        '
        Me.BtnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnOK.Location = New System.Drawing.Point(298, 485)
        Me.BtnOK.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(88, 26)
        Me.BtnOK.TabIndex = 1
        Me.BtnOK.Text = "OK Button"
        Me.BtnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.BtnOK.UseVisualStyleBackColor = True
        '
        'BtnFrom3D
        '
        Me.BtnFrom3D.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnFrom3D.Location = New System.Drawing.Point(146, 485)
        Me.BtnFrom3D.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnFrom3D.Name = "BtnFrom3D"
        Me.BtnFrom3D.Size = New System.Drawing.Size(144, 26)
        Me.BtnFrom3D.TabIndex = 1
        Me.BtnFrom3D.TabStop = False
        Me.BtnFrom3D.Text = "From 3D"
        Me.BtnFrom3D.UseVisualStyleBackColor = True
        '
        'InnerTableLayout
        '
        Me.InnerTableLayout.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InnerTableLayout.ColumnCount = 3
        Me.TableLayoutPanel1.SetColumnSpan(Me.InnerTableLayout, 3)
        Me.InnerTableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.InnerTableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.InnerTableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.InnerTableLayout.Controls.Add(Me.BtnGetFromFilename, 2, 0)
        Me.InnerTableLayout.Controls.Add(Me.LblMatTabs, 2, 1)
        Me.InnerTableLayout.Location = New System.Drawing.Point(4, 4)
        Me.InnerTableLayout.Margin = New System.Windows.Forms.Padding(4)
        Me.InnerTableLayout.Name = "InnerTableLayout"
        Me.InnerTableLayout.RowCount = 2
        Me.InnerTableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.90515!))
        Me.InnerTableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 85.09485!))
        Me.InnerTableLayout.Size = New System.Drawing.Size(478, 403)
        Me.InnerTableLayout.TabIndex = 3
        '
        'BtnGetFromFilename
        '
        Me.BtnGetFromFilename.ImageKey = "Options"
        Me.BtnGetFromFilename.ImageList = Me.ImagesButton
        Me.BtnGetFromFilename.Location = New System.Drawing.Point(401, 3)
        Me.BtnGetFromFilename.Name = "BtnGetFromFilename"
        Me.BtnGetFromFilename.Size = New System.Drawing.Size(40, 32)
        Me.BtnGetFromFilename.TabIndex = 0
        Me.BtnGetFromFilename.TabStop = False
        Me.BtnGetFromFilename.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.BtnGetFromFilename.UseVisualStyleBackColor = True
        '
        'ImagesButton
        '
        Me.ImagesButton.ImageStream = CType(resources.GetObject("ImagesButton.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesButton.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesButton.Images.SetKeyName(0, "Options")
        Me.ImagesButton.Images.SetKeyName(1, "Materials")
        '
        'LblMatTabs
        '
        Me.LblMatTabs.ContextMenuStrip = Me.ContextMenuMaterialTables
        Me.LblMatTabs.ImageKey = "Materials"
        Me.LblMatTabs.ImageList = Me.ImagesButton
        Me.LblMatTabs.Location = New System.Drawing.Point(401, 60)
        Me.LblMatTabs.Name = "LblMatTabs"
        Me.LblMatTabs.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.LblMatTabs.Size = New System.Drawing.Size(40, 32)
        Me.LblMatTabs.TabIndex = 1
        '
        'ContextMenuMaterialTables
        '
        Me.ContextMenuMaterialTables.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem2})
        Me.ContextMenuMaterialTables.Name = "ContextMenuStrip1"
        Me.ContextMenuMaterialTables.ShowCheckMargin = True
        Me.ContextMenuMaterialTables.ShowImageMargin = False
        Me.ContextMenuMaterialTables.Size = New System.Drawing.Size(184, 48)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Image = My.Resources.Resources.Materials
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(183, 22)
        Me.ToolStripMenuItem1.Text = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(183, 22)
        Me.ToolStripMenuItem2.Text = "ToolStripMenuItem2"
        '
        'LblFileInfo
        '
        Me.LblFileInfo.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.LblFileInfo, 3)
        Me.LblFileInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LblFileInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblFileInfo.Location = New System.Drawing.Point(4, 411)
        Me.LblFileInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblFileInfo.Name = "LblFileInfo"
        Me.LblFileInfo.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.LblFileInfo.Size = New System.Drawing.Size(478, 35)
        Me.LblFileInfo.TabIndex = 2
        Me.LblFileInfo.Text = "File Info"
        Me.LblFileInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PropDialog
        '
        Me.AcceptButton = Me.BtnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(486, 535)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PropDialog"
        Me.Text = "Form1"
        Me.TopMost = True
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.InnerTableLayout.ResumeLayout(False)
        Me.ContextMenuMaterialTables.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnFrom3D As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents LblUserInfo As System.Windows.Forms.Label
    Friend WithEvents LblFileInfo As System.Windows.Forms.Label
    Friend WithEvents InnerTableLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BtnGetFromFilename As System.Windows.Forms.Button
    Friend WithEvents ImagesButton As System.Windows.Forms.ImageList
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ContextMenuMaterialTables As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LblMatTabs As System.Windows.Forms.Label
End Class
