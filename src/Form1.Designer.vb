Partial Class Form1
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowTitleBar = New System.Windows.Forms.ToolStripMenuItem()
        Me.HiddenByTvtComment = New System.Windows.Forms.ToolStripMenuItem()
        Me.常に最前面に表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ShowTitleBar_Form3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.NGユーザーリストをクリアToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.消去した画像URLリストをクリアToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.直前に消去した画像の復元ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.全画像消去ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.標準画像保存先フォルダを開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem7 = New System.Windows.Forms.ToolStripSeparator()
        Me.ログToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.設定ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.quit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.FileSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileSaveAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.保存先を開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.データをビューアーで開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.内蔵ビューアを閉じるToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.データを関連付けアプリで開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.URLを関連付けされたアプリで開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator()
        Me.再読込ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.画像情報をクリップボードへコピーコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem8 = New System.Windows.Forms.ToolStripSeparator()
        Me.重なるレスを表示非表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.レス内容をコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.これにレスToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator()
        Me.投稿者をNG登録ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.同一レスの画像消去ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.削除ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.LabelWarning = New System.Windows.Forms.Label()
        Me.LabelBorderTop = New System.Windows.Forms.Label()
        Me.LabelBorderBottom = New System.Windows.Forms.Label()
        Me.LabelBorderLeft = New System.Windows.Forms.Label()
        Me.LabelBorderRight = New System.Windows.Forms.Label()
        Me.ContextMenuStrip3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ShowTitleBar2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HiddenByTvtComment2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AllwaysTop2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.ContextMenuStrip3.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "NotifyIcon1"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowTitleBar, Me.HiddenByTvtComment, Me.常に最前面に表示ToolStripMenuItem, Me.ToolStripMenuItem3, Me.ShowTitleBar_Form3, Me.ToolStripMenuItem1, Me.NGユーザーリストをクリアToolStripMenuItem, Me.消去した画像URLリストをクリアToolStripMenuItem, Me.直前に消去した画像の復元ToolStripMenuItem, Me.全画像消去ToolStripMenuItem, Me.標準画像保存先フォルダを開くToolStripMenuItem, Me.ToolStripMenuItem7, Me.ログToolStripMenuItem, Me.設定ToolStripMenuItem, Me.ToolStripMenuItem2, Me.quit})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(322, 292)
        '
        'ShowTitleBar
        '
        Me.ShowTitleBar.Checked = True
        Me.ShowTitleBar.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowTitleBar.Name = "ShowTitleBar"
        Me.ShowTitleBar.Size = New System.Drawing.Size(321, 22)
        Me.ShowTitleBar.Text = "タイトルバーを表示"
        '
        'HiddenByTvtComment
        '
        Me.HiddenByTvtComment.Checked = True
        Me.HiddenByTvtComment.CheckState = System.Windows.Forms.CheckState.Checked
        Me.HiddenByTvtComment.Name = "HiddenByTvtComment"
        Me.HiddenByTvtComment.Size = New System.Drawing.Size(321, 22)
        Me.HiddenByTvtComment.Text = "TvtCommentが起動していない場合に最小化"
        '
        '常に最前面に表示ToolStripMenuItem
        '
        Me.常に最前面に表示ToolStripMenuItem.Checked = True
        Me.常に最前面に表示ToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.常に最前面に表示ToolStripMenuItem.Name = "常に最前面に表示ToolStripMenuItem"
        Me.常に最前面に表示ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.常に最前面に表示ToolStripMenuItem.Text = "常に最前面に表示"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(318, 6)
        '
        'ShowTitleBar_Form3
        '
        Me.ShowTitleBar_Form3.Checked = True
        Me.ShowTitleBar_Form3.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowTitleBar_Form3.Name = "ShowTitleBar_Form3"
        Me.ShowTitleBar_Form3.Size = New System.Drawing.Size(321, 22)
        Me.ShowTitleBar_Form3.Text = "内蔵ビューアのタイトルバーを表示"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(318, 6)
        '
        'NGユーザーリストをクリアToolStripMenuItem
        '
        Me.NGユーザーリストをクリアToolStripMenuItem.Name = "NGユーザーリストをクリアToolStripMenuItem"
        Me.NGユーザーリストをクリアToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.NGユーザーリストをクリアToolStripMenuItem.Text = "NGユーザーリストをクリア"
        '
        '消去した画像URLリストをクリアToolStripMenuItem
        '
        Me.消去した画像URLリストをクリアToolStripMenuItem.Name = "消去した画像URLリストをクリアToolStripMenuItem"
        Me.消去した画像URLリストをクリアToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.消去した画像URLリストをクリアToolStripMenuItem.Text = "消去画像NGリストをクリア"
        '
        '直前に消去した画像の復元ToolStripMenuItem
        '
        Me.直前に消去した画像の復元ToolStripMenuItem.Name = "直前に消去した画像の復元ToolStripMenuItem"
        Me.直前に消去した画像の復元ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.直前に消去した画像の復元ToolStripMenuItem.Text = "消去画像を可能な限り復元"
        '
        '全画像消去ToolStripMenuItem
        '
        Me.全画像消去ToolStripMenuItem.Name = "全画像消去ToolStripMenuItem"
        Me.全画像消去ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.全画像消去ToolStripMenuItem.Text = "全画像消去"
        '
        '標準画像保存先フォルダを開くToolStripMenuItem
        '
        Me.標準画像保存先フォルダを開くToolStripMenuItem.Name = "標準画像保存先フォルダを開くToolStripMenuItem"
        Me.標準画像保存先フォルダを開くToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.標準画像保存先フォルダを開くToolStripMenuItem.Text = "画像保存先フォルダを開く"
        '
        'ToolStripMenuItem7
        '
        Me.ToolStripMenuItem7.Name = "ToolStripMenuItem7"
        Me.ToolStripMenuItem7.Size = New System.Drawing.Size(318, 6)
        '
        'ログToolStripMenuItem
        '
        Me.ログToolStripMenuItem.Name = "ログToolStripMenuItem"
        Me.ログToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.ログToolStripMenuItem.Text = "ログ"
        '
        '設定ToolStripMenuItem
        '
        Me.設定ToolStripMenuItem.Name = "設定ToolStripMenuItem"
        Me.設定ToolStripMenuItem.Size = New System.Drawing.Size(321, 22)
        Me.設定ToolStripMenuItem.Text = "設定"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(318, 6)
        '
        'quit
        '
        Me.quit.Name = "quit"
        Me.quit.Size = New System.Drawing.Size(321, 22)
        Me.quit.Text = "終了"
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileSave, Me.FileSaveAs, Me.保存先を開くToolStripMenuItem, Me.ToolStripMenuItem4, Me.データをビューアーで開くToolStripMenuItem, Me.内蔵ビューアを閉じるToolStripMenuItem, Me.データを関連付けアプリで開くToolStripMenuItem, Me.URLを関連付けされたアプリで開くToolStripMenuItem, Me.ToolStripMenuItem5, Me.再読込ToolStripMenuItem, Me.画像情報をクリップボードへコピーコピーToolStripMenuItem, Me.ToolStripMenuItem8, Me.重なるレスを表示非表示ToolStripMenuItem, Me.レス内容をコピーToolStripMenuItem, Me.これにレスToolStripMenuItem, Me.ToolStripMenuItem6, Me.投稿者をNG登録ToolStripMenuItem, Me.同一レスの画像消去ToolStripMenuItem, Me.削除ToolStripMenuItem})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(281, 358)
        '
        'FileSave
        '
        Me.FileSave.Name = "FileSave"
        Me.FileSave.Size = New System.Drawing.Size(280, 22)
        Me.FileSave.Text = "保存"
        '
        'FileSaveAs
        '
        Me.FileSaveAs.Name = "FileSaveAs"
        Me.FileSaveAs.Size = New System.Drawing.Size(280, 22)
        Me.FileSaveAs.Text = "名前を付けて保存"
        '
        '保存先を開くToolStripMenuItem
        '
        Me.保存先を開くToolStripMenuItem.Name = "保存先を開くToolStripMenuItem"
        Me.保存先を開くToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.保存先を開くToolStripMenuItem.Text = "保存先フォルダを開く"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(277, 6)
        '
        'データをビューアーで開くToolStripMenuItem
        '
        Me.データをビューアーで開くToolStripMenuItem.Name = "データをビューアーで開くToolStripMenuItem"
        Me.データをビューアーで開くToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.データをビューアーで開くToolStripMenuItem.Text = "データを内蔵ビューアで開く"
        '
        '内蔵ビューアを閉じるToolStripMenuItem
        '
        Me.内蔵ビューアを閉じるToolStripMenuItem.Name = "内蔵ビューアを閉じるToolStripMenuItem"
        Me.内蔵ビューアを閉じるToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.内蔵ビューアを閉じるToolStripMenuItem.Text = "内蔵ビューアを閉じる"
        '
        'データを関連付けアプリで開くToolStripMenuItem
        '
        Me.データを関連付けアプリで開くToolStripMenuItem.Name = "データを関連付けアプリで開くToolStripMenuItem"
        Me.データを関連付けアプリで開くToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.データを関連付けアプリで開くToolStripMenuItem.Text = "データを関連付けされたアプリで開く"
        '
        'URLを関連付けされたアプリで開くToolStripMenuItem
        '
        Me.URLを関連付けされたアプリで開くToolStripMenuItem.Name = "URLを関連付けされたアプリで開くToolStripMenuItem"
        Me.URLを関連付けされたアプリで開くToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.URLを関連付けされたアプリで開くToolStripMenuItem.Text = "URLを関連付けされたアプリで開く"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(277, 6)
        '
        '再読込ToolStripMenuItem
        '
        Me.再読込ToolStripMenuItem.Name = "再読込ToolStripMenuItem"
        Me.再読込ToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.再読込ToolStripMenuItem.Text = "再読込"
        '
        '画像情報をクリップボードへコピーコピーToolStripMenuItem
        '
        Me.画像情報をクリップボードへコピーコピーToolStripMenuItem.Name = "画像情報をクリップボードへコピーコピーToolStripMenuItem"
        Me.画像情報をクリップボードへコピーコピーToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.画像情報をクリップボードへコピーコピーToolStripMenuItem.Text = "画像URLをクリップボードへコピー"
        '
        'ToolStripMenuItem8
        '
        Me.ToolStripMenuItem8.Name = "ToolStripMenuItem8"
        Me.ToolStripMenuItem8.Size = New System.Drawing.Size(277, 6)
        '
        '重なるレスを表示非表示ToolStripMenuItem
        '
        Me.重なるレスを表示非表示ToolStripMenuItem.Name = "重なるレスを表示非表示ToolStripMenuItem"
        Me.重なるレスを表示非表示ToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.重なるレスを表示非表示ToolStripMenuItem.Text = "重なるレスを表示/非表示"
        '
        'レス内容をコピーToolStripMenuItem
        '
        Me.レス内容をコピーToolStripMenuItem.Name = "レス内容をコピーToolStripMenuItem"
        Me.レス内容をコピーToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.レス内容をコピーToolStripMenuItem.Text = "レス内容をコピー"
        '
        'これにレスToolStripMenuItem
        '
        Me.これにレスToolStripMenuItem.Name = "これにレスToolStripMenuItem"
        Me.これにレスToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.これにレスToolStripMenuItem.Text = "これにレス"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(277, 6)
        '
        '投稿者をNG登録ToolStripMenuItem
        '
        Me.投稿者をNG登録ToolStripMenuItem.Name = "投稿者をNG登録ToolStripMenuItem"
        Me.投稿者をNG登録ToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.投稿者をNG登録ToolStripMenuItem.Text = "投稿者をNG登録（36時間）"
        '
        '同一レスの画像消去ToolStripMenuItem
        '
        Me.同一レスの画像消去ToolStripMenuItem.Name = "同一レスの画像消去ToolStripMenuItem"
        Me.同一レスの画像消去ToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.同一レスの画像消去ToolStripMenuItem.Text = "消去 （このレスの画像全て)"
        '
        '削除ToolStripMenuItem
        '
        Me.削除ToolStripMenuItem.Name = "削除ToolStripMenuItem"
        Me.削除ToolStripMenuItem.Size = New System.Drawing.Size(280, 22)
        Me.削除ToolStripMenuItem.Text = "消去"
        '
        'Timer2
        '
        Me.Timer2.Interval = 20
        '
        'LabelWarning
        '
        Me.LabelWarning.AutoSize = True
        Me.LabelWarning.BackColor = System.Drawing.SystemColors.ControlLight
        Me.LabelWarning.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelWarning.Location = New System.Drawing.Point(0, 0)
        Me.LabelWarning.Name = "LabelWarning"
        Me.LabelWarning.Size = New System.Drawing.Size(13, 12)
        Me.LabelWarning.TabIndex = 2
        Me.LabelWarning.Text = "　"
        '
        'LabelBorderTop
        '
        Me.LabelBorderTop.BackColor = System.Drawing.Color.Yellow
        Me.LabelBorderTop.Location = New System.Drawing.Point(393, 262)
        Me.LabelBorderTop.Name = "LabelBorderTop"
        Me.LabelBorderTop.Size = New System.Drawing.Size(100, 23)
        Me.LabelBorderTop.TabIndex = 3
        Me.LabelBorderTop.Text = " "
        Me.LabelBorderTop.Visible = False
        '
        'LabelBorderBottom
        '
        Me.LabelBorderBottom.BackColor = System.Drawing.Color.Yellow
        Me.LabelBorderBottom.Location = New System.Drawing.Point(393, 307)
        Me.LabelBorderBottom.Name = "LabelBorderBottom"
        Me.LabelBorderBottom.Size = New System.Drawing.Size(100, 23)
        Me.LabelBorderBottom.TabIndex = 4
        Me.LabelBorderBottom.Text = " "
        Me.LabelBorderBottom.Visible = False
        '
        'LabelBorderLeft
        '
        Me.LabelBorderLeft.BackColor = System.Drawing.Color.Yellow
        Me.LabelBorderLeft.Location = New System.Drawing.Point(393, 285)
        Me.LabelBorderLeft.Name = "LabelBorderLeft"
        Me.LabelBorderLeft.Size = New System.Drawing.Size(19, 23)
        Me.LabelBorderLeft.TabIndex = 5
        Me.LabelBorderLeft.Text = " "
        Me.LabelBorderLeft.Visible = False
        '
        'LabelBorderRight
        '
        Me.LabelBorderRight.BackColor = System.Drawing.Color.Yellow
        Me.LabelBorderRight.Location = New System.Drawing.Point(470, 285)
        Me.LabelBorderRight.Name = "LabelBorderRight"
        Me.LabelBorderRight.Size = New System.Drawing.Size(23, 23)
        Me.LabelBorderRight.TabIndex = 6
        Me.LabelBorderRight.Text = " "
        Me.LabelBorderRight.Visible = False
        '
        'ContextMenuStrip3
        '
        Me.ContextMenuStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ShowTitleBar2, Me.HiddenByTvtComment2, Me.AllwaysTop2})
        Me.ContextMenuStrip3.Name = "ContextMenuStrip3"
        Me.ContextMenuStrip3.Size = New System.Drawing.Size(322, 70)
        '
        'ShowTitleBar2
        '
        Me.ShowTitleBar2.Name = "ShowTitleBar2"
        Me.ShowTitleBar2.Size = New System.Drawing.Size(321, 22)
        Me.ShowTitleBar2.Text = "タイトルバーを表示"
        '
        'HiddenByTvtComment2
        '
        Me.HiddenByTvtComment2.Name = "HiddenByTvtComment2"
        Me.HiddenByTvtComment2.Size = New System.Drawing.Size(321, 22)
        Me.HiddenByTvtComment2.Text = "TvtCommentが起動していない場合に最小化"
        '
        'AllwaysTop2
        '
        Me.AllwaysTop2.Name = "AllwaysTop2"
        Me.AllwaysTop2.Size = New System.Drawing.Size(321, 22)
        Me.AllwaysTop2.Text = "常に最前面に表示"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(834, 423)
        Me.Controls.Add(Me.LabelWarning)
        Me.Controls.Add(Me.LabelBorderRight)
        Me.Controls.Add(Me.LabelBorderLeft)
        Me.Controls.Add(Me.LabelBorderBottom)
        Me.Controls.Add(Me.LabelBorderTop)
        Me.ForeColor = System.Drawing.SystemColors.InfoText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.Text = "ImageInClip"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.ContextMenuStrip3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As Timer
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents ToolStripMenuItem3 As ToolStripSeparator
    Friend WithEvents ShowTitleBar_Form3 As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ShowTitleBar As ToolStripMenuItem
    Friend WithEvents HiddenByTvtComment As ToolStripMenuItem
    Friend WithEvents quit As ToolStripMenuItem
    Friend WithEvents ログToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 設定ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
    Friend WithEvents ContextMenuStrip2 As ContextMenuStrip
    Friend WithEvents FileSave As ToolStripMenuItem
    Friend WithEvents FileSaveAs As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As ToolStripSeparator
    Friend WithEvents 削除ToolStripMenuItem As ToolStripMenuItem
End Class
