<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KillMipmaps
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
        Me.chkGPs = New System.Windows.Forms.CheckBox()
        Me.chkAll = New System.Windows.Forms.CheckBox()
        Me.chkSelect = New System.Windows.Forms.CheckBox()
        Me.chkBuildings = New System.Windows.Forms.CheckBox()
        Me.chkSAMM = New System.Windows.Forms.CheckBox()
        Me.btnGo = New System.Windows.Forms.Button()
        Me.clbTextures = New System.Windows.Forms.CheckedListBox()
        Me.lblInstruct = New System.Windows.Forms.Label()
        Me.btnUncheckAll = New System.Windows.Forms.Button()
        Me.btnCheckAll = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'chkGPs
        '
        Me.chkGPs.AutoSize = True
        Me.chkGPs.Location = New System.Drawing.Point(26, 37)
        Me.chkGPs.Name = "chkGPs"
        Me.chkGPs.Size = New System.Drawing.Size(126, 17)
        Me.chkGPs.TabIndex = 0
        Me.chkGPs.Text = "Ground Polys && Lines"
        Me.chkGPs.UseVisualStyleBackColor = True
        '
        'chkAll
        '
        Me.chkAll.AutoSize = True
        Me.chkAll.Location = New System.Drawing.Point(449, 37)
        Me.chkAll.Name = "chkAll"
        Me.chkAll.Size = New System.Drawing.Size(37, 17)
        Me.chkAll.TabIndex = 2
        Me.chkAll.Text = "All"
        Me.chkAll.UseVisualStyleBackColor = True
        '
        'chkSelect
        '
        Me.chkSelect.AutoSize = True
        Me.chkSelect.Location = New System.Drawing.Point(370, 37)
        Me.chkSelect.Name = "chkSelect"
        Me.chkSelect.Size = New System.Drawing.Size(56, 17)
        Me.chkSelect.TabIndex = 3
        Me.chkSelect.Text = "Select"
        Me.chkSelect.UseVisualStyleBackColor = True
        '
        'chkBuildings
        '
        Me.chkBuildings.AutoSize = True
        Me.chkBuildings.Location = New System.Drawing.Point(280, 37)
        Me.chkBuildings.Name = "chkBuildings"
        Me.chkBuildings.Size = New System.Drawing.Size(68, 17)
        Me.chkBuildings.TabIndex = 4
        Me.chkBuildings.Text = "Buildings"
        Me.chkBuildings.UseVisualStyleBackColor = True
        '
        'chkSAMM
        '
        Me.chkSAMM.AutoSize = True
        Me.chkSAMM.Location = New System.Drawing.Point(172, 37)
        Me.chkSAMM.Name = "chkSAMM"
        Me.chkSAMM.Size = New System.Drawing.Size(89, 17)
        Me.chkSAMM.TabIndex = 5
        Me.chkSAMM.Text = "Static Aircraft"
        Me.chkSAMM.UseVisualStyleBackColor = True
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(201, 289)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(110, 39)
        Me.btnGo.TabIndex = 6
        Me.btnGo.Text = "Remove Mipmaps"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'clbTextures
        '
        Me.clbTextures.FormattingEnabled = True
        Me.clbTextures.Location = New System.Drawing.Point(26, 71)
        Me.clbTextures.Name = "clbTextures"
        Me.clbTextures.Size = New System.Drawing.Size(460, 169)
        Me.clbTextures.TabIndex = 7
        '
        'lblInstruct
        '
        Me.lblInstruct.AutoSize = True
        Me.lblInstruct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstruct.Location = New System.Drawing.Point(187, 9)
        Me.lblInstruct.Name = "lblInstruct"
        Me.lblInstruct.Size = New System.Drawing.Size(137, 13)
        Me.lblInstruct.TabIndex = 8
        Me.lblInstruct.Text = "Remove mipmaps from:"
        '
        'btnUncheckAll
        '
        Me.btnUncheckAll.Location = New System.Drawing.Point(333, 256)
        Me.btnUncheckAll.Name = "btnUncheckAll"
        Me.btnUncheckAll.Size = New System.Drawing.Size(110, 29)
        Me.btnUncheckAll.TabIndex = 9
        Me.btnUncheckAll.Text = "UncheckAll"
        Me.btnUncheckAll.UseVisualStyleBackColor = True
        '
        'btnCheckAll
        '
        Me.btnCheckAll.Location = New System.Drawing.Point(52, 257)
        Me.btnCheckAll.Name = "btnCheckAll"
        Me.btnCheckAll.Size = New System.Drawing.Size(110, 28)
        Me.btnCheckAll.TabIndex = 10
        Me.btnCheckAll.Text = "Check All"
        Me.btnCheckAll.UseVisualStyleBackColor = True
        '
        'KillMipmaps
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(512, 350)
        Me.Controls.Add(Me.btnCheckAll)
        Me.Controls.Add(Me.btnUncheckAll)
        Me.Controls.Add(Me.lblInstruct)
        Me.Controls.Add(Me.clbTextures)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.chkSAMM)
        Me.Controls.Add(Me.chkBuildings)
        Me.Controls.Add(Me.chkSelect)
        Me.Controls.Add(Me.chkAll)
        Me.Controls.Add(Me.chkGPs)
        Me.Name = "KillMipmaps"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkGPs As System.Windows.Forms.CheckBox
    Friend WithEvents chkAll As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelect As System.Windows.Forms.CheckBox
    Friend WithEvents chkBuildings As System.Windows.Forms.CheckBox
    Friend WithEvents chkSAMM As System.Windows.Forms.CheckBox
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents clbTextures As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblInstruct As System.Windows.Forms.Label
    Friend WithEvents btnUncheckAll As System.Windows.Forms.Button
    Friend WithEvents btnCheckAll As System.Windows.Forms.Button

End Class
