Partial Public Class CConnectionStatus
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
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
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cbxAdapterConnected As System.Windows.Forms.CheckBox
    Friend WithEvents cbxFwDwnlDone As System.Windows.Forms.CheckBox
    Friend WithEvents cbxFwDwnlFailed As System.Windows.Forms.CheckBox
    Friend WithEvents cbxAdapterLoggedIn As System.Windows.Forms.CheckBox
    Friend WithEvents cbxUnableToGetAValidUsbHandle As System.Windows.Forms.CheckBox
    Friend WithEvents cbxUpdateTokenSettings As System.Windows.Forms.CheckBox
    Friend WithEvents cbxForceColdstart As System.Windows.Forms.CheckBox
    Friend WithEvents cbxSetAdapterTimestamp As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.cbxAdapterConnected = New System.Windows.Forms.CheckBox
        Me.cbxFwDwnlDone = New System.Windows.Forms.CheckBox
        Me.cbxFwDwnlFailed = New System.Windows.Forms.CheckBox
        Me.cbxAdapterLoggedIn = New System.Windows.Forms.CheckBox
        Me.cbxUnableToGetAValidUsbHandle = New System.Windows.Forms.CheckBox
        Me.cbxUpdateTokenSettings = New System.Windows.Forms.CheckBox
        Me.cbxForceColdstart = New System.Windows.Forms.CheckBox
        Me.cbxSetAdapterTimestamp = New System.Windows.Forms.CheckBox
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.cbxSetAdapterTimestamp)
        Me.Panel1.Controls.Add(Me.cbxForceColdstart)
        Me.Panel1.Controls.Add(Me.cbxUpdateTokenSettings)
        Me.Panel1.Controls.Add(Me.cbxUnableToGetAValidUsbHandle)
        Me.Panel1.Controls.Add(Me.cbxAdapterLoggedIn)
        Me.Panel1.Controls.Add(Me.cbxFwDwnlFailed)
        Me.Panel1.Controls.Add(Me.cbxFwDwnlDone)
        Me.Panel1.Controls.Add(Me.cbxAdapterConnected)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(208, 140)
        Me.Panel1.TabIndex = 0
        '
        'cbxAdapterConnected
        '
        Me.cbxAdapterConnected.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxAdapterConnected.Location = New System.Drawing.Point(8, 4)
        Me.cbxAdapterConnected.Name = "cbxAdapterConnected"
        Me.cbxAdapterConnected.Size = New System.Drawing.Size(192, 16)
        Me.cbxAdapterConnected.TabIndex = 0
        Me.cbxAdapterConnected.Text = "Adapter connected"
        '
        'cbxFwDwnlDone
        '
        Me.cbxFwDwnlDone.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxFwDwnlDone.Location = New System.Drawing.Point(8, 20)
        Me.cbxFwDwnlDone.Name = "cbxFwDwnlDone"
        Me.cbxFwDwnlDone.Size = New System.Drawing.Size(192, 16)
        Me.cbxFwDwnlDone.TabIndex = 1
        Me.cbxFwDwnlDone.Text = "Firmware download done"
        '
        'cbxFwDwnlFailed
        '
        Me.cbxFwDwnlFailed.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxFwDwnlFailed.Location = New System.Drawing.Point(8, 36)
        Me.cbxFwDwnlFailed.Name = "cbxFwDwnlFailed"
        Me.cbxFwDwnlFailed.Size = New System.Drawing.Size(192, 16)
        Me.cbxFwDwnlFailed.TabIndex = 2
        Me.cbxFwDwnlFailed.Text = "Firmware download failed"
        '
        'cbxAdapterLoggedIn
        '
        Me.cbxAdapterLoggedIn.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxAdapterLoggedIn.Location = New System.Drawing.Point(8, 52)
        Me.cbxAdapterLoggedIn.Name = "cbxAdapterLoggedIn"
        Me.cbxAdapterLoggedIn.Size = New System.Drawing.Size(192, 16)
        Me.cbxAdapterLoggedIn.TabIndex = 3
        Me.cbxAdapterLoggedIn.Text = "Adapter logged in"
        '
        'cbxUnableToGetAValidUsbHandle
        '
        Me.cbxUnableToGetAValidUsbHandle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxUnableToGetAValidUsbHandle.Location = New System.Drawing.Point(8, 68)
        Me.cbxUnableToGetAValidUsbHandle.Name = "cbxUnableToGetAValidUsbHandle"
        Me.cbxUnableToGetAValidUsbHandle.Size = New System.Drawing.Size(192, 16)
        Me.cbxUnableToGetAValidUsbHandle.TabIndex = 4
        Me.cbxUnableToGetAValidUsbHandle.Text = "Unable to get a valid USB handle"
        '
        'cbxUpdateTokenSettings
        '
        Me.cbxUpdateTokenSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxUpdateTokenSettings.Location = New System.Drawing.Point(8, 84)
        Me.cbxUpdateTokenSettings.Name = "cbxUpdateTokenSettings"
        Me.cbxUpdateTokenSettings.Size = New System.Drawing.Size(192, 16)
        Me.cbxUpdateTokenSettings.TabIndex = 5
        Me.cbxUpdateTokenSettings.Text = "Update token settings"
        '
        'cbxForceColdstart
        '
        Me.cbxForceColdstart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxForceColdstart.Location = New System.Drawing.Point(8, 100)
        Me.cbxForceColdstart.Name = "cbxForceColdstart"
        Me.cbxForceColdstart.Size = New System.Drawing.Size(192, 16)
        Me.cbxForceColdstart.TabIndex = 6
        Me.cbxForceColdstart.Text = "Force coldstart"
        '
        'cbxSetAdapterTimestamp
        '
        Me.cbxSetAdapterTimestamp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbxSetAdapterTimestamp.Location = New System.Drawing.Point(8, 116)
        Me.cbxSetAdapterTimestamp.Name = "cbxSetAdapterTimestamp"
        Me.cbxSetAdapterTimestamp.Size = New System.Drawing.Size(192, 16)
        Me.cbxSetAdapterTimestamp.TabIndex = 7
        Me.cbxSetAdapterTimestamp.Text = "Set adapter timestamp"
        '
        'CConnectionStatus
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Panel1)
        Me.Name = "CConnectionStatus"
        Me.Size = New System.Drawing.Size(208, 140)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
