<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UcInfoPane
	Inherits System.Windows.Forms.UserControl

	'UserControl overrides dispose to clean up the component list.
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
		Me.lblLocation = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.LblWebUrl = New System.Windows.Forms.Label()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.LblPlayTime = New System.Windows.Forms.Label()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.LblStationType = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.LblStationName = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'lblLocation
		'
		Me.lblLocation.AutoSize = True
		Me.lblLocation.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblLocation.Location = New System.Drawing.Point(96, 236)
		Me.lblLocation.Name = "lblLocation"
		Me.lblLocation.Size = New System.Drawing.Size(44, 20)
		Me.lblLocation.TabIndex = 39
		Me.lblLocation.Text = "label"
		Me.lblLocation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.Location = New System.Drawing.Point(96, 216)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(78, 20)
		Me.Label5.TabIndex = 38
		Me.Label5.Text = "Location:"
		Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'LblWebUrl
		'
		Me.LblWebUrl.AutoSize = True
		Me.LblWebUrl.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LblWebUrl.ForeColor = System.Drawing.SystemColors.HotTrack
		Me.LblWebUrl.Location = New System.Drawing.Point(96, 196)
		Me.LblWebUrl.Name = "LblWebUrl"
		Me.LblWebUrl.Size = New System.Drawing.Size(44, 20)
		Me.LblWebUrl.TabIndex = 37
		Me.LblWebUrl.Text = "label"
		Me.LblWebUrl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.Location = New System.Drawing.Point(96, 176)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(75, 20)
		Me.Label4.TabIndex = 36
		Me.Label4.Text = "Website:"
		Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'LblPlayTime
		'
		Me.LblPlayTime.AutoSize = True
		Me.LblPlayTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LblPlayTime.Location = New System.Drawing.Point(93, 156)
		Me.LblPlayTime.Name = "LblPlayTime"
		Me.LblPlayTime.Size = New System.Drawing.Size(44, 20)
		Me.LblPlayTime.TabIndex = 35
		Me.LblPlayTime.Text = "label"
		Me.LblPlayTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.Location = New System.Drawing.Point(93, 136)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(83, 20)
		Me.Label3.TabIndex = 34
		Me.Label3.Text = "PlayTime:"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'LblStationType
		'
		Me.LblStationType.AutoSize = True
		Me.LblStationType.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LblStationType.Location = New System.Drawing.Point(93, 113)
		Me.LblStationType.Name = "LblStationType"
		Me.LblStationType.Size = New System.Drawing.Size(44, 20)
		Me.LblStationType.TabIndex = 33
		Me.LblStationType.Text = "label"
		Me.LblStationType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(93, 90)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(107, 20)
		Me.Label2.TabIndex = 32
		Me.Label2.Text = "Station Type:"
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'LblStationName
		'
		Me.LblStationName.AutoSize = True
		Me.LblStationName.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.LblStationName.Location = New System.Drawing.Point(25, 38)
		Me.LblStationName.Name = "LblStationName"
		Me.LblStationName.Size = New System.Drawing.Size(44, 20)
		Me.LblStationName.TabIndex = 31
		Me.LblStationName.Text = "label"
		Me.LblStationName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(25, 18)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(112, 20)
		Me.Label1.TabIndex = 30
		Me.Label1.Text = "Station name:"
		Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'UcInfoPane
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Controls.Add(Me.lblLocation)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.LblWebUrl)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.LblPlayTime)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.LblStationType)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.LblStationName)
		Me.Controls.Add(Me.Label1)
		Me.Name = "UcInfoPane"
		Me.Size = New System.Drawing.Size(253, 448)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lblLocation As Label
	Friend WithEvents Label5 As Label
	Friend WithEvents LblWebUrl As Label
	Friend WithEvents Label4 As Label
	Friend WithEvents LblPlayTime As Label
	Friend WithEvents Label3 As Label
	Friend WithEvents LblStationType As Label
	Friend WithEvents Label2 As Label
	Friend WithEvents LblStationName As Label
	Friend WithEvents Label1 As Label
End Class
