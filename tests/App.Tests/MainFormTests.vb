' Tests the game form by reaching its private controls through reflection: Field reads a
' non-public instance field, and Raise calls a control's protected On method so that the form's
' own handlers run. One test builds the main form through the application's startup method, one
' follows a bird through spawn, flight and exit, and one shoots it. Each timer tick is raised by
' hand.
Imports System.Reflection
Imports System.Windows.Forms
Imports Moorhuhn
Imports Xunit

Public Class MainFormTests

    Private Shared Function Field(Of T)(owner As Object, name As String) As T
        ' If no field has this name, GetField returns Nothing and GetValue throws a
        ' NullReferenceException instead of failing an assertion.
        Return CType(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    ' Raises an event the way the control itself does, so the designer's wiring is part of the test.
    Private Shared Sub Raise(control As Object, method As String)
        control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, New Object() {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub StartOpensMainForm()
        Dim app As Object = Activator.CreateInstance(Type.GetType("My.MyApplication, App"))
        ' OnCreateMainForm is what assigns MainForm, so the property read on the next line depends
        ' on this call.
        app.GetType().GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim form As Form = CType(app.GetType().GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), Form)
        Assert.IsType(Of MainForm)(form)
        form.Show()
        Assert.True(form.Visible)
        form.Close()
    End Sub

    <Fact>
    Public Sub BirdFliesInAndLeavesOnTheRight()
        Using form As New MainForm()
            form.Show()
            Dim bird As PictureBox = Field(Of PictureBox)(form, "pbMoorhuhn")
            Dim spawn As Timer = Field(Of Timer)(form, "timerEntstehung")
            Dim fly As Timer = Field(Of Timer)(form, "timerFliegen")

            Raise(spawn, "OnTick")
            Assert.True(bird.Visible)
            Assert.True(fly.Enabled)
            Assert.InRange(bird.Width, 44, 220)
            Assert.InRange(bird.Height, 30, 150)
            ' A new bird starts just outside the left edge, with its right side at x = 0.
            Assert.Equal(-bird.Width, bird.Left)
            Assert.InRange(bird.Top, 0, form.Height - bird.Height)

            Dim size As Drawing.Size = bird.Size
            ' A spawn tick while a bird is visible keeps its size and position.
            Raise(spawn, "OnTick")
            Assert.Equal(size, bird.Size)
            Assert.Equal(-bird.Width, bird.Left)

            Raise(fly, "OnTick")
            ' One flight tick moves the bird 2 pixels right. For a width of 100, Left goes from
            ' -100 to -98.
            Assert.Equal(2 - bird.Width, bird.Left)

            ' One pixel before the right edge, the next step carries the bird past it, which hides
            ' it and stops flight.
            bird.Left = form.Width - 1
            Raise(fly, "OnTick")
            Assert.False(bird.Visible)
            Assert.False(fly.Enabled)

            Raise(spawn, "OnTick")
            Assert.True(bird.Visible)
            Assert.Equal(-bird.Width, bird.Left)

            ' Many birds reach both ends of the size range and never pass them.
            Dim smallest As Integer = 220, largest As Integer = 0
            For i As Integer = 1 To 200
                ' Hiding the bird makes every tick spawn a fresh size.
                bird.Visible = False
                Raise(spawn, "OnTick")
                smallest = Math.Min(smallest, bird.Width)
                largest = Math.Max(largest, bird.Width)
            Next
            Assert.InRange(smallest, 44, 60)
            Assert.InRange(largest, 200, 220)
        End Using
    End Sub

    <Fact>
    Public Sub ClickShootsTheBird()
        Using form As New MainForm()
            form.Show()
            Dim bird As PictureBox = Field(Of PictureBox)(form, "pbMoorhuhn")
            Raise(Field(Of Timer)(form, "timerEntstehung"), "OnTick")
            ' A click hides the bird and stops its flight timer.
            Raise(bird, "OnClick")
            Assert.False(bird.Visible)
            Assert.False(Field(Of Timer)(form, "timerFliegen").Enabled)
        End Using
    End Sub
End Class
