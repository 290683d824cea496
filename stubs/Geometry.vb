' Stands in for AutoCAD's API (Autodesk.AutoCAD.Geometry) so that this library runs without AutoCAD.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me, 1)
        End Function

        Public Function ToArray() As Double()
            Return {X, Y, Z}
        End Function

        ''' <summary>
        ''' Gives x,y,z with no brackets in the invariant culture; AutoCAD's Point3d.ToString puts
        ''' the coordinates in parentheses.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>An affine transform: rows of the linear part, the displacement in the fourth column.</summary>
    Public Structure Matrix3d
        Private ReadOnly e As Double()

        Private Sub New(values As Double())
            e = values
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0})
            End Get
        End Property

        Public Shared Function Displacement(offset As Point3d) As Matrix3d
            Return New Matrix3d({1, 0, 0, offset.X, 0, 1, 0, offset.Y, 0, 0, 1, offset.Z})
        End Function

        ''' <summary>A rotation about the Z axis through center.</summary>
        Public Shared Function Rotation(angle As Double, center As Point3d) As Matrix3d
            Dim c = Math.Cos(angle), s = Math.Sin(angle)
            Return AboutCenter(New Matrix3d({c, -s, 0, 0, s, c, 0, 0, 0, 0, 1, 0}), center)
        End Function

        Public Shared Function Scaling(factor As Double, center As Point3d) As Matrix3d
            Return AboutCenter(Scaling(New Scale3d(factor, factor, factor)), center)
        End Function

        Friend Shared Function Scaling(s As Scale3d) As Matrix3d
            Return New Matrix3d({s.X, 0, 0, 0, 0, s.Y, 0, 0, 0, 0, s.Z, 0})
        End Function

        Private Shared Function AboutCenter(m As Matrix3d, center As Point3d) As Matrix3d
            Return Displacement(center) * m * Displacement(New Point3d(-center.X, -center.Y, -center.Z))
        End Function

        ''' <summary>a * b applies b first, then a.</summary>
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(11) As Double
            For i = 0 To 2
                For j = 0 To 3
                    r(i * 4 + j) = a.e(i * 4) * b.e(j) + a.e(i * 4 + 1) * b.e(4 + j) + a.e(i * 4 + 2) * b.e(8 + j) + If(j = 3, a.e(i * 4 + 3), 0)
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        ''' <summary>
        ''' AutoCAD gives the inverse from a method, Inverse(); here it is a property.
        ''' </summary>
        Public ReadOnly Property Inverse As Matrix3d
            Get
                Dim a = e(0), b = e(1), c = e(2), d = e(4), f = e(5), g = e(6), h = e(8), k = e(9), l = e(10)
                Dim det = a * (f * l - g * k) - b * (d * l - g * h) + c * (d * k - f * h)
                Dim m = New Matrix3d({(f * l - g * k) / det, (c * k - b * l) / det, (b * g - c * f) / det, 0,
                                      (g * h - d * l) / det, (a * l - c * h) / det, (c * d - a * g) / det, 0,
                                      (d * k - f * h) / det, (b * h - a * k) / det, (a * f - b * d) / det, 0})
                Return m * Displacement(New Point3d(-e(3), -e(7), -e(11)))
            End Get
        End Property

        ''' <summary>w = 1 maps a point, w = 0 a direction.</summary>
        Friend Function Apply(p As Point3d, w As Double) As Point3d
            Return New Point3d(e(0) * p.X + e(1) * p.Y + e(2) * p.Z + w * e(3),
                               e(4) * p.X + e(5) * p.Y + e(6) * p.Z + w * e(7),
                               e(8) * p.X + e(9) * p.Y + e(10) * p.Z + w * e(11))
        End Function
    End Structure

End Namespace
