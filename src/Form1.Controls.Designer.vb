Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents データを関連付けアプリで開くToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents データをビューアーで開くToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents URLを関連付けされたアプリで開くToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents LabelWarning As System.Windows.Forms.Label
    Friend WithEvents 常に最前面に表示ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 投稿者をNG登録ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents LabelBorderTop As System.Windows.Forms.Label
    Friend WithEvents LabelBorderBottom As System.Windows.Forms.Label
    Friend WithEvents LabelBorderLeft As System.Windows.Forms.Label
    Friend WithEvents LabelBorderRight As System.Windows.Forms.Label
    Friend WithEvents 再読込ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 画像情報をクリップボードへコピーコピーToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 同一レスの画像消去ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 直前に消去した画像の復元ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 消去した画像URLリストをクリアToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NGユーザーリストをクリアToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents 内蔵ビューアを閉じるToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 全画像消去ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 重なるレスを表示非表示ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents レス内容をコピーToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents これにレスToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStrip3 As System.Windows.Forms.ContextMenuStrip

    Friend WithEvents ShowTitleBar2 As ToolStripMenuItem
    Friend WithEvents HiddenByTvtComment2 As ToolStripMenuItem
    Friend WithEvents AllwaysTop2 As ToolStripMenuItem
    Friend WithEvents 保存先を開くToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 標準画像保存先フォルダを開くToolStripMenuItem As ToolStripMenuItem
End Class
