' Stand-in of Rhino's SDK (RhinoCommon): points, vectors, transforms, boxes and simple geometry (lines, polylines, planar faces, polyhedra, extrusions) with exact mass properties.
Imports System.Globalization

Namespace Rhino.Geometry

    ''' <summary>A point. X, Y and Z are its only public read/write properties (it is serialised as {"X":..,"Y":..,"Z":..}).</summary>
    Public Structure Point3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property Unset As Point3d
            Get
                Return New Point3d(-1.23432101234321E+308, -1.23432101234321E+308, -1.23432101234321E+308)
            End Get
        End Property

        ''' <summary>Applies the 4x4 transform to the point (homogeneous, divided by w).</summary>
        Public Sub Transform(xform As Transform)
            Dim px = X, py = Y, pz = Z
            Dim w = xform(3, 0) * px + xform(3, 1) * py + xform(3, 2) * pz + xform(3, 3)
            If w = 0 Then w = 1
            X = (xform(0, 0) * px + xform(0, 1) * py + xform(0, 2) * pz + xform(0, 3)) / w
            Y = (xform(1, 0) * px + xform(1, 1) * py + xform(1, 2) * pz + xform(1, 3)) / w
            Z = (xform(2, 0) * px + xform(2, 1) * py + xform(2, 2) * pz + xform(2, 3)) / w
        End Sub

        Public Function DistanceTo(other As Point3d) As Double
            Return (other - Me).Length
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(",", X.ToString(CultureInfo.InvariantCulture), Y.ToString(CultureInfo.InvariantCulture), Z.ToString(CultureInfo.InvariantCulture))
        End Function

        Public Shared Operator +(a As Point3d, b As Point3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator +(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Vector3d) As Point3d
            Return New Point3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Point3d, t As Double) As Point3d
            Return New Point3d(a.X * t, a.Y * t, a.Z * t)
        End Operator
        Public Shared Operator *(t As Double, a As Point3d) As Point3d
            Return a * t
        End Operator
        Public Shared Operator /(a As Point3d, t As Double) As Point3d
            Return New Point3d(a.X / t, a.Y / t, a.Z / t)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Vector3d
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        ''' <summary>Makes the vector one unit long; False (unchanged) for a zero vector.</summary>
        Public Function Unitize() As Boolean
            Dim l = Length
            If l = 0 OrElse Double.IsNaN(l) OrElse Double.IsInfinity(l) Then Return False
            X /= l : Y /= l : Z /= l
            Return True
        End Function

        Public Shared Function CrossProduct(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, t As Double) As Vector3d
            Return New Vector3d(a.X * t, a.Y * t, a.Z * t)
        End Operator
        Public Shared Operator *(t As Double, a As Vector3d) As Vector3d
            Return a * t
        End Operator
        Public Shared Operator /(a As Vector3d, t As Double) As Vector3d
            Return New Vector3d(a.X / t, a.Y / t, a.Z / t)
        End Operator
        ''' <summary>Dot product.</summary>
        Public Shared Operator *(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Operator
    End Structure

    ''' <summary>A 4x4 matrix acting on points as columns (x, y, z, 1). The default value is the zero matrix.</summary>
    Public Structure Transform
        Private m As Double() ' row-major, 16 values; replaced (never changed in place) so copies stay apart

        ''' <summary>
        ''' Row and column are not checked one by one: (0, 4) reaches the (1, 0) cell, and any pair
        ''' reads 0 while the matrix is still the zero default. RhinoCommon instead throws
        ''' IndexOutOfRangeException when a row or column is outside 0 to 3.
        ''' </summary>
        Default Public Property Item(row As Integer, column As Integer) As Double
            Get
                Return If(m Is Nothing, 0, m(row * 4 + column))
            End Get
            Set(value As Double)
                Dim a(15) As Double
                If m IsNot Nothing Then Array.Copy(m, a, 16)
                a(row * 4 + column) = value
                m = a
            End Set
        End Property

        Private Shared Function FromRows(ParamArray values As Double()) As Transform
            Return New Transform With {.m = values}
        End Function

        Public Shared ReadOnly Property Identity As Transform
            Get
                Return FromRows(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
            End Get
        End Property

        Public Shared Function Translation(motion As Vector3d) As Transform
            Return Translation(motion.X, motion.Y, motion.Z)
        End Function

        Public Shared Function Translation(dx As Double, dy As Double, dz As Double) As Transform
            Return FromRows(1, 0, 0, dx, 0, 1, 0, dy, 0, 0, 1, dz, 0, 0, 0, 1)
        End Function

        ''' <summary>Rotation by angleRadians (right hand) about the axis through center.</summary>
        Public Shared Function Rotation(angleRadians As Double, rotationAxis As Vector3d, rotationCenter As Point3d) As Transform
            Dim u = rotationAxis
            If Not u.Unitize() Then Return Identity
            Dim c = Math.Cos(angleRadians), s = Math.Sin(angleRadians)
            If Math.Abs(c) < 1.0E-15 Then c = 0
            If Math.Abs(s) < 1.0E-15 Then s = 0
            Dim t = 1 - c
            Dim r = FromRows(t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                             t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                             t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
                             0, 0, 0, 1)
            Dim moved = rotationCenter
            moved.Transform(r)
            Return Translation(rotationCenter - moved) * r
        End Function

        ''' <summary>Composition: (a * b) applies b first, then a.</summary>
        Public Shared Operator *(a As Transform, b As Transform) As Transform
            Dim p(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3
                        p(i * 4 + j) += a(i, k) * b(k, j)
                    Next
                Next
            Next
            Return FromRows(p)
        End Operator

        ''' <summary>Gauss-Jordan inverse; False (inverse left unchanged) when the matrix is singular.</summary>
        Public Function TryGetInverse(ByRef inverse As Transform) As Boolean
            Dim a(3, 7) As Double, big As Double = 0
            For r = 0 To 3
                For c = 0 To 3
                    a(r, c) = Item(r, c)
                    big = Math.Max(big, Math.Abs(a(r, c)))
                Next
                a(r, r + 4) = 1
            Next
            If big = 0 Then Return False
            For col = 0 To 3
                Dim p = col
                For r = col + 1 To 3
                    If Math.Abs(a(r, col)) > Math.Abs(a(p, col)) Then p = r
                Next
                If Math.Abs(a(p, col)) <= big * 1.0E-14 Then Return False
                For c = 0 To 7
                    Dim tmp = a(col, c) : a(col, c) = a(p, c) : a(p, c) = tmp
                Next
                Dim pivot = a(col, col)
                For c = 0 To 7
                    a(col, c) /= pivot
                Next
                For r = 0 To 3
                    If r <> col AndAlso a(r, col) <> 0 Then
                        Dim f = a(r, col)
                        For c = 0 To 7
                            a(r, c) -= f * a(col, c)
                        Next
                    End If
                Next
            Next
            Dim v(15) As Double
            For r = 0 To 3
                For c = 0 To 3
                    v(r * 4 + c) = a(r, c + 4)
                Next
            Next
            inverse = FromRows(v)
            Return True
        End Function
    End Structure

    Public Structure BoundingBox
        Public Property Min As Point3d
        Public Property Max As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            Me.Min = min : Me.Max = max
        End Sub

        ''' <summary>The smallest box holding the points (Empty when there are none).</summary>
        Public Sub New(points As IEnumerable(Of Point3d))
            Min = Empty.Min : Max = Empty.Max
            For Each p In points
                Grow(p)
            Next
        End Sub

        Private Sub Grow(p As Point3d)
            If Not IsValid Then
                Min = p : Max = p
            Else
                Min = New Point3d(Math.Min(Min.X, p.X), Math.Min(Min.Y, p.Y), Math.Min(Min.Z, p.Z))
                Max = New Point3d(Math.Max(Max.X, p.X), Math.Max(Max.Y, p.Y), Math.Max(Max.Z, p.Z))
            End If
        End Sub

        Public Shared ReadOnly Property Empty As BoundingBox
            Get
                Return New BoundingBox(New Point3d(1, 0, 0), New Point3d(-1, 0, 0))
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Min.X <= Max.X AndAlso Min.Y <= Max.Y AndAlso Min.Z <= Max.Z AndAlso
                    Min <> Point3d.Unset AndAlso Max <> Point3d.Unset
            End Get
        End Property

        Public ReadOnly Property Center As Point3d
            Get
                Return (Min + Max) / 2
            End Get
        End Property

        ''' <summary>Rhino's corner order: the four corners at Min.Z counter-clockwise from Min, then the same four at Max.Z.</summary>
        Public Function GetCorners() As Point3d()
            Return {New Point3d(Min.X, Min.Y, Min.Z), New Point3d(Max.X, Min.Y, Min.Z), New Point3d(Max.X, Max.Y, Min.Z), New Point3d(Min.X, Max.Y, Min.Z),
                    New Point3d(Min.X, Min.Y, Max.Z), New Point3d(Max.X, Min.Y, Max.Z), New Point3d(Max.X, Max.Y, Max.Z), New Point3d(Min.X, Max.Y, Max.Z)}
        End Function

        ''' <summary>Grows this box to hold the other one; invalid boxes add nothing.</summary>
        Public Sub Union(other As BoundingBox)
            If Not other.IsValid Then Return
            Grow(other.Min)
            Grow(other.Max)
        End Sub

        ''' <summary>Becomes the box of its eight transformed corners.</summary>
        Public Function Transform(xform As Transform) As Boolean
            If Not IsValid Then Return False
            Dim corners = GetCorners()
            Min = Empty.Min : Max = Empty.Max
            For Each p In corners
                p.Transform(xform)
                Grow(p)
            Next
            Return True
        End Function
    End Structure

    ''' <summary>Stands for a sub-object of a geometry; the stand-in has none, so it carries no data.</summary>
    Public Structure ComponentIndex
        Private ReadOnly _index As Integer
    End Structure

    Public MustInherit Class GeometryBase
        Public MustOverride Function GetBoundingBox(accurate As Boolean) As BoundingBox
        Public MustOverride ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
        Public MustOverride Function Duplicate() As GeometryBase
        Public MustOverride Function Transform(xform As Transform) As Boolean
    End Class

    Public Class Point
        Inherits GeometryBase

        Public Property Location As Point3d

        Public Sub New(location As Point3d)
            Me.Location = location
        End Sub

        Public Overrides ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
            Get
                Return Rhino.DocObjects.ObjectType.Point
            End Get
        End Property

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Location, Location)
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Return New Point(Location)
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Dim p = Location
            p.Transform(xform)
            Location = p
            Return True
        End Function
    End Class

    ''' <summary>A polyline curve (a line has two vertices).</summary>
    Public MustInherit Class Curve
        Inherits GeometryBase

        ''' <summary>The polyline vertices; a closed curve repeats its first vertex at the end.</summary>
        Friend Vertices As Point3d()

        Public Overrides ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
            Get
                Return Rhino.DocObjects.ObjectType.Curve
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Vertices.Length > 2 AndAlso Vertices(0) = Vertices(Vertices.Length - 1)
            End Get
        End Property

        Public ReadOnly Property PointAtStart As Point3d
            Get
                Return Vertices(0)
            End Get
        End Property

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Vertices)
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Dim c = DirectCast(MemberwiseClone(), Curve)
            c.Vertices = CType(Vertices.Clone(), Point3d())
            Return c
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            For i = 0 To Vertices.Length - 1
                Vertices(i).Transform(xform)
            Next
            Return True
        End Function
    End Class

    Public Class LineCurve
        Inherits Curve

        Public Sub New(from As Point3d, [to] As Point3d)
            Vertices = {from, [to]}
        End Sub
    End Class

    Public Class PolylineCurve
        Inherits Curve

        Public Sub New(points As IEnumerable(Of Point3d))
            Vertices = points.ToArray()
        End Sub
    End Class

    ''' <summary>A planar polygon (a quad for a NurbsSurface), of degree 1 both ways.</summary>
    Public MustInherit Class Surface
        Inherits GeometryBase

        ''' <summary>The polygon vertices, in order, without repeating the first one.</summary>
        Friend Vertices As Point3d()

        Public Overrides ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
            Get
                Return Rhino.DocObjects.ObjectType.Surface
            End Get
        End Property

        Public Function Degree(direction As Integer) As Integer
            Return 1
        End Function

        ''' <summary>
        ''' Always False in this stub. In RhinoCommon, a surface that is closed in both directions,
        ''' such as a sphere or torus, reports True.
        ''' </summary>
        Public ReadOnly Property IsSolid As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The stand-in's surfaces are already exact, so the rebuild is a copy.</summary>
        Public Function Rebuild(uDegree As Integer, vDegree As Integer, uPointCount As Integer, vPointCount As Integer) As NurbsSurface
            ' uDegree, vDegree and the point counts are all ignored, so the result keeps Degree 1
            ' and the same vertices. RhinoCommon rebuilds to the requested degrees and control
            ' point counts.
            Return New NurbsSurface(CType(Vertices.Clone(), Point3d()))
        End Function

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(Vertices)
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Dim s = DirectCast(MemberwiseClone(), Surface)
            s.Vertices = CType(Vertices.Clone(), Point3d())
            Return s
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            For i = 0 To Vertices.Length - 1
                Vertices(i).Transform(xform)
            Next
            Return True
        End Function
    End Class

    Public Class NurbsSurface
        Inherits Surface

        Friend Sub New(vertices As Point3d())
            Me.Vertices = vertices
        End Sub

        ''' <summary>The planar quad a-b-c-d.</summary>
        Public Shared Function CreateFromCorners(corner1 As Point3d, corner2 As Point3d, corner3 As Point3d, corner4 As Point3d) As NurbsSurface
            Return New NurbsSurface({corner1, corner2, corner3, corner4})
        End Function
    End Class

    ''' <summary>A face of a Brep; its vertex order gives its outward side (right hand).</summary>
    Public Class BrepFace
        Inherits Surface

        Friend Sub New(vertices As Point3d())
            Me.Vertices = vertices
        End Sub
    End Class

    Public Class BrepFaceList
        Implements IEnumerable(Of BrepFace)

        Friend ReadOnly List As New List(Of BrepFace)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As BrepFace
            Get
                Return List(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of BrepFace) Implements IEnumerable(Of BrepFace).GetEnumerator
            Return List.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A set of planar polygon faces; solid when they close up (every edge met once each way).</summary>
    Public Class Brep
        Inherits GeometryBase

        Public ReadOnly Property Faces As New BrepFaceList

        Friend Sub AddFace(ParamArray vertices As Point3d())
            Faces.List.Add(New BrepFace(vertices))
        End Sub

        Public Shared Function CreateFromSurface(surface As Surface) As Brep
            If surface Is Nothing Then Return Nothing
            Dim b As New Brep
            b.AddFace(CType(surface.Vertices.Clone(), Point3d()))
            Return b
        End Function

        Public Shared Function CreateFromBox(box As BoundingBox) As Brep
            If Not box.IsValid Then Return Nothing
            Dim c = box.GetCorners()
            Dim b As New Brep
            For Each f In {({0, 3, 2, 1}), ({4, 5, 6, 7}), ({0, 1, 5, 4}), ({1, 2, 6, 5}), ({2, 3, 7, 6}), ({3, 0, 4, 7})}
                b.AddFace(c(f(0)), c(f(1)), c(f(2)), c(f(3)))
            Next
            Return b
        End Function

        ''' <summary>Adds copies of the other Brep's faces.</summary>
        Public Sub Append(other As Brep)
            For Each f In other.Faces
                Faces.List.Add(DirectCast(f.Duplicate(), BrepFace))
            Next
        End Sub

        Public ReadOnly Property IsSolid As Boolean
            Get
                Dim edges As New List(Of Point3d())
                For Each f In Faces
                    Dim v = f.Vertices
                    For i = 0 To v.Length - 1
                        If v(i) <> v((i + 1) Mod v.Length) Then edges.Add({v(i), v((i + 1) Mod v.Length)})
                    Next
                Next
                If edges.Count < 6 Then Return False
                Dim box = GetBoundingBox(False)
                Dim tol = 1.0E-09 * (1 + box.Min.DistanceTo(box.Max))
                For Each e In edges
                    Dim same = 0, reversed = 0
                    For Each o In edges
                        If o(0).DistanceTo(e(0)) <= tol AndAlso o(1).DistanceTo(e(1)) <= tol Then same += 1
                        If o(0).DistanceTo(e(1)) <= tol AndAlso o(1).DistanceTo(e(0)) <= tol Then reversed += 1
                    Next
                    If same <> reversed Then Return False
                Next
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
            Get
                Return Rhino.DocObjects.ObjectType.Brep
            End Get
        End Property

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Dim box = BoundingBox.Empty
            For Each f In Faces
                box.Union(f.GetBoundingBox(accurate))
            Next
            Return box
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Dim b As New Brep
            b.Append(Me)
            Return b
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            For Each f In Faces
                f.Transform(xform)
            Next
            Return True
        End Function
    End Class

    ''' <summary>A polyline profile swept along a straight path (along Z when made by Create), with or without end caps.</summary>
    Public Class Extrusion
        Inherits GeometryBase

        Private _profile As Point3d()
        Private _path As Vector3d
        Private _capped As Boolean

        Private Sub New()
        End Sub

        ''' <summary>Extrudes the planar profile (in a plane of constant Z) by height along Z; caps only a closed profile. Nothing when the profile or height is degenerate.</summary>
        Public Shared Function Create(planarCurve As Curve, height As Double, cap As Boolean) As Extrusion
            If planarCurve Is Nothing OrElse planarCurve.Vertices.Length < 2 OrElse height = 0 Then Return Nothing
            ' The path always runs along world Z, whatever plane the profile lies in, and the
            ' profile is never checked for planarity. RhinoCommon extrudes along the normal of the
            ' curve's plane and gives null for a curve that is not planar.
            Return New Extrusion With {._profile = CType(planarCurve.Vertices.Clone(), Point3d()), ._path = New Vector3d(0, 0, height), ._capped = cap AndAlso planarCurve.IsClosed}
        End Function

        Public ReadOnly Property HasBrepForm As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>One side quad per profile segment, plus the two caps when capped.</summary>
        Public Function ToBrep() As Brep
            Dim b As New Brep
            For i = 0 To _profile.Length - 2
                b.AddFace(_profile(i), _profile(i + 1), _profile(i + 1) + _path, _profile(i) + _path)
            Next
            If _capped Then
                Dim ring = _profile.Take(_profile.Length - 1).ToArray()
                b.AddFace(ring.Reverse().ToArray())
                b.AddFace(ring.Select(Function(p) p + _path).ToArray())
            End If
            Return b
        End Function

        Public Overrides ReadOnly Property ObjectType As Rhino.DocObjects.ObjectType
            Get
                Return Rhino.DocObjects.ObjectType.Extrusion
            End Get
        End Property

        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Return New BoundingBox(_profile.Concat(_profile.Select(Function(p) p + _path)))
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Return New Extrusion With {._profile = CType(_profile.Clone(), Point3d()), ._path = _path, ._capped = _capped}
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Dim tip = _profile(0) + _path
            tip.Transform(xform)
            For i = 0 To _profile.Length - 1
                _profile(i).Transform(xform)
            Next
            _path = tip - _profile(0)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Sums of a measure (length, area or volume) and of its first and second moments, taken
    ''' relative to a reference point. Built from simplices (segments, triangles, tetrahedra).
    ''' </summary>
    Friend Class MomentSums
        Private ReadOnly _ref As Point3d
        Private _m, _sx, _sy, _sz, _sxx, _syy, _szz As Double

        Friend Sub New(reference As Point3d)
            _ref = reference
        End Sub

        ''' <summary>
        ''' Adds a simplex of signed measure w with n vertices (relative to the reference point):
        ''' ∫x = w·Σxi/n and ∫x² = w·(Σxi² + (Σxi)²)/(n(n+1)), exact for segments, triangles and tetrahedra.
        ''' </summary>
        Friend Sub Add(w As Double, ParamArray vertices As Vector3d())
            Dim n = vertices.Length
            Dim s As New Vector3d(0, 0, 0), q As New Vector3d(0, 0, 0)
            For Each v In vertices
                s += v
                q += New Vector3d(v.X * v.X, v.Y * v.Y, v.Z * v.Z)
            Next
            Dim k = w / (n * (n + 1))
            _m += w
            _sx += w * s.X / n : _sy += w * s.Y / n : _sz += w * s.Z / n
            _sxx += k * (q.X + s.X * s.X) : _syy += k * (q.Y + s.Y * s.Y) : _szz += k * (q.Z + s.Z * s.Z)
        End Sub

        ''' <summary>Adds the planar polygon (fan triangles signed against its Newell normal).</summary>
        Friend Sub AddPolygon(vertices As Point3d())
            Dim n As New Vector3d(0, 0, 0)
            For i = 0 To vertices.Length - 1
                n += Vector3d.CrossProduct(vertices(i) - _ref, vertices((i + 1) Mod vertices.Length) - _ref)
            Next
            If Not n.Unitize() Then Return
            Dim a = vertices(0) - _ref
            For i = 1 To vertices.Length - 2
                Dim b = vertices(i) - _ref, c = vertices(i + 1) - _ref
                Add(Vector3d.CrossProduct(b - a, c - a) * n / 2, a, b, c)
            Next
        End Sub

        ''' <summary>Gives the measure, centroid and second moments about axes through the centroid parallel to X, Y, Z; False when the measure is zero.</summary>
        Friend Function TryGetResult(ByRef measure As Double, ByRef centroid As Point3d, ByRef moments As Vector3d) As Boolean
            Dim sign = Math.Sign(_m)
            If sign = 0 OrElse Double.IsNaN(_m) Then Return False
            measure = _m * sign
            Dim g As New Vector3d(_sx / _m, _sy / _m, _sz / _m)
            centroid = _ref + g
            Dim cxx = sign * (_sxx - _m * g.X * g.X), cyy = sign * (_syy - _m * g.Y * g.Y), czz = sign * (_szz - _m * g.Z * g.Z)
            moments = New Vector3d(cyy + czz, cxx + czz, cxx + cyy)
            Return True
        End Function
    End Class

    Public Class LengthMassProperties
        Public ReadOnly Property Length As Double
        Public ReadOnly Property Centroid As Point3d
        Public ReadOnly Property CentroidCoordinatesMomentsOfInertia As Vector3d

        Private Sub New()
        End Sub

        ''' <summary>Nothing for a curve of zero length.</summary>
        Public Shared Function Compute(curve As Curve) As LengthMassProperties
            If curve Is Nothing Then Return Nothing
            Dim v = curve.Vertices
            Dim sums As New MomentSums(v(0))
            For i = 1 To v.Length - 1
                sums.Add(v(i - 1).DistanceTo(v(i)), v(i - 1) - v(0), v(i) - v(0))
            Next
            Dim r As New LengthMassProperties
            Return If(sums.TryGetResult(r._Length, r._Centroid, r._CentroidCoordinatesMomentsOfInertia), r, Nothing)
        End Function
    End Class

    Public Class AreaMassProperties
        Public ReadOnly Property Area As Double
        Public ReadOnly Property Centroid As Point3d
        Public ReadOnly Property CentroidCoordinatesMomentsOfInertia As Vector3d

        Private Sub New()
        End Sub

        ''' <summary>Nothing for a surface of zero area.</summary>
        Public Shared Function Compute(surface As Surface) As AreaMassProperties
            If surface Is Nothing Then Return Nothing
            Return Compute({surface})
        End Function

        ''' <summary>The area of all the faces; Nothing when it is zero.</summary>
        Public Shared Function Compute(brep As Brep) As AreaMassProperties
            If brep Is Nothing OrElse brep.Faces.Count = 0 Then Return Nothing
            Return Compute(brep.Faces)
        End Function

        Private Shared Function Compute(faces As IEnumerable(Of Surface)) As AreaMassProperties
            Dim sums As New MomentSums(faces.First().Vertices(0))
            For Each f In faces
                sums.AddPolygon(f.Vertices)
            Next
            Dim r As New AreaMassProperties
            Return If(sums.TryGetResult(r._Area, r._Centroid, r._CentroidCoordinatesMomentsOfInertia), r, Nothing)
        End Function
    End Class

    Public Class VolumeMassProperties
        Public ReadOnly Property Volume As Double
        Public ReadOnly Property Centroid As Point3d
        Public ReadOnly Property CentroidCoordinatesMomentsOfInertia As Vector3d

        Private Sub New()
        End Sub

        ''' <summary>A surface of the stand-in is never solid: Nothing.</summary>
        Public Shared Function Compute(surface As Surface) As VolumeMassProperties
            ' Gives Nothing even for a closed surface such as a sphere, for which RhinoCommon
            ' computes the enclosed volume.
            Return Nothing
        End Function

        ''' <summary>Exact for a closed polyhedron (signed tetrahedra from a reference point); Nothing when not solid.</summary>
        Public Shared Function Compute(brep As Brep) As VolumeMassProperties
            If brep Is Nothing OrElse Not brep.IsSolid Then Return Nothing
            Dim o = brep.Faces(0).Vertices(0)
            Dim sums As New MomentSums(o)
            Dim zero As New Vector3d(0, 0, 0)
            For Each f In brep.Faces
                Dim v = f.Vertices
                Dim a = v(0) - o
                For i = 1 To v.Length - 2
                    Dim b = v(i) - o, c = v(i + 1) - o
                    sums.Add(a * Vector3d.CrossProduct(b, c) / 6, zero, a, b, c)
                Next
            Next
            Dim r As New VolumeMassProperties
            Return If(sums.TryGetResult(r._Volume, r._Centroid, r._CentroidCoordinatesMomentsOfInertia), r, Nothing)
        End Function
    End Class

End Namespace
