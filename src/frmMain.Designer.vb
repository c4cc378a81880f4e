<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnLMSZ = New System.Windows.Forms.Button()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.pbMain = New System.Windows.Forms.ProgressBar()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.ofdXLSX = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'btnLMSZ
        '
        Me.btnLMSZ.Location = New System.Drawing.Point(12, 12)
        Me.btnLMSZ.Name = "btnLMSZ"
        Me.btnLMSZ.Size = New System.Drawing.Size(220, 30)
        Me.btnLMSZ.TabIndex = 0
        Me.btnLMSZ.Text = "Загрузить справочники"
        Me.btnLMSZ.UseVisualStyleBackColor = True
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(238, 12)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(220, 30)
        Me.btnExport.TabIndex = 1
        Me.btnExport.Text = "Выгрузить факты в XML"
        Me.btnExport.UseVisualStyleBackColor = True
        '
        'pbMain
        '
        Me.pbMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbMain.Location = New System.Drawing.Point(12, 48)
        Me.pbMain.Name = "pbMain"
        Me.pbMain.Size = New System.Drawing.Size(600, 20)
        Me.pbMain.TabIndex = 2
        '
        'txtLog
        '
        Me.txtLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLog.Location = New System.Drawing.Point(12, 74)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(600, 316)
        Me.txtLog.TabIndex = 3
        '
        'ofdXLSX
        '
        Me.ofdXLSX.Filter = "Книга Excel (*.xlsx)|*.xlsx"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 402)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.pbMain)
        Me.Controls.Add(Me.btnExport)
        Me.Controls.Add(Me.btnLMSZ)
        Me.Name = "frmMain"
        Me.Text = "Факты назначения ЛМСЗ"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnLMSZ As System.Windows.Forms.Button
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents pbMain As System.Windows.Forms.ProgressBar
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents ofdXLSX As System.Windows.Forms.OpenFileDialog

End Class
