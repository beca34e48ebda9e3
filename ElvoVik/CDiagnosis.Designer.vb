Option Explicit On
Option Strict On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CDiagnosis
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_DtmContext IsNot Nothing Then
            RemoveHandler m_DtmContext.DtmEvent, AddressOf DtmEvent
        End If

        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblDiagnosis As System.Windows.Forms.Label
    Friend WithEvents lblAdapterInfo As System.Windows.Forms.Label
    Friend WithEvents lblUsbNo As System.Windows.Forms.Label
    Friend WithEvents lblHexPort As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents lblUsbName As System.Windows.Forms.Label
    Friend WithEvents tbxUsbNo As System.Windows.Forms.TextBox
    Friend WithEvents tbxHexPort As System.Windows.Forms.TextBox
    Friend WithEvents tbxType As System.Windows.Forms.TextBox
    Friend WithEvents tbxUsbName As System.Windows.Forms.TextBox
    Friend WithEvents lblConnectionStatus As System.Windows.Forms.Label
    Friend WithEvents lblFwVersion As System.Windows.Forms.Label
    Friend WithEvents tbxFwVersion As System.Windows.Forms.TextBox
    Friend WithEvents lblCommStatus As System.Windows.Forms.Label
    Friend WithEvents tmrUpdate As System.Timers.Timer
    Friend WithEvents CConnectionStatus1 As ElvoVik.CConnectionStatus
    Friend WithEvents CCommStatus1 As ElvoVik.CCommStatus

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblDiagnosis = New System.Windows.Forms.Label
        Me.lblAdapterInfo = New System.Windows.Forms.Label
        Me.lblUsbNo = New System.Windows.Forms.Label
        Me.lblHexPort = New System.Windows.Forms.Label
        Me.lblType = New System.Windows.Forms.Label
        Me.lblUsbName = New System.Windows.Forms.Label
        Me.tbxUsbNo = New System.Windows.Forms.TextBox
        Me.tbxHexPort = New System.Windows.Forms.TextBox
        Me.tbxType = New System.Windows.Forms.TextBox
        Me.tbxUsbName = New System.Windows.Forms.TextBox
        Me.lblConnectionStatus = New System.Windows.Forms.Label
        Me.lblFwVersion = New System.Windows.Forms.Label
        Me.tbxFwVersion = New System.Windows.Forms.TextBox
        Me.lblCommStatus = New System.Windows.Forms.Label
        Me.tmrUpdate = New System.Timers.Timer
        Me.CConnectionStatus1 = New ElvoVik.CConnectionStatus
        Me.CCommStatus1 = New ElvoVik.CCommStatus
        CType(Me.tmrUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblDiagnosis
        '
        Me.lblDiagnosis.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblDiagnosis.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDiagnosis.Location = New System.Drawing.Point(0, 0)
        Me.lblDiagnosis.Name = "lblDiagnosis"
        Me.lblDiagnosis.Size = New System.Drawing.Size(464, 23)
        Me.lblDiagnosis.TabIndex = 0
        Me.lblDiagnosis.Text = "Diagnosis"
        Me.lblDiagnosis.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAdapterInfo
        '
        Me.lblAdapterInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAdapterInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdapterInfo.Location = New System.Drawing.Point(0, 28)
        Me.lblAdapterInfo.Name = "lblAdapterInfo"
        Me.lblAdapterInfo.Size = New System.Drawing.Size(464, 20)
        Me.lblAdapterInfo.TabIndex = 1
        Me.lblAdapterInfo.Text = "Adapter Information"
        Me.lblAdapterInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUsbNo
        '
        Me.lblUsbNo.Location = New System.Drawing.Point(8, 56)
        Me.lblUsbNo.Name = "lblUsbNo"
        Me.lblUsbNo.Size = New System.Drawing.Size(128, 24)
        Me.lblUsbNo.TabIndex = 2
        Me.lblUsbNo.Text = "USB No.:"
        Me.lblUsbNo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblHexPort
        '
        Me.lblHexPort.Location = New System.Drawing.Point(8, 80)
        Me.lblHexPort.Name = "lblHexPort"
        Me.lblHexPort.Size = New System.Drawing.Size(128, 24)
        Me.lblHexPort.TabIndex = 3
        Me.lblHexPort.Text = "Hex Port:"
        Me.lblHexPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(8, 104)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(128, 24)
        Me.lblType.TabIndex = 4
        Me.lblType.Text = "Type:"
        Me.lblType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUsbName
        '
        Me.lblUsbName.Location = New System.Drawing.Point(8, 128)
        Me.lblUsbName.Name = "lblUsbName"
        Me.lblUsbName.Size = New System.Drawing.Size(128, 24)
        Me.lblUsbName.TabIndex = 5
        Me.lblUsbName.Text = "USB Name:"
        Me.lblUsbName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbxUsbNo
        '
        Me.tbxUsbNo.Enabled = False
        Me.tbxUsbNo.Location = New System.Drawing.Point(176, 56)
        Me.tbxUsbNo.Name = "tbxUsbNo"
        Me.tbxUsbNo.Size = New System.Drawing.Size(216, 20)
        Me.tbxUsbNo.TabIndex = 6
        Me.tbxUsbNo.Text = ""
        '
        'tbxHexPort
        '
        Me.tbxHexPort.Enabled = False
        Me.tbxHexPort.Location = New System.Drawing.Point(176, 80)
        Me.tbxHexPort.Name = "tbxHexPort"
        Me.tbxHexPort.Size = New System.Drawing.Size(216, 20)
        Me.tbxHexPort.TabIndex = 7
        Me.tbxHexPort.Text = ""
        '
        'tbxType
        '
        Me.tbxType.Enabled = False
        Me.tbxType.Location = New System.Drawing.Point(176, 104)
        Me.tbxType.Name = "tbxType"
        Me.tbxType.Size = New System.Drawing.Size(216, 20)
        Me.tbxType.TabIndex = 8
        Me.tbxType.Text = ""
        '
        'tbxUsbName
        '
        Me.tbxUsbName.Enabled = False
        Me.tbxUsbName.Location = New System.Drawing.Point(176, 128)
        Me.tbxUsbName.Name = "tbxUsbName"
        Me.tbxUsbName.Size = New System.Drawing.Size(216, 20)
        Me.tbxUsbName.TabIndex = 9
        Me.tbxUsbName.Text = ""
        '
        'lblConnectionStatus
        '
        Me.lblConnectionStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblConnectionStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConnectionStatus.Location = New System.Drawing.Point(0, 192)
        Me.lblConnectionStatus.Name = "lblConnectionStatus"
        Me.lblConnectionStatus.Size = New System.Drawing.Size(464, 20)
        Me.lblConnectionStatus.TabIndex = 10
        Me.lblConnectionStatus.Text = "Connection Status"
        Me.lblConnectionStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFwVersion
        '
        Me.lblFwVersion.Location = New System.Drawing.Point(8, 152)
        Me.lblFwVersion.Name = "lblFwVersion"
        Me.lblFwVersion.Size = New System.Drawing.Size(128, 24)
        Me.lblFwVersion.TabIndex = 11
        Me.lblFwVersion.Text = "Firmware Version:"
        Me.lblFwVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbxFwVersion
        '
        Me.tbxFwVersion.Enabled = False
        Me.tbxFwVersion.Location = New System.Drawing.Point(176, 152)
        Me.tbxFwVersion.Name = "tbxFwVersion"
        Me.tbxFwVersion.Size = New System.Drawing.Size(216, 20)
        Me.tbxFwVersion.TabIndex = 12
        Me.tbxFwVersion.Text = ""
        '
        'lblCommStatus
        '
        Me.lblCommStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCommStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCommStatus.Location = New System.Drawing.Point(0, 384)
        Me.lblCommStatus.Name = "lblCommStatus"
        Me.lblCommStatus.Size = New System.Drawing.Size(464, 20)
        Me.lblCommStatus.TabIndex = 14
        Me.lblCommStatus.Text = "Communication Status"
        Me.lblCommStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrUpdate
        '
        Me.tmrUpdate.Enabled = True
        Me.tmrUpdate.Interval = 1000
        Me.tmrUpdate.SynchronizingObject = Me
        '
        'CConnectionStatus1
        '
        Me.CConnectionStatus1.BackColor = System.Drawing.Color.White
        Me.CConnectionStatus1.Enabled = False
        Me.CConnectionStatus1.Location = New System.Drawing.Point(176, 224)
        Me.CConnectionStatus1.Name = "CConnectionStatus1"
        Me.CConnectionStatus1.Size = New System.Drawing.Size(216, 136)
        Me.CConnectionStatus1.TabIndex = 16
        '
        'CCommStatus1
        '
        Me.CCommStatus1.BackColor = System.Drawing.Color.White
        Me.CCommStatus1.Enabled = False
        Me.CCommStatus1.Location = New System.Drawing.Point(176, 416)
        Me.CCommStatus1.Name = "CCommStatus1"
        Me.CCommStatus1.Size = New System.Drawing.Size(216, 104)
        Me.CCommStatus1.TabIndex = 17
        '
        'CDiagnosis
        '
        Me.Controls.Add(Me.CCommStatus1)
        Me.Controls.Add(Me.CConnectionStatus1)
        Me.Controls.Add(Me.lblCommStatus)
        Me.Controls.Add(Me.tbxFwVersion)
        Me.Controls.Add(Me.lblFwVersion)
        Me.Controls.Add(Me.lblConnectionStatus)
        Me.Controls.Add(Me.tbxUsbName)
        Me.Controls.Add(Me.tbxType)
        Me.Controls.Add(Me.tbxHexPort)
        Me.Controls.Add(Me.tbxUsbNo)
        Me.Controls.Add(Me.lblUsbName)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.lblHexPort)
        Me.Controls.Add(Me.lblUsbNo)
        Me.Controls.Add(Me.lblAdapterInfo)
        Me.Controls.Add(Me.lblDiagnosis)
        Me.Name = "CDiagnosis"
        Me.Size = New System.Drawing.Size(464, 552)
        CType(Me.tmrUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
