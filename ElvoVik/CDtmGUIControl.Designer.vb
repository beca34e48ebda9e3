Partial Class CDtmGUIControl
#Region "Windows Form Designer generated code "
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents IdentificationArea As System.Windows.Forms.Panel
    Friend WithEvents ApplicationArea As System.Windows.Forms.Panel
    Friend WithEvents ActionArea As System.Windows.Forms.Panel
    Friend WithEvents StatusBar As System.Windows.Forms.Panel
    Friend WithEvents BtnOK As System.Windows.Forms.Button
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnApply As System.Windows.Forms.Button
    Friend WithEvents DeviceImage As System.Windows.Forms.PictureBox
    Friend WithEvents CompanyLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblDeviceName As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblDeviceNameValue As System.Windows.Forms.Label
    Friend WithEvents lblDescriptionValue As System.Windows.Forms.Label
    Friend WithEvents lblVersionValue As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.IdentificationArea = New System.Windows.Forms.Panel
        Me.lblVersionValue = New System.Windows.Forms.Label
        Me.lblDescriptionValue = New System.Windows.Forms.Label
        Me.lblDeviceNameValue = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblDescription = New System.Windows.Forms.Label
        Me.lblDeviceName = New System.Windows.Forms.Label
        Me.CompanyLogo = New System.Windows.Forms.PictureBox
        Me.DeviceImage = New System.Windows.Forms.PictureBox
        Me.ApplicationArea = New System.Windows.Forms.Panel
        Me.ActionArea = New System.Windows.Forms.Panel
        Me.BtnApply = New System.Windows.Forms.Button
        Me.BtnCancel = New System.Windows.Forms.Button
        Me.BtnOK = New System.Windows.Forms.Button
        Me.StatusBar = New System.Windows.Forms.Panel
        Me.IdentificationArea.SuspendLayout()
        Me.ActionArea.SuspendLayout()
        Me.SuspendLayout()
        '
        'IdentificationArea
        '
        Me.IdentificationArea.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.IdentificationArea.Controls.Add(Me.lblVersionValue)
        Me.IdentificationArea.Controls.Add(Me.lblDescriptionValue)
        Me.IdentificationArea.Controls.Add(Me.lblDeviceNameValue)
        Me.IdentificationArea.Controls.Add(Me.lblVersion)
        Me.IdentificationArea.Controls.Add(Me.lblDescription)
        Me.IdentificationArea.Controls.Add(Me.lblDeviceName)
        Me.IdentificationArea.Controls.Add(Me.CompanyLogo)
        Me.IdentificationArea.Controls.Add(Me.DeviceImage)
        Me.IdentificationArea.Location = New System.Drawing.Point(8, 8)
        Me.IdentificationArea.Name = "IdentificationArea"
        Me.IdentificationArea.Size = New System.Drawing.Size(520, 64)
        Me.IdentificationArea.TabIndex = 0
        '
        'lblVersionValue
        '
        Me.lblVersionValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblVersionValue.Location = New System.Drawing.Point(200, 42)
        Me.lblVersionValue.Name = "lblVersionValue"
        Me.lblVersionValue.Size = New System.Drawing.Size(200, 16)
        Me.lblVersionValue.TabIndex = 7
        Me.lblVersionValue.Text = "2.0.0"
        '
        'lblDescriptionValue
        '
        Me.lblDescriptionValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescriptionValue.Location = New System.Drawing.Point(200, 24)
        Me.lblDescriptionValue.Name = "lblDescriptionValue"
        Me.lblDescriptionValue.Size = New System.Drawing.Size(200, 16)
        Me.lblDescriptionValue.TabIndex = 6
        Me.lblDescriptionValue.Text = "SYSALIX Adapter DTM for FDT 1.2"
        '
        'lblDeviceNameValue
        '
        Me.lblDeviceNameValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDeviceNameValue.Location = New System.Drawing.Point(200, 6)
        Me.lblDeviceNameValue.Name = "lblDeviceNameValue"
        Me.lblDeviceNameValue.Size = New System.Drawing.Size(200, 16)
        Me.lblDeviceNameValue.TabIndex = 5
        Me.lblDeviceNameValue.Text = "SYSALIX Adapter DTM"
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(112, 42)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(80, 16)
        Me.lblVersion.TabIndex = 4
        Me.lblVersion.Text = "Version:"
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(112, 24)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(80, 16)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Description:"
        '
        'lblDeviceName
        '
        Me.lblDeviceName.Location = New System.Drawing.Point(112, 6)
        Me.lblDeviceName.Name = "lblDeviceName"
        Me.lblDeviceName.Size = New System.Drawing.Size(80, 16)
        Me.lblDeviceName.TabIndex = 2
        Me.lblDeviceName.Text = "Device name:"
        '
        'CompanyLogo
        '
        Me.CompanyLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CompanyLogo.Location = New System.Drawing.Point(416, 8)
        Me.CompanyLogo.Name = "CompanyLogo"
        Me.CompanyLogo.Size = New System.Drawing.Size(96, 48)
        Me.CompanyLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.CompanyLogo.TabIndex = 1
        Me.CompanyLogo.TabStop = False
        '
        'DeviceImage
        '
        Me.DeviceImage.Location = New System.Drawing.Point(8, 8)
        Me.DeviceImage.Name = "DeviceImage"
        Me.DeviceImage.Size = New System.Drawing.Size(96, 48)
        Me.DeviceImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.DeviceImage.TabIndex = 0
        Me.DeviceImage.TabStop = False
        '
        'ApplicationArea
        '
        Me.ApplicationArea.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ApplicationArea.Location = New System.Drawing.Point(8, 76)
        Me.ApplicationArea.Name = "ApplicationArea"
        Me.ApplicationArea.Size = New System.Drawing.Size(520, 232)
        Me.ApplicationArea.TabIndex = 1
        '
        'ActionArea
        '
        Me.ActionArea.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ActionArea.Controls.Add(Me.BtnApply)
        Me.ActionArea.Controls.Add(Me.BtnCancel)
        Me.ActionArea.Controls.Add(Me.BtnOK)
        Me.ActionArea.Location = New System.Drawing.Point(8, 312)
        Me.ActionArea.Name = "ActionArea"
        Me.ActionArea.Size = New System.Drawing.Size(520, 36)
        Me.ActionArea.TabIndex = 2
        '
        'BtnApply
        '
        Me.BtnApply.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.BtnApply.Location = New System.Drawing.Point(392, 8)
        Me.BtnApply.Name = "BtnApply"
        Me.BtnApply.Size = New System.Drawing.Size(112, 23)
        Me.BtnApply.TabIndex = 2
        Me.BtnApply.Text = "Apply"
        '
        'BtnCancel
        '
        Me.BtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnCancel.Location = New System.Drawing.Point(264, 8)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(112, 23)
        Me.BtnCancel.TabIndex = 1
        Me.BtnCancel.Text = "Cancel"
        '
        'BtnOK
        '
        Me.BtnOK.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.BtnOK.Location = New System.Drawing.Point(136, 8)
        Me.BtnOK.Name = "BtnOK"
        Me.BtnOK.Size = New System.Drawing.Size(112, 23)
        Me.BtnOK.TabIndex = 0
        Me.BtnOK.Text = "OK"
        '
        'StatusBar
        '
        Me.StatusBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StatusBar.Location = New System.Drawing.Point(8, 352)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(520, 24)
        Me.StatusBar.TabIndex = 3
        '
        'CDtmGUIControl
        '
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.ActionArea)
        Me.Controls.Add(Me.ApplicationArea)
        Me.Controls.Add(Me.IdentificationArea)
        Me.Name = "CDtmGUIControl"
        Me.Size = New System.Drawing.Size(536, 384)
        Me.IdentificationArea.ResumeLayout(False)
        Me.ActionArea.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
