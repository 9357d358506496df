' A spawn timer places the hidden picture box just off the left edge and starts the flight timer,
' which moves it right until it leaves the form or is clicked.
Namespace Moorhuhn
	Public Class MainForm

		Public Sub New()
			InitializeComponent()
		End Sub

		Public Sub TimerEntstehungTick(ByVal sender As Object, ByVal e As EventArgs)
			If pbMoorhuhn.Visible = False Then
				' Factor runs from 0.2 up to 1.0, so 0.5 gives a 110 by 75 box.
				Dim faktor As Double = Rnd()*0.8 + 0.2 ' Zufällige Grösse
				pbMoorhuhn.Width = 220*faktor
				pbMoorhuhn.Height = 150*faktor
				pbMoorhuhn.Left = -pbMoorhuhn.Width
				pbMoorhuhn.Top = Rnd() * (Height - pbMoorhuhn.Height)
				pbMoorhuhn.Visible = True
				timerFliegen.Enabled = True
			End If
		End Sub

		Public Sub TimerFliegenTick(ByVal sender As Object, ByVal e As EventArgs)
			If pbMoorhuhn.Visible = True Then
				pbMoorhuhn.Left += 2
				If pbMoorhuhn.Left > Width Then
					pbMoorhuhn.Visible = False
					timerFliegen.Enabled = False
				End If
			End If
		End Sub

		Public Sub PbMoorhuhnClick(ByVal sender As Object, ByVal e As EventArgs)
			pbMoorhuhn.Visible = False
			timerFliegen.Enabled = False
		End Sub
	End Class
End Namespace
