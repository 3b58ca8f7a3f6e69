' Stand-in of Rhino's SDK (RhinoCommon): views without a renderer. A redraw paints, on a plain bitmap
' of the view's size, what the enabled display conduits draw (points and lines), in a parallel
' projection along the camera direction, framed on the last zoom.
Imports System.Drawing
Imports Rhino.Geometry

Namespace Rhino.Display

    ''' <summary>
    ''' Views here are made by ViewTable.Add and get their projection from the last ZoomExtents or
    ''' ZoomBoundingBox. Redraw paints only the enabled conduits, never the document's objects.
    ''' CaptureToBitmap returns a copy of the last painted bitmap, and paints one first if there is
    ''' none yet.
    ''' </summary>
    Public Enum DefinedViewportProjection
        None = 0
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
        Front = 5
        Back = 6
        Perspective = 7
    End Enum

    Public Enum PointStyle
        Simple = 0
        ControlPoint = 1
        ActivePoint = 2
        X = 3
        RoundSimple = 4
    End Enum

    Public Class DisplayModeDescription
        Private Shared ReadOnly Modes As String() = {"Wireframe", "Shaded", "Rendered", "Ghosted", "Technical", "Artistic", "Pen"}

        Public ReadOnly Property EnglishName As String

        Private Sub New(name As String)
            EnglishName = name
        End Sub

        ''' <summary>
        ''' Only the fixed names above are known here, whereas Rhino searches the display modes it
        ''' has installed; a name that matches none gives Nothing in both.
        ''' </summary>
        Public Shared Function FindByName(englishName As String) As DisplayModeDescription
            Dim name As String = Modes.FirstOrDefault(Function(m) String.Equals(m, englishName, StringComparison.OrdinalIgnoreCase))
            Return If(name Is Nothing, Nothing, New DisplayModeDescription(name))
        End Function
    End Class

    Public MustInherit Class DisplayConduit
        Friend Shared ReadOnly EnabledConduits As New List(Of DisplayConduit)

        Public Property Enabled As Boolean
            Get
                Return EnabledConduits.Contains(Me)
            End Get
            Set(value As Boolean)
                EnabledConduits.Remove(Me)
                If value Then EnabledConduits.Add(Me)
            End Set
        End Property

        Protected Overridable Sub CalculateBoundingBox(e As CalculateBoundingBoxEventArgs)
        End Sub

        Protected Overridable Sub DrawForeground(e As DrawEventArgs)
        End Sub

        Friend Sub CallCalculateBoundingBox(e As CalculateBoundingBoxEventArgs)
            CalculateBoundingBox(e)
        End Sub

        Friend Sub CallDrawForeground(e As DrawEventArgs)
            DrawForeground(e)
        End Sub
    End Class

    Public Class CalculateBoundingBoxEventArgs
        Friend Box As BoundingBox = BoundingBox.Empty

        Public Sub IncludeBoundingBox(box As BoundingBox)
            Me.Box.Union(box)
        End Sub
    End Class

    Public Class DrawEventArgs
        Friend Sub New(display As DisplayPipeline)
            Me.Display = display
        End Sub

        Public ReadOnly Property Display As DisplayPipeline
    End Class

    ''' <summary>Draws into a view's bitmap through its viewport's projection.</summary>
    Public Class DisplayPipeline
        Private ReadOnly _graphics As Graphics

        Friend Sub New(viewport As RhinoViewport, graphics As Graphics)
            Me.Viewport = viewport
            _graphics = graphics
        End Sub

        Public ReadOnly Property Viewport As RhinoViewport

        ''' <summary>
        ''' The style argument is ignored here, so every point is a filled circle; Rhino draws each
        ''' PointStyle in its own way.
        ''' </summary>
        Public Sub DrawPoint(point As Point3d, style As PointStyle, radius As Integer, color As Color)
            Dim p As PointF = Viewport.WorldToScreen(point)
            Using brush As New SolidBrush(color)
                _graphics.FillEllipse(brush, p.X - radius, p.Y - radius, 2 * radius + 1, 2 * radius + 1)
            End Using
        End Sub

        Public Sub DrawLine(from As Point3d, [to] As Point3d, color As Color, thickness As Integer)
            Using pen As New Pen(color, thickness)
                _graphics.DrawLine(pen, Viewport.WorldToScreen(from), Viewport.WorldToScreen([to]))
            End Using
        End Sub
    End Class

    ''' <summary>A parallel projection along the camera direction onto the view's bitmap.</summary>
    Public Class RhinoViewport
        Private ReadOnly _document As RhinoDoc
        Private _right As Vector3d = Vector3d.XAxis
        Private _up As Vector3d = Vector3d.YAxis
        Private _scale As Double = 1
        Private _offsetX, _offsetY As Double

        Friend Sub New(doc As RhinoDoc, size As Size)
            _document = doc
            Me.Size = size
        End Sub

        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property Size As Size
        Public Property DisplayMode As DisplayModeDescription
        Public Property CameraDirection As Vector3d = New Vector3d(1, 1, -1)

        ''' <summary>The stand-in's views are always parallel projections.</summary>
        Public Function ChangeToParallelProjection(symmetricFrustum As Boolean) As Boolean
            Return True
        End Function

        Public Sub SetCameraDirection(cameraDirection As Vector3d, updateTargetLocation As Boolean)
            Me.CameraDirection = cameraDirection
        End Sub

        ''' <summary>Frames the model's objects and the enabled conduits' boxes.</summary>
        Public Function ZoomExtents() As Boolean
            Dim e As New CalculateBoundingBoxEventArgs
            For Each o In _document.Objects
                If o.Visible Then e.IncludeBoundingBox(o.Geometry.GetBoundingBox(False))
            Next
            For Each c In DisplayConduit.EnabledConduits.ToArray()
                c.CallCalculateBoundingBox(e)
            Next
            Return ZoomBoundingBox(e.Box)
        End Function

        Public Function ZoomBoundingBox(box As BoundingBox) As Boolean
            If Not box.IsValid Then Return False
            Dim d As Vector3d = CameraDirection
            d.Unitize()
            _right = Vector3d.CrossProduct(d, Vector3d.ZAxis)
            If _right.Length < 0.000001 Then _right = Vector3d.CrossProduct(d, Vector3d.YAxis)
            _right.Unitize()
            _up = Vector3d.CrossProduct(_right, d)
            _up.Unitize()
            Dim xs = box.GetCorners().Select(Function(p) New Vector3d(p.X, p.Y, p.Z) * _right).ToList()
            Dim ys = box.GetCorners().Select(Function(p) New Vector3d(p.X, p.Y, p.Z) * _up).ToList()
            Dim width As Double = Math.Max(xs.Max() - xs.Min(), 0.000001)
            Dim height As Double = Math.Max(ys.Max() - ys.Min(), 0.000001)
            _scale = 0.9 * Math.Min(Size.Width / width, Size.Height / height)
            _offsetX = Size.Width / 2 - _scale * (xs.Max() + xs.Min()) / 2
            _offsetY = Size.Height / 2 + _scale * (ys.Max() + ys.Min()) / 2
            Return True
        End Function

        Friend Function WorldToScreen(point As Point3d) As PointF
            Dim v As New Vector3d(point.X, point.Y, point.Z)
            Return New PointF(CSng(_offsetX + _scale * (v * _right)), CSng(_offsetY - _scale * (v * _up)))
        End Function
    End Class

    Public Class RhinoView
        Private _bitmap As Bitmap

        Friend Sub New(viewport As RhinoViewport)
            MainViewport = viewport
        End Sub

        Public ReadOnly Property MainViewport As RhinoViewport

        Public ReadOnly Property ActiveViewport As RhinoViewport
            Get
                Return MainViewport
            End Get
        End Property

        Public ReadOnly Property ActiveViewportID As Guid
            Get
                Return MainViewport.Id
            End Get
        End Property

        ''' <summary>Paints a white bitmap, then lets each enabled conduit draw its foreground.</summary>
        Public Sub Redraw()
            Dim bmp As New Bitmap(MainViewport.Size.Width, MainViewport.Size.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                Dim e As New DrawEventArgs(New DisplayPipeline(MainViewport, g))
                For Each c In DisplayConduit.EnabledConduits.ToArray()
                    c.CallDrawForeground(e)
                Next
            End Using
            If _bitmap IsNot Nothing Then _bitmap.Dispose()
            _bitmap = bmp
        End Sub

        ''' <summary>
        ''' The three flags are ignored, so no grid or axes are ever drawn, whereas Rhino draws them
        ''' when they are set to True.
        ''' </summary>
        Public Function CaptureToBitmap(grid As Boolean, worldAxes As Boolean, cplaneAxes As Boolean) As Bitmap
            If _bitmap Is Nothing Then Redraw()
            Return New Bitmap(_bitmap)
        End Function
    End Class

End Namespace

Namespace Rhino.DocObjects.Tables

    Public Class ViewTable
        Private ReadOnly _document As RhinoDoc
        Private ReadOnly _views As New List(Of Display.RhinoView)

        Friend Sub New(doc As RhinoDoc)
            _document = doc
        End Sub

        Public Property ActiveView As Display.RhinoView

        ''' <summary>Adds a view of the given size; it becomes the active view.</summary>
        Public Function Add(title As String, projection As Display.DefinedViewportProjection, position As Drawing.Rectangle, floating As Boolean) As Display.RhinoView
            ' Title, projection and floating are ignored, so the view always starts from its
            ' viewport's default camera direction, whereas Rhino sets the camera from the given
            ' projection.
            Dim view As New Display.RhinoView(New Display.RhinoViewport(_document, position.Size))
            _views.Add(view)
            ActiveView = view
            Return view
        End Function

        Public Sub Redraw()
            For Each view In _views
                view.Redraw()
            Next
        End Sub
    End Class

End Namespace
