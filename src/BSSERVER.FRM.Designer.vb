<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BsServer
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents edRemoto As System.Windows.Forms.RichTextBox
	Public WithEvents Timer2 As System.Windows.Forms.Timer
	Public WithEvents Timer1 As System.Windows.Forms.Timer
	Public WithEvents cmdMemorizza As System.Windows.Forms.Button
	Public WithEvents cmdStampa As System.Windows.Forms.Button
	Public WithEvents cmdChiudi As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BsServer))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.edRemoto = New System.Windows.Forms.RichTextBox()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.cmdMemorizza = New System.Windows.Forms.Button()
        Me.cmdStampa = New System.Windows.Forms.Button()
        Me.cmdChiudi = New System.Windows.Forms.Button()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.SuspendLayout()
        '
        'edRemoto
        '
        Me.edRemoto.Location = New System.Drawing.Point(8, 7)
        Me.edRemoto.Name = "edRemoto"
        Me.edRemoto.Size = New System.Drawing.Size(481, 329)
        Me.edRemoto.TabIndex = 0
        Me.edRemoto.Text = ""
        '
        'Timer2
        '
        Me.Timer2.Interval = 1
        '
        'Timer1
        '
        Me.Timer1.Interval = 1
        '
        'cmdMemorizza
        '
        Me.cmdMemorizza.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMemorizza.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdMemorizza.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMemorizza.Image = CType(resources.GetObject("cmdMemorizza.Image"), System.Drawing.Image)
        Me.cmdMemorizza.Location = New System.Drawing.Point(368, 342)
        Me.cmdMemorizza.Name = "cmdMemorizza"
        Me.cmdMemorizza.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdMemorizza.Size = New System.Drawing.Size(57, 42)
        Me.cmdMemorizza.TabIndex = 2
        Me.cmdMemorizza.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdMemorizza.UseVisualStyleBackColor = False
        '
        'cmdStampa
        '
        Me.cmdStampa.BackColor = System.Drawing.SystemColors.Control
        Me.cmdStampa.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdStampa.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdStampa.Image = CType(resources.GetObject("cmdStampa.Image"), System.Drawing.Image)
        Me.cmdStampa.Location = New System.Drawing.Point(304, 342)
        Me.cmdStampa.Name = "cmdStampa"
        Me.cmdStampa.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdStampa.Size = New System.Drawing.Size(57, 42)
        Me.cmdStampa.TabIndex = 1
        Me.cmdStampa.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdStampa.UseVisualStyleBackColor = False
        '
        'cmdChiudi
        '
        Me.cmdChiudi.BackColor = System.Drawing.SystemColors.Control
        Me.cmdChiudi.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdChiudi.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdChiudi.Image = CType(resources.GetObject("cmdChiudi.Image"), System.Drawing.Image)
        Me.cmdChiudi.Location = New System.Drawing.Point(432, 342)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdChiudi.Size = New System.Drawing.Size(57, 42)
        Me.cmdChiudi.TabIndex = 3
        Me.cmdChiudi.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdChiudi.UseVisualStyleBackColor = False
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'BsServer
        '
        Me.AcceptButton = Me.cmdStampa
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(497, 389)
        Me.ControlBox = False
        Me.Controls.Add(Me.edRemoto)
        Me.Controls.Add(Me.cmdMemorizza)
        Me.Controls.Add(Me.cmdStampa)
        Me.Controls.Add(Me.cmdChiudi)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(239, 163)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BsServer"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "   Alert di Business"
        Me.ResumeLayout(False)

    End Sub
	Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
#End Region 
End Class
