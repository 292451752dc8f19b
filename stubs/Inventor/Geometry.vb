' Stand-in for Autodesk Inventor's transient geometry (points, vectors, matrices, boxes, curves and
' their evaluators). A plain stand-in written from the project's calls, not the real API. Lengths
' are centimetres, as in Inventor.

Public Class TransientGeometry
    Public Function CreatePoint(Optional XCoord As Double = 0, Optional YCoord As Double = 0, Optional ZCoord As Double = 0) As Point
        Return New Point With {.X = XCoord, .Y = YCoord, .Z = ZCoord}
    End Function

    Public Function CreateVector(Optional XCoord As Double = 0, Optional YCoord As Double = 0, Optional ZCoord As Double = 0) As Vector
        Return New Vector With {.X = XCoord, .Y = YCoord, .Z = ZCoord}
    End Function
End Class

Public Class Point
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Function Copy() As Point
        Return New Point With {.X = X, .Y = Y, .Z = Z}
    End Function

    Public Function VectorTo(ToPoint As Point) As Vector
        Return New Vector With {.X = ToPoint.X - X, .Y = ToPoint.Y - Y, .Z = ToPoint.Z - Z}
    End Function

    Public Function DistanceTo(ToPoint As Point) As Double
        Return VectorTo(ToPoint).Length
    End Function

    Public Sub TranslateBy(Translation As Vector)
        X += Translation.X : Y += Translation.Y : Z += Translation.Z
    End Sub

    Public Sub TransformBy(Matrix As Matrix)
        Dim c = Matrix.Apply(X, Y, Z, 1)
        X = c(0) : Y = c(1) : Z = c(2)
    End Sub

    Public Function IsEqualTo(Point As Point, Optional Tolerance As Double = 0.00000001) As Boolean
        Return DistanceTo(Point) <= Tolerance
    End Function

    ''' <summary>This point moved by distance along direction.</summary>
    Friend Function Along(direction As Vector, distance As Double) As Point
        Return New Point With {.X = X + direction.X * distance, .Y = Y + direction.Y * distance, .Z = Z + direction.Z * distance}
    End Function
End Class

''' <summary>
''' Only the coordinates are here; Inventor's Point2d also has methods such as Copy and DistanceTo,
''' which this stub lacks.
''' </summary>
Public Class Point2d
    Public Property X As Double
    Public Property Y As Double
End Class

Public Class Vector
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public ReadOnly Property Length As Double
        Get
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Get
    End Property

    Public Function Copy() As Vector
        Return New Vector With {.X = X, .Y = Y, .Z = Z}
    End Function

    Public Function DotProduct(Vector As Vector) As Double
        Return X * Vector.X + Y * Vector.Y + Z * Vector.Z
    End Function

    Public Function CrossProduct(Vector As Vector) As Vector
        Return New Vector With {.X = Y * Vector.Z - Z * Vector.Y, .Y = Z * Vector.X - X * Vector.Z, .Z = X * Vector.Y - Y * Vector.X}
    End Function

    Public Sub Normalize()
        Dim l = Length
        If l = 0 Then Throw New InvalidOperationException("A zero vector cannot be normalized.")
        ScaleBy(1 / l)
    End Sub

    Public Sub ScaleBy(Scale As Double)
        X *= Scale : Y *= Scale : Z *= Scale
    End Sub

    Public Sub TransformBy(Matrix As Matrix)
        Dim c = Matrix.Apply(X, Y, Z, 0)
        X = c(0) : Y = c(1) : Z = c(2)
    End Sub

    Public Function AsUnitVector() As UnitVector
        Dim v = Copy()
        v.Normalize()
        Return New UnitVector With {.X = v.X, .Y = v.Y, .Z = v.Z}
    End Function
End Class

Public Class UnitVector
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Function AsVector() As Vector
        Return New Vector With {.X = X, .Y = Y, .Z = Z}
    End Function
End Class

''' <summary>A 4×4 transform; the translation is in the fourth column (rows 1-3).</summary>
Public Class Matrix
    ''' <summary>
    ''' Inventor's Matrix gives its cells through a Cell(Row, Column) property counted from 1; this
    ''' stub has no such property, only this zero-based array of 16 values stored row by row.
    ''' </summary>
    Friend ReadOnly Cells(15) As Double

    Friend Sub New(cellsRowByRow As Double())
        If cellsRowByRow Is Nothing OrElse cellsRowByRow.Length <> 16 Then Throw New ArgumentException("A matrix has 16 cells.")
        Array.Copy(cellsRowByRow, Cells, 16)
    End Sub

    Public ReadOnly Property Determinant As Double
        Get
            Dim c = Cells
            Return c(0) * (c(5) * c(10) - c(6) * c(9)) - c(1) * (c(4) * c(10) - c(6) * c(8)) + c(2) * (c(4) * c(9) - c(5) * c(8))
        End Get
    End Property

    Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Double()
        Dim r(2) As Double
        For row = 0 To 2
            r(row) = Cells(4 * row) * x + Cells(4 * row + 1) * y + Cells(4 * row + 2) * z + Cells(4 * row + 3) * w
        Next
        Return r
    End Function
End Class

Public Class Box
    Public Property MinPoint As Point
    Public Property MaxPoint As Point

    Friend Function Copy() As Box
        Return New Box With {.MinPoint = MinPoint.Copy(), .MaxPoint = MaxPoint.Copy()}
    End Function

    Friend Function Volume() As Double
        Return Math.Max(0, MaxPoint.X - MinPoint.X) * Math.Max(0, MaxPoint.Y - MinPoint.Y) * Math.Max(0, MaxPoint.Z - MinPoint.Z)
    End Function

    ''' <summary>The common part of both boxes (empty boxes have Min above Max).</summary>
    Friend Function Intersect(other As Box) As Box
        Return New Box With {
            .MinPoint = New Point With {.X = Math.Max(MinPoint.X, other.MinPoint.X), .Y = Math.Max(MinPoint.Y, other.MinPoint.Y), .Z = Math.Max(MinPoint.Z, other.MinPoint.Z)},
            .MaxPoint = New Point With {.X = Math.Min(MaxPoint.X, other.MaxPoint.X), .Y = Math.Min(MaxPoint.Y, other.MaxPoint.Y), .Z = Math.Min(MaxPoint.Z, other.MaxPoint.Z)}}
    End Function

    Friend Function Union(other As Box) As Box
        Return New Box With {
            .MinPoint = New Point With {.X = Math.Min(MinPoint.X, other.MinPoint.X), .Y = Math.Min(MinPoint.Y, other.MinPoint.Y), .Z = Math.Min(MinPoint.Z, other.MinPoint.Z)},
            .MaxPoint = New Point With {.X = Math.Max(MaxPoint.X, other.MaxPoint.X), .Y = Math.Max(MaxPoint.Y, other.MaxPoint.Y), .Z = Math.Max(MaxPoint.Z, other.MaxPoint.Z)}}
    End Function
End Class

Public Class Cylinder
    Public Property BasePoint As Point
    Public Property AxisVector As UnitVector
    Public Property Radius As Double
End Class

Public Class Circle
    Public Property Center As Point
    Public Property Normal As UnitVector
    Public Property Radius As Double
End Class

''' <summary>
''' Inventor's Arc3d also carries StartAngle, SweepAngle and its start and end points; this stub
''' keeps only centre, normal and radius.
''' </summary>
Public Class Arc3d
    Public Property Center As Point
    Public Property Normal As UnitVector
    Public Property Radius As Double
End Class

''' <summary>
''' Evaluates an edge: a line runs from Start (t = 0) to End (t = 1); circles, arcs and helices
''' turn about Normal through Center from StartDirection, t being the angle in radians (a helix
''' also advances Pitch along Normal per turn, turning clockwise about Normal when Clockwise).
''' </summary>
Public Class CurveEvaluator
    Private ReadOnly e As Edge

    Friend Sub New(edge As Edge)
        e = edge
    End Sub

    Public Sub GetParamExtents(ByRef MinParam As Double, ByRef MaxParam As Double)
        MinParam = 0
        MaxParam = If(e.GeometryType = CurveTypeEnum.kLineSegmentCurve, 1.0,
                      If(e.GeometryType = CurveTypeEnum.kCircleCurve, 2 * Math.PI,
                         If(e.GeometryType = CurveTypeEnum.kHelixCurve, 2 * Math.PI * e.Turns, e.SweepAngle)))
    End Sub

    Public Sub GetStrokes(FromParam As Double, ToParam As Double, Tolerance As Double, ByRef VertexCount As Integer, ByRef VertexCoordinates As Double())
        Dim n As Integer = 2
        If e.GeometryType <> CurveTypeEnum.kLineSegmentCurve AndAlso e.Radius > Tolerance Then
            ' Chord error r·(1 − cos(dθ/2)) stays within the tolerance.
            Dim dTheta = 2 * Math.Acos(1 - Tolerance / e.Radius)
            n = CInt(Math.Min(100000, Math.Ceiling(Math.Abs(ToParam - FromParam) / dTheta))) + 1
        End If
        Dim params(n - 1) As Double
        For i = 0 To n - 1
            params(i) = FromParam + (ToParam - FromParam) * i / (n - 1)
        Next
        GetPointAtParam(params, VertexCoordinates)
        VertexCount = n
    End Sub

    Public Sub GetPointAtParam(Params As Double(), ByRef Points As Double())
        Points = Evaluate(Params, False)
    End Sub

    Public Sub GetFirstDerivatives(Params As Double(), ByRef FirstDerivatives As Double())
        FirstDerivatives = Evaluate(Params, True)
    End Sub

    Private Function Evaluate(params As Double(), derivative As Boolean) As Double()
        Dim result(3 * params.Length - 1) As Double
        For i = 0 To params.Length - 1
            Dim t = params(i)
            Dim p As Vector
            If e.GeometryType = CurveTypeEnum.kLineSegmentCurve Then
                Dim d = e.Start.VectorTo(e.End)
                If derivative Then
                    p = d
                Else
                    Dim q = e.Start.Along(d, t)
                    p = New Vector With {.X = q.X, .Y = q.Y, .Z = q.Z}
                End If
            Else
                Dim n = e.Normal.Copy() : n.Normalize()
                Dim u = e.RadialStart()
                Dim w = n.CrossProduct(u)
                Dim s = If(e.Clockwise, -1.0, 1.0)
                Dim advance = If(e.GeometryType = CurveTypeEnum.kHelixCurve, e.Pitch / (2 * Math.PI), 0.0)
                If derivative Then
                    p = Combine(n, advance, u, -e.Radius * s * Math.Sin(s * t), w, e.Radius * s * Math.Cos(s * t))
                Else
                    p = Combine(n, advance * t, u, e.Radius * Math.Cos(s * t), w, e.Radius * Math.Sin(s * t))
                    p.X += e.Center.X : p.Y += e.Center.Y : p.Z += e.Center.Z
                End If
            End If
            result(3 * i) = p.X : result(3 * i + 1) = p.Y : result(3 * i + 2) = p.Z
        Next
        Return result
    End Function

    Private Shared Function Combine(a As Vector, ka As Double, b As Vector, kb As Double, c As Vector, kc As Double) As Vector
        Return New Vector With {.X = a.X * ka + b.X * kb + c.X * kc, .Y = a.Y * ka + b.Y * kb + c.Y * kc, .Z = a.Z * ka + b.Z * kb + c.Z * kc}
    End Function
End Class
