<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmFind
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
        Me.LbFind = New System.Windows.Forms.ListBox()
        Me.BgwFind = New System.ComponentModel.BackgroundWorker()
        Me.SuspendLayout()
        '
        'LbFind
        '
        Me.LbFind.FormattingEnabled = True
        Me.LbFind.Location = New System.Drawing.Point(12, 15)
        Me.LbFind.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LbFind.Name = "LbFind"
        Me.LbFind.Size = New System.Drawing.Size(776, 524)
        Me.LbFind.TabIndex = 0
        '
        'BgwFind
        '
        Me.BgwFind.WorkerReportsProgress = True
        Me.BgwFind.WorkerSupportsCancellation = True
        '
        'FrmFind
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 562)
        Me.Controls.Add(Me.LbFind)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "FrmFind"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Find station"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LbFind As ListBox
    Friend WithEvents BgwFind As System.ComponentModel.BackgroundWorker
End Class
