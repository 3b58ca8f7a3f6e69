Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports MarineWeightSchedule.SelteRen
Imports Report = MarineWeightSchedule.MarineWeightSchedule.TK_Command_ProjectWeightReport

''' <summary>
''' The report's workbook, taken from the command's own method (the save dialog stands after it), on
''' the template shipped beside the plug-in, for a model in millimetres made through the stand-in.
''' </summary>
Public Class ProjectWeightReportTests

    ''' <summary>
    ''' In millimetre units the report must scale lengths to metres, which every expected mass below
    ''' relies on. The name is checked at the end among the workbook's text.
    ''' </summary>
    Private Function NewMillimetreDoc() As RhinoDoc
        Dim doc = TestHost.NewDoc()
        doc.ModelUnitSystem = UnitSystem.Millimeters
        doc.Name = "Hull.3dm"
        Return doc
    End Function

    ''' <summary>
    ''' Each call adds a new black layer. The layer name alone carries the mass, margin, offset and
    ''' stiffener data that the report reads.
    ''' </summary>
    Private Function OnLayer(doc As RhinoDoc, layerName As String) As ObjectAttributes
        Return New ObjectAttributes With {.LayerIndex = doc.Layers.Add(layerName, Color.Black)}
    End Function

    ''' <summary>
    ''' A flat rectangle in the z = 0 plane from the origin to (x, y), so its area is x × y and its
    ''' height is zero.
    ''' </summary>
    Private Function Rectangle(x As Double, y As Double) As NurbsSurface
        Return NurbsSurface.CreateFromCorners(Point3d.Origin, New Point3d(x, 0, 0), New Point3d(x, y, 0), New Point3d(0, y, 0))
    End Function

    ''' <summary>Runs the report's workbook method (of the older copy when asked) on the template; returns its result, the workbook and what it printed.</summary>
    Private Function BuildWorkbook(doc As RhinoDoc, ByRef workbook As IWorkbook, Optional ByRef output As String = "", Optional older As Boolean = False) As Result
        ' The template is read from the folder of the assembly holding the command. A new workbook
        ' is built from it on each call, so runs never write into one another's workbook.
        Dim template As String = Path.Combine(Path.GetDirectoryName(GetType(Report).Assembly.Location), "PWE_Model.xlsx")
        Using stream As New FileStream(template, FileMode.Open, FileAccess.Read)
            workbook = New XSSFWorkbook(stream)
        End Using
        ' Both commands keep the workbook method non-public, so it is looked up by name through
        ' reflection. The older one takes the workbook and document; the newer one also takes a
        ' third argument, given here as 1.0.
        Dim report As Object = If(older, New Global.MarineWeightSchedule.MarineStructureWorkshop.ExT_ProjectWeightReport(), New Report())
        Dim args As Object() = If(older, {workbook, doc}, {workbook, doc, 1.0})
        Dim outcome As Result
        ' An exception thrown inside the method reaches the test wrapped by Invoke. The output is
        ' whatever the method printed to the console meanwhile.
        output = TestHost.Typing("", Sub() outcome = CType(report.GetType().GetMethod("WeigthEstimateReportToWorkBook", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(report, args), Result))
        Return outcome
    End Function

    ''' <summary>Evaluated value of the cell in column col of the row whose first cell reads item.</summary>
    Private Function ValueOf(workbook As IWorkbook, sheet As String, item As String, col As Integer) As Double
        Dim s = workbook.GetSheet(sheet)
        ' Rows are scanned from the top and the first match wins. Empty rows and rows whose first
        ' cell is not text are skipped, and the label is compared after trimming.
        For r = 0 To s.LastRowNum
            Dim row = s.GetRow(r)
            If row IsNot Nothing AndAlso row.GetCell(0) IsNot Nothing AndAlso row.GetCell(0).CellType = CellType.String AndAlso row.GetCell(0).StringCellValue.Trim() = item Then
                Dim cell = row.GetCell(col)
                ' Formula cells are evaluated here rather than read from a cached value; other
                ' cells are read directly as numbers.
                Return If(cell.CellType = CellType.Formula, workbook.GetCreationHelper().CreateFormulaEvaluator().Evaluate(cell).NumberValue, cell.NumericCellValue)
            End If
        Next
        ' A missing label fails the test and names the sheet, instead of returning a zero that
        ' could match an expected zero.
        Throw New Xunit.Sdk.XunitException(item & " not found on " & sheet)
    End Function

    Private Function AllText(workbook As IWorkbook) As String
        Dim text As New System.Text.StringBuilder
        For Each sheet As ISheet In workbook
            For Each row As IRow In sheet
                ' Only text cells are gathered, so the placeholder checks below see literal
                ' strings and not formula results.
                For Each cell In row.Cells.Where(Function(c) c.CellType = CellType.String)
                    text.AppendLine(cell.StringCellValue)
                Next
            Next
        Next
        Return text.ToString()
    End Function

    <Fact>
    Public Sub ReportFillsEverySheetWithMassesCentresTotalsAndBillOfMaterials()
        Dim doc = NewMillimetreDoc()
        ' A box with 100 mm sides holds 10^6 mm³ = 0.001 m³, and 0.001 × 7850 gives the 7.85
        ' expected below, with its x centre at 50.
        doc.Objects.AddBrep(Brep.CreateFromBox(New BoundingBox(Point3d.Origin, New Point3d(100, 100, 100))), OnLayer(doc, "Ballast (7850)"))
        ' A 100 × 100 profile extruded 1000 mm gives 0.01 m³ × 7850 = 78.5, with its mid-height at
        ' 500.
        doc.Objects.AddExtrusion(Extrusion.Create(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(100, 0, 0), New Point3d(100, 100, 0), New Point3d(0, 100, 0), New Point3d(0, 0, 0)}), 1000, True), OnLayer(doc, "Keel (7850)"))
        ' 2 m² × 120 × 1.05 = 252. Its height of zero plus the |0.3| offset gives the 0.3 expected
        ' in column 7.
        doc.Objects.AddSurface(Rectangle(2000, 1000), OnLayer(doc, "Hull plate (120) %5% |0.3|"))
        ' 4 m² × 40 = 160. The bracketed stiffener adds no mass, since the total below counts the
        ' deck as 160; it only adds a bill-of-materials line.
        doc.Objects.AddBrep(Brep.CreateFromSurface(Rectangle(4000, 1000)), OnLayer(doc, "Deck [Deck stiffeners s=0.5] (40)"))
        ' Legs of 3000 and 2000 mm make 5 m × 9 = 45. The length-weighted x centre is (3000 × 1500
        ' + 2000 × 3000) / 5000 = 2100.
        doc.Objects.AddCurve(New PolylineCurve({New Point3d(0, 0, 0), New Point3d(3000, 0, 0), New Point3d(3000, 2000, 0)}), OnLayer(doc, "Frames A:100x8 BT50 (9)"))
        Dim fittings = OnLayer(doc, "Fittings (12) %10%")
        ' Four points × 12 × 1.10 = 52.8, with a mean x of (0 + 10 + 10 + 0) / 4 = 5.
        For Each p In {New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(10, 10, 0), New Point3d(0, 10, 0)}
            doc.Objects.AddPoint(p, fittings)
        Next
        Dim equipment = OnLayer(doc, "Equipment")
        Dim pump = doc.InstanceDefinitions.Add("Pump", "", Point3d.Origin, {New LineCurve(Point3d.Origin, New Point3d(1, 0, 0))}, Nothing)
        doc.Objects.AddInstanceObject(pump, Transform.Translation(1000, 0, 0), equipment)
        doc.Objects.AddInstanceObject(pump, Transform.Translation(3000, 0, 0), equipment)
        ' Data is set through the first instance only. Yet the expected mass is 2 × 250 = 500, and
        ' x is 2000, the mean of the insertions at 1000 and 3000, so both instances count under
        ' one label.
        GCenterBlockDataClass.SetGBlockData(doc.Objects.First(Function(o) TypeOf o Is InstanceObject), 250, New Point3d(1000, 0, 500), "Main pump")

        Dim workbook As IWorkbook = Nothing
        Assert.Equal(Result.Success, BuildWorkbook(doc, workbook))

        ' Mass = unit mass x quantity x (1 + margin) x unit ratio to metres.
        Assert.Equal(7.85, ValueOf(workbook, "Volumes", "Ballast", 4), 6)
        Assert.Equal(78.5, ValueOf(workbook, "Volumes", "Keel", 4), 6)
        ' Column 7 holds the vertical centre in model units, not metres: 500 is the keel's
        ' mid-height in millimetres.
        Assert.Equal(500, ValueOf(workbook, "Volumes", "Keel", 7), 6)
        Assert.Equal(252, ValueOf(workbook, "Surfaces", "Hull plate", 4), 6)
        Assert.Equal(0.3, ValueOf(workbook, "Surfaces", "Hull plate", 7), 6)
        Assert.Equal(160, ValueOf(workbook, "Surfaces", "Deck [Deck stiffeners]", 4), 6)
        Assert.Equal(45, ValueOf(workbook, "Curves", "Frames A:100x8 BT50", 4), 6)
        ' Column 5 holds the x centre, also in millimetres.
        Assert.Equal(2100, ValueOf(workbook, "Curves", "Frames A:100x8 BT50", 5), 6)
        Assert.Equal(52.8, ValueOf(workbook, "Points", "Fittings", 4), 6)
        Assert.Equal(5, ValueOf(workbook, "Points", "Fittings", 5), 6)
        Assert.Equal(500, ValueOf(workbook, "Points", "Equipment // Main pump", 4), 6)
        Assert.Equal(2000, ValueOf(workbook, "Points", "Equipment // Main pump", 5), 6)

        ' Totals on Results row 15, read back through NPOI's evaluator as the command does.
        Dim results = workbook.GetSheet("Results")
        ' The seven masses sum to 1096.15.
        Dim total As Double = 7.85 + 78.5 + 252 + 160 + 45 + 52.8 + 500
        ' Row index 14 is zero-based, so this reads the sheet's row 15. Column 1 holds the total
        ' mass and column 2 the x centre.
        Assert.Equal(total, NPOI_Tools.GetCellNumericValue(results, 14, 1), 6)
        ' The x centre of gravity is the mass-weighted mean of the item centres 50, 50, 1000,
        ' 2000, 2100, 5 and 2000.
        Dim xg As Double = (7.85 * 50 + 78.5 * 50 + 252 * 1000 + 160 * 2000 + 45 * 2100 + 52.8 * 5 + 500 * 2000) / total
        Assert.Equal(xg, NPOI_Tools.GetCellNumericValue(results, 14, 2), 6)
        ' Two previews, each showing the red cross at the centre of gravity.
        Assert.Equal(2, workbook.GetAllPictures().Count)
        For Each picture As IPictureData In workbook.GetAllPictures()
            Using preview As New Bitmap(New MemoryStream(picture.Data))
                Assert.Equal("image/png", picture.MimeType)
                ' Every pixel index is tried, so one exactly red pixel anywhere in the image is
                ' enough to pass.
                Assert.Contains(Enumerable.Range(0, preview.Width * preview.Height), Function(i) preview.GetPixel(i Mod preview.Width, i \ preview.Width).ToArgb() = Color.Red.ToArgb())
            End Using
        Next

        ' Bill of materials: quantities with their margins, stiffeners from the layer names.
        Dim bom = workbook.GetSheet("BillOfMaterials")
        ' The plate area of 2,000,000 mm² carries its 5% margin; the quantities stay in model
        ' units.
        Assert.Equal(2000000 * 1.05, ValueOf(workbook, "BillOfMaterials", "Hull plate", 1), 3)
        ' The implicit stiffener quantity is the deck area divided by the s factor: 4,000,000 /
        ' 0.5.
        Assert.Equal(4000000 / 0.5, ValueOf(workbook, "BillOfMaterials", "Deck stiffeners", 1), 3)
        ' The frame's 5000 mm length times 150, which is the 100 mm profile plus the 50 mm fold.
        ' It is listed under th.8, taken from the thickness in 100x8.
        Assert.Equal(5000 * 150, ValueOf(workbook, "BillOfMaterials", "th.8", 1), 3)
        ' Points count one each, and the 10% margin raises the mass but not this count of 4.
        Assert.Equal(4, ValueOf(workbook, "BillOfMaterials", "Fittings", 1), 6)
        ' The two inserted pumps give a count of 2.
        Assert.Equal(2, ValueOf(workbook, "BillOfMaterials", "Equipment // Main pump", 1), 6)

        Dim text As String = AllText(workbook)
        ' All template placeholders must have been replaced, and the document name must appear
        ' somewhere in the workbook.
        Assert.DoesNotContain("%Date%", text)
        Assert.DoesNotContain("%RhinoDoc%", text)
        Assert.DoesNotContain("%DocUnit%", text)
        Assert.Contains("Hull.3dm", text)
    End Sub

    <Fact>
    Public Sub LayerNamesGiveMassMarginOffsetAndStiffeners()
        ' The mass in parentheses may use a decimal comma, so (12,5) reads as 12.5. The %…% part
        ' gives the margin and |…| the vertical offset, and all three are dropped from the short
        ' name.
        Dim plate = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Hull plate (12,5) %5% |0.3|"})
        Assert.Equal("Hull plate", plate.ShortName)
        Assert.Equal(12.5, plate.Mass)
        Assert.Equal(5, plate.Margin)
        Assert.Equal(0.3, plate.VerticalOffset)

        ' The bracket holds the stiffener name and its s factor. The factor is cut out of the
        ' name, leaving a doubled space that Trim does not remove. The (3) inside stays part of
        ' the stiffener name, while the (40) outside is the mass.
        Dim deck = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Deck [Deck stiffeners s=0.5 (3)] (40)"})
        Assert.True(deck.HasSurfaceImplicitStiffener)
        Assert.Equal(0.5, deck.SurfaceImplicitStiffenerFactorS)
        Assert.Equal("Deck stiffeners  (3)", deck.SurfaceImplicitStiffenerName.Trim())
        Assert.Equal(40, deck.Mass)
        Assert.Equal("Deck", deck.ShortName)

        ' A:WxT gives the width and thickness, BT gives the fold width and makes the stiffener
        ' folded, and its definition label is th. plus the thickness.
        Dim folded = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Frames A:100x8 BT50"})
        Assert.True(folded.IsFoldedLineicStiffener)
        Assert.Equal("th.8", folded.LineicStiffenerDef)
        Assert.Equal(100, folded.LineicStiffenerWidth)
        Assert.Equal(50, folded.LineicStiffenerFoldWidth)

        ' An S: profile after the main one is kept as the secondary definition, and with no fold
        ' the stiffener is not folded.
        Dim secondary = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Girders A:200x10 S:80x8"})
        Assert.False(secondary.IsFoldedLineicStiffener)
        Assert.Equal("80x8", secondary.LineicStiffenerSecondaryDef)

        ' A main profile alone is a lineic stiffener; a fold and a secondary profile are both read.
        Dim profile = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Longitudinals A:120x6"})
        Assert.True(profile.HasLineicStiffener)
        Assert.Equal(120, profile.LineicStiffenerWidth)
        ' BF also sets a fold width, alongside an S: secondary.
        Dim both = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Web frames A:300x12 BF60 S:90x8"})
        Assert.Equal(60, both.LineicStiffenerFoldWidth)
        Assert.Equal("90x8", both.LineicStiffenerSecondaryDef)

        ' An S: profile placed first, with no A: profile, marks a surfacic stiffener instead.
        Dim surfacic = GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "S:200x10 (15)"})
        Assert.True(surfacic.IsSurfacicStiffener)
        Assert.Equal(200, surfacic.SurfacicStiffenerWidth)
        ' A name with no mass in parentheses gives 0.
        Assert.Equal(0, GCenterBlockDataClass.GetLayerInfos(New Layer With {.Name = "Plain"}).Mass)
    End Sub

    <Fact>
    Public Sub PointLayersKeepTheirHeightPlusTheOffsetInBothReports()
        Dim doc = NewMillimetreDoc()
        Dim fittings = OnLayer(doc, "Fittings (12) |0.3|")
        ' Heights of 100 and 300 give a mean of 200, plus the 0.3 offset gives 200.3, and the
        ' newer and older reports must both agree.
        doc.Objects.AddPoint(New Point3d(0, 0, 100), fittings)
        doc.Objects.AddPoint(New Point3d(10, 0, 300), fittings)
        For Each older In {False, True}
            Dim workbook As IWorkbook = Nothing
            Assert.Equal(Result.Success, BuildWorkbook(doc, workbook, older:=older))
            Assert.Equal(200.3, ValueOf(workbook, "Points", "Fittings", 7), 6)
        Next
    End Sub

    <Fact>
    Public Sub OpenPolysurfacesFailTheReportAndAreSelected()
        Dim doc = NewMillimetreDoc()
        Dim open = Brep.CreateFromSurface(Rectangle(100, 100))
        ' Two faces appended into one Brep leave naked edges, so the polysurface is open.
        open.Append(Brep.CreateFromSurface(NurbsSurface.CreateFromCorners(Point3d.Origin, New Point3d(0, 100, 0), New Point3d(0, 100, 100), New Point3d(0, 0, 100))))
        Dim id = doc.Objects.AddBrep(open, OnLayer(doc, "Bulkhead (50)"))

        Dim workbook As IWorkbook = Nothing
        Dim output As String = ""
        Assert.Equal(Result.Failure, BuildWorkbook(doc, workbook, output))
        Assert.Contains("Opened polysurfaces are not allowed", output)
        Assert.Contains(id.ToString(), output)
        ' A positive value from IsSelected means the report left the offending object selected.
        Assert.True(doc.Objects.Find(id).IsSelected(False) > 0)
    End Sub

    <Fact>
    Public Sub EmptyModelGivesZeroTotals()
        Dim workbook As IWorkbook = Nothing
        ' With no objects the report still succeeds, and both the total mass and the x centre on
        ' row 15 read 0.
        Assert.Equal(Result.Success, BuildWorkbook(NewMillimetreDoc(), workbook))
        Assert.Equal(0, NPOI_Tools.GetCellNumericValue(workbook.GetSheet("Results"), 14, 1))
        Assert.Equal(0, NPOI_Tools.GetCellNumericValue(workbook.GetSheet("Results"), 14, 2))
    End Sub

End Class
