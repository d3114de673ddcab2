<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmPath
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
	Public WithEvents cmdBrowse As System.Windows.Forms.Button
	Public WithEvents edPath As System.Windows.Forms.TextBox
	Public WithEvents cmdGo As System.Windows.Forms.Button
	Public WithEvents cmdChiudi As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	Public cdlAziendaOpen As System.Windows.Forms.OpenFileDialog
	Public cdlAziendaSave As System.Windows.Forms.SaveFileDialog
	Public cdlAziendaFont As System.Windows.Forms.FontDialog
	Public cdlAziendaColor As System.Windows.Forms.ColorDialog
	Public cdlAziendaPrint As System.Windows.Forms.PrintDialog
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.edPath = New System.Windows.Forms.TextBox()
        Me.cmdGo = New System.Windows.Forms.Button()
        Me.cmdChiudi = New System.Windows.Forms.Button()
        Me.cdlAziendaOpen = New System.Windows.Forms.OpenFileDialog()
        Me.cdlAziendaSave = New System.Windows.Forms.SaveFileDialog()
        Me.cdlAziendaFont = New System.Windows.Forms.FontDialog()
        Me.cdlAziendaColor = New System.Windows.Forms.ColorDialog()
        Me.cdlAziendaPrint = New System.Windows.Forms.PrintDialog()
        Me.SuspendLayout()
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowse.Location = New System.Drawing.Point(373, 3)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBrowse.Size = New System.Drawing.Size(25, 22)
        Me.cmdBrowse.TabIndex = 1
        Me.cmdBrowse.Text = "..."
        Me.cmdBrowse.UseVisualStyleBackColor = False
        '
        'edPath
        '
        Me.edPath.AcceptsReturn = True
        Me.edPath.BackColor = System.Drawing.SystemColors.Window
        Me.edPath.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.edPath.ForeColor = System.Drawing.SystemColors.WindowText
        Me.edPath.Location = New System.Drawing.Point(5, 3)
        Me.edPath.MaxLength = 0
        Me.edPath.Name = "edPath"
        Me.edPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.edPath.Size = New System.Drawing.Size(367, 20)
        Me.edPath.TabIndex = 0
        '
        'cmdGo
        '
        Me.cmdGo.BackColor = System.Drawing.SystemColors.Control
        Me.cmdGo.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdGo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdGo.Location = New System.Drawing.Point(240, 30)
        Me.cmdGo.Name = "cmdGo"
        Me.cmdGo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdGo.Size = New System.Drawing.Size(81, 24)
        Me.cmdGo.TabIndex = 2
        Me.cmdGo.Text = "Salva"
        Me.cmdGo.UseVisualStyleBackColor = False
        '
        'cmdChiudi
        '
        Me.cmdChiudi.BackColor = System.Drawing.SystemColors.Control
        Me.cmdChiudi.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdChiudi.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdChiudi.Location = New System.Drawing.Point(325, 30)
        Me.cmdChiudi.Name = "cmdChiudi"
        Me.cmdChiudi.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdChiudi.Size = New System.Drawing.Size(73, 24)
        Me.cmdChiudi.TabIndex = 3
        Me.cmdChiudi.Text = "Annulla"
        Me.cmdChiudi.UseVisualStyleBackColor = False
        '
        'fmPath
        '
        Me.AcceptButton = Me.cmdGo
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(406, 61)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.edPath)
        Me.Controls.Add(Me.cmdGo)
        Me.Controls.Add(Me.cmdChiudi)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fmPath"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Text = "  Indicare il nome del file (.txt) per il salvataggio degli Alert ricevuti"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
