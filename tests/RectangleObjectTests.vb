''' <summary>
''' Checks the RectangleObject simulation with xUnit facts and theories. Each test builds a box,
''' runs Calculate a set number of times, then asserts on its location, speeds and impact flags.
''' NewBox gives every test the same box, Fall switches on gravity of force 10 in a chosen way, and
''' Run steps one or more boxes together. The expected numbers come from that shared box inside a
''' 200 by 100 wall, so changing NewBox's values shifts every expectation.
''' </summary>
Public Class RectangleObjectTests

    ' The box every test starts from: Wall (0,0,200,100), Size 10, Mass 1, Flexibility 1, Resistance 10,
    ' Density 2, SpaceDensity 1.
    Private Shared Function NewBox(X As Single, Y As Single) As RectangleObject
        Dim Box As New RectangleObject
        Box.Wall = New System.Drawing.Rectangle(0, 0, 200, 100)
        Box.Size = 10 : Box.Mass = 1 : Box.Flexibility = 1 : Box.Resistance = 10
        Box.Density = 2 : Box.SpaceDensity = 1
        Box.Location = New System.Drawing.PointF(X, Y)
        Return Box
    End Function

    Private Shared Sub Fall(Box As RectangleObject, Direction As RectangleObject.Way)
        Box.Gravity.Force = 10 : Box.Gravity.Direction = Direction : Box.Gravity.Activate = True
    End Sub

    ''' <summary>
    ''' Each step calls Calculate on every box in turn before the next step starts, so several boxes
    ''' advance in lockstep; with zero Steps nothing runs.
    ''' </summary>
    Private Shared Sub Run(Steps As Integer, ParamArray Boxes() As RectangleObject)
        For S As Integer = 1 To Steps
            For Each Box As RectangleObject In Boxes
                Box.Calculate()
            Next
        Next
    End Sub

    <Fact>
    Public Sub SpeedMovesAndResistanceSlows()
        Dim Box As RectangleObject = NewBox(50, 30)
        ' With a speed of 10 alone, one step is expected to move the box the full 10, from 50 to
        ' 60, and leave the speed at about 9.0009, while Y stays unchanged.
        Box.DirectionX = 10
        Box.Calculate()
        Assert.Equal(60, Box.Location.X, 3)
        Assert.Equal(9.0009, Box.DirectionX, 3)
        Assert.Equal(30, Box.Location.Y)
    End Sub

    <Fact>
    Public Sub PushAddsToSpeedAndDecaysByMass()
        Dim Box As RectangleObject = NewBox(50, 30)
        ' A push of 11 is expected to drop to 1 in one step and move the box by that 1, from 50 to
        ' 51, then fall to 1/11, so each step divides it by 11 at Mass 1; at Mass 0.1 a push of 10
        ' only halves to 5.
        Box.ForwardX = 11
        Box.Calculate()
        Assert.Equal(1, Box.ForwardX, 4)
        Assert.Equal(51, Box.Location.X, 4)
        Box.Calculate()
        Assert.Equal(1 / 11, Box.ForwardX, 4)
        Box.Mass = 0.1
        Box.ForwardY = 10
        Box.Calculate()
        Assert.Equal(5, Box.ForwardY, 4)
    End Sub

    ' The first contact halves the speed (Flexibility 1, Mass 1) and puts the box back inside.
    <Theory>
    <InlineData(185, 50, 10, 0, 185.5, 50, -4.5, 0)>
    <InlineData(5, 50, -10, 0, 4.5, 50, 4.5, 0)>
    <InlineData(100, 5, 0, -10, 100, 4.5, 0, 4.5)>
    <InlineData(100, 85, 0, 10, 100, 85.5, 0, -4.5)>
    Public Sub BounceTurnsAwayAndStaysInside(X As Single, Y As Single, SpeedX As Single, SpeedY As Single,
                                             EndX As Single, EndY As Single, EndSpeedX As Single, EndSpeedY As Single)
        ' Each row starts 5 units short of one wall and moves 10 toward it; the box ends half a
        ' unit closer to that wall, with the speed reversed at 4.5.
        Dim Box As RectangleObject = NewBox(X, Y)
        Box.DirectionX = SpeedX : Box.DirectionY = SpeedY
        Box.Calculate()
        Assert.Equal(EndX, Box.Location.X, 2)
        Assert.Equal(EndY, Box.Location.Y, 2)
        Assert.Equal(EndSpeedX, Box.DirectionX, 2)
        Assert.Equal(EndSpeedY, Box.DirectionY, 2)
    End Sub

    <Theory>
    <InlineData(2, RectangleObject.Way.down, 50, 90)>
    <InlineData(2, RectangleObject.Way.up, 50, 0)>
    <InlineData(2, RectangleObject.Way.left, 0, 30)>
    <InlineData(2, RectangleObject.Way.right, 190, 30)>
    <InlineData(0.5, RectangleObject.Way.down, 50, 0)>
    <InlineData(1, RectangleObject.Way.down, 50, 30)>
    <InlineData(2, CType(0, RectangleObject.Way), 50, 30)>
    Public Sub GravityWithBuoyancyTakesTheBoxToItsSideAndSettles(Density As Single, Direction As RectangleObject.Way, EndX As Single, EndY As Single)
        ' Density 2 rows end at the side named by the Way, at 0 or at the wall size minus 10 (90
        ' or 190). Density 0.5 ends at the opposite side, and Density 1 or Way value 0 stays at
        ' (50,30). Speeds must be exactly zero.
        Dim Box As RectangleObject = NewBox(50, 30)
        Box.Density = Density
        Fall(Box, Direction)
        Run(200, Box)
        Assert.InRange(Box.Location.X, EndX - 1, EndX + 1)
        Assert.InRange(Box.Location.Y, EndY - 1, EndY + 1)
        Assert.Equal(0, Box.DirectionX)
        Assert.Equal(0, Box.DirectionY)
    End Sub

    ' The settle checks use the wall's Right and Bottom, so a wall away from (0,0) settles the box
    ' too; one box settled on the floor does not stop another in mid-air, nor does a speed given
    ' to the other free it.
    <Fact>
    Public Sub SettlesOnTheSidesOfAWallAwayFromTheOrigin()
        Dim Box As RectangleObject = NewBox(50, 30)
        ' This wall spans -50 to 150 across, so the box resting on its right side sits at X 140.
        Box.Wall = New System.Drawing.Rectangle(-50, -20, 200, 100)
        Fall(Box, RectangleObject.Way.right)
        Run(200, Box)
        Assert.InRange(Box.Location.X, 139, 141)
        Assert.Equal(0, Box.DirectionX)
        ' With the wall at (50,20) the floor is at 120, so both boxes, starting at Y 90 and Y 30,
        ' should rest at Y 110.
        Dim First As RectangleObject = NewBox(100, 90), Second As RectangleObject = NewBox(150, 30)
        First.Wall = New System.Drawing.Rectangle(50, 20, 200, 100) : Second.Wall = First.Wall
        Fall(First, RectangleObject.Way.down) : Fall(Second, RectangleObject.Way.down)
        Run(200, First, Second)
        Assert.InRange(First.Location.Y, 109, 111)
        Assert.InRange(Second.Location.Y, 109, 111)
        Dim Settled As Single = First.Location.Y
        Second.DirectionY = -5
        Run(1, First)
        Assert.Equal(Settled, First.Location.Y)
    End Sub

    <Fact>
    Public Sub ImpactReportsTheSidesTouchedAndTheSpeedIntoThem()
        ' Moving 10 on both axes from (185,85) reaches the bottom-right corner. Right and Down are
        ' both set, each at the 4.5 bounced speed, and the next step reports no sides.
        Dim Box As RectangleObject = NewBox(185, 85)
        Box.DirectionX = 10 : Box.DirectionY = 10
        Box.Calculate()
        Dim I As RectangleObject.ImpactDirection = Box.Impact
        Assert.True(I.Right And I.Down)
        Assert.False(I.Left Or I.Up)
        Assert.Equal(4.5, I.ForceRight, 2)
        Assert.Equal(4.5, I.ForceDown, 2)
        Box.Calculate()
        I = Box.Impact
        Assert.False(I.Right Or I.Down Or I.Left Or I.Up)
    End Sub

    <Theory>
    <InlineData("Wall")>
    <InlineData("Force")>
    <InlineData("Direction")>
    <InlineData("Density")>
    <InlineData("SpaceDensity")>
    <InlineData("DirectionY")>
    <InlineData("ForwardY")>
    Public Sub ChangesFreeASettledBox(Change As String)
        ' The extra Calculate before the change shows the box is settled, so any move afterwards
        ' comes from that one setting.
        Dim Box As RectangleObject = NewBox(50, 30)
        Fall(Box, RectangleObject.Way.down)
        Run(200, Box)
        Dim Settled As Single = Box.Location.Y
        Box.Calculate()
        Assert.Equal(Settled, Box.Location.Y)
        ' Each case changes one input: a taller wall, stronger or reversed gravity, a density
        ' below the space's, a denser space, or an upward speed or push.
        Select Case Change
            Case "Wall" : Box.Wall = New System.Drawing.Rectangle(0, 0, 200, 150)
            Case "Force" : Box.Gravity.Force = 20
            Case "Direction" : Box.Gravity.Direction = RectangleObject.Way.up
            Case "Density" : Box.Density = 0.5
            Case "SpaceDensity" : Box.SpaceDensity = 4
            Case "DirectionY" : Box.DirectionY = -5
            Case "ForwardY" : Box.ForwardY = -20
        End Select
        Box.Calculate()
        Assert.NotEqual(Settled, Box.Location.Y)
    End Sub

    ' A zero Mass, Flexibility or Resistance becomes 1e-7 and a negative Flexibility is made
    ' positive, so the divisions and the logarithm in Calculate stay finite.
    <Fact>
    Public Sub ZeroAndNegativeParametersAreReplaced()
        Dim Box As RectangleObject = NewBox(50, 30)
        Box.Mass = 0 : Box.Resistance = 0 : Box.Flexibility = 0
        Box.DirectionX = 10
        ' Even with Resistance near zero, one step still moves the box from 50 to 60, and the
        ' replaced values are read only after Calculate has run.
        Box.Calculate()
        Assert.Equal(CSng(10 ^ -7), Box.Mass)
        Assert.Equal(CSng(10 ^ -7), Box.Resistance)
        Assert.Equal(CSng(10 ^ -7), Box.Flexibility)
        Assert.Equal(60, Box.Location.X, 3)
        Box.Flexibility = -0.5
        Box.Calculate()
        Assert.Equal(0.5F, Box.Flexibility)
    End Sub
End Class
