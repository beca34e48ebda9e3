Partial Public Class CCommStatus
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
    Friend WithEvents cbxExecuteBroadcast As System.Windows.Forms.CheckBox
    Friend WithEvents cbxExecuteStandardRequest As System.Windows.Forms.CheckBox
    Friend WithEvents cbxAcyclicOperationPending As System.Windows.Forms.CheckBox
    Friend WithEvents cbxWaitDelayedResponse As System.Windows.Forms.CheckBox
    Friend WithEvents cbxWaitResponse As System.Windows.Forms.CheckBox
    Friend WithEvents cbxStartStandardRequest As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cbxAcyclicOperationPending = New System.Windows.Forms.CheckBox()
        Me.cbxWaitDelayedResponse = New System.Windows.Forms.CheckBox()
        Me.cbxWaitResponse = New System.Windows.Forms.CheckBox()
        Me.cbxExecuteStandardRequest = New System.Windows.Forms.CheckBox()
        Me.cbxStartStandardRequest = New System.Windows.Forms.CheckBox()
        Me.cbxExecuteBroadcast = New System.Windows.Forms.CheckBox()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.cbxAcyclicOperationPending)
        Me.Panel1.Controls.Add(Me.cbxWaitDelayedResponse)
        Me.Panel1.Controls.Add(Me.cbxWaitResponse)
        Me.Panel1.Controls.Add(Me.cbxExecuteStandardRequest)
        Me.Panel1.Controls.Add(Me.cbxStartStandardRequest)
        Me.Panel1.Controls.Add(Me.cbxExecuteBroadcast)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(208, 112)
        Me.Panel1.TabIndex = 0
        '
        'cbxAcyclicOperationPending
        '
        Me.cbxAcyclicOperationPending.Location = New System.Drawing.Point(8, 84)
        Me.cbxAcyclicOperationPending.Name = "cbxAcyclicOperationPending"
        Me.cbxAcyclicOperationPending.Size = New System.Drawing.Size(192, 16)
        Me.cbxAcyclicOperationPending.TabIndex = 5
        Me.cbxAcyclicOperationPending.Text = "Acyclic operation pending"
        '
        'cbxWaitDelayedResponse
        '
        Me.cbxWaitDelayedResponse.Location = New System.Drawing.Point(8, 68)
        Me.cbxWaitDelayedResponse.Name = "cbxWaitDelayedResponse"
        Me.cbxWaitDelayedResponse.Size = New System.Drawing.Size(192, 16)
        Me.cbxWaitDelayedResponse.TabIndex = 4
        Me.cbxWaitDelayedResponse.Text = "Wait for delayed response"
        '
        'cbxWaitResponse
        '
        Me.cbxWaitResponse.Location = New System.Drawing.Point(8, 52)
        Me.cbxWaitResponse.Name = "cbxWaitResponse"
        Me.cbxWaitResponse.Size = New System.Drawing.Size(192, 16)
        Me.cbxWaitResponse.TabIndex = 3
        Me.cbxWaitResponse.Text = "Wait for response"
        '
        'cbxExecuteStandardRequest
        '
        Me.cbxExecuteStandardRequest.Location = New System.Drawing.Point(8, 36)
        Me.cbxExecuteStandardRequest.Name = "cbxExecuteStandardRequest"
        Me.cbxExecuteStandardRequest.Size = New System.Drawing.Size(192, 16)
        Me.cbxExecuteStandardRequest.TabIndex = 2
        Me.cbxExecuteStandardRequest.Text = "Execute standard request"
        '
        'cbxStartStandardRequest
        '
        Me.cbxStartStandardRequest.Location = New System.Drawing.Point(8, 20)
        Me.cbxStartStandardRequest.Name = "cbxStartStandardRequest"
        Me.cbxStartStandardRequest.Size = New System.Drawing.Size(192, 16)
        Me.cbxStartStandardRequest.TabIndex = 1
        Me.cbxStartStandardRequest.Text = "Start standard request"
        '
        'cbxExecuteBroadcast
        '
        Me.cbxExecuteBroadcast.Location = New System.Drawing.Point(8, 4)
        Me.cbxExecuteBroadcast.Name = "cbxExecuteBroadcast"
        Me.cbxExecuteBroadcast.Size = New System.Drawing.Size(192, 16)
        Me.cbxExecuteBroadcast.TabIndex = 0
        Me.cbxExecuteBroadcast.Text = "Execute broadcast"
        '
        'CCommStatus
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.Panel1)
        Me.Name = "CCommStatus"
        Me.Size = New System.Drawing.Size(208, 112)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
