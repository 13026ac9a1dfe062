<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MnuVersion = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuVersionInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuVersionDetail = New System.Windows.Forms.ToolStripMenuItem()
        Me.BtnWrite = New System.Windows.Forms.Button()
        Me.BtnExit = New System.Windows.Forms.Button()
        Me.PrgBarUpdate = New System.Windows.Forms.ProgressBar()
        Me.LblProgress = New System.Windows.Forms.Label()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.TimTimeout = New System.Windows.Forms.Timer(Me.components)
        Me.TimComportWait = New System.Windows.Forms.Timer(Me.components)
        Me.TimReceive = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuVersion})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(344, 24)
        '
        'MnuVersion
        '
        Me.MnuVersion.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuVersionInfo, Me.MnuVersionDetail})
        Me.MnuVersion.Name = "MnuVersion"
        Me.MnuVersion.Text = "Version"
        '
        'MnuVersionInfo
        '
        Me.MnuVersionInfo.Name = "MnuVersionInfo"
        Me.MnuVersionInfo.Text = "Version..."
        '
        'MnuVersionDetail
        '
        Me.MnuVersionDetail.Name = "MnuVersionDetail"
        Me.MnuVersionDetail.Text = "Detail..."
        '
        'BtnWrite
        '
        Me.BtnWrite.Location = New System.Drawing.Point(48, 112)
        Me.BtnWrite.Name = "BtnWrite"
        Me.BtnWrite.Size = New System.Drawing.Size(100, 32)
        Me.BtnWrite.Text = "Write"
        '
        'BtnExit
        '
        Me.BtnExit.Location = New System.Drawing.Point(196, 112)
        Me.BtnExit.Name = "BtnExit"
        Me.BtnExit.Size = New System.Drawing.Size(100, 32)
        Me.BtnExit.Text = "Exit"
        '
        'PrgBarUpdate
        '
        Me.PrgBarUpdate.Location = New System.Drawing.Point(24, 80)
        Me.PrgBarUpdate.Name = "PrgBarUpdate"
        Me.PrgBarUpdate.Size = New System.Drawing.Size(296, 20)
        '
        'LblProgress
        '
        Me.LblProgress.Location = New System.Drawing.Point(24, 36)
        Me.LblProgress.Name = "LblProgress"
        Me.LblProgress.Size = New System.Drawing.Size(296, 40)
        '
        'TimTimeout
        '
        Me.TimTimeout.Interval = 1000
        '
        'TimReceive
        '
        Me.TimReceive.Enabled = True
        Me.TimReceive.Interval = 1
        '
        'FrmMain
        '
        Me.ClientSize = New System.Drawing.Size(344, 160)
        Me.Controls.Add(Me.LblProgress)
        Me.Controls.Add(Me.PrgBarUpdate)
        Me.Controls.Add(Me.BtnExit)
        Me.Controls.Add(Me.BtnWrite)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "FrmMain"
        Me.Text = "DWT-B01N Updater"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MnuVersion As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuVersionInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuVersionDetail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BtnWrite As System.Windows.Forms.Button
    Friend WithEvents BtnExit As System.Windows.Forms.Button
    Friend WithEvents PrgBarUpdate As System.Windows.Forms.ProgressBar
    Friend WithEvents LblProgress As System.Windows.Forms.Label
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents TimTimeout As System.Windows.Forms.Timer
    Friend WithEvents TimComportWait As System.Windows.Forms.Timer
    Friend WithEvents TimReceive As System.Windows.Forms.Timer
End Class
