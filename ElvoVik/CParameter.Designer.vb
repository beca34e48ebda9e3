Partial Public Class CParameter
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The derived method removes the assigned method from the DTM Event
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_DtmContext IsNot Nothing Then
            RemoveHandler m_DtmContext.DtmEvent, AddressOf DtmEvent
        End If
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblParameter As System.Windows.Forms.Label
    Friend WithEvents lblAdapterSettings As System.Windows.Forms.Label
    Friend WithEvents lblSelectedAdapter As System.Windows.Forms.Label
    Friend WithEvents cbxSelectedAdapter As System.Windows.Forms.ComboBox
    Friend WithEvents lblCommunicationRetries As System.Windows.Forms.Label
    Friend WithEvents cbxCommunicationRetries As System.Windows.Forms.ComboBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents cbxWarmstartTimeout As System.Windows.Forms.ComboBox
    Friend WithEvents lblWarmstartTimeout As System.Windows.Forms.Label
    Friend WithEvents lblMs As System.Windows.Forms.Label
    Friend WithEvents lblDrDelay As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cbxDrDelay As System.Windows.Forms.ComboBox

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblParameter = New System.Windows.Forms.Label
        Me.lblAdapterSettings = New System.Windows.Forms.Label
        Me.lblSelectedAdapter = New System.Windows.Forms.Label
        Me.cbxSelectedAdapter = New System.Windows.Forms.ComboBox
        Me.lblCommunicationRetries = New System.Windows.Forms.Label
        Me.cbxCommunicationRetries = New System.Windows.Forms.ComboBox
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.cbxWarmstartTimeout = New System.Windows.Forms.ComboBox
        Me.lblWarmstartTimeout = New System.Windows.Forms.Label
        Me.lblMs = New System.Windows.Forms.Label
        Me.cbxDrDelay = New System.Windows.Forms.ComboBox
        Me.lblDrDelay = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblParameter
        '
        Me.lblParameter.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblParameter.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblParameter.Location = New System.Drawing.Point(0, 0)
        Me.lblParameter.Name = "lblParameter"
        Me.lblParameter.Size = New System.Drawing.Size(520, 23)
        Me.lblParameter.TabIndex = 0
        Me.lblParameter.Text = "Parameter"
        Me.lblParameter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAdapterSettings
        '
        Me.lblAdapterSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblAdapterSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdapterSettings.Location = New System.Drawing.Point(0, 28)
        Me.lblAdapterSettings.Name = "lblAdapterSettings"
        Me.lblAdapterSettings.Size = New System.Drawing.Size(520, 20)
        Me.lblAdapterSettings.TabIndex = 1
        Me.lblAdapterSettings.Text = "Adapter Settings"
        Me.lblAdapterSettings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSelectedAdapter
        '
        Me.lblSelectedAdapter.Location = New System.Drawing.Point(8, 56)
        Me.lblSelectedAdapter.Name = "lblSelectedAdapter"
        Me.lblSelectedAdapter.Size = New System.Drawing.Size(144, 24)
        Me.lblSelectedAdapter.TabIndex = 2
        Me.lblSelectedAdapter.Text = "Selected Adapter"
        Me.lblSelectedAdapter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbxSelectedAdapter
        '
        Me.cbxSelectedAdapter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxSelectedAdapter.Location = New System.Drawing.Point(192, 56)
        Me.cbxSelectedAdapter.Name = "cbxSelectedAdapter"
        Me.cbxSelectedAdapter.Size = New System.Drawing.Size(200, 21)
        Me.cbxSelectedAdapter.TabIndex = 3
        '
        'lblCommunicationRetries
        '
        Me.lblCommunicationRetries.Location = New System.Drawing.Point(8, 88)
        Me.lblCommunicationRetries.Name = "lblCommunicationRetries"
        Me.lblCommunicationRetries.Size = New System.Drawing.Size(144, 24)
        Me.lblCommunicationRetries.TabIndex = 4
        Me.lblCommunicationRetries.Text = "Communication retries"
        Me.lblCommunicationRetries.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbxCommunicationRetries
        '
        Me.cbxCommunicationRetries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxCommunicationRetries.Items.AddRange(New Object() {"0", "1", "2", "3"})
        Me.cbxCommunicationRetries.Location = New System.Drawing.Point(192, 88)
        Me.cbxCommunicationRetries.Name = "cbxCommunicationRetries"
        Me.cbxCommunicationRetries.Size = New System.Drawing.Size(200, 21)
        Me.cbxCommunicationRetries.TabIndex = 5
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(192, 184)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(200, 23)
        Me.btnUpdate.TabIndex = 6
        Me.btnUpdate.Text = "Update"
        '
        'cbxWarmstartTimeout
        '
        Me.cbxWarmstartTimeout.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxWarmstartTimeout.Items.AddRange(New Object() {"1000", "2000", "3000", "4000", "5000"})
        Me.cbxWarmstartTimeout.Location = New System.Drawing.Point(192, 120)
        Me.cbxWarmstartTimeout.Name = "cbxWarmstartTimeout"
        Me.cbxWarmstartTimeout.Size = New System.Drawing.Size(200, 21)
        Me.cbxWarmstartTimeout.TabIndex = 7
        '
        'lblWarmstartTimeout
        '
        Me.lblWarmstartTimeout.Location = New System.Drawing.Point(8, 120)
        Me.lblWarmstartTimeout.Name = "lblWarmstartTimeout"
        Me.lblWarmstartTimeout.Size = New System.Drawing.Size(144, 24)
        Me.lblWarmstartTimeout.TabIndex = 8
        Me.lblWarmstartTimeout.Text = "Warmstart timeout"
        Me.lblWarmstartTimeout.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMs
        '
        Me.lblMs.Location = New System.Drawing.Point(396, 120)
        Me.lblMs.Name = "lblMs"
        Me.lblMs.Size = New System.Drawing.Size(24, 24)
        Me.lblMs.TabIndex = 9
        Me.lblMs.Text = "ms"
        Me.lblMs.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbxDrDelay
        '
        Me.cbxDrDelay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDrDelay.Items.AddRange(New Object() {"500", "1000", "1500", "2000", "2500", "3000"})
        Me.cbxDrDelay.Location = New System.Drawing.Point(192, 152)
        Me.cbxDrDelay.Name = "cbxDrDelay"
        Me.cbxDrDelay.Size = New System.Drawing.Size(200, 21)
        Me.cbxDrDelay.TabIndex = 10
        '
        'lblDrDelay
        '
        Me.lblDrDelay.Location = New System.Drawing.Point(8, 152)
        Me.lblDrDelay.Name = "lblDrDelay"
        Me.lblDrDelay.Size = New System.Drawing.Size(144, 24)
        Me.lblDrDelay.TabIndex = 11
        Me.lblDrDelay.Text = "DR-Delay"
        Me.lblDrDelay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(396, 152)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 24)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "ms"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CParameter
        '
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblDrDelay)
        Me.Controls.Add(Me.cbxDrDelay)
        Me.Controls.Add(Me.lblMs)
        Me.Controls.Add(Me.lblWarmstartTimeout)
        Me.Controls.Add(Me.cbxWarmstartTimeout)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.cbxCommunicationRetries)
        Me.Controls.Add(Me.lblCommunicationRetries)
        Me.Controls.Add(Me.cbxSelectedAdapter)
        Me.Controls.Add(Me.lblSelectedAdapter)
        Me.Controls.Add(Me.lblAdapterSettings)
        Me.Controls.Add(Me.lblParameter)
        Me.Name = "CParameter"
        Me.Size = New System.Drawing.Size(520, 328)
        Me.ResumeLayout(False)

    End Sub

End Class
