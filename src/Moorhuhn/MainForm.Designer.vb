Namespace Moorhuhn
	Partial Class MainForm
		Inherits System.Windows.Forms.Form

		''' <summary>
		''' Designer variable used to keep track of non-visual components.
		''' </summary>
		Private components As System.ComponentModel.IContainer

		Private timerEntstehung As System.Windows.Forms.Timer
		Private timerFliegen As System.Windows.Forms.Timer
		Private pbMoorhuhn As System.Windows.Forms.PictureBox
		''' <summary>
		''' Disposes resources used by the form.
		''' </summary>
		''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		Protected Overrides Sub Dispose(disposing As Boolean)
			If disposing Then
				If components IsNot Nothing Then
					components.Dispose()
				End If
			End If
			MyBase.Dispose(disposing)
		End Sub

		''' <summary>
		''' This method is required for Windows Forms designer support.
		''' Do not change the method contents inside the source code editor. The Forms designer might
		''' not be able to load this method if it was changed manually.
		''' </summary>
		Private Sub InitializeComponent()
			Me.components = New System.ComponentModel.Container()
			Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
			Me.pbMoorhuhn = New System.Windows.Forms.PictureBox()
			Me.timerFliegen = New System.Windows.Forms.Timer(Me.components)
			Me.timerEntstehung = New System.Windows.Forms.Timer(Me.components)
			CType(Me.pbMoorhuhn, System.ComponentModel.ISupportInitialize).BeginInit
			Me.SuspendLayout
			'
			'pbMoorhuhn
			'
			Me.pbMoorhuhn.Image = CType(resources.GetObject("pbMoorhuhn.Image"),System.Drawing.Image)
			Me.pbMoorhuhn.Location = New System.Drawing.Point(87, 76)
			Me.pbMoorhuhn.Name = "pbMoorhuhn"
			Me.pbMoorhuhn.Size = New System.Drawing.Size(220, 150)
			Me.pbMoorhuhn.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
			Me.pbMoorhuhn.TabIndex = 0
			Me.pbMoorhuhn.TabStop = false
			Me.pbMoorhuhn.Visible = false
			AddHandler Me.pbMoorhuhn.Click, AddressOf Me.PbMoorhuhnClick
			'
			'timerFliegen
			'
			Me.timerFliegen.Interval = 10
			AddHandler Me.timerFliegen.Tick, AddressOf Me.TimerFliegenTick
			'
			'timerEntstehung
			'
			Me.timerEntstehung.Enabled = true
			Me.timerEntstehung.Interval = 1000
			AddHandler Me.timerEntstehung.Tick, AddressOf Me.TimerEntstehungTick
			'
			'MainForm
			'
			Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
			Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
			Me.ClientSize = New System.Drawing.Size(397, 311)
			Me.Controls.Add(Me.pbMoorhuhn)
			Me.Name = "MainForm"
			Me.Text = "Moorhuhn"
			CType(Me.pbMoorhuhn,System.ComponentModel.ISupportInitialize).EndInit
			Me.ResumeLayout(false)
		End Sub
	End Class
End Namespace
