Public Class Calculation2DTests
    Private ReadOnly Cal As New Calculation2D

    <Fact>
    Public Sub SegAngleIsClockwise()
        Assert.Equal(Math.PI / 2, Cal.SegAngle(0, 0, 1, 0, 0, 0, 0, -1), 9)
    End Sub
End Class
