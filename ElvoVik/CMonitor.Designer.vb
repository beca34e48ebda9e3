Partial Class CMonitor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    Friend WithEvents flxMonitorValues As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents chk_FdtMess As System.Windows.Forms.CheckBox
    Friend WithEvents chk_HartMess As System.Windows.Forms.CheckBox
    Friend WithEvents chk_SysalixMess As System.Windows.Forms.CheckBox
    Friend WithEvents btn_AutoSize As System.Windows.Forms.Button
    Friend WithEvents btn_Save As System.Windows.Forms.Button
    Friend WithEvents btn_Clear As System.Windows.Forms.Button
    Friend WithEvents lbl_Path As System.Windows.Forms.Label
    Friend WithEvents tbx_Path As System.Windows.Forms.TextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.flxMonitorValues = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.chk_FdtMess = New System.Windows.Forms.CheckBox
        Me.chk_HartMess = New System.Windows.Forms.CheckBox
        Me.chk_SysalixMess = New System.Windows.Forms.CheckBox
        Me.btn_AutoSize = New System.Windows.Forms.Button
        Me.btn_Save = New System.Windows.Forms.Button
        Me.btn_Clear = New System.Windows.Forms.Button
        Me.lbl_Path = New System.Windows.Forms.Label
        Me.tbx_Path = New System.Windows.Forms.TextBox
        CType(Me.flxMonitorValues, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'flxMonitorValues
        '
        Me.flxMonitorValues.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.flxMonitorValues.ColumnInfo = "5,0,0,0,0,85,Columns:0{Width:41;AllowSorting:False;Caption:""No."";AllowDragging:" & _
            "False;AllowEditing:False;}" & Global.Microsoft.VisualBasic.ChrW(9) & "1{Width:88;AllowSorting" & _
            ":False;Caption:""Type"";AllowDragging:False;AllowEditing:False;}" & Global.Microsoft.VisualBasic.ChrW(9) & "2{AllowSorting:False;Cap" & _
            "tion:""Name"";AllowDragging:False;AllowEditing:False;}" & Global.Microsoft.VisualBasic.ChrW(9) & "3{Width:72;AllowSorting:False;Caption:""S" & _
            "tatus"";AllowDragging:False;AllowEditing:False;}" & Global.Microsoft.VisualBasic.ChrW(9) & "4{Width:281;AllowSorting:False;Caption:""Dat" & _
            "a"";AllowDragging:False;AllowEditing:False;}" & Global.Microsoft.VisualBasic.ChrW(9) & ""
        Me.flxMonitorValues.ExtendLastCol = True
        Me.flxMonitorValues.Location = New System.Drawing.Point(8, 8)
        Me.flxMonitorValues.Name = "flxMonitorValues"
        Me.flxMonitorValues.Rows.Count = 1
        Me.flxMonitorValues.Rows.DefaultSize = 17
        Me.flxMonitorValues.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row
        Me.flxMonitorValues.Size = New System.Drawing.Size(568, 312)
        Me.flxMonitorValues.TabIndex = 0
        '
        'chk_FdtMess
        '
        Me.chk_FdtMess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chk_FdtMess.Checked = True
        Me.chk_FdtMess.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_FdtMess.Location = New System.Drawing.Point(24, 328)
        Me.chk_FdtMess.Name = "chk_FdtMess"
        Me.chk_FdtMess.Size = New System.Drawing.Size(152, 24)
        Me.chk_FdtMess.TabIndex = 1
        Me.chk_FdtMess.Text = "Show FDT Messages"
        '
        'chk_HartMess
        '
        Me.chk_HartMess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chk_HartMess.Checked = True
        Me.chk_HartMess.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_HartMess.Location = New System.Drawing.Point(24, 352)
        Me.chk_HartMess.Name = "chk_HartMess"
        Me.chk_HartMess.Size = New System.Drawing.Size(152, 24)
        Me.chk_HartMess.TabIndex = 2
        Me.chk_HartMess.Text = "Show HART Messages"
        '
        'chk_SysalixMess
        '
        Me.chk_SysalixMess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chk_SysalixMess.Checked = True
        Me.chk_SysalixMess.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_SysalixMess.Location = New System.Drawing.Point(24, 376)
        Me.chk_SysalixMess.Name = "chk_SysalixMess"
        Me.chk_SysalixMess.Size = New System.Drawing.Size(152, 24)
        Me.chk_SysalixMess.TabIndex = 3
        Me.chk_SysalixMess.Text = "Show SYSALIX Messages"
        '
        'btn_AutoSize
        '
        Me.btn_AutoSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_AutoSize.Location = New System.Drawing.Point(232, 368)
        Me.btn_AutoSize.Name = "btn_AutoSize"
        Me.btn_AutoSize.Size = New System.Drawing.Size(96, 23)
        Me.btn_AutoSize.TabIndex = 4
        Me.btn_AutoSize.Text = "Autosize"
        '
        'btn_Save
        '
        Me.btn_Save.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_Save.Location = New System.Drawing.Point(472, 368)
        Me.btn_Save.Name = "btn_Save"
        Me.btn_Save.Size = New System.Drawing.Size(96, 23)
        Me.btn_Save.TabIndex = 5
        Me.btn_Save.Text = "Save"
        '
        'btn_Clear
        '
        Me.btn_Clear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_Clear.Location = New System.Drawing.Point(352, 368)
        Me.btn_Clear.Name = "btn_Clear"
        Me.btn_Clear.Size = New System.Drawing.Size(96, 23)
        Me.btn_Clear.TabIndex = 6
        Me.btn_Clear.Text = "Clear"
        '
        'lbl_Path
        '
        Me.lbl_Path.Location = New System.Drawing.Point(232, 336)
        Me.lbl_Path.Name = "lbl_Path"
        Me.lbl_Path.Size = New System.Drawing.Size(40, 16)
        Me.lbl_Path.TabIndex = 7
        Me.lbl_Path.Text = "Path:"
        Me.lbl_Path.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'tbx_Path
        '
        Me.tbx_Path.Location = New System.Drawing.Point(280, 336)
        Me.tbx_Path.Name = "tbx_Path"
        Me.tbx_Path.Size = New System.Drawing.Size(288, 20)
        Me.tbx_Path.TabIndex = 8
        Me.tbx_Path.Text = "c:\"
        '
        'CMonitor
        '
        Me.Controls.Add(Me.tbx_Path)
        Me.Controls.Add(Me.lbl_Path)
        Me.Controls.Add(Me.btn_Clear)
        Me.Controls.Add(Me.btn_Save)
        Me.Controls.Add(Me.btn_AutoSize)
        Me.Controls.Add(Me.chk_SysalixMess)
        Me.Controls.Add(Me.chk_HartMess)
        Me.Controls.Add(Me.chk_FdtMess)
        Me.Controls.Add(Me.flxMonitorValues)
        Me.Name = "CMonitor"
        Me.Size = New System.Drawing.Size(584, 408)
        CType(Me.flxMonitorValues, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
