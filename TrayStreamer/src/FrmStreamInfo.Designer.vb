<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmStreamInfo
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        txtUrl = New TextBox()
        gbInfo = New GroupBox()
        BtnWebsite = New Button()
        lblStreamInfo = New Label()
        btnClose = New Button()
        cbRawInfo = New CheckBox()
        lbRawInfo = New ListBox()
        cbHold = New CheckBox()
        btnRapport = New Button()
        ToolTip1 = New ToolTip(components)
        gbInfo.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtUrl
        ' 
        txtUrl.Location = New Point(17, 14)
        txtUrl.Margin = New Padding(4)
        txtUrl.Name = "txtUrl"
        txtUrl.ReadOnly = True
        txtUrl.Size = New Size(315, 22)
        txtUrl.TabIndex = 0
        ' 
        ' gbInfo
        ' 
        gbInfo.Controls.Add(BtnWebsite)
        gbInfo.Controls.Add(lblStreamInfo)
        gbInfo.Location = New Point(17, 46)
        gbInfo.Margin = New Padding(4)
        gbInfo.Name = "gbInfo"
        gbInfo.Padding = New Padding(4)
        gbInfo.Size = New Size(345, 226)
        gbInfo.TabIndex = 2
        gbInfo.TabStop = False
        gbInfo.Text = "Station"
        ' 
        ' BtnWebsite
        ' 
        BtnWebsite.Location = New Point(237, 190)
        BtnWebsite.Margin = New Padding(4)
        BtnWebsite.Name = "BtnWebsite"
        BtnWebsite.Size = New Size(100, 28)
        BtnWebsite.TabIndex = 8
        BtnWebsite.Text = "Website"
        BtnWebsite.UseVisualStyleBackColor = True
        ' 
        ' lblStreamInfo
        ' 
        lblStreamInfo.Location = New Point(8, 20)
        lblStreamInfo.Margin = New Padding(4, 0, 4, 0)
        lblStreamInfo.Name = "lblStreamInfo"
        lblStreamInfo.Size = New Size(329, 201)
        lblStreamInfo.TabIndex = 2
        lblStreamInfo.Text = "Label1"
        ' 
        ' btnClose
        ' 
        btnClose.Location = New Point(17, 279)
        btnClose.Margin = New Padding(4)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(100, 28)
        btnClose.TabIndex = 3
        btnClose.Text = "&Close"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' cbRawInfo
        ' 
        cbRawInfo.Appearance = Appearance.Button
        cbRawInfo.AutoSize = True
        cbRawInfo.Location = New Point(242, 280)
        cbRawInfo.Name = "cbRawInfo"
        cbRawInfo.Size = New Size(112, 26)
        cbRawInfo.TabIndex = 4
        cbRawInfo.Text = "Raw stream info"
        cbRawInfo.UseVisualStyleBackColor = True
        ' 
        ' lbRawInfo
        ' 
        lbRawInfo.FormattingEnabled = True
        lbRawInfo.HorizontalScrollbar = True
        lbRawInfo.ItemHeight = 16
        lbRawInfo.Location = New Point(388, 14)
        lbRawInfo.Name = "lbRawInfo"
        lbRawInfo.Size = New Size(380, 260)
        lbRawInfo.TabIndex = 5
        ToolTip1.SetToolTip(lbRawInfo, "Doubleclick on a line to that line to the clipboard")
        ' 
        ' cbHold
        ' 
        cbHold.Appearance = Appearance.Button
        cbHold.AutoSize = True
        cbHold.Location = New Point(388, 280)
        cbHold.Name = "cbHold"
        cbHold.Size = New Size(111, 26)
        cbHold.TabIndex = 6
        cbHold.Text = "Pause updating"
        cbHold.UseVisualStyleBackColor = True
        ' 
        ' btnRapport
        ' 
        btnRapport.Location = New Point(340, 14)
        btnRapport.Margin = New Padding(4)
        btnRapport.Name = "btnRapport"
        btnRapport.Size = New Size(22, 28)
        btnRapport.TabIndex = 7
        btnRapport.Text = "!"
        btnRapport.UseVisualStyleBackColor = True
        ' 
        ' ToolTip1
        ' 
        ToolTip1.IsBalloon = True
        ToolTip1.ToolTipIcon = ToolTipIcon.Info
        ' 
        ' FrmStreamInfo
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(780, 322)
        Controls.Add(btnRapport)
        Controls.Add(cbHold)
        Controls.Add(lbRawInfo)
        Controls.Add(cbRawInfo)
        Controls.Add(btnClose)
        Controls.Add(gbInfo)
        Controls.Add(txtUrl)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Margin = New Padding(4)
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmStreamInfo"
        Text = "Stream info"
        gbInfo.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents txtUrl As TextBox
    Friend WithEvents gbInfo As GroupBox
    Friend WithEvents lblStreamInfo As Label
    Friend WithEvents btnClose As Button
    Friend WithEvents cbRawInfo As CheckBox
    Friend WithEvents lbRawInfo As ListBox
    Friend WithEvents cbHold As CheckBox
    Friend WithEvents btnRapport As Button
    Friend WithEvents BtnWebsite As Button
    Friend WithEvents ToolTip1 As ToolTip
End Class
