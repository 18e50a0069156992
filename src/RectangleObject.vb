''' <summary>
''' Simulates a square body of side Size moving inside the rectangle Wall, one step per call to
''' Calculate. Calculate turns gravity and the density contrast into an acceleration
''' (FrwrdX/FrwrdY), adds it to the velocity (DrctnX/DrctnY), moves Location, applies drag scaled by
''' Mass and Resistance, then bounces the body off each of the four sides. Per-side arrays hold
''' whether a side was touched in the last step (ImpactB), a running contact count (ImpactN) and
''' whether the body has settled there (ImpactF). The public setters and changes to Wall or Gravity
''' clear these so motion can resume, and Impact reports the contacts of the most recent step.
''' </summary>
Public Class RectangleObject
    ''' <summary>
    ''' Floor put in place of a zero Mass, Flexibility or Resistance so that dividing by these
    ''' values in Calculate does not divide by zero.
    ''' </summary>
    Const StdMin As Double = 10 ^ -7
    Public Resistance, Flexibility, Mass As Single
    ''' <summary>
    ''' D and SD back Density and SpaceDensity; LastWall holds Wall as seen at the previous
    ''' Calculate so that a side which moved can be detected.
    ''' </summary>
    Private D, SD As Single, LastWall As System.Drawing.Rectangle
    Public Wall As System.Drawing.Rectangle, Gravity As GDirection, Location As System.Drawing.PointF, Size As Single

    ''' <summary>
    ''' Drctn* is the per-step velocity added to Location; Frwrd* is the acceleration added to that
    ''' velocity each step.
    ''' </summary>
    Private DrctnX As Single, DrctnY As Single, FrwrdX As Single, FrwrdY As Single
    ''' <summary>
    ''' Flags that stop motion along an axis once the object has settled on a side. Index 0 is the
    ''' right wall, 1 left, 2 top, 3 bottom.
    ''' </summary>
    Private ImpactF(3) As Boolean
    ''' <summary>
    ''' ImpactB marks a side touched during the last step, so only the first step of a contact damps
    ''' the bounce; ImpactN counts contact per side, growing by about Flexibility per contact step,
    ''' and is compared against a threshold to decide settling.
    ''' </summary>
    Private ImpactB(3) As Boolean, ImpactN(3) As Single
    ''' <summary>
    ''' Advances the simulation by one step; meant to be called repeatedly, since all motion and
    ''' contact state carries over between calls.
    ''' </summary>
    Public Sub Calculate()
        Dim GravityPush As Single, Side As Byte
        If Mass = 0 Then Mass = StdMin
        If Flexibility = 0 Then Flexibility = StdMin
        If Resistance = 0 Then Resistance = StdMin
        If Flexibility < 0 Then Flexibility = System.Math.Abs(Flexibility)
        ' Once a side has moved, the body no longer rests on it, so that side's settled flag and
        ' contact count start over.
        If Wall.X <> LastWall.X Then ImpactF(1) = False : ImpactN(1) = 0
        If Wall.Y <> LastWall.Y Then ImpactF(2) = False : ImpactN(2) = 0
        If Wall.Bottom <> LastWall.Bottom Then ImpactF(3) = False : ImpactN(3) = 0
        If Wall.Right <> LastWall.Right Then ImpactF(0) = False : ImpactN(0) = 0
        If LastGravity.Force <> Gravity.Force Then
            For Side = 0 To ImpactF.Length - 1
                ImpactF(Side) = False : ImpactN(Side) = 0
            Next
        End If
        ' Releases the side opposite the new pull, e.g. gravity turning left frees the right side
        ' (index 0) so the body can fall away from it.
        If LastGravity.Direction <> Gravity.Direction Then
            Select Case Gravity.Direction
                Case Way.left : ImpactF(0) = False
                Case Way.right : ImpactF(1) = False
                Case Way.down : ImpactF(2) = False
                Case Way.up : ImpactF(3) = False
            End Select
        End If
        LastWall = Wall : LastGravity = Gravity

        If Gravity.Activate = True Then
            ' Buoyancy factor lies between -1 and 1: a body denser than the space is pushed with
            ' the pull, a lighter one against it. With D = 2 and SD = 1 the second formula gives 1
            ' - 0.5 = 0.5; with D = 1 and SD = 2 the first gives 0.5 - 1 = -0.5; equal densities
            ' give 0.
            GravityPush = Gravity.Force * Mass * 2 * (D / SD - 1)
            If D > SD Then GravityPush = Gravity.Force * Mass * 2 * (1 - SD / D)
            ' A GDirection left at its default has Direction 0, which matches no case here, so
            ' nothing is pushed.
            Select Case Gravity.Direction
                Case Way.down : FrwrdY += GravityPush
                Case Way.left : FrwrdX -= GravityPush
                Case Way.right : FrwrdX += GravityPush
                Case Way.up : FrwrdY -= GravityPush
            End Select
        End If

        ' Heavier bodies keep less of the acceleration: with Mass 0.1 it is halved each step
        ' before joining the velocity.
        FrwrdX /= 1 + Mass * 10 : FrwrdY /= 1 + Mass * 10
        DrctnX += FrwrdX : DrctnY += FrwrdY

        ' A settled side pins the body: velocity and acceleration on that axis are cleared while
        ' it lies beyond the side.
        If ImpactF(0) = True And Location.X > Wall.Right - Size Then DrctnX = 0 : FrwrdX = 0
        If ImpactF(1) = True And Location.X < Wall.Left Then DrctnX = 0 : FrwrdX = 0
        If ImpactF(2) = True And Location.Y < Wall.Top Then DrctnY = 0 : FrwrdY = 0
        If ImpactF(3) = True And Location.Y > Wall.Bottom - Size Then DrctnY = 0 : FrwrdY = 0

        Location.X += DrctnX
        Location.Y += DrctnY

        Dim ResistanceScale As Single
        ' Equals 1000 * Mass / |Resistance|. The divisor grows with speed, so drag is stronger
        ' when moving faster: Mass 1 and Resistance 50 give a scale of 20, and a velocity of 10 is
        ' divided by 1.05 * 1.5 = 1.575, leaving about 6.35.
        ResistanceScale = 20 * Mass / (System.Math.Abs(Resistance) / 50)
        DrctnX /= (1 + 1 / ResistanceScale) * (1 + System.Math.Abs(DrctnX) / ResistanceScale)
        DrctnY /= (1 + 1 / ResistanceScale) * (1 + System.Math.Abs(DrctnY) / ResistanceScale)

        ' Rounded positions are compared, so contact begins once the body rounds past the side.
        If CInt(Location.X) > CInt(Wall.Right - Size) Then
            If ImpactB(0) = False Then
                ' First step of a contact: reverse the velocity and damp it by Flexibility plus
                ' the contact count relative to Mass, move the body back inside by that velocity,
                ' and turn the acceleration away from the side.
                DrctnX = -System.Math.Abs(DrctnX) / ((Flexibility + ImpactN(0)) / Mass + 1)
                Location.X = Wall.Right - Size - System.Math.Abs(DrctnX)
                FrwrdX = -System.Math.Abs(FrwrdX)
                ' Settles once the count passes 1 + log10(16 * Flexibility); with Flexibility 1
                ' that is about 2.2, so a count of 3 qualifies. Flexibility at the StdMin floor
                ' never settles.
                If ImpactF(0) = False And ImpactN(0) > 1 + System.Math.Log10(Flexibility * 16) And Flexibility > 2 * StdMin Then
                    ImpactF(0) = True
                End If
            Else
                ' Continued contact only keeps the body heading away from the side, without
                ' further damping.
                DrctnX = -System.Math.Abs(DrctnX)
                Location.X = Wall.Right - Size - System.Math.Abs(DrctnX)
            End If
            ImpactB(0) = True : ImpactN(0) += System.Math.Abs(Flexibility * 10000) / 10000
            If ImpactN(0) >= Short.MaxValue Then ImpactN(0) = Short.MaxValue - 1
        Else
            ' The count survives leaving the side only while the acceleration still points toward
            ' it, so repeated bounces under gravity build up toward settling.
            ImpactB(0) = False : If ForwardX <= 0 Then ImpactN(0) = 0
        End If

        ' Left, top and bottom repeat the right-side handling, with signs and axis changed to
        ' match each side.
        If CInt(Location.X) < Wall.Left Then
            If ImpactB(1) = False Then
                DrctnX = System.Math.Abs(DrctnX) / ((Flexibility + ImpactN(1)) / Mass + 1)
                Location.X = Wall.Left + System.Math.Abs(DrctnX)
                FrwrdX = System.Math.Abs(FrwrdX)
                If ImpactF(1) = False And ImpactN(1) > 1 + System.Math.Log10(Flexibility * 16) And Flexibility > 2 * StdMin Then
                    ImpactF(1) = True
                End If
            Else
                DrctnX = System.Math.Abs(DrctnX)
                Location.X = Wall.Left + System.Math.Abs(DrctnX)
            End If
            ImpactB(1) = True : ImpactN(1) += System.Math.Abs(Flexibility * 10000) / 10000
            If ImpactN(1) >= Short.MaxValue Then ImpactN(1) = Short.MaxValue - 1
        Else
            ImpactB(1) = False : If ForwardX >= 0 Then ImpactN(1) = 0
        End If

        If CInt(Location.Y) < Wall.Top Then
            If ImpactB(2) = False Then
                DrctnY = System.Math.Abs(DrctnY) / ((Flexibility + ImpactN(2)) / Mass + 1)
                Location.Y = Wall.Top + System.Math.Abs(DrctnY)
                FrwrdY = System.Math.Abs(FrwrdY)
                If ImpactF(2) = False And ImpactN(2) > 1 + System.Math.Log10(Flexibility * 16) And Flexibility > 2 * StdMin Then
                    ImpactF(2) = True
                End If
            Else
                DrctnY = System.Math.Abs(DrctnY)
                Location.Y = Wall.Top + System.Math.Abs(DrctnY)
            End If
            ImpactB(2) = True : ImpactN(2) += System.Math.Abs(Flexibility * 10000) / 10000
            If ImpactN(2) >= Short.MaxValue Then ImpactN(2) = Short.MaxValue - 1
        Else
            ImpactB(2) = False : If ForwardY >= 0 Then ImpactN(2) = 0
        End If

        If CInt(Location.Y) > CInt(Wall.Bottom - Size) Then
            If ImpactB(3) = False Then
                DrctnY = -System.Math.Abs(DrctnY) / ((Flexibility + ImpactN(3)) / Mass + 1)
                Location.Y = Wall.Bottom - Size - System.Math.Abs(DrctnY)
                FrwrdY = -System.Math.Abs(FrwrdY)
                If ImpactF(3) = False And ImpactN(3) > 1 + System.Math.Log10(Flexibility * 16) And Flexibility > 2 * StdMin Then
                    ImpactF(3) = True
                End If
            Else
                DrctnY = -System.Math.Abs(DrctnY)
                Location.Y = Wall.Bottom - Size - System.Math.Abs(DrctnY)
            End If
            ImpactB(3) = True : ImpactN(3) += System.Math.Abs(Flexibility * 10000) / 10000
            If ImpactN(3) >= Short.MaxValue Then ImpactN(3) = Short.MaxValue - 1
        Else
            ImpactB(3) = False : If FrwrdY <= 0 Then ImpactN(3) = 0
        End If

    End Sub
    Public Enum Way As Byte : up = 1 : down = 2 : left = 3 : right = 4 : End Enum
    Public Structure ImpactDirection
        Dim Left As Boolean, Right As Boolean, Down As Boolean, Up As Boolean
        Dim ForceLeft As Single, ForceRight As Single, ForceDown As Single, ForceUp As Single
    End Structure
    ''' <summary>
    ''' Reports the sides touched in the last Calculate step, using the post-bounce speed along that
    ''' axis as the force.
    ''' </summary>
    Public ReadOnly Property Impact() As ImpactDirection
        Get
            Dim I As ImpactDirection
            If ImpactB(0) = True Then I.Right = True : I.ForceRight = System.Math.Abs(DrctnX)
            If ImpactB(1) = True Then I.Left = True : I.ForceLeft = System.Math.Abs(DrctnX)
            If ImpactB(2) = True Then I.Up = True : I.ForceUp = System.Math.Abs(DrctnY)
            If ImpactB(3) = True Then I.Down = True : I.ForceDown = System.Math.Abs(DrctnY)
            Return I
        End Get
    End Property
    ''' <summary>
    ''' Gravity setting read by Calculate: Force scales the push and Activate switches it on.
    ''' </summary>
    Public Structure GDirection
        Public Force As Single
        Public Property Direction() As Way
            Get
                Return D
            End Get
            Set(ByVal value As Way)
                D = value
            End Set
        End Property
        ''' <summary>
        ''' This D is the structure's own direction field, separate from the class's density D.
        ''' </summary>
        Private D As Way
        Public Activate As Boolean
    End Structure
    ''' <summary>
    ''' Gravity as of the previous Calculate, compared to detect a change of force or direction.
    ''' </summary>
    Private LastGravity As GDirection
    ''' <summary>
    ''' Stored as an absolute value; changing it releases every settled side because the buoyancy
    ''' push changes. SpaceDensity follows the same rules.
    ''' </summary>
    Public Property Density() As Single
        Get
            Return D
        End Get
        Set(ByVal value As Single)
            D = System.Math.Abs(value)
            For I As Byte = 0 To ImpactF.Length - 1
                ImpactF(I) = False
            Next
        End Set
    End Property
    Public Property SpaceDensity() As Single
        Get
            Return SD
        End Get
        Set(ByVal value As Single)
            SD = System.Math.Abs(value)
            For I As Byte = 0 To ImpactF.Length - 1
                ImpactF(I) = False
            Next
        End Set
    End Property
    ''' <summary>
    ''' Setting an acceleration releases the horizontal sides so the new push can move the body.
    ''' </summary>
    Public Property ForwardX() As Single
        Get
            Return FrwrdX
        End Get
        Set(ByVal value As Single)
            FrwrdX = value
            ImpactF(0) = False : ImpactF(1) = False
        End Set
    End Property
    Public Property ForwardY() As Single
        Get
            Return FrwrdY
        End Get
        Set(ByVal value As Single)
            FrwrdY = value
            ImpactF(2) = False : ImpactF(3) = False
        End Set
    End Property
    ''' <summary>
    ''' Setting a velocity also clears the horizontal contact counts, so the next bounces are damped
    ''' as fresh contacts.
    ''' </summary>
    Public Property DirectionX() As Single
        Get
            Return DrctnX
        End Get
        Set(ByVal value As Single)
            DrctnX = value
            ImpactN(0) = 0 : ImpactN(1) = 0
            ImpactF(0) = False : ImpactF(1) = False
        End Set
    End Property
    Public Property DirectionY() As Single
        Get
            Return DrctnY
        End Get
        Set(ByVal value As Single)
            DrctnY = value
            ImpactN(2) = 0 : ImpactN(3) = 0
            ImpactF(2) = False : ImpactF(3) = False
        End Set
    End Property

End Class
