Imports System.Drawing
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports MarineWeightSchedule.SelteRen

''' <summary>
''' Each fact builds a fresh model and feeds typed input through TestHost.Typing, which returns the
''' printed prompts and messages. Each typed line answers the next prompt in order, and running out
''' of lines acts like a cancel.
''' </summary>
Public Class GBlockTests

    ''' <summary>
    ''' Two block definitions: "Pump" (a 4x2x2 box) with copies pump1 at (10,0,0) and pump2 at (20,0,0)
    ''' on layer "Equipment", and "Valve" (a line) with copy valve1 at (0,5,0) on the default layer.
    ''' </summary>
    Private Function TwoBlockModel() As RhinoDoc
        Dim doc = TestHost.NewDoc()
        Dim equipment As Integer = doc.Layers.Add("Equipment", Color.Black)
        ' The Pump box spans the origin to (4,2,2) in definition coordinates, so a copy's
        ' translation maps definition points straight to world points: pump1 adds (10,0,0) and
        ' pump2 adds (20,0,0).
        Dim pump = doc.InstanceDefinitions.Add("Pump", "", Point3d.Origin, {Brep.CreateFromBox(New BoundingBox(Point3d.Origin, New Point3d(4, 2, 2)))}, Nothing)
        Dim valve = doc.InstanceDefinitions.Add("Valve", "", Point3d.Origin, {New LineCurve(Point3d.Origin, New Point3d(1, 0, 0))}, Nothing)
        doc.Objects.AddInstanceObject(pump, Transform.Translation(10, 0, 0), New ObjectAttributes With {.Name = "pump1", .LayerIndex = equipment})
        doc.Objects.AddInstanceObject(pump, Transform.Translation(20, 0, 0), New ObjectAttributes With {.Name = "pump2", .LayerIndex = equipment})
        doc.Objects.AddInstanceObject(valve, Transform.Translation(0, 5, 0), New ObjectAttributes With {.Name = "valve1"})
        Return doc
    End Function

    Private Function Named(doc As RhinoDoc, name As String) As RhinoObject
        Return doc.Objects.First(Function(o) o.Name = name)
    End Function

    Private Function Definition(doc As RhinoDoc, name As String) As InstanceDefinition
        Return doc.InstanceDefinitions.First(Function(d) d.Name = name)
    End Function

    Private Sub SetPumpData(doc As RhinoDoc, Optional mass As Double = 250)
        ' The centre is given in world coordinates on pump1. Subtracting pump1's (10,0,0)
        ' translation gives (2,1,0) in definition coordinates, and every copy of Pump then shares
        ' that value. A mass of 0 is passed by the last fact to get the red marker.
        GCenterBlockDataClass.SetGBlockData(Named(doc, "pump1"), mass, New Point3d(12, 1, 0), "Main pump")
    End Sub

    <Fact>
    Public Sub SetDataStoresTheCentreInDefinitionCoordinatesAndAGreenPoint()
        Dim doc = TwoBlockModel()
        Dim outcome As Result = Result.Failure
        ' The lines answer, in order, the object pick by name, the centre as x,y,z, the mass and
        ' the display name. Scripted mode keeps the name prompt on the command line instead of a
        ' dialog.
        TestHost.Typing("pump1" & vbLf & "12,1,0" & vbLf & "250" & vbLf & "Main pump" & vbLf, Sub() outcome = New SetDataUnderTest().Run(RunMode.Scripted))

        Assert.Equal(Result.Success, outcome)
        Dim data = GCenterBlockDataClass.ReadFromGBlockDef(Definition(doc, "Pump"), doc)
        Assert.Equal(250, data.Mass)
        Assert.Equal("Main pump", data.Name)
        ' The world point (12,1,0) minus pump1's translation (10,0,0) gives (2,1,0).
        Assert.Equal(New Point3d(2, 1, 0), data.GLocationBlock)
        ' Single requires exactly one marker point in the definition. This test expects it to be
        ' named GPointDefinition and placed at the stored centre.
        Dim marker = Definition(doc, "Pump").GetObjects().Single(Function(o) o.Name = "GPointDefinition")
        Assert.Equal(New Point3d(2, 1, 0), DirectCast(marker.Geometry, Geometry.Point).Location)
        Assert.Equal(Color.Green.ToArgb(), marker.Attributes.ObjectColor.ToArgb())

        ' A second run on the other copy offers the stored values; empty lines keep them.
        Dim prompts As String = TestHost.Typing("pump2" & vbLf & vbLf & vbLf & vbLf, Sub() outcome = New SetDataUnderTest().Run(RunMode.Scripted))
        Assert.Equal(Result.Success, outcome)
        ' Picking pump2 offers the stored centre moved into pump2's frame: (2,1,0) plus (20,0,0)
        ' gives 22,1,0.
        Assert.Contains("<22,1,0>", prompts)
        Assert.Equal(New Point3d(2, 1, 0), GCenterBlockDataClass.ReadFromGBlockDef(Definition(doc, "Pump"), doc).GLocationBlock)
        ' The definition still holds only the box and one marker, so a second run replaces the
        ' marker instead of adding another.
        Assert.Equal(2, Definition(doc, "Pump").GetObjects().Length)
    End Sub

    <Fact>
    Public Sub ReadDataPrintsThisCopysCentreThenTheCentreOfAllCopies()
        Dim doc = TwoBlockModel()
        SetPumpData(doc)
        Dim outcome As Result = Result.Failure
        ' Reading through pump2 prints pump2's world centre (22,1,0). It also prints the mean over
        ' both copies: x = (12 + 22) / 2 = 17.
        Dim output As String = TestHost.Typing("pump2" & vbLf, Sub() outcome = New ReadDataUnderTest().Run(RunMode.Scripted))

        Assert.Equal(Result.Success, outcome)
        Assert.Contains("Main pump: 250 kg  (22,1,0)", output)
        Assert.Contains("Gravity center of all copies: 17,1,0", output)
    End Sub

    <Fact>
    Public Sub GetListPrintsOneLinePerDefinition()
        Dim doc = TwoBlockModel()
        SetPumpData(doc)
        ' GetList asks for nothing, so empty input is enough. The output is split on CR and LF
        ' with empty entries dropped, so each list line can be matched on its own.
        Dim output As String = TestHost.Typing("", Sub() Call New GetListUnderTest().Run(RunMode.Scripted))

        Dim lines = output.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains(lines, Function(l) l.StartsWith("""Pump""") AndAlso l.Contains("is a GBlock") AndAlso l.Contains("Mass=250 kg") AndAlso l.Contains("""Main pump"""))
        Assert.Contains(lines, Function(l) l.StartsWith("""Valve""") AndAlso l.Contains("is not a GBlock"))
    End Sub

    <Fact>
    Public Sub SelectSelectsEveryModelCopyOfTheChosenGBlocks()
        Dim doc = TwoBlockModel()
        SetPumpData(doc)
        GCenterBlockDataClass.SetGBlockData(Named(doc, "valve1"), 3, New Point3d(0, 5, 0), "Valve")
        ' valve1 is a GBlock too and is preselected. The assertion below expects only the two
        ' pumps to be selected afterwards, in document order.
        Named(doc, "valve1").Select(True, True)

        ' The typed text chooses the GBlock by its stored display name, not by its block name.
        TestHost.Typing("Main pump" & vbLf, Sub() Call New SelectUnderTest().Run(RunMode.Interactive))

        Assert.Equal({"pump1", "pump2"}, doc.Objects.GetSelectedObjects(False, False).Select(Function(o) o.Name).ToArray())
    End Sub

    <Fact>
    Public Sub SelectNextMissingDataCyclesThroughTheCopiesLackingData()
        Dim doc = TwoBlockModel()
        ' Resetting the stored index makes the cycle start from a known point. Otherwise a setting
        ' left by an earlier run would change which copy is picked first.
        TestHost.LoadedPlugIn().Settings.SetInteger("Ext_GBlock_MissingIndex", 0)
        Dim picked As New List(Of String)
        For i = 1 To 2
            TestHost.Typing("", Sub() Call New SelectNextMissingDataUnderTest().Run(RunMode.Scripted))
            ' Single checks that each run leaves exactly one object selected.
            picked.Add(doc.Objects.GetSelectedObjects(False, False).Single().Name)
        Next
        ' With no data anywhere, two runs from index 0 are expected to pick valve1 and then pump1.
        Assert.Equal({"valve1", "pump1"}, picked.ToArray())

        SetPumpData(doc)
        GCenterBlockDataClass.SetGBlockData(Named(doc, "valve1"), 3, New Point3d(0, 5, 0), "Valve")
        ' Once both definitions have data, nothing is missing and the command only prints a
        ' message.
        Dim output As String = TestHost.Typing("", Sub() Call New SelectNextMissingDataUnderTest().Run(RunMode.Scripted))
        Assert.Contains("Every GBlock of the model has its data", output)
    End Sub

    <Fact>
    Public Sub RenameWritesTheNewNameToTheDefinition()
        Dim doc = TwoBlockModel()
        SetPumpData(doc)
        Dim outcome As Result = Result.Failure
        ' The first line picks the GBlock from the list by display name, and the second is the new
        ' name typed into the edit box.
        TestHost.Typing("Main pump" & vbLf & "Bilge pump" & vbLf, Sub() outcome = New RenameUnderTest().Run(RunMode.Interactive))

        Assert.Equal(Result.Success, outcome)
        Dim data = GCenterBlockDataClass.ReadFromGBlockDef(Definition(doc, "Pump"), doc)
        Assert.Equal("Bilge pump", data.Name)
        ' Renaming leaves the stored mass untouched.
        Assert.Equal(250, data.Mass)

        ' A cancelled edit box renames nothing.
        TestHost.Typing("Bilge pump" & vbLf, Sub() outcome = New RenameUnderTest().Run(RunMode.Interactive))
        Assert.Equal(Result.Cancel, outcome)
        Assert.Equal("Bilge pump", GCenterBlockDataClass.ReadFromGBlockDef(Definition(doc, "Pump"), doc).Name)
    End Sub

    <Fact>
    Public Sub WorldCentreFollowsEachCopyOfARotatedAndMovedDefinition()
        Dim doc = TwoBlockModel()
        ' The rightmost transform applies first: a 90° turn about Z at the origin, then a lift of
        ' 5. The Pump point (2,1,0) turns to (-1,2,0) and lifts to (-1,2,5), the world centre
        ' given for pump3 below.
        Dim turned = Transform.Translation(0, 0, 5) * Transform.Rotation(Math.PI / 2, Vector3d.ZAxis, Point3d.Origin)
        doc.Objects.AddInstanceObject(Definition(doc, "Pump").Index, turned, New ObjectAttributes With {.Name = "pump3"})
        GCenterBlockDataClass.SetGBlockData(Named(doc, "pump3"), 250, New Point3d(-1, 2, 5), "Main pump")

        Dim data As GCenterBlockDataClass = Nothing
        Dim world As Point3d
        ' Data set through the turned copy pump3 is read back through pump1. This shows the stored
        ' centre is per definition and is mapped through each copy's own transform: (2,1,0) plus
        ' (10,0,0) gives (12,1,0).
        Assert.True(GCenterBlockDataClass.GetGBlockData(Named(doc, "pump1"), data, world))
        ' AssertNear is needed because the rotation leaves small floating-point error in the
        ' stored point.
        AssertNear(New Point3d(2, 1, 0), data.GLocationBlock)
        AssertNear(New Point3d(12, 1, 0), world)
    End Sub

    <Fact>
    Public Sub GroupedDataSumsCopiesFiltersLayersAndFailsWithoutData()
        Dim doc = TwoBlockModel()
        Dim pump = Definition(doc, "Pump")
        Dim name As String = "", mass, unitMass As Double, centre, inertia As Point3d, qty As Integer
        ' Without data the call fails but still counts the two copies in qty.
        Assert.False(GCenterBlockDataClass.GetGblockDefinitionGroupedData(pump, name, mass, centre, unitMass, qty, inertia))
        Assert.Equal(2, qty)

        SetPumpData(doc)
        ' pump3 is added after the data was set, yet it shares the definition's data. It sits on
        ' the default layer, not on Equipment.
        doc.Objects.AddInstanceObject(pump.Index, Transform.Translation(30, 0, 0), New ObjectAttributes With {.Name = "pump3"})
        Assert.True(GCenterBlockDataClass.GetGblockDefinitionGroupedData(pump, name, mass, centre, unitMass, qty, inertia))
        Assert.Equal(3, qty)
        ' Three copies of 250 give 750, and the centre x is (12 + 22 + 32) / 3 = 22.
        Assert.Equal(750, mass)
        Assert.Equal(New Point3d(22, 1, 0), centre)
        ' The x offsets from the group centre are -10, 0 and 10, with no y or z offset. The sum of
        ' squares is 200, which appears about y and z but not x and carries no mass factor.
        Assert.Equal(New Point3d(0, 200, 200), inertia)

        Dim equipment As Integer = doc.Layers.First(Function(l) l.Name = "Equipment").Index
        ' Filtering on the Equipment layer drops pump3. This leaves pump1 and pump2, with centre x
        ' = (12 + 22) / 2 = 17. The returned name is then prefixed with the layer name.
        Assert.True(GCenterBlockDataClass.GetGblockDefinitionGroupedData(pump, name, mass, centre, unitMass, qty, inertia, True, equipment))
        Assert.Equal("Equipment // Main pump", name)
        Assert.Equal(2, qty)
        Assert.Equal(New Point3d(17, 1, 0), centre)
    End Sub

    <Fact>
    Public Sub MissingDataCancelledPromptAndZeroMassPaths()
        Dim doc = TwoBlockModel()
        Dim outcome As Result = Result.Success
        ' valve1's definition has no data, so reading it fails with a message.
        Dim output As String = TestHost.Typing("valve1" & vbLf, Sub() outcome = New ReadDataUnderTest().Run(RunMode.Scripted))
        Assert.Equal(Result.Failure, outcome)
        Assert.Contains("This block has no gravity center data", output)

        ' The input ends at the centre prompt: nothing is written.
        TestHost.Typing("pump1" & vbLf, Sub() outcome = New SetDataUnderTest().Run(RunMode.Scripted))
        Assert.Equal(Result.Failure, outcome)
        Assert.Equal("", Definition(doc, "Pump").Description)

        ' The input ends at the name prompt or its dialog: nothing is written either.
        For Each mode In {RunMode.Scripted, RunMode.Interactive}
            ' Three answers are typed, so the fourth, the name, meets the end of input. In
            ' scripted mode that is the command-line prompt; in interactive mode it is the edit
            ' box.
            TestHost.Typing("pump1" & vbLf & "12,1,0" & vbLf & "250" & vbLf, Sub() outcome = New SetDataUnderTest().Run(mode))
            Assert.Equal(Result.Failure, outcome)
            Assert.Equal("", Definition(doc, "Pump").Description)
        Next

        ' A pick that ends the input cancels before any prompt.
        TestHost.Typing("", Sub() outcome = New SetDataUnderTest().Run(RunMode.Scripted))
        Assert.Equal(Result.Nothing, outcome)

        ' A mass of 0 gives a red marker, where the mass of 250 earlier gave green.
        SetPumpData(doc, 0)
        Dim marker = Definition(doc, "Pump").GetObjects().Single(Function(o) o.Name = "GPointDefinition")
        Assert.Equal(Color.Red.ToArgb(), marker.Attributes.ObjectColor.ToArgb())
    End Sub

    Private Sub AssertNear(expected As Point3d, actual As Point3d)
        ' Points count as equal within a distance of 1e-9.
        Assert.True(expected.DistanceTo(actual) < 0.000000001, expected.ToString() & " <> " & actual.ToString())
    End Sub

End Class
