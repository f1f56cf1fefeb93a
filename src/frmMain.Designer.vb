<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnBackup = New System.Windows.Forms.Button()
        Me.txtFolder = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnReference = New System.Windows.Forms.Button()
        Me.chkBackupFont = New System.Windows.Forms.CheckBox()
        Me.chkBackupDB = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnBackup
        '
        Me.btnBackup.Location = New System.Drawing.Point(368, 92)
        Me.btnBackup.Name = "btnBackup"
        Me.btnBackup.Size = New System.Drawing.Size(86, 23)
        Me.btnBackup.TabIndex = 2
        Me.btnBackup.Text = "バックアップ"
        Me.btnBackup.UseVisualStyleBackColor = True
        '
        'txtFolder
        '
        Me.txtFolder.Location = New System.Drawing.Point(34, 33)
        Me.txtFolder.Name = "txtFolder"
        Me.txtFolder.ReadOnly = True
        Me.txtFolder.Size = New System.Drawing.Size(359, 19)
        Me.txtFolder.TabIndex = 3
        Me.txtFolder.Text = "C:\BizCard"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(32, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(166, 12)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "BizCardProV3インストールフォルダ"
        '
        'btnReference
        '
        Me.btnReference.Location = New System.Drawing.Point(399, 33)
        Me.btnReference.Name = "btnReference"
        Me.btnReference.Size = New System.Drawing.Size(55, 19)
        Me.btnReference.TabIndex = 5
        Me.btnReference.Text = "参照"
        Me.btnReference.UseVisualStyleBackColor = True
        '
        'chkBackupFont
        '
        Me.chkBackupFont.AutoSize = True
        Me.chkBackupFont.Checked = True
        Me.chkBackupFont.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBackupFont.Location = New System.Drawing.Point(34, 80)
        Me.chkBackupFont.Name = "chkBackupFont"
        Me.chkBackupFont.Size = New System.Drawing.Size(119, 16)
        Me.chkBackupFont.TabIndex = 7
        Me.chkBackupFont.Text = "バックアップ（フォント）"
        Me.chkBackupFont.UseVisualStyleBackColor = True
        '
        'chkBackupDB
        '
        Me.chkBackupDB.AutoSize = True
        Me.chkBackupDB.Checked = True
        Me.chkBackupDB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkBackupDB.Location = New System.Drawing.Point(34, 58)
        Me.chkBackupDB.Name = "chkBackupDB"
        Me.chkBackupDB.Size = New System.Drawing.Size(143, 16)
        Me.chkBackupDB.TabIndex = 8
        Me.chkBackupDB.Text = "バックアップ（データベース）"
        Me.chkBackupDB.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(479, 127)
        Me.Controls.Add(Me.chkBackupDB)
        Me.Controls.Add(Me.chkBackupFont)
        Me.Controls.Add(Me.btnReference)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtFolder)
        Me.Controls.Add(Me.btnBackup)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BizCardProV3バックアップ"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnBackup As Button
    Friend WithEvents txtFolder As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents btnReference As Button
    Friend WithEvents chkBackupFont As CheckBox
    Friend WithEvents chkBackupDB As CheckBox
End Class
