Imports Rhino.Geometry

Namespace SelteRen
''' <summary>
''' Length, centroid and second moments of a curve by length, as the weight report needs them.
''' Inertia holds, in X, Y and Z, the moments about axes through the centroid parallel to the world
''' X, Y and Z axes: X = ∫(y'² + z'²)ds and so on. A curve of zero length gives Length 0, its start
''' point as centroid and no inertia.
''' </summary>
Public Class CurveMassProperties

    Public Sub New(crv As Curve)
        Dim props As LengthMassProperties = LengthMassProperties.Compute(crv)
        If props Is Nothing Then
            If crv IsNot Nothing Then _Centroid = crv.PointAtStart
            Return
        End If
        _Length = props.Length
        _Centroid = props.Centroid
        Dim moments As Vector3d = props.CentroidCoordinatesMomentsOfInertia
        _Inertia = New Point3d(moments.X, moments.Y, moments.Z)
    End Sub

    Public ReadOnly Property Length As Double
    Public ReadOnly Property Centroid As Point3d
    Public ReadOnly Property Inertia As Point3d

End Class
End Namespace
