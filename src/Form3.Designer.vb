<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form3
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form3))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.保存ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.名前を付けて保存ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.保存先を開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.データを関連付けアプリで開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.URLを関連付けされたアプリで開くToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.画像のURLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.再読込ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator()
        Me.重なるレスを表示非表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.レス内容をコピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.これにレスToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator()
        Me.消去ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.タイトルバーの表示非表示ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.閉じるToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LabelWarning = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LabelResText = New System.Windows.Forms.Label()
        Me.LabelResTextShadow = New System.Windows.Forms.Label()
        Me.LabelResTextShadow2 = New System.Windows.Forms.Label()
        Me.LabelResTextShadow3 = New System.Windows.Forms.Label()
        Me.LabelResTextShadow4 = New System.Windows.Forms.Label()
        Me.LabelResTextShadow5 = New System.Windows.Forms.Label()
        Me.LabelResTextShadow6 = New System.Windows.Forms.Label()
        Me.LabelResTextHighLight = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(287, 308)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.WaitOnLoad = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.保存ToolStripMenuItem, Me.名前を付けて保存ToolStripMenuItem, Me.保存先を開くToolStripMenuItem, Me.ToolStripMenuItem1, Me.データを関連付けアプリで開くToolStripMenuItem, Me.URLを関連付けされたアプリで開くToolStripMenuItem, Me.ToolStripMenuItem2, Me.画像のURLToolStripMenuItem, Me.再読込ToolStripMenuItem, Me.ToolStripMenuItem5, Me.重なるレスを表示非表示ToolStripMenuItem, Me.レス内容をコピーToolStripMenuItem, Me.これにレスToolStripMenuItem, Me.ToolStripMenuItem6, Me.消去ToolStripMenuItem, Me.ToolStripMenuItem4, Me.タイトルバーの表示非表示ToolStripMenuItem, Me.ToolStripMenuItem3, Me.閉じるToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(269, 348)
        '
        '保存ToolStripMenuItem
        '
        Me.保存ToolStripMenuItem.Name = "保存ToolStripMenuItem"
        Me.保存ToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.保存ToolStripMenuItem.Text = "保存"
        '
        '名前を付けて保存ToolStripMenuItem
        '
        Me.名前を付けて保存ToolStripMenuItem.Name = "名前を付けて保存ToolStripMenuItem"
        Me.名前を付けて保存ToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.名前を付けて保存ToolStripMenuItem.Text = "名前を付けて保存"
        '
        '保存先を開くToolStripMenuItem
        '
        Me.保存先を開くToolStripMenuItem.Name = "保存先を開くToolStripMenuItem"
        Me.保存先を開くToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.保存先を開くToolStripMenuItem.Text = "保存先フォルダを開く"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(265, 6)
        '
        'データを関連付けアプリで開くToolStripMenuItem
        '
        Me.データを関連付けアプリで開くToolStripMenuItem.Name = "データを関連付けアプリで開くToolStripMenuItem"
        Me.データを関連付けアプリで開くToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.データを関連付けアプリで開くToolStripMenuItem.Text = "データを関連付けアプリで開く"
        '
        'URLを関連付けされたアプリで開くToolStripMenuItem
        '
        Me.URLを関連付けされたアプリで開くToolStripMenuItem.Name = "URLを関連付けされたアプリで開くToolStripMenuItem"
        Me.URLを関連付けされたアプリで開くToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.URLを関連付けされたアプリで開くToolStripMenuItem.Text = "URLを関連付けされたアプリで開く"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(265, 6)
        '
        '画像のURLToolStripMenuItem
        '
        Me.画像のURLToolStripMenuItem.Name = "画像のURLToolStripMenuItem"
        Me.画像のURLToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.画像のURLToolStripMenuItem.Text = "画像URLをクリップボードへコピー"
        '
        '再読込ToolStripMenuItem
        '
        Me.再読込ToolStripMenuItem.Name = "再読込ToolStripMenuItem"
        Me.再読込ToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.再読込ToolStripMenuItem.Text = "再読込"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(265, 6)
        '
        '重なるレスを表示非表示ToolStripMenuItem
        '
        Me.重なるレスを表示非表示ToolStripMenuItem.Name = "重なるレスを表示非表示ToolStripMenuItem"
        Me.重なるレスを表示非表示ToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.重なるレスを表示非表示ToolStripMenuItem.Text = "重なるレスを表示/非表示"
        '
        'レス内容をコピーToolStripMenuItem
        '
        Me.レス内容をコピーToolStripMenuItem.Name = "レス内容をコピーToolStripMenuItem"
        Me.レス内容をコピーToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.レス内容をコピーToolStripMenuItem.Text = "レス内容をコピー"
        '
        'これにレスToolStripMenuItem
        '
        Me.これにレスToolStripMenuItem.Name = "これにレスToolStripMenuItem"
        Me.これにレスToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.これにレスToolStripMenuItem.Text = "これにレス"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(265, 6)
        '
        '消去ToolStripMenuItem
        '
        Me.消去ToolStripMenuItem.Name = "消去ToolStripMenuItem"
        Me.消去ToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.消去ToolStripMenuItem.Text = "消去"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(265, 6)
        '
        'タイトルバーの表示非表示ToolStripMenuItem
        '
        Me.タイトルバーの表示非表示ToolStripMenuItem.Name = "タイトルバーの表示非表示ToolStripMenuItem"
        Me.タイトルバーの表示非表示ToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.タイトルバーの表示非表示ToolStripMenuItem.Text = "タイトルバーを表示"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(265, 6)
        '
        '閉じるToolStripMenuItem
        '
        Me.閉じるToolStripMenuItem.Name = "閉じるToolStripMenuItem"
        Me.閉じるToolStripMenuItem.Size = New System.Drawing.Size(268, 22)
        Me.閉じるToolStripMenuItem.Text = "閉じる"
        '
        'LabelWarning
        '
        Me.LabelWarning.AutoSize = True
        Me.LabelWarning.BackColor = System.Drawing.SystemColors.ControlLight
        Me.LabelWarning.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.LabelWarning.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelWarning.Location = New System.Drawing.Point(0, 0)
        Me.LabelWarning.Name = "LabelWarning"
        Me.LabelWarning.Size = New System.Drawing.Size(17, 15)
        Me.LabelWarning.TabIndex = 2
        Me.LabelWarning.Text = "　"
        Me.LabelWarning.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'ToolTip1
        '
        Me.ToolTip1.AutoPopDelay = 10000
        Me.ToolTip1.InitialDelay = 500
        Me.ToolTip1.ReshowDelay = 500
        Me.ToolTip1.ShowAlways = True
        '
        'LabelResText
        '
        Me.LabelResText.ForeColor = System.Drawing.Color.White
        Me.LabelResText.Location = New System.Drawing.Point(43, 71)
        Me.LabelResText.Name = "LabelResText"
        Me.LabelResText.Size = New System.Drawing.Size(100, 23)
        Me.LabelResText.TabIndex = 3
        Me.LabelResText.Text = "　"
        Me.LabelResText.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextShadow
        '
        Me.LabelResTextShadow.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextShadow.Location = New System.Drawing.Point(43, 103)
        Me.LabelResTextShadow.Name = "LabelResTextShadow"
        Me.LabelResTextShadow.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextShadow.TabIndex = 4
        Me.LabelResTextShadow.Text = "　"
        Me.LabelResTextShadow.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextShadow2
        '
        Me.LabelResTextShadow2.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextShadow2.Location = New System.Drawing.Point(43, 140)
        Me.LabelResTextShadow2.Name = "LabelResTextShadow2"
        Me.LabelResTextShadow2.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextShadow2.TabIndex = 5
        Me.LabelResTextShadow2.Text = "　"
        Me.LabelResTextShadow2.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextShadow3
        '
        Me.LabelResTextShadow3.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextShadow3.Location = New System.Drawing.Point(43, 174)
        Me.LabelResTextShadow3.Name = "LabelResTextShadow3"
        Me.LabelResTextShadow3.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextShadow3.TabIndex = 6
        Me.LabelResTextShadow3.Text = "　"
        Me.LabelResTextShadow3.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextShadow4
        '
        Me.LabelResTextShadow4.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextShadow4.Location = New System.Drawing.Point(43, 208)
        Me.LabelResTextShadow4.Name = "LabelResTextShadow4"
        Me.LabelResTextShadow4.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextShadow4.TabIndex = 7
        Me.LabelResTextShadow4.Text = "　"
        Me.LabelResTextShadow4.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextShadow5
        '
        Me.LabelResTextShadow5.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextShadow5.Location = New System.Drawing.Point(43, 231)
        Me.LabelResTextShadow5.Name = "LabelResTextShadow5"
        Me.LabelResTextShadow5.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextShadow5.TabIndex = 8
        Me.LabelResTextShadow5.Text = "　"
        Me.LabelResTextShadow5.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextShadow6
        '
        Me.LabelResTextShadow6.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextShadow6.Location = New System.Drawing.Point(43, 266)
        Me.LabelResTextShadow6.Name = "LabelResTextShadow6"
        Me.LabelResTextShadow6.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextShadow6.TabIndex = 9
        Me.LabelResTextShadow6.Text = "　"
        Me.LabelResTextShadow6.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'LabelResTextHighLight
        '
        Me.LabelResTextHighLight.ForeColor = System.Drawing.Color.Black
        Me.LabelResTextHighLight.Location = New System.Drawing.Point(43, 37)
        Me.LabelResTextHighLight.Name = "LabelResTextHighLight"
        Me.LabelResTextHighLight.Size = New System.Drawing.Size(100, 23)
        Me.LabelResTextHighLight.TabIndex = 10
        Me.LabelResTextHighLight.Text = "　"
        Me.LabelResTextHighLight.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'Form3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(503, 331)
        Me.Controls.Add(Me.LabelResTextHighLight)
        Me.Controls.Add(Me.LabelResText)
        Me.Controls.Add(Me.LabelResTextShadow)
        Me.Controls.Add(Me.LabelResTextShadow2)
        Me.Controls.Add(Me.LabelResTextShadow3)
        Me.Controls.Add(Me.LabelResTextShadow4)
        Me.Controls.Add(Me.LabelResTextShadow5)
        Me.Controls.Add(Me.LabelResTextShadow6)
        Me.Controls.Add(Me.LabelWarning)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form3"
        Me.Text = "画像 ImageInClip"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents 保存ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 名前を付けて保存ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LabelWarning As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents 閉じるToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents データを関連付けアプリで開くToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents URLを関連付けされたアプリで開くToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents 画像のURLToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 消去ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents 再読込ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LabelResText As System.Windows.Forms.Label
    Friend WithEvents LabelResTextShadow As System.Windows.Forms.Label
    Friend WithEvents LabelResTextShadow2 As System.Windows.Forms.Label
    Friend WithEvents LabelResTextShadow3 As System.Windows.Forms.Label
    Friend WithEvents LabelResTextShadow4 As System.Windows.Forms.Label
    Friend WithEvents 重なるレスを表示非表示ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents レス内容をコピーToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents これにレスToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LabelResTextShadow5 As System.Windows.Forms.Label
    Friend WithEvents LabelResTextShadow6 As System.Windows.Forms.Label
    Friend WithEvents LabelResTextHighLight As System.Windows.Forms.Label
    Friend WithEvents ToolStripMenuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents タイトルバーの表示非表示ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 保存先を開くToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
