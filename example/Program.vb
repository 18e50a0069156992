' Drops a box denser than the space around it into a wall and prints where it goes, step by step.
Module Program
    Sub Main()
        Dim Box As New SELVINOR.Physics.RectangleObject
        Box.Wall = New System.Drawing.Rectangle(0, 0, 200, 100)
        Box.Size = 10 : Box.Mass = 1 : Box.Flexibility = 1 : Box.Resistance = 10
        ' Density 2 against SpaceDensity 1 makes the box heavier than its space, so with gravity
        ' down it is expected to end on the floor at Y 90, which is 100 minus Size 10.
        Box.Density = 2 : Box.SpaceDensity = 1
        Box.Gravity.Force = 10 : Box.Gravity.Direction = SELVINOR.Physics.RectangleObject.Way.down : Box.Gravity.Activate = True
        Box.Location = New System.Drawing.PointF(20, 20)
        Box.DirectionX = 12
        For Stp As Integer = 1 To 50
            Box.Calculate()
            ' Impact is read right after each Calculate, and a side with its force is printed only
            ' when that side was touched in this step.
            Dim I As SELVINOR.Physics.RectangleObject.ImpactDirection = Box.Impact
            Dim Sides As String = ""
            If I.Left Then Sides &= " left " & I.ForceLeft.ToString("0.00")
            If I.Right Then Sides &= " right " & I.ForceRight.ToString("0.00")
            If I.Up Then Sides &= " up " & I.ForceUp.ToString("0.00")
            If I.Down Then Sides &= " down " & I.ForceDown.ToString("0.00")
            System.Console.WriteLine("step " & Stp & ": location (" & Box.Location.X.ToString("0.00") & ", " & Box.Location.Y.ToString("0.00") & ")" & If(Sides = "", "", " impact" & Sides))
        Next
    End Sub
End Module
