<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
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
        Me.lblTitle1 = New System.Windows.Forms.Label
        Me.lblTitle2 = New System.Windows.Forms.Label
        Me.txtRefer = New System.Windows.Forms.TextBox
        Me.cmdRefer = New System.Windows.Forms.Button
        Me.cmdStart = New System.Windows.Forms.Button
        Me.cmdEnd = New System.Windows.Forms.Button
        Me.DialogInstallFolder = New System.Windows.Forms.FolderBrowserDialog
        Me.SuspendLayout()
        '
        'lblTitle1
        '
        Me.lblTitle1.AutoSize = True
        Me.lblTitle1.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitle1.Location = New System.Drawing.Point(12, 9)
        Me.lblTitle1.Name = "lblTitle1"
        Me.lblTitle1.Size = New System.Drawing.Size(340, 16)
        Me.lblTitle1.TabIndex = 0
        Me.lblTitle1.Text = "利用者ソフトをインストールしたフォルダを選択してから"
        '
        'lblTitle2
        '
        Me.lblTitle2.AutoSize = True
        Me.lblTitle2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTitle2.Location = New System.Drawing.Point(12, 25)
        Me.lblTitle2.Name = "lblTitle2"
        Me.lblTitle2.Size = New System.Drawing.Size(204, 16)
        Me.lblTitle2.TabIndex = 0
        Me.lblTitle2.Text = "実行ボタンをクリックして下さい。"
        '
        'txtRefer
        '
        Me.txtRefer.Location = New System.Drawing.Point(14, 51)
        Me.txtRefer.Name = "txtRefer"
        Me.txtRefer.Size = New System.Drawing.Size(285, 19)
        Me.txtRefer.TabIndex = 1
        '
        'cmdRefer
        '
        Me.cmdRefer.Location = New System.Drawing.Point(307, 50)
        Me.cmdRefer.Name = "cmdRefer"
        Me.cmdRefer.Size = New System.Drawing.Size(77, 19)
        Me.cmdRefer.TabIndex = 2
        Me.cmdRefer.Text = "参照..."
        Me.cmdRefer.UseVisualStyleBackColor = True
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(222, 92)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(77, 19)
        Me.cmdStart.TabIndex = 2
        Me.cmdStart.Text = "実行"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'cmdEnd
        '
        Me.cmdEnd.Location = New System.Drawing.Point(307, 92)
        Me.cmdEnd.Name = "cmdEnd"
        Me.cmdEnd.Size = New System.Drawing.Size(77, 19)
        Me.cmdEnd.TabIndex = 2
        Me.cmdEnd.Text = "中断"
        Me.cmdEnd.UseVisualStyleBackColor = True
        '
        'DialogInstallFolder
        '
        Me.DialogInstallFolder.Description = "インストール先選択"
        Me.DialogInstallFolder.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 123)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdEnd)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.cmdRefer)
        Me.Controls.Add(Me.txtRefer)
        Me.Controls.Add(Me.lblTitle2)
        Me.Controls.Add(Me.lblTitle1)
        Me.Name = "Main"
        Me.Text = "DN-magic ディジタル式運行記録計利用者ソフト アップデートツール"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTitle1 As System.Windows.Forms.Label
    Friend WithEvents lblTitle2 As System.Windows.Forms.Label
    Friend WithEvents txtRefer As System.Windows.Forms.TextBox
    Friend WithEvents cmdRefer As System.Windows.Forms.Button
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdEnd As System.Windows.Forms.Button
    Friend WithEvents DialogInstallFolder As System.Windows.Forms.FolderBrowserDialog

End Class
