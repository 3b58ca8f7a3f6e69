' Stand-in of Rhino's SDK (RhinoCommon): document objects, layers and block definitions, kept in memory.
Imports Rhino.Geometry

Namespace Rhino.DocObjects

    ''' <summary>
    ''' Objects, layers and block definitions live in plain lists, and an index is a position in its
    ''' list. A block instance finds its definition by Id through the document, and selection is one
    ''' flag kept on each object.
    ''' </summary>
    <Flags>
    Public Enum ObjectType As UInteger
        None = 0
        Point = 1
        PointSet = 2
        Curve = 4
        Surface = 8
        Brep = 16
        Mesh = 32
        InstanceReference = 4096
        InstanceDefinition = 8192
        Extrusion = 1073741824
    End Enum

    Public Enum ActiveSpace
        None = 0
        ModelSpace = 1
        PageSpace = 2
    End Enum

    Public Enum ObjectColorSource
        ColorFromLayer = 0
        ColorFromObject = 1
        ColorFromMaterial = 2
        ColorFromParent = 3
    End Enum

    Public Class ObjectAttributes
        Public Property Name As String = ""
        Public Property LayerIndex As Integer = 0
        Public Property Space As ActiveSpace = ActiveSpace.ModelSpace
        Public Property Visible As Boolean = True
        Public Property ColorSource As ObjectColorSource = ObjectColorSource.ColorFromLayer
        Public Property ObjectColor As Drawing.Color = Drawing.Color.Black
        Public Property PlotWeight As Double = 0

        Public Function Duplicate() As ObjectAttributes
            Return DirectCast(MemberwiseClone(), ObjectAttributes)
        End Function
    End Class

    Public Class Layer
        Public Property Name As String
        Public Property Index As Integer = -1
        Public Property IsVisible As Boolean = True
        ''' <summary>Layers of reference models; this document has none, so every layer is its own.</summary>
        Public ReadOnly Property IsReference As Boolean = False
        Public ReadOnly Property FullPath As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Public Class RhinoObject
        Friend _document As RhinoDoc
        Private _selected As Boolean

        Friend Sub New(doc As RhinoDoc, geometry As GeometryBase, attributes As ObjectAttributes)
            _document = doc
            Me.Geometry = geometry
            Me.Attributes = If(attributes, New ObjectAttributes)
        End Sub

        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public Property Geometry As GeometryBase
        Public Property Attributes As ObjectAttributes
        Public Property IsDeleted As Boolean

        Public ReadOnly Property Name As String
            Get
                Return Attributes.Name
            End Get
        End Property

        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return Geometry.ObjectType
            End Get
        End Property

        ''' <summary>Shown when its own attributes and its layer are visible.</summary>
        Public ReadOnly Property Visible As Boolean
            Get
                Dim layerIndex As Integer = Attributes.LayerIndex
                Return Attributes.Visible AndAlso (layerIndex < 0 OrElse layerIndex >= _document.Layers.Count OrElse _document.Layers(layerIndex).IsVisible)
            End Get
        End Property

        Friend Function SetSelection([on] As Boolean) As Integer
            _selected = [on]
            Return If([on], 1, 0)
        End Function

        Public Function [Select]([on] As Boolean, syncHighlight As Boolean) As Integer
            Return SetSelection([on])
        End Function

        Public Function [Select]([on] As Boolean, syncHighlight As Boolean, persistentSelect As Boolean, ignoreGripsState As Boolean, ignoreLayerLocking As Boolean, ignoreLayerVisibility As Boolean) As Integer
            ' PersistentSelect is ignored, and IsSelected reports 2 for every selection made here,
            ' whereas Rhino reports 1 for a selection that is not persistent.
            If [on] AndAlso Not ignoreLayerVisibility AndAlso Not Visible Then Return 0
            Return SetSelection([on])
        End Function

        ''' <summary>0 when not selected, 2 when selected (Rhino's value for a persistent selection).</summary>
        Public Function IsSelected(checkSubObjects As Boolean) As Integer
            Return If(_selected, 2, 0)
        End Function
    End Class

    Public Class InstanceObject
        Inherits RhinoObject

        Friend Sub New(doc As RhinoDoc, geometry As InstanceReferenceGeometry, attributes As ObjectAttributes)
            MyBase.New(doc, geometry, attributes)
        End Sub

        Public ReadOnly Property InstanceDefinition As InstanceDefinition
            Get
                Return _document.InstanceDefinitions.Find(DirectCast(Geometry, InstanceReferenceGeometry).ParentIdefId, True)
            End Get
        End Property
    End Class

    ''' <summary>A block definition: its own objects in definition coordinates, a name and a description.</summary>
    Public Class InstanceDefinition
        Private ReadOnly _document As RhinoDoc
        Friend _objects As New List(Of RhinoObject)

        Friend Sub New(doc As RhinoDoc, index As Integer, name As String, description As String)
            _document = doc
            Me.Index = index
            Me.Name = name
            Me.Description = description
        End Sub

        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property Index As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property IsDeleted As Boolean

        Public Function GetObjects() As RhinoObject()
            Return _objects.ToArray()
        End Function

        ''' <summary>Instances of this definition in the document (wheretoLook 0: top level; the stand-in has no nested blocks).</summary>
        Public Function GetReferences(wheretoLook As Integer) As InstanceObject()
            Return _document.Objects.OfType(Of InstanceObject)().Where(Function(o) DirectCast(o.Geometry, InstanceReferenceGeometry).ParentIdefId = Id).ToArray()
        End Function

        Public Function InUse(wheretoLook As Integer) As Boolean
            Return GetReferences(wheretoLook).Length > 0
        End Function
    End Class

    ''' <summary>A reference to a picked object.</summary>
    Public Class ObjRef
        Private ReadOnly _object As RhinoObject

        Public Sub New(rhinoObject As RhinoObject)
            _object = rhinoObject
        End Sub

        Public Function [Object]() As RhinoObject
            Return _object
        End Function

        Public Function Geometry() As GeometryBase
            Return _object.Geometry
        End Function
    End Class

End Namespace

Namespace Rhino.DocObjects.Tables

    Public Class LayerTable
        Inherits List(Of Layer)

        ''' <summary>Adds the layer and returns its index.</summary>
        Public Overloads Function Add(layer As Layer) As Integer
            ' The stub writes Index onto the layer it is given and keeps that same object, whereas
            ' Rhino uses the argument as a template and adds a copy.
            layer.Index = Count
            MyBase.Add(layer)
            Return layer.Index
        End Function

        ''' <summary>
        ''' LayerColor is ignored and the layer keeps no color, whereas Rhino gives the new layer
        ''' that color.
        ''' </summary>
        Public Overloads Function Add(layerName As String, layerColor As Drawing.Color) As Integer
            Return Add(New Layer With {.Name = layerName})
        End Function
    End Class

    ''' <summary>The document's objects (model geometry and block instances), in the order they were added.</summary>
    Public Class ObjectTable
        Implements IEnumerable(Of RhinoObject)

        Private ReadOnly _document As RhinoDoc
        Private ReadOnly _objects As New List(Of RhinoObject)

        Friend Sub New(doc As RhinoDoc)
            _document = doc
        End Sub

        Private Function Add(obj As RhinoObject) As Guid
            _objects.Add(obj)
            Return obj.Id
        End Function

        Public Function AddPoint(point As Point3d, Optional attributes As ObjectAttributes = Nothing) As Guid
            Return Add(New RhinoObject(_document, New Geometry.Point(point), attributes))
        End Function

        Public Function AddCurve(curve As Curve, Optional attributes As ObjectAttributes = Nothing) As Guid
            Return Add(New RhinoObject(_document, curve, attributes))
        End Function

        Public Function AddSurface(surface As Surface, Optional attributes As ObjectAttributes = Nothing) As Guid
            Return Add(New RhinoObject(_document, surface, attributes))
        End Function

        Public Function AddBrep(brep As Brep, Optional attributes As ObjectAttributes = Nothing) As Guid
            Return Add(New RhinoObject(_document, brep, attributes))
        End Function

        Public Function AddExtrusion(extrusion As Extrusion, Optional attributes As ObjectAttributes = Nothing) As Guid
            Return Add(New RhinoObject(_document, extrusion, attributes))
        End Function

        ''' <summary>Places a copy of block definition number instanceDefinitionIndex with the given transform.</summary>
        Public Function AddInstanceObject(instanceDefinitionIndex As Integer, instanceXform As Transform, Optional attributes As ObjectAttributes = Nothing) As Guid
            ' An index outside the table throws here, whereas Rhino's method reports the failure
            ' by returning Guid.Empty.
            Dim idef As InstanceDefinition = _document.InstanceDefinitions(instanceDefinitionIndex)
            Return Add(New InstanceObject(_document, New InstanceReferenceGeometry(idef.Id, instanceXform), attributes))
        End Function

        Public Function Find(objectId As Guid) As RhinoObject
            Return _objects.FirstOrDefault(Function(o) o.Id = objectId)
        End Function

        Public Function FindByLayer(layer As Layer) As RhinoObject()
            Return _objects.Where(Function(o) o.Attributes.LayerIndex = layer.Index).ToArray()
        End Function

        Public Function GetSelectedObjects(includeLights As Boolean, includeGrips As Boolean) As IEnumerable(Of RhinoObject)
            Return _objects.Where(Function(o) o.IsSelected(False) > 0).ToArray()
        End Function

        ''' <summary>Unselects every object and returns how many were selected.</summary>
        Public Function UnselectAll(ignorePersistentSelections As Boolean) As Integer
            ' IgnorePersistentSelections is ignored, so every selected object is unselected; with
            ' True, Rhino keeps persistent selections, and every selection here is reported as
            ' persistent.
            Dim count As Integer = 0
            For Each o In _objects
                If o.IsSelected(False) > 0 Then
                    o.SetSelection(False)
                    count += 1
                End If
            Next
            Return count
        End Function

        Public Function GetEnumerator() As IEnumerator(Of RhinoObject) Implements IEnumerable(Of RhinoObject).GetEnumerator
            Return _objects.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class InstanceDefinitionTable
        Implements IEnumerable(Of InstanceDefinition)

        Private ReadOnly _document As RhinoDoc
        Private ReadOnly _definitions As New List(Of InstanceDefinition)

        Friend Sub New(doc As RhinoDoc)
            _document = doc
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As InstanceDefinition
            Get
                Return _definitions(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _definitions.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds a block definition from world geometry; basePoint becomes the definition's origin.
        ''' Returns the new definition's index.
        ''' </summary>
        Public Function Add(name As String, description As String, basePoint As Point3d, geometry As IEnumerable(Of GeometryBase), attributes As IEnumerable(Of ObjectAttributes)) As Integer
            Dim idef As New InstanceDefinition(_document, _definitions.Count, name, description)
            _definitions.Add(idef)
            SetGeometry(idef, geometry, attributes, Transform.Translation(New Vector3d(-basePoint.X, -basePoint.Y, -basePoint.Z)))
            Return idef.Index
        End Function

        Private Sub SetGeometry(idef As InstanceDefinition, geometry As IEnumerable(Of GeometryBase), attributes As IEnumerable(Of ObjectAttributes), xform As Transform)
            Dim attributeList = If(attributes, New ObjectAttributes() {}).ToList()
            idef._objects.Clear()
            Dim i As Integer = 0
            For Each g In geometry
                Dim copy As GeometryBase = g.Duplicate()
                copy.Transform(xform)
                idef._objects.Add(New RhinoObject(_document, copy, If(i < attributeList.Count AndAlso attributeList(i) IsNot Nothing, attributeList(i).Duplicate(), New ObjectAttributes)))
                i += 1
            Next
        End Sub

        Public Function Find(instanceId As Guid, ignoreDeletedInstanceDefinitions As Boolean) As InstanceDefinition
            Return _definitions.FirstOrDefault(Function(d) d.Id = instanceId AndAlso Not (ignoreDeletedInstanceDefinitions AndAlso d.IsDeleted))
        End Function

        Public Function Modify(idefIndex As Integer, newName As String, newDescription As String, quiet As Boolean) As Boolean
            If idefIndex < 0 OrElse idefIndex >= _definitions.Count Then Return False
            _definitions(idefIndex).Name = newName
            _definitions(idefIndex).Description = newDescription
            Return True
        End Function

        ''' <summary>Replaces the definition's objects with the given geometry, already in definition coordinates.</summary>
        Public Function ModifyGeometry(idefIndex As Integer, newGeometry As IEnumerable(Of GeometryBase), newAttributes As IEnumerable(Of ObjectAttributes)) As Boolean
            If idefIndex < 0 OrElse idefIndex >= _definitions.Count Then Return False
            SetGeometry(_definitions(idefIndex), newGeometry.ToList(), newAttributes, Transform.Identity)
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator(Of InstanceDefinition) Implements IEnumerable(Of InstanceDefinition).GetEnumerator
            Return _definitions.Where(Function(d) Not d.IsDeleted).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Rhino.Geometry

    ''' <summary>A placed copy of a block definition: the definition's Id and the transform from definition to world coordinates.</summary>
    Public Class InstanceReferenceGeometry
        Inherits GeometryBase

        Public Sub New(instanceDefinitionId As Guid, transform As Transform)
            ParentIdefId = instanceDefinitionId
            Xform = transform
        End Sub

        Public ReadOnly Property ParentIdefId As Guid
        Public Property Xform As Transform

        Public Overrides ReadOnly Property ObjectType As DocObjects.ObjectType
            Get
                Return DocObjects.ObjectType.InstanceReference
            End Get
        End Property

        ''' <summary>The box of the definition's objects, placed by this copy's transform.</summary>
        Public Overrides Function GetBoundingBox(accurate As Boolean) As BoundingBox
            Dim box As BoundingBox = BoundingBox.Empty
            Dim idef As DocObjects.InstanceDefinition = RhinoDoc.ActiveDoc.InstanceDefinitions.Find(ParentIdefId, True)
            If idef Is Nothing Then Return box
            For Each o In idef.GetObjects()
                box.Union(o.Geometry.GetBoundingBox(accurate))
            Next
            box.Transform(Xform)
            Return box
        End Function

        Public Overrides Function Duplicate() As GeometryBase
            Return New InstanceReferenceGeometry(ParentIdefId, Xform)
        End Function

        Public Overrides Function Transform(xform As Transform) As Boolean
            Me.Xform = xform * Me.Xform
            Return True
        End Function
    End Class

End Namespace
