<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ButtonPaired = New System.Windows.Forms.Button()
        Me.LabelTargetDevice = New System.Windows.Forms.Label()
        Me.TextBoxBuffer = New System.Windows.Forms.TextBox()
        Me.ButtonLogClear = New System.Windows.Forms.Button()
        Me.ComboBoxDeviceName = New System.Windows.Forms.ComboBox()
        Me.ButtonNotPaired = New System.Windows.Forms.Button()
        Me.ButtonGetDetail = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ButtonPaired
        '
        Me.ButtonPaired.Location = New System.Drawing.Point(15, 56)
        Me.ButtonPaired.Name = "ButtonPaired"
        Me.ButtonPaired.Size = New System.Drawing.Size(132, 28)
        Me.ButtonPaired.TabIndex = 1
        Me.ButtonPaired.Text = "ペアリング済"
        Me.ButtonPaired.UseVisualStyleBackColor = True
        '
        'LabelTargetDevice
        '
        Me.LabelTargetDevice.AutoSize = True
        Me.LabelTargetDevice.Location = New System.Drawing.Point(15, 95)
        Me.LabelTargetDevice.Name = "LabelTargetDevice"
        Me.LabelTargetDevice.Size = New System.Drawing.Size(106, 16)
        Me.LabelTargetDevice.TabIndex = 2
        Me.LabelTargetDevice.Text = "対象デバイス名"
        '
        'TextBoxBuffer
        '
        Me.TextBoxBuffer.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TextBoxBuffer.Location = New System.Drawing.Point(15, 160)
        Me.TextBoxBuffer.Multiline = True
        Me.TextBoxBuffer.Name = "TextBoxBuffer"
        Me.TextBoxBuffer.ReadOnly = True
        Me.TextBoxBuffer.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxBuffer.Size = New System.Drawing.Size(319, 218)
        Me.TextBoxBuffer.TabIndex = 4
        '
        'ButtonLogClear
        '
        Me.ButtonLogClear.Location = New System.Drawing.Point(202, 389)
        Me.ButtonLogClear.Name = "ButtonLogClear"
        Me.ButtonLogClear.Size = New System.Drawing.Size(132, 28)
        Me.ButtonLogClear.TabIndex = 5
        Me.ButtonLogClear.Text = "クリア"
        Me.ButtonLogClear.UseVisualStyleBackColor = True
        '
        'ComboBoxDeviceName
        '
        Me.ComboBoxDeviceName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxDeviceName.FormattingEnabled = True
        Me.ComboBoxDeviceName.Location = New System.Drawing.Point(15, 122)
        Me.ComboBoxDeviceName.Name = "ComboBoxDeviceName"
        Me.ComboBoxDeviceName.Size = New System.Drawing.Size(317, 24)
        Me.ComboBoxDeviceName.TabIndex = 2
        '
        'ButtonNotPaired
        '
        Me.ButtonNotPaired.Location = New System.Drawing.Point(15, 15)
        Me.ButtonNotPaired.Name = "ButtonNotPaired"
        Me.ButtonNotPaired.Size = New System.Drawing.Size(132, 28)
        Me.ButtonNotPaired.TabIndex = 0
        Me.ButtonNotPaired.Text = "未ペアリング"
        Me.ButtonNotPaired.UseVisualStyleBackColor = True
        '
        'ButtonGetDetail
        '
        Me.ButtonGetDetail.Location = New System.Drawing.Point(343, 119)
        Me.ButtonGetDetail.Name = "ButtonGetDetail"
        Me.ButtonGetDetail.Size = New System.Drawing.Size(132, 28)
        Me.ButtonGetDetail.TabIndex = 3
        Me.ButtonGetDetail.Text = "詳細取得"
        Me.ButtonGetDetail.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(489, 441)
        Me.Controls.Add(Me.ButtonGetDetail)
        Me.Controls.Add(Me.ButtonNotPaired)
        Me.Controls.Add(Me.ComboBoxDeviceName)
        Me.Controls.Add(Me.ButtonLogClear)
        Me.Controls.Add(Me.TextBoxBuffer)
        Me.Controls.Add(Me.LabelTargetDevice)
        Me.Controls.Add(Me.ButtonPaired)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximumSize = New System.Drawing.Size(1920, 2160)
        Me.MinimumSize = New System.Drawing.Size(505, 414)
        Me.Name = "FrmMain"
        Me.Text = "DorlaLin"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonPaired As System.Windows.Forms.Button
    Friend WithEvents LabelTargetDevice As System.Windows.Forms.Label
    Friend WithEvents TextBoxBuffer As System.Windows.Forms.TextBox
    Friend WithEvents ButtonLogClear As System.Windows.Forms.Button
    Friend WithEvents ComboBoxDeviceName As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonNotPaired As System.Windows.Forms.Button
    Friend WithEvents ButtonGetDetail As System.Windows.Forms.Button

End Class
