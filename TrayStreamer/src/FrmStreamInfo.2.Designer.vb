<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmStreamInfo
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.txtUrl = New System.Windows.Forms.TextBox()
        Me.gbInfo = New System.Windows.Forms.GroupBox()
        Me.BtnWebsite = New System.Windows.Forms.Button()
        Me.lblStreamInfo = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.cbRawInfo = New System.Windows.Forms.CheckBox()
        Me.lbRawInfo = New System.Windows.Forms.ListBox()
        Me.cbHold = New System.Windows.Forms.CheckBox()
        Me.btnRapport = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtUrl
        '
        Me.txtUrl.Location = New System.Drawing.Point(17, 14)
        Me.txtUrl.Margin = New System.Windows.Forms.Padding(4)
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.ReadOnly = True
        Me.txtUrl.Size = New System.Drawing.Size(315, 22)
        Me.txtUrl.TabIndex = 0
        '
        'gbInfo
        '
        Me.gbInfo.Controls.Add(Me.BtnWebsite)
        Me.gbInfo.Controls.Add(Me.lblStreamInfo)
        Me.gbInfo.Location = New System.Drawing.Point(17, 46)
        Me.gbInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.gbInfo.Name = "gbInfo"
        Me.gbInfo.Padding = New System.Windows.Forms.Padding(4)
        Me.gbInfo.Size = New System.Drawing.Size(345, 226)
        Me.gbInfo.TabIndex = 2
        Me.gbInfo.TabStop = False
        Me.gbInfo.Text = "Station"
        '
        'BtnWebsite
        '
        Me.BtnWebsite.Location = New System.Drawing.Point(237, 190)
        Me.BtnWebsite.Margin = New System.Windows.Forms.Padding(4)
        Me.BtnWebsite.Name = "BtnWebsite"
        Me.BtnWebsite.Size = New System.Drawing.Size(100, 28)
        Me.BtnWebsite.TabIndex = 8
        Me.BtnWebsite.Text = "Website"
        Me.BtnWebsite.UseVisualStyleBackColor = True
        '
        'lblStreamInfo
        '
        Me.lblStreamInfo.Location = New System.Drawing.Point(8, 20)
        Me.lblStreamInfo.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStreamInfo.Name = "lblStreamInfo"
        Me.lblStreamInfo.Size = New System.Drawing.Size(329, 201)
        Me.lblStreamInfo.TabIndex = 2
        Me.lblStreamInfo.Text = "Label1"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(17, 279)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 28)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "&Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'cbRawInfo
        '
        Me.cbRawInfo.Appearance = System.Windows.Forms.Appearance.Button
        Me.cbRawInfo.AutoSize = True
        Me.cbRawInfo.Location = New System.Drawing.Point(242, 280)
        Me.cbRawInfo.Name = "cbRawInfo"
        Me.cbRawInfo.Size = New System.Drawing.Size(112, 26)
        Me.cbRawInfo.TabIndex = 4
        Me.cbRawInfo.Text = "Raw stream info"
        Me.cbRawInfo.UseVisualStyleBackColor = True
        '
        'lbRawInfo
        '
        Me.lbRawInfo.FormattingEnabled = True
        Me.lbRawInfo.HorizontalScrollbar = True
        Me.lbRawInfo.ItemHeight = 16
        Me.lbRawInfo.Location = New System.Drawing.Point(388, 14)
        Me.lbRawInfo.Name = "lbRawInfo"
        Me.lbRawInfo.Size = New System.Drawing.Size(380, 260)
        Me.lbRawInfo.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.lbRawInfo, "Doubleclick on a line to that line to the clipboard")
        '
        'cbHold
        '
        Me.cbHold.Appearance = System.Windows.Forms.Appearance.Button
        Me.cbHold.AutoSize = True
        Me.cbHold.Location = New System.Drawing.Point(388, 280)
        Me.cbHold.Name = "cbHold"
        Me.cbHold.Size = New System.Drawing.Size(111, 26)
        Me.cbHold.TabIndex = 6
        Me.cbHold.Text = "Pause updating"
        Me.cbHold.UseVisualStyleBackColor = True
        '
        'btnRapport
        '
        Me.btnRapport.Location = New System.Drawing.Point(340, 14)
        Me.btnRapport.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRapport.Name = "btnRapport"
        Me.btnRapport.Size = New System.Drawing.Size(22, 28)
        Me.btnRapport.TabIndex = 7
        Me.btnRapport.Text = "!"
        Me.btnRapport.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'FrmStreamInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(780, 322)
        Me.Controls.Add(Me.btnRapport)
        Me.Controls.Add(Me.cbHold)
        Me.Controls.Add(Me.lbRawInfo)
        Me.Controls.Add(Me.cbRawInfo)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.gbInfo)
        Me.Controls.Add(Me.txtUrl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmStreamInfo"
        Me.Text = "Stream info"
        Me.gbInfo.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
