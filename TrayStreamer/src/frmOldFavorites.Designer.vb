<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOldFavorites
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
        Me.lbReport = New System.Windows.Forms.ListBox()
        Me.btnReCheck = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lbReport
        '
        Me.lbReport.FormattingEnabled = True
        Me.lbReport.ItemHeight = 16
        Me.lbReport.Location = New System.Drawing.Point(40, 28)
        Me.lbReport.Name = "lbReport"
        Me.lbReport.Size = New System.Drawing.Size(92, 68)
        Me.lbReport.TabIndex = 0
        '
        'btnReCheck
        '
        Me.btnReCheck.Location = New System.Drawing.Point(138, 53)
        Me.btnReCheck.Name = "btnReCheck"
        Me.btnReCheck.Size = New System.Drawing.Size(75, 23)
        Me.btnReCheck.TabIndex = 1
        Me.btnReCheck.Text = "Recheck"
        Me.btnReCheck.UseVisualStyleBackColor = True
        '
        'frmOldFavorites
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(682, 450)
        Me.Controls.Add(Me.btnReCheck)
        Me.Controls.Add(Me.lbReport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmOldFavorites"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Old Favorites"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lbReport As ListBox
    Friend WithEvents btnReCheck As Button
End Class
