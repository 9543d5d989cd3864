<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigureAndTest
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfigureAndTest))
        Me.cmbPartner = New GXComboBox.GComboBox()
        Me.lblPartner = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmbContract = New GXComboBox.GComboBox()
        Me.lblContract = New System.Windows.Forms.Label()
        Me.cmdGetStatus = New System.Windows.Forms.Button()
        Me.cmbMICard = New GXComboBox.GComboBox()
        Me.lblMICard = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        CType(Me.cmbPartner, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbContract, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbMICard, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbPartner
        '
        Me.cmbPartner.BackColor = System.Drawing.SystemColors.Window
        Me.cmbPartner.FontSize = CType(10, Short)
        Me.cmbPartner.GEnabled = True
        Me.cmbPartner.Location = New System.Drawing.Point(235, 15)
        Me.cmbPartner.Mask = Nothing
        Me.cmbPartner.MaxLength = CType(5, Short)
        Me.cmbPartner.Name = "cmbPartner"
        Me.cmbPartner.SelectedIndex = -1
        Me.cmbPartner.SelectedItem = Nothing
        Me.cmbPartner.Size = New System.Drawing.Size(309, 25)
        Me.cmbPartner.TabIndex = 1
        Me.cmbPartner.Tabul = False
        Me.cmbPartner.TextProportion = 0.2R
        Me.cmbPartner.UpperLower = False
        Me.cmbPartner.VisibleText = True
        '
        'lblPartner
        '
        Me.lblPartner.AutoSize = True
        Me.lblPartner.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPartner.Location = New System.Drawing.Point(12, 15)
        Me.lblPartner.Name = "lblPartner"
        Me.lblPartner.Size = New System.Drawing.Size(72, 16)
        Me.lblPartner.TabIndex = 0
        Me.lblPartner.Text = "lblPartner :"
        '
        'cmdOK
        '
        Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(378, 154)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(80, 27)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "cmdOK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmbContract
        '
        Me.cmbContract.BackColor = System.Drawing.SystemColors.Window
        Me.cmbContract.FontSize = CType(10, Short)
        Me.cmbContract.GEnabled = True
        Me.cmbContract.Location = New System.Drawing.Point(235, 55)
        Me.cmbContract.Mask = Nothing
        Me.cmbContract.MaxLength = CType(5, Short)
        Me.cmbContract.Name = "cmbContract"
        Me.cmbContract.SelectedIndex = -1
        Me.cmbContract.SelectedItem = Nothing
        Me.cmbContract.Size = New System.Drawing.Size(309, 25)
        Me.cmbContract.TabIndex = 2
        Me.cmbContract.Tabul = False
        Me.cmbContract.TextProportion = 0.2R
        Me.cmbContract.UpperLower = False
        Me.cmbContract.VisibleText = True
        '
        'lblContract
        '
        Me.lblContract.AutoSize = True
        Me.lblContract.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContract.Location = New System.Drawing.Point(12, 55)
        Me.lblContract.Name = "lblContract"
        Me.lblContract.Size = New System.Drawing.Size(74, 16)
        Me.lblContract.TabIndex = 0
        Me.lblContract.Text = "lblContract:"
        '
        'cmdGetStatus
        '
        Me.cmdGetStatus.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGetStatus.Location = New System.Drawing.Point(244, 154)
        Me.cmdGetStatus.Name = "cmdGetStatus"
        Me.cmdGetStatus.Size = New System.Drawing.Size(128, 27)
        Me.cmdGetStatus.TabIndex = 4
        Me.cmdGetStatus.Text = "cmdGetStatus"
        Me.cmdGetStatus.UseVisualStyleBackColor = True
        '
        'cmbMICard
        '
        Me.cmbMICard.BackColor = System.Drawing.SystemColors.Window
        Me.cmbMICard.FontSize = CType(10, Short)
        Me.cmbMICard.GEnabled = True
        Me.cmbMICard.Location = New System.Drawing.Point(235, 97)
        Me.cmbMICard.Mask = Nothing
        Me.cmbMICard.MaxLength = CType(5, Short)
        Me.cmbMICard.Name = "cmbMICard"
        Me.cmbMICard.SelectedIndex = -1
        Me.cmbMICard.SelectedItem = Nothing
        Me.cmbMICard.Size = New System.Drawing.Size(309, 25)
        Me.cmbMICard.TabIndex = 3
        Me.cmbMICard.Tabul = False
        Me.cmbMICard.TextProportion = 0.2R
        Me.cmbMICard.UpperLower = False
        Me.cmbMICard.VisibleText = True
        '
        'lblMICard
        '
        Me.lblMICard.AutoSize = True
        Me.lblMICard.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMICard.Location = New System.Drawing.Point(12, 97)
        Me.lblMICard.Name = "lblMICard"
        Me.lblMICard.Size = New System.Drawing.Size(67, 16)
        Me.lblMICard.TabIndex = 0
        Me.lblMICard.Text = "lblMICard:"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(464, 154)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 27)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "cmdCancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'frmConfigureAndTest
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(556, 204)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.lblMICard)
        Me.Controls.Add(Me.cmbMICard)
        Me.Controls.Add(Me.cmdGetStatus)
        Me.Controls.Add(Me.lblContract)
        Me.Controls.Add(Me.cmbContract)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblPartner)
        Me.Controls.Add(Me.cmbPartner)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigureAndTest"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmConfigureAndTest"
        CType(Me.cmbPartner, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbContract, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbMICard, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbPartner As GXComboBox.GComboBox
    Friend WithEvents lblPartner As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmbContract As GXComboBox.GComboBox
    Friend WithEvents lblContract As System.Windows.Forms.Label
    Friend WithEvents cmdGetStatus As System.Windows.Forms.Button
    Friend WithEvents cmbMICard As GXComboBox.GComboBox
    Friend WithEvents lblMICard As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
