<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAgencies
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAgencies))
        Me.lblAgencyList = New System.Windows.Forms.Label
        Me.lstAgencies = New System.Windows.Forms.ListBox
        Me.gboxAgency = New System.Windows.Forms.GroupBox
        Me.rdoFullSlipLargeName = New System.Windows.Forms.RadioButton
        Me.rdoFullSlipNoName = New System.Windows.Forms.RadioButton
        Me.lblAgencyTo = New System.Windows.Forms.Label
        Me.lblTo = New System.Windows.Forms.Label
        Me.rdoNoSlip = New System.Windows.Forms.RadioButton
        Me.rdoMiniSlip = New System.Windows.Forms.RadioButton
        Me.rdoFullSlip = New System.Windows.Forms.RadioButton
        Me.lblAgencyBranch = New System.Windows.Forms.Label
        Me.lblBranch = New System.Windows.Forms.Label
        Me.lblAgencyRoute = New System.Windows.Forms.Label
        Me.lblRoute = New System.Windows.Forms.Label
        Me.lblAgencyName = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnSaveAs = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.saveConfigDialog = New System.Windows.Forms.SaveFileDialog
        Me.gboxAgency.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblAgencyList
        '
        Me.lblAgencyList.AutoSize = True
        Me.lblAgencyList.Location = New System.Drawing.Point(12, 9)
        Me.lblAgencyList.Name = "lblAgencyList"
        Me.lblAgencyList.Size = New System.Drawing.Size(54, 13)
        Me.lblAgencyList.TabIndex = 0
        Me.lblAgencyList.Text = "Agencies:"
        '
        'lstAgencies
        '
        Me.lstAgencies.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstAgencies.FormattingEnabled = True
        Me.lstAgencies.IntegralHeight = False
        Me.lstAgencies.Location = New System.Drawing.Point(12, 25)
        Me.lstAgencies.Name = "lstAgencies"
        Me.lstAgencies.Size = New System.Drawing.Size(202, 245)
        Me.lstAgencies.TabIndex = 1
        '
        'gboxAgency
        '
        Me.gboxAgency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gboxAgency.Controls.Add(Me.rdoFullSlipLargeName)
        Me.gboxAgency.Controls.Add(Me.rdoFullSlipNoName)
        Me.gboxAgency.Controls.Add(Me.lblAgencyTo)
        Me.gboxAgency.Controls.Add(Me.lblTo)
        Me.gboxAgency.Controls.Add(Me.rdoNoSlip)
        Me.gboxAgency.Controls.Add(Me.rdoMiniSlip)
        Me.gboxAgency.Controls.Add(Me.rdoFullSlip)
        Me.gboxAgency.Controls.Add(Me.lblAgencyBranch)
        Me.gboxAgency.Controls.Add(Me.lblBranch)
        Me.gboxAgency.Controls.Add(Me.lblAgencyRoute)
        Me.gboxAgency.Controls.Add(Me.lblRoute)
        Me.gboxAgency.Controls.Add(Me.lblAgencyName)
        Me.gboxAgency.Controls.Add(Me.lblName)
        Me.gboxAgency.Location = New System.Drawing.Point(220, 12)
        Me.gboxAgency.Name = "gboxAgency"
        Me.gboxAgency.Size = New System.Drawing.Size(243, 229)
        Me.gboxAgency.TabIndex = 2
        Me.gboxAgency.TabStop = False
        Me.gboxAgency.Text = "Agency Information"
        '
        'rdoFullSlipLargeName
        '
        Me.rdoFullSlipLargeName.AutoSize = True
        Me.rdoFullSlipLargeName.Location = New System.Drawing.Point(60, 157)
        Me.rdoFullSlipLargeName.Name = "rdoFullSlipLargeName"
        Me.rdoFullSlipLargeName.Size = New System.Drawing.Size(151, 17)
        Me.rdoFullSlipLargeName.TabIndex = 12
        Me.rdoFullSlipLargeName.TabStop = True
        Me.rdoFullSlipLargeName.Text = "Full Slip with Name on Top"
        Me.rdoFullSlipLargeName.UseVisualStyleBackColor = True
        '
        'rdoFullSlipNoName
        '
        Me.rdoFullSlipNoName.AutoSize = True
        Me.rdoFullSlipNoName.Location = New System.Drawing.Point(60, 135)
        Me.rdoFullSlipNoName.Name = "rdoFullSlipNoName"
        Me.rdoFullSlipNoName.Size = New System.Drawing.Size(154, 17)
        Me.rdoFullSlipNoName.TabIndex = 11
        Me.rdoFullSlipNoName.TabStop = True
        Me.rdoFullSlipNoName.Text = "Full Slip without User Name"
        Me.rdoFullSlipNoName.UseVisualStyleBackColor = True
        '
        'lblAgencyTo
        '
        Me.lblAgencyTo.Location = New System.Drawing.Point(57, 88)
        Me.lblAgencyTo.Name = "lblAgencyTo"
        Me.lblAgencyTo.Size = New System.Drawing.Size(174, 13)
        Me.lblAgencyTo.TabIndex = 10
        '
        'lblTo
        '
        Me.lblTo.AutoSize = True
        Me.lblTo.Location = New System.Drawing.Point(25, 88)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(26, 13)
        Me.lblTo.TabIndex = 9
        Me.lblTo.Text = "To: "
        '
        'rdoNoSlip
        '
        Me.rdoNoSlip.AutoSize = True
        Me.rdoNoSlip.Location = New System.Drawing.Point(60, 203)
        Me.rdoNoSlip.Name = "rdoNoSlip"
        Me.rdoNoSlip.Size = New System.Drawing.Size(64, 17)
        Me.rdoNoSlip.TabIndex = 8
        Me.rdoNoSlip.TabStop = True
        Me.rdoNoSlip.Text = "No Slips"
        Me.rdoNoSlip.UseVisualStyleBackColor = True
        '
        'rdoMiniSlip
        '
        Me.rdoMiniSlip.AutoSize = True
        Me.rdoMiniSlip.Location = New System.Drawing.Point(60, 180)
        Me.rdoMiniSlip.Name = "rdoMiniSlip"
        Me.rdoMiniSlip.Size = New System.Drawing.Size(69, 17)
        Me.rdoMiniSlip.TabIndex = 7
        Me.rdoMiniSlip.TabStop = True
        Me.rdoMiniSlip.Text = "Mini Slips"
        Me.rdoMiniSlip.UseVisualStyleBackColor = True
        '
        'rdoFullSlip
        '
        Me.rdoFullSlip.AutoSize = True
        Me.rdoFullSlip.Location = New System.Drawing.Point(60, 111)
        Me.rdoFullSlip.Name = "rdoFullSlip"
        Me.rdoFullSlip.Size = New System.Drawing.Size(66, 17)
        Me.rdoFullSlip.TabIndex = 6
        Me.rdoFullSlip.TabStop = True
        Me.rdoFullSlip.Text = "Full Slips"
        Me.rdoFullSlip.UseVisualStyleBackColor = True
        '
        'lblAgencyBranch
        '
        Me.lblAgencyBranch.Location = New System.Drawing.Point(57, 66)
        Me.lblAgencyBranch.Name = "lblAgencyBranch"
        Me.lblAgencyBranch.Size = New System.Drawing.Size(174, 13)
        Me.lblAgencyBranch.TabIndex = 5
        '
        'lblBranch
        '
        Me.lblBranch.AutoSize = True
        Me.lblBranch.Location = New System.Drawing.Point(7, 66)
        Me.lblBranch.Name = "lblBranch"
        Me.lblBranch.Size = New System.Drawing.Size(44, 13)
        Me.lblBranch.TabIndex = 4
        Me.lblBranch.Text = "Branch:"
        '
        'lblAgencyRoute
        '
        Me.lblAgencyRoute.Location = New System.Drawing.Point(57, 44)
        Me.lblAgencyRoute.Name = "lblAgencyRoute"
        Me.lblAgencyRoute.Size = New System.Drawing.Size(174, 13)
        Me.lblAgencyRoute.TabIndex = 3
        '
        'lblRoute
        '
        Me.lblRoute.AutoSize = True
        Me.lblRoute.Location = New System.Drawing.Point(12, 44)
        Me.lblRoute.Name = "lblRoute"
        Me.lblRoute.Size = New System.Drawing.Size(39, 13)
        Me.lblRoute.TabIndex = 2
        Me.lblRoute.Text = "Route:"
        '
        'lblAgencyName
        '
        Me.lblAgencyName.Location = New System.Drawing.Point(57, 22)
        Me.lblAgencyName.Name = "lblAgencyName"
        Me.lblAgencyName.Size = New System.Drawing.Size(174, 13)
        Me.lblAgencyName.TabIndex = 1
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(13, 22)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(38, 13)
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "Name:"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(220, 247)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 23)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "&Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnSaveAs
        '
        Me.btnSaveAs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAs.Location = New System.Drawing.Point(301, 247)
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New System.Drawing.Size(75, 23)
        Me.btnSaveAs.TabIndex = 4
        Me.btnSaveAs.Text = "Save &As"
        Me.btnSaveAs.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(382, 247)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "&Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'saveConfigDialog
        '
        Me.saveConfigDialog.DefaultExt = "xml"
        Me.saveConfigDialog.FileName = "agencies.xml"
        Me.saveConfigDialog.Filter = "Agencies File|*.xml"
        '
        'frmAgencies
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(477, 282)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnSaveAs)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.gboxAgency)
        Me.Controls.Add(Me.lstAgencies)
        Me.Controls.Add(Me.lblAgencyList)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(485, 264)
        Me.Name = "frmAgencies"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Symphony Receipt Printer - Agency Settings"
        Me.gboxAgency.ResumeLayout(False)
        Me.gboxAgency.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblAgencyList As System.Windows.Forms.Label
    Friend WithEvents lstAgencies As System.Windows.Forms.ListBox
    Friend WithEvents gboxAgency As System.Windows.Forms.GroupBox
    Friend WithEvents lblAgencyBranch As System.Windows.Forms.Label
    Friend WithEvents lblBranch As System.Windows.Forms.Label
    Friend WithEvents lblAgencyRoute As System.Windows.Forms.Label
    Friend WithEvents lblRoute As System.Windows.Forms.Label
    Friend WithEvents lblAgencyName As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents rdoNoSlip As System.Windows.Forms.RadioButton
    Friend WithEvents rdoMiniSlip As System.Windows.Forms.RadioButton
    Friend WithEvents rdoFullSlip As System.Windows.Forms.RadioButton
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnSaveAs As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents saveConfigDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents lblAgencyTo As System.Windows.Forms.Label
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents rdoFullSlipLargeName As System.Windows.Forms.RadioButton
    Friend WithEvents rdoFullSlipNoName As System.Windows.Forms.RadioButton
End Class
