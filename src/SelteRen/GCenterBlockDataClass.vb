Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Threading
Imports System.Text.RegularExpressions

Namespace SelteRen
''' <summary>
''' Holds a block's mass in kg, its centre of gravity in block-definition coordinates and its name.
''' These are stored as JSON in the definition description, so all copies share one record.
''' </summary>
Public Class GCenterBlockDataClass

    ''' <summary>
    ''' The default name "MissingData" marks a record that has not been filled in.
    ''' </summary>
    Public Sub New()
        Mass = 0.0
        GLocationBlock = New Point3d(0.0, 0.0, 0.0)
        Name = "MissingData"
    End Sub

    Public Sub New(Mass As Double, GLocationBlock As Point3d, Name As String)
        Me.Mass = Mass
        Me.GLocationBlock = GLocationBlock
        Me.Name = Name
    End Sub

    Public Property GLocationBlock As Point3d
    Public Property Mass As Double
    Public ReadOnly Property MassWithUnit As String
        Get
            ' Formatting uses the current culture's decimal separator. Example: 3.14159 shows as
            ' "3.14 kg".
            Return Math.Round(_Mass, 2).ToString & " kg"
        End Get
    End Property
    Public Property Name As String

    Private Function GetGLocationWorld(InstanceRefObject As RhinoObject) As Point3d
        'Point 1 = Block localisation point
        Dim Point1 As Point3d = _GLocationBlock
        Dim IrefG As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If IrefG Is Nothing Then Return Nothing
        Dim Xf As Transform = IrefG.Xform
        ' Moves the stored local centre into world space for this particular copy, so each copy of
        ' one definition gets its own world point.
        Point1.Transform(Xf)
        Return Point1
    End Function

    Public Overrides Function ToString() As String
        Return Name + ": " & MassWithUnit + "    (" & GLocationBlock.ToString & ")"
    End Function

    Public Sub WriteToGBlockDef(InstanceRefObject As RhinoObject)
        SetGBlockData(InstanceRefObject, Me)
    End Sub
    Public Shared Function ReadFromGBlockDef(MyBlockInstDef As InstanceDefinition, doc As RhinoDoc) As GCenterBlockDataClass
        '
        'Read the Mass and the Global gravity center  from Instance definition description field (JSON Format)
        '
        If MyBlockInstDef Is Nothing OrElse MyBlockInstDef.IsDeleted = True Then Return Nothing

        Try
            ' Any exception while reading or copying the data yields Nothing instead of
            ' propagating to the caller.
            Dim Gbd As GCenterBlockDataClass = SelteRen_DotNetExtensions.Deserialize(Of GCenterBlockDataClass)(MyBlockInstDef.Description, "Impossible to read the data", True)
            Return New GCenterBlockDataClass(Gbd.Mass, Gbd.GLocationBlock, Gbd.Name)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the instance overload, this writes the description only and does not rebuild the
    ''' centre point.
    ''' </summary>
    Public Shared Sub SetGBlockData(InstDef As InstanceDefinition, GBlockDefData As GCenterBlockDataClass)
        '
        'Set the Gravity Center in (local coordinates) and the mass data within the block explosion definition
        '        : GBlockDefData = The given block block definition to write
        Rhino.RhinoDoc.ActiveDoc.InstanceDefinitions.Modify(InstDef.Index, InstDef.Name, SelteRen_DotNetExtensions.Serialize(Of GCenterBlockDataClass)(GBlockDefData), True)
    End Sub

    Public Shared Function SetGBlockData(InstanceRefObject As RhinoObject, GBlockDefData As GCenterBlockDataClass) As Boolean
        '
        'Set the Gravity Center in (local coordinates) and the mass data within the block explosion definition
        '        : InstanceRefObject = The given instance reference object to dissolve
        '        : GBlockDefData = The given block block definition to write
        Dim doc As RhinoDoc = Rhino.RhinoDoc.ActiveDoc
        ' Setting the current thread language
        Dim lid As Integer
        ' This sets the UI culture of the calling thread for as long as that thread lives, not
        ' only for this call.
        lid = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(lid)


        If InstanceRefObject Is Nothing Then
            Return False
        End If

        If InstanceRefObject.ObjectType <> ObjectType.InstanceReference Then
            RhinoApp.WriteLine("Warning: Object is not an instance reference and will be ignored")
            Return False
        End If

        Dim iref As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If iref Is Nothing Then
            Return False
        End If

        Dim idef As InstanceDefinition = doc.InstanceDefinitions.Find(iref.ParentIdefId, True)
        If idef Is Nothing Then
            Return False
        End If

        ' Only the description is replaced; the index and name stay the same. The refresh then
        ' rebuilds the centre point from the newly written data.
        doc.InstanceDefinitions.Modify(idef.Index, idef.Name, SelteRen_DotNetExtensions.Serialize(Of GCenterBlockDataClass)(GBlockDefData), True)
        RefreshBlockDef(idef)
        Return True
    End Function
    Public Shared Sub RefreshBlockDef(MyBlockInstDef As InstanceDefinition)
        '
        'Refresh the block definition by creating a geometry that represent the gravty center
        '
        '
        If MyBlockInstDef.GetReferences(0).Length = 0 Then Return
        ' Any reference works because mass and centre live in the definition. The point is placed
        ' in local coordinates, so this copy's transform plays no part in it.
        Dim MyIrefObject As RhinoObject = MyBlockInstDef.GetReferences(0)(0)

        Dim GBlockData As GCenterBlockDataClass = Nothing
        Dim GBlockLocationWorld As Point3d = Nothing
        If GetGBlockData(MyIrefObject, GBlockData, GBlockLocationWorld) = False Then
            Exit Sub
        End If

        'Get the Rhino document
        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc

        'Get all objects in the block definition
        Dim GeoList As New List(Of Geometry.GeometryBase)
        Dim AttributeList As New List(Of ObjectAttributes)
        For iBlock As Integer = 0 To MyBlockInstDef.GetObjects.Length - 1
            Dim rhobj = MyBlockInstDef.GetObjects(iBlock)
            If rhobj IsNot Nothing Then
                ' Old centre points and annotations are dropped, so each refresh replaces the
                ' marker instead of adding another one.
                If rhobj.Name <> "GPointDefinition" And rhobj.Name <> "GBlockAnnotation" Then
                    GeoList.Add(rhobj.Geometry)
                    AttributeList.Add(rhobj.Attributes)
                Else
                    'we don't add the old GcenterBlock geometry
                End If
            End If
        Next

        Dim G_Attributes As New ObjectAttributes With {
                    .ColorSource = ObjectColorSource.ColorFromObject}
        'Set the point color from the mass
        If GBlockData.Mass > 0 Then
            G_Attributes.ObjectColor = Color.Green
        Else
            G_Attributes.ObjectColor = Color.Red
        End If
        G_Attributes.PlotWeight = -1
        ' The point takes the layer of the first reference.
        G_Attributes.LayerIndex = MyIrefObject.Attributes.LayerIndex
        ' Uses the local location because block definition geometry is in definition coordinates.
        Dim G_Point As New Rhino.Geometry.Point(GBlockData.GLocationBlock)
        GeoList.Add(G_Point)
        G_Attributes.Name = "GPointDefinition"
        AttributeList.Add(G_Attributes)

        'Modify the block definition by adding the gravity center point
        doc.InstanceDefinitions.ModifyGeometry(MyBlockInstDef.Index, GeoList, AttributeList)
        doc.Views.Redraw()
    End Sub
    ''' <summary>
    ''' Set the Gravity Center in (world coordinates), the mass and the name in the block definition
    ''' </summary>
    ''' <param name="InstanceRefObject">The given instance reference object to dissolve (REF Pattern)</param>
    ''' <param name="Mass">Mass in kg</param>
    ''' <param name="GLocationWorld">Gravity center location in world coordinates</param>
    ''' <param name="Name">Name of the block</param>
    Public Shared Function SetGBlockData(ByRef InstanceRefObject As RhinoObject, Mass As Double, GLocationWorld As Point3d, Name As String) As Boolean

        'Set the global location world in (local coordinates) within the block explosion definition
        'Point 1 = Block localisation point
        Dim Point1 As Point3d = GLocationWorld
        ' Converts the world point to definition coordinates with the inverse of this copy's
        ' transform, so the stored centre follows every copy when it is moved. Example: a copy
        ' translated by (10,0,0) turns world (12,1,0) into local (2,1,0).
        Dim IrefG As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If IrefG Is Nothing Then Return False
        Dim TransFrom As Transform = IrefG.Xform
        TransFrom.TryGetInverse(TransFrom)
        Point1.Transform(TransFrom)

        Return SetGBlockData(InstanceRefObject, New GCenterBlockDataClass(Mass, Point1, Name))
    End Function


    Public Shared Function GetGBlockData(InstanceRefObject As RhinoObject, Optional ByRef data As GCenterBlockDataClass = Nothing, Optional ByRef GBlockLocationWorld As Point3d = Nothing) As Boolean
        'Read the global center location data within the block explosion definition

        ' Setting the current thread language
        Dim lid As Integer
        lid = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(lid)

        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc


        ' Outputs are reset first, so a False return never leaves stale values in the caller's
        ' variables.
        data = Nothing
        GBlockLocationWorld = Nothing
        If InstanceRefObject Is Nothing Then
            Return False
        End If

        If InstanceRefObject.ObjectType <> ObjectType.InstanceReference Then
            RhinoApp.WriteLine("Warning: Object is not an instance reference and will be ignored")
            Return False
        End If

        Dim iref As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If iref Is Nothing Then
            Return False
        End If

        Dim idef As InstanceDefinition = doc.InstanceDefinitions.Find(iref.ParentIdefId, True)
        If idef Is Nothing Then
            Return False
        End If
        Try
            data = SelteRen_DotNetExtensions.Deserialize(Of GCenterBlockDataClass)(idef.Description, "Impossible to read the data", True)
            ' The local centre is shared by all copies; the world location is worked out here for
            ' the given reference only.
            GBlockLocationWorld = data.GetGLocationWorld(InstanceRefObject)
            Return True
        Catch ex As Exception
            data = Nothing
            GBlockLocationWorld = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Counts only model-space references, optionally only those on one layer. Returns False when
    ''' no reference is counted or any counted reference cannot be read.
    ''' </summary>
    Public Shared Function GetGblockDefinitionGroupedData(MyBlockInstDef As InstanceDefinition, Optional ByRef GroupName As String = "", Optional ByRef GroupMass As Double = 0, Optional ByRef G As Point3d = Nothing, Optional ByRef UnitaryMass As Double = 0, Optional ByRef Qty As Integer = 0, Optional ByRef GroupGInertiaWorld As Point3d = Nothing, Optional UseLayerFilter As Boolean = False, Optional LayerIndex As Integer = -1) As Boolean
        'Read the instance definition data
        ' Params:   : UseLayerFilter: add an objects filter that only those with the given layer index are calculating
        '           : LayerIndex: The given layer index used by the filter
        '
        ' The GroupMass = The sum of mass (in kg) of all instance reference object of the given block
        ' The G = The Gravity Center GLocation (in world coordinates) of the given block
        ' The UnitaryMass = The unitary mass (in kg) of each instance reference object of the given block (supposing that all instance reference have the same mass of course!)
        ' The Qty = The quantity of instance refereence object of the given block definition
        '
        Qty = 0
        UnitaryMass = 0.0
        GroupName = ""
        G = Nothing
        GroupGInertiaWorld = New Point3d(0, 0, 0)
        GroupMass = 0.0

        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc

        If MyBlockInstDef Is Nothing Then
            Return False
        End If
        Dim SumGx, SumGy, SumGz As Double
        SumGx = 0.0
        SumGy = 0.0
        SumGz = 0.0
        Dim Success As Boolean = True

        'Find all references instance geometry of the block definition in all the model
        For Each myIRef As InstanceObject In MyBlockInstDef.GetReferences(0)
            'Counts the number of instance reference of the given block
            If myIRef.Attributes.Space = ActiveSpace.ModelSpace Then
                ' The filter is applied the same way here and in the inertia loop, so both loops
                ' visit the same references.
                If UseLayerFilter = False OrElse myIRef.Attributes.LayerIndex = LayerIndex Then
                    Qty += 1
                    Dim GBlockData As GCenterBlockDataClass = Nothing
                    Dim GLocationWorld As Point3d = Nothing
                    Success = GetGBlockData(myIRef, GBlockData, GLocationWorld)
                    If Success = True Then
                        'GBlockData contains all the data stored within the block definition for the fist instance reference found
                        ' It's ok for name and mass that are set manually for an entire group during the creation of the block
                        If UseLayerFilter = True Then
                            ' With a layer filter, the group name is prefixed with that layer's
                            ' cleaned short name.
                            GroupName = GetLayerInfos(doc.Layers(LayerIndex)).ShortName & " // " & GBlockData.Name
                        Else
                            GroupName = GBlockData.Name
                        End If
                        UnitaryMass = GBlockData.Mass
                        SumGx += GLocationWorld.X
                        SumGy += GLocationWorld.Y
                        SumGz += GLocationWorld.Z
                    End If
                End If
            End If
        Next

        ' Success holds only the outcome of the last counted reference. The second loop below
        ' returns False if any counted reference cannot be read.
        If Qty = 0 Or Success = False Then
            Return False
        End If

        'Calculate the Mass and the Gravity center of all instance reference of the given block in the model
        GroupMass = UnitaryMass * Qty
        ' G is the plain average of the copies' world centres. Example: centres at x=0, 2 and 4
        ' give G.X=2.
        G = New Point3d(SumGx / Qty, SumGy / Qty, SumGz / Qty)
        For Each myIRef As InstanceObject In MyBlockInstDef.GetReferences(0)
            If myIRef.Attributes.Space = ActiveSpace.ModelSpace Then
                If UseLayerFilter = False OrElse myIRef.Attributes.LayerIndex = LayerIndex Then
                    Dim GLocationWorld As Point3d = Nothing
                    Dim GBlockData As GCenterBlockDataClass = Nothing
                    If GetGBlockData(myIRef, GBlockData, GLocationWorld) = False Then
                        Return False
                    End If
                    ' Sums squared distances from G perpendicular to each axis, one term per copy
                    ' and not multiplied by mass. Example: two copies at (0,0,0) and (2,0,0) give
                    ' G=(1,0,0), so X gets 0 while Y and Z each get 1+1=2.
                    GroupGInertiaWorld.X = GroupGInertiaWorld.X + (Math.Pow(GLocationWorld.Y - G.Y, 2) + Math.Pow(GLocationWorld.Z - G.Z, 2))
                    GroupGInertiaWorld.Y = GroupGInertiaWorld.Y + (Math.Pow(GLocationWorld.X - G.X, 2) + Math.Pow(GLocationWorld.Z - G.Z, 2))
                    GroupGInertiaWorld.Z = GroupGInertiaWorld.Z + (Math.Pow(GLocationWorld.X - G.X, 2) + Math.Pow(GLocationWorld.Y - G.Y, 2))
                End If
            End If
        Next

        Return True
    End Function

    Public Shared Function GetGblockDefinitionGroupedData(MyBlockInstRefObj As InstanceReferenceGeometry, Optional ByRef GroupName As String = "", Optional ByRef GroupMass As Double = 0, Optional ByRef GroupGLocationWorld As Point3d = Nothing) As Boolean

        Dim MyBlockInstDef As InstanceDefinition = RhinoFunctions.GetInstanceDef(MyBlockInstRefObj)
        If MyBlockInstDef Is Nothing Then Return False

        ' The literals 0 and 0 are passed by reference as temporaries, so the unitary mass and
        ' quantity results are thrown away.
        Return GetGblockDefinitionGroupedData(MyBlockInstDef, GroupName, GroupMass, GroupGLocationWorld, 0, 0)

    End Function

    ''' <summary>
    ''' Each definition is listed at most once, on its first model-space reference found on the
    ''' layer.
    ''' </summary>
    Public Shared Function GetModelUsedBlockDefsByLayer(LayerFilterIndex As Integer) As List(Of InstanceDefinition)

        Dim Result As New List(Of InstanceDefinition)
        For Each MyBlockInstDef As InstanceDefinition In Rhino.RhinoDoc.ActiveDoc.InstanceDefinitions
            If MyBlockInstDef.InUse(0) = True Then
                For Each InstRefObject As InstanceObject In MyBlockInstDef.GetReferences(0)
                    If InstRefObject.Attributes.Space = ActiveSpace.ModelSpace AndAlso InstRefObject.Attributes.LayerIndex = LayerFilterIndex Then
                        Result.Add(MyBlockInstDef)
                        Exit For
                    End If
                Next
            End If
        Next

        Return Result
    End Function
    ''' <summary>
    ''' Reads tokens from the layer name in a fixed order. The bracketed stiffener is removed first,
    ''' and the lookahead in the later patterns skips any number still inside square brackets.
    ''' Example: "Hull plate (120) %5% |0.3|" gives ShortName "Hull plate", Mass 120, Margin 5 and
    ''' VerticalOffset 0.3.
    ''' </summary>
    Public Shared Function GetLayerInfos(L As Layer) As LayerInfos
        ' Commas become dots before parsing, so a name holding "(12,5)" parses as a mass of 12.5.
        Dim Result As New LayerInfos With {.FullName = Replace(L.FullPath, ",", ".")}

        'Short name is derived from the last part of the layer path name
        If L.Name Is Nothing Then
            RhinoApp.WriteLine("Warning: The layer ""{0}"" doesn't have a valid name.", L.FullPath)
            Result.ShortName = Result.FullName
        Else
            Result.ShortName = Replace(L.Name, ",", ".")
        End If

        'SurfaceImplicitStiffener
        '
        Dim SimplicitRegex = New Regex("(?:\[)(?<CleanName>(?:.*)(?<StiffenerFactorSGroup>(?:s\=)(?<StiffenerFactorS>(?:\d)+(?:\.(?:\d)+)?)(?=\s|\(|\]))(?:.*))(?:\])",
            RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        Dim M = SimplicitRegex.Match(Result.ShortName)
        If M.Success Then   ' Ok we found the Full Name with the Stiffener
            Result.HasSurfaceImplicitStiffener = True
            Dim num As Double
            If Double.TryParse(M.Groups("StiffenerFactorS").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.SurfaceImplicitStiffenerFactorS = num
            Else
                Result.SurfaceImplicitStiffenerFactorS = 0.0
            End If
            ' The stiffener name is the bracket content with the "s=" part removed.
            Result.SurfaceImplicitStiffenerName = M.Groups("CleanName").Value.Replace(M.Groups("StiffenerFactorSGroup").Value, "")
            Result.ShortName = Result.ShortName.Replace(M.Value, "")
            Result.FullName = Result.FullName.Replace(M.Value, "")
        End If

        'Mass definition
        Dim MassRegex = New Regex("(?:(?:\()\s*(?<Mass>(?:\d)+(?:\.(?:\d)+)?)\s*(?:\)))(?![^\[\]]*\])",
            RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        M = MassRegex.Match(Result.ShortName)
        If M.Success Then
            Dim num As Double
            If Double.TryParse(M.Groups("Mass").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.Mass = num
                ' The token is stripped only when it parses; otherwise the mass stays 0 and the
                ' text stays in the name.
                Result.ShortName = Result.ShortName.Replace(M.Value, "")
                Result.FullName = Result.FullName.Replace(M.Value, "")
            Else
                Result.Mass = 0.0
            End If
        Else
            Result.Mass = 0.0
        End If

        'Tolerance for mass margin determination
        Dim MarginRegex = New Regex("(?:(?:\%)\s*(?<Tolerance>(?:\d)+(?:\.(?:\d)+)?)\s*(?:\%))(?![^\[\]]*\])",
            RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        M = MarginRegex.Match(Result.ShortName)
        If M.Success Then
            Dim num As Double
            If Double.TryParse(M.Groups("Tolerance").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.Margin = num
                Result.ShortName = Result.ShortName.Replace(M.Value, "")
                Result.FullName = Result.FullName.Replace(M.Value, "")
            Else
                Result.Margin = 0.0
            End If
        Else
            Result.Margin = 0.0
        End If

        'Vertical Offset for vertical gravity center position tunning
        Dim VerticaloffsetRegex = New Regex("(?:(?:\|)\s*(?<VerticalOffset>(?:\d)+(?:\.(?:\d)+)?)\s*(?:\|))(?![^\[\]]*\])",
            RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        M = VerticaloffsetRegex.Match(Result.ShortName)
        If M.Success Then
            Dim num As Double
            If Double.TryParse(M.Groups("VerticalOffset").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.VerticalOffset = num
                Result.ShortName = Result.ShortName.Replace(M.Value, "")
                Result.FullName = Result.FullName.Replace(M.Value, "")
            Else
                Result.VerticalOffset = 0.0
            End If
        Else
            Result.VerticalOffset = 0.0
        End If

        'LineicStiffener (HP Profile) definition
        Dim LineicstiffenerRegex = New Regex("(?:A|a|w|W)\:(?<StiffenerDef>(?<StiffenerWidth>\d+)x(?<StiffenerThickess>\d+))\s*(?<StiffenerFoldDef>(?:BT|BF)(?<StiffenerFoldWidth>\d+))?\s*(?:(?:S|s|f|F)\:(?<StiffenerSecondaryDef>(?<StiffenerSecondaryWidth>(?:\d)+)x(?:\d)+))?",
            RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        'A:[StiffenerDef]<Space>([Fold])<Space>(S:[SecondaryDef])
        '
        'StiffenerDef: Axwidth x thickness
        'Fold def: BTxwidth or BFxwidth
        'SecondaryDef: Sxwidth1 x thickness1
        M = LineicstiffenerRegex.Match(Result.ShortName)
        'Detect a limineic stiffener with Fold Def
        If M.Success Then 'Ok we found the Full Name with the group name
            Result.HasLineicStiffener = True
            Dim num As Double
            If Double.TryParse(M.Groups("StiffenerWidth").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.LineicStiffenerWidth = num
                Result.LineicStiffenerDef = M.Groups("StiffenerDef").Value
            Else
                Result.LineicStiffenerWidth = 0.0
                Result.LineicStiffenerDef = ""
            End If
            If Double.TryParse(M.Groups("StiffenerFoldWidth").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.LineicStiffenerFoldWidth = num
                Result.LineicStiffenerFoldDef = M.Groups("StiffenerFoldDef").Value
            Else
                Result.LineicStiffenerFoldWidth = 0.0
                Result.LineicStiffenerFoldDef = ""
            End If
            If Double.TryParse(M.Groups("StiffenerSecondaryWidth").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                Result.LineicStiffenerSecondaryWidth = num
                Result.LineicStiffenerSecondaryDef = M.Groups("StiffenerSecondaryDef").Value
            Else
                Result.LineicStiffenerSecondaryWidth = 0.0
                Result.LineicStiffenerSecondaryDef = ""
            End If
            If Double.TryParse(M.Groups("StiffenerThickess").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                ' Replaces the def set above with the thickness. Example: "100x8" becomes "th.8".
                Result.LineicStiffenerDef = "th." + num.ToString
            End If
        End If

        '
        'SurfacicStiffener (plate) definition (only used on the stifenner visuel output creation)
        '
        Dim SurfacicstiffenerRegex = New Regex("^\s*(?:s|S|f|F)\:(?<SurfacicStiffenerDef>(?<SurfacicStiffenerWidth>\d+)x(?:\d)+)\s*",
            RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
        'S:[SecondaryDef]
        'SecondaryDef: Sxwidth1 x thickness1
        M = SurfacicstiffenerRegex.Match(Result.ShortName)
        If M.Success Then
            Result.IsSurfacicStiffener = True
            Dim num As Double
            If Double.TryParse(M.Groups("SurfacicStiffenerWidth").Value, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                ' CInt throws OverflowException for a width beyond the Integer range.
                Result.SurfacicStiffenerWidth = CInt(num)
                Result.SurfacicStiffenerDef = M.Groups("SurfacicStiffenerDef").Value
            Else
                Result.SurfacicStiffenerWidth = 0
                Result.SurfacicStiffenerDef = ""
            End If
        End If

        Return Result
    End Function

    Public Class LayerInfos
        Private _ShortName As String = ""
        Private _FullName As String = ""

        Public Property Mass As Double = 0.0
        Public Property Margin As Double = 0.0
        Public Property VerticalOffset As Double = 0
        Public ReadOnly Property MassWithUnit() As String
            Get
                Return Math.Round(Mass, 2).ToString & " kg"
            End Get
        End Property

        Public Property ShortName As String
            Get
                Return _ShortName
            End Get
            Set(value As String)
                ' Only spaces are trimmed, not tabs or other whitespace.
                _ShortName = value.Trim(" "c)
            End Set
        End Property

        Public Property FullName As String
            Get
                Return _FullName
            End Get
            Set(value As String)
                _FullName = value.Trim(" "c)
            End Set
        End Property

        Public ReadOnly Property ShortNameWithStiffener As String
            Get
                Return _ShortName.Trim(" "c) & IIf(String.IsNullOrWhiteSpace(_SurfaceImplicitStiffenerName), "", " [" & _SurfaceImplicitStiffenerName.Trim(" "c) & "]")
            End Get
        End Property

        Public ReadOnly Property FullNameWithStiffenner As String
            Get
                Return _FullName.Trim(" "c) & IIf(String.IsNullOrWhiteSpace(_SurfaceImplicitStiffenerName), "", " [" & _SurfaceImplicitStiffenerName.Trim(" "c) & "]")
            End Get
        End Property

        Public Property HasSurfaceImplicitStiffener As Boolean = False
        Public Property SurfaceImplicitStiffenerName As String = ""
        Public Property SurfaceImplicitStiffenerFactorS As Double = 0.0
        Public Property HasLineicStiffener As Boolean = False
        Public Property LineicStiffenerDef As String = ""
        Public Property LineicStiffenerWidth As Double = 0.0
        Public Property LineicStiffenerFoldDef As String = ""
        Public Property LineicStiffenerFoldWidth As Double = 0.0
        Public Property LineicStiffenerSecondaryDef As String = ""
        Public Property LineicStiffenerSecondaryWidth As Double = 0.0
        Public ReadOnly Property IsFoldedLineicStiffener As Boolean
            Get
                ' True only for a fold definition without a secondary profile; a name with both
                ' counts as unfolded.
                Return Not String.IsNullOrEmpty(_LineicStiffenerFoldDef) AndAlso String.IsNullOrEmpty(_LineicStiffenerSecondaryDef)
            End Get
        End Property
        Public Property IsSurfacicStiffener As Boolean = False
        Public Property SurfacicStiffenerWidth As Integer = 0
        Public Property SurfacicStiffenerDef As String = ""

    End Class

    ''' <summary>
    ''' Specify a filter when selecting block objects
    ''' </summary>
    Public Class GetInstanceRef
        Inherits GetObject
        Public Overrides Function CustomGeometryFilter(ByVal rhObject As RhinoObject, ByVal geometry As GeometryBase, ByVal componentIndex As Rhino.Geometry.ComponentIndex) As Boolean
            ' Only model-space instance references can be picked, so copies placed in layout space
            ' are rejected.
            If rhObject IsNot Nothing AndAlso geometry IsNot Nothing AndAlso (TypeOf geometry Is InstanceReferenceGeometry And rhObject.Attributes.Space = ActiveSpace.ModelSpace) Then
                Return True
            End If
            Return False
        End Function
    End Class
End Class
End Namespace
