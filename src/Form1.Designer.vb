<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.cb_DevType = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbSetBauteData = New System.Windows.Forms.ComboBox()
        Me.bt_SetBaud = New System.Windows.Forms.Button()
        Me.bt_SetID = New System.Windows.Forms.Button()
        Me.bt_StartCAN = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbBauteData = New System.Windows.Forms.ComboBox()
        Me.LstDev = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader6 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader7 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader8 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.labLVindex = New System.Windows.Forms.TextBox()
        Me.txtEditPara = New System.Windows.Forms.TextBox()
        Me.Btn_set = New System.Windows.Forms.Button()
        Me.RecTimer = New System.Windows.Forms.Timer(Me.components)
        Me.LSSReadTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ControlTimer = New System.Windows.Forms.Timer(Me.components)
        Me.LssTimer = New System.Windows.Forms.Timer(Me.components)
        Me.CB_TYPE = New System.Windows.Forms.ComboBox()
        Me.btn_mark = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.cb_Node_ID = New System.Windows.Forms.ComboBox()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cb_DevType
        '
        Me.cb_DevType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cb_DevType.FormattingEnabled = True
        Me.cb_DevType.Items.AddRange(New Object() {"262CABN", "262CBBN", "464CABN", "464CBBN", "488CABN", "488CBBN", "SP57M46N", "SP42M23N", "BL57M46N", "BL42M23N", "ALL"})
        Me.cb_DevType.Location = New System.Drawing.Point(97, 26)
        Me.cb_DevType.Name = "cb_DevType"
        Me.cb_DevType.Size = New System.Drawing.Size(93, 20)
        Me.cb_DevType.TabIndex = 129
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 128
        Me.Label2.Text = "电机型号"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.cb_Node_ID)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.cmbSetBauteData)
        Me.Panel1.Controls.Add(Me.bt_SetBaud)
        Me.Panel1.Controls.Add(Me.bt_SetID)
        Me.Panel1.Controls.Add(Me.bt_StartCAN)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cmbBauteData)
        Me.Panel1.Controls.Add(Me.cb_DevType)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(711, 100)
        Me.Panel1.TabIndex = 130
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(210, 55)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 12)
        Me.Label3.TabIndex = 136
        Me.Label3.Text = "设定波特率"
        '
        'cmbSetBauteData
        '
        Me.cmbSetBauteData.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSetBauteData.FormattingEnabled = True
        Me.cmbSetBauteData.Items.AddRange(New Object() {"1000", "800", "500", "250", "125", "100", "50", "20"})
        Me.cmbSetBauteData.Location = New System.Drawing.Point(282, 52)
        Me.cmbSetBauteData.Name = "cmbSetBauteData"
        Me.cmbSetBauteData.Size = New System.Drawing.Size(80, 20)
        Me.cmbSetBauteData.TabIndex = 137
        '
        'bt_SetBaud
        '
        Me.bt_SetBaud.Location = New System.Drawing.Point(503, 56)
        Me.bt_SetBaud.Name = "bt_SetBaud"
        Me.bt_SetBaud.Size = New System.Drawing.Size(91, 23)
        Me.bt_SetBaud.TabIndex = 135
        Me.bt_SetBaud.Text = "设置波特率"
        Me.bt_SetBaud.UseVisualStyleBackColor = True
        '
        'bt_SetID
        '
        Me.bt_SetID.Location = New System.Drawing.Point(503, 24)
        Me.bt_SetID.Name = "bt_SetID"
        Me.bt_SetID.Size = New System.Drawing.Size(91, 23)
        Me.bt_SetID.TabIndex = 134
        Me.bt_SetID.Text = "自动分配节点"
        Me.bt_SetID.UseVisualStyleBackColor = True
        '
        'bt_StartCAN
        '
        Me.bt_StartCAN.Location = New System.Drawing.Point(394, 24)
        Me.bt_StartCAN.Name = "bt_StartCAN"
        Me.bt_StartCAN.Size = New System.Drawing.Size(91, 23)
        Me.bt_StartCAN.TabIndex = 132
        Me.bt_StartCAN.Text = "扫描"
        Me.bt_StartCAN.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(210, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 12)
        Me.Label1.TabIndex = 130
        Me.Label1.Text = "波特率"
        '
        'cmbBauteData
        '
        Me.cmbBauteData.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBauteData.FormattingEnabled = True
        Me.cmbBauteData.Items.AddRange(New Object() {"1000", "800", "500", "250", "125", "100", "50", "20", "自动"})
        Me.cmbBauteData.Location = New System.Drawing.Point(282, 26)
        Me.cmbBauteData.Name = "cmbBauteData"
        Me.cmbBauteData.Size = New System.Drawing.Size(80, 20)
        Me.cmbBauteData.TabIndex = 131
        '
        'LstDev
        '
        Me.LstDev.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader5, Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8})
        Me.LstDev.FullRowSelect = True
        Me.LstDev.GridLines = True
        Me.LstDev.HideSelection = False
        Me.LstDev.Location = New System.Drawing.Point(3, 0)
        Me.LstDev.Name = "LstDev"
        Me.LstDev.Scrollable = False
        Me.LstDev.ShowItemToolTips = True
        Me.LstDev.Size = New System.Drawing.Size(693, 324)
        Me.LstDev.TabIndex = 131
        Me.LstDev.UseCompatibleStateImageBehavior = False
        Me.LstDev.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "ID"
        Me.ColumnHeader1.Width = 44
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "设备类型"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader2.Width = 104
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "SN"
        Me.ColumnHeader3.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader3.Width = 97
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "节点id"
        Me.ColumnHeader5.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader5.Width = 81
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "设置"
        Me.ColumnHeader6.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader6.Width = 91
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "标记方法"
        Me.ColumnHeader7.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader7.Width = 110
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "标记"
        Me.ColumnHeader8.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader8.Width = 86
        '
        'labLVindex
        '
        Me.labLVindex.BackColor = System.Drawing.Color.LightSkyBlue
        Me.labLVindex.Location = New System.Drawing.Point(497, 235)
        Me.labLVindex.Name = "labLVindex"
        Me.labLVindex.Size = New System.Drawing.Size(78, 21)
        Me.labLVindex.TabIndex = 134
        Me.labLVindex.Text = "0"
        Me.labLVindex.Visible = False
        '
        'txtEditPara
        '
        Me.txtEditPara.BackColor = System.Drawing.Color.LightSkyBlue
        Me.txtEditPara.Location = New System.Drawing.Point(249, 26)
        Me.txtEditPara.Name = "txtEditPara"
        Me.txtEditPara.Size = New System.Drawing.Size(78, 21)
        Me.txtEditPara.TabIndex = 133
        Me.txtEditPara.Text = "0"
        Me.txtEditPara.Visible = False
        '
        'Btn_set
        '
        Me.Btn_set.BackColor = System.Drawing.Color.Transparent
        Me.Btn_set.Location = New System.Drawing.Point(335, 26)
        Me.Btn_set.Name = "Btn_set"
        Me.Btn_set.Size = New System.Drawing.Size(75, 23)
        Me.Btn_set.TabIndex = 132
        Me.Btn_set.Text = "设置"
        Me.Btn_set.UseVisualStyleBackColor = False
        Me.Btn_set.Visible = False
        '
        'RecTimer
        '
        Me.RecTimer.Interval = 20
        '
        'LSSReadTimer
        '
        Me.LSSReadTimer.Interval = 35
        '
        'ControlTimer
        '
        Me.ControlTimer.Enabled = True
        Me.ControlTimer.Interval = 50
        '
        'LssTimer
        '
        Me.LssTimer.Interval = 50
        '
        'CB_TYPE
        '
        Me.CB_TYPE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_TYPE.FormattingEnabled = True
        Me.CB_TYPE.Items.AddRange(New Object() {"电机使能", "正反转"})
        Me.CB_TYPE.Location = New System.Drawing.Point(427, 27)
        Me.CB_TYPE.Name = "CB_TYPE"
        Me.CB_TYPE.Size = New System.Drawing.Size(98, 20)
        Me.CB_TYPE.TabIndex = 136
        Me.CB_TYPE.Visible = False
        '
        'btn_mark
        '
        Me.btn_mark.BackColor = System.Drawing.Color.Transparent
        Me.btn_mark.Location = New System.Drawing.Point(538, 25)
        Me.btn_mark.Name = "btn_mark"
        Me.btn_mark.Size = New System.Drawing.Size(75, 23)
        Me.btn_mark.TabIndex = 137
        Me.btn_mark.Text = "标记"
        Me.btn_mark.UseVisualStyleBackColor = False
        Me.btn_mark.Visible = False
        '
        'Panel2
        '
        Me.Panel2.AutoScroll = True
        Me.Panel2.Controls.Add(Me.btn_mark)
        Me.Panel2.Controls.Add(Me.Btn_set)
        Me.Panel2.Controls.Add(Me.CB_TYPE)
        Me.Panel2.Controls.Add(Me.txtEditPara)
        Me.Panel2.Controls.Add(Me.labLVindex)
        Me.Panel2.Controls.Add(Me.LstDev)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 100)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(711, 327)
        Me.Panel2.TabIndex = 138
        '
        'cb_Node_ID
        '
        Me.cb_Node_ID.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cb_Node_ID.FormattingEnabled = True
        Me.cb_Node_ID.Location = New System.Drawing.Point(638, 29)
        Me.cb_Node_ID.Name = "cb_Node_ID"
        Me.cb_Node_ID.Size = New System.Drawing.Size(38, 20)
        Me.cb_Node_ID.TabIndex = 138
        Me.cb_Node_ID.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(711, 427)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cb_DevType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbBauteData As System.Windows.Forms.ComboBox
    Friend WithEvents bt_StartCAN As System.Windows.Forms.Button
    Friend WithEvents LstDev As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents bt_SetBaud As System.Windows.Forms.Button
    Friend WithEvents bt_SetID As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbSetBauteData As System.Windows.Forms.ComboBox
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents labLVindex As System.Windows.Forms.TextBox
    Friend WithEvents txtEditPara As System.Windows.Forms.TextBox
    Friend WithEvents Btn_set As System.Windows.Forms.Button
    Friend WithEvents RecTimer As System.Windows.Forms.Timer
    Friend WithEvents LSSReadTimer As System.Windows.Forms.Timer
    Friend WithEvents ControlTimer As System.Windows.Forms.Timer
    Friend WithEvents LssTimer As System.Windows.Forms.Timer
    Friend WithEvents CB_TYPE As System.Windows.Forms.ComboBox
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents btn_mark As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cb_Node_ID As System.Windows.Forms.ComboBox

End Class
