<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPopupWindow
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
        components = New ComponentModel.Container()
        PbTitle = New PictureBox()
        TmrUpdate = New Timer(components)
        CType(PbTitle, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PbTitle
        ' 
        PbTitle.BackColor = Color.FromArgb(CByte(255), CByte(128), CByte(128))
        PbTitle.Location = New Point(96, 90)
        PbTitle.Margin = New Padding(4)
        PbTitle.Name = "PbTitle"
        PbTitle.Size = New Size(147, 47)
        PbTitle.TabIndex = 14
        PbTitle.TabStop = False
        ' 
        ' FrmPopupWindow
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(723, 287)
        ControlBox = False
        Controls.Add(PbTitle)
        FormBorderStyle = FormBorderStyle.None
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmPopupWindow"
        ShowIcon = False
        ShowInTaskbar = False
        SizeGripStyle = SizeGripStyle.Hide
        StartPosition = FormStartPosition.Manual
        Text = "FrmPopupWindow"
        TopMost = True
        CType(PbTitle, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents PbTitle As PictureBox
    Friend WithEvents TmrUpdate As Timer

End Class
