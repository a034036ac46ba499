<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGroups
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
        Me.components = New System.ComponentModel.Container()
        Me.lblRemote = New System.Windows.Forms.Label()
        Me.lbRemote = New System.Windows.Forms.ListBox()
        Me.lbLocale = New System.Windows.Forms.ListBox()
        Me.lblLocal = New System.Windows.Forms.Label()
        Me.gbGroupInfo = New System.Windows.Forms.GroupBox()
        Me.lblRemoteDescription = New System.Windows.Forms.Label()
        Me.btnDownload = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.gbGroupInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblRemote
        '
        Me.lblRemote.AutoSize = True
        Me.lblRemote.Location = New System.Drawing.Point(347, 11)
        Me.lblRemote.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRemote.Name = "lblRemote"
        Me.lblRemote.Size = New System.Drawing.Size(105, 17)
        Me.lblRemote.TabIndex = 8
        Me.lblRemote.Text = "Remote groups"
        '
        'lbRemote
        '
        Me.lbRemote.FormattingEnabled = True
        Me.lbRemote.ItemHeight = 16
        Me.lbRemote.Location = New System.Drawing.Point(351, 31)
        Me.lbRemote.Margin = New System.Windows.Forms.Padding(4)
        Me.lbRemote.Name = "lbRemote"
        Me.lbRemote.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lbRemote.Size = New System.Drawing.Size(213, 308)
        Me.lbRemote.TabIndex = 7
        '
        'lbLocale
        '
        Me.lbLocale.FormattingEnabled = True
        Me.lbLocale.ItemHeight = 16
        Me.lbLocale.Location = New System.Drawing.Point(20, 31)
        Me.lbLocale.Margin = New System.Windows.Forms.Padding(4)
        Me.lbLocale.Name = "lbLocale"
        Me.lbLocale.Size = New System.Drawing.Size(213, 308)
        Me.lbLocale.TabIndex = 6
        '
        'lblLocal
        '
        Me.lblLocal.AutoSize = True
        Me.lblLocal.Location = New System.Drawing.Point(16, 11)
        Me.lblLocal.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblLocal.Name = "lblLocal"
        Me.lblLocal.Size = New System.Drawing.Size(90, 17)
        Me.lblLocal.TabIndex = 5
        Me.lblLocal.Text = "Local groups"
        '
        'gbGroupInfo
        '
        Me.gbGroupInfo.Controls.Add(Me.lblRemoteDescription)
        Me.gbGroupInfo.Location = New System.Drawing.Point(20, 347)
        Me.gbGroupInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.gbGroupInfo.Name = "gbGroupInfo"
        Me.gbGroupInfo.Padding = New System.Windows.Forms.Padding(4)
        Me.gbGroupInfo.Size = New System.Drawing.Size(545, 166)
        Me.gbGroupInfo.TabIndex = 9
        Me.gbGroupInfo.TabStop = False
        '
        'lblRemoteDescription
        '
        Me.lblRemoteDescription.Location = New System.Drawing.Point(8, 20)
        Me.lblRemoteDescription.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblRemoteDescription.Name = "lblRemoteDescription"
        Me.lblRemoteDescription.Size = New System.Drawing.Size(529, 143)
        Me.lblRemoteDescription.TabIndex = 0
        '
        'btnDownload
        '
        Me.btnDownload.Location = New System.Drawing.Point(243, 31)
        Me.btnDownload.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(100, 28)
        Me.btnDownload.TabIndex = 10
        Me.btnDownload.Text = "Download"
        Me.ToolTip1.SetToolTip(Me.btnDownload, "Download the selected groups to your pc")
        Me.btnDownload.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(243, 66)
        Me.btnDelete.Margin = New System.Windows.Forms.Padding(4)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(100, 28)
        Me.btnDelete.TabIndex = 11
        Me.btnDelete.Text = "&Delete"
        Me.ToolTip1.SetToolTip(Me.btnDelete, "Delete selected group from your pc")
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(243, 102)
        Me.btnRefresh.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(100, 28)
        Me.btnRefresh.TabIndex = 12
        Me.btnRefresh.Text = "&Refresh"
        Me.ToolTip1.SetToolTip(Me.btnRefresh, "Occasially you need to refresh it")
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'FrmGroups
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(583, 534)
        Me.Controls.Add(Me.btnRefresh)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.gbGroupInfo)
        Me.Controls.Add(Me.lblRemote)
        Me.Controls.Add(Me.lbRemote)
        Me.Controls.Add(Me.lbLocale)
        Me.Controls.Add(Me.lblLocal)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "FrmGroups"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Manage groups"
        Me.gbGroupInfo.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblRemote As Label
    Friend WithEvents lbRemote As ListBox
    Friend WithEvents lbLocale As ListBox
    Friend WithEvents lblLocal As Label
    Friend WithEvents gbGroupInfo As GroupBox
    Friend WithEvents lblRemoteDescription As Label
    Friend WithEvents btnDownload As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnRefresh As Button
End Class
