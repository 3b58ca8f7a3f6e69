' Produces an Excel bill of weights for the visible layers of the active document and of the
' models in its worksession, then saves and opens it. RunCommand loads the PWE_Model.xlsx template
' that sits beside the plugin, passes it to WeigthEstimateReportToWorkBook, flags recalculation
' and writes the file the user picks. That method writes title rows and calls EstimateLayerWeight
' for each matching layer to append rows to the Points, Curves, Surfaces and Volumes sheets. It
' then pairs FillResultsRows with FillResultSheet to total each sheet and link those totals into
' the Results sheet. Masses and mass moments stay live Excel formulas over the stored quantities.
' A floating view with a ProjectWeightEstimatePreview conduit marks the overall gravity center and
' supplies two snapshots embedded in Results.
Imports System.Runtime.InteropServices
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Rhino.Geometry
Imports System.IO
Imports System.Windows.Forms
Imports RhinoWindows
Imports MarineWeightSchedule.SelteRen

Namespace MarineStructureWorkshop

  ''' <summary>
  ''' Rhino command whose RunCommand drives the whole report; the nested conduit and the private
  ''' helpers all work on the workbook and document handed down from it.
  ''' </summary>
  Public Class ExT_ProjectWeightReport
    Inherits Command

    ''' <summary>
    ''' Outcome of one EstimateLayerWeight call: Success drops to False on any object that cannot be
    ''' measured, and ErrMessage gathers one paragraph per such object so the caller can join
    ''' messages from several layers into one dialog.
    ''' </summary>
    Private Structure ELW_Result
      Public Success As Boolean
      Public ErrMessage As String
    End Structure
    ''' <summary>
    ''' Overlay for the report view: a red X at GravityCenter and three red axis-parallel lines
    ''' reaching 200000 model units either way, shown only in the viewport whose ID it was built
    ''' with. Enabled is set in the constructor, so drawing starts as soon as the object exists.
    ''' </summary>
    Public Class ProjectWeightEstimatePreview
      Inherits DisplayConduit

      Private _GravityCenter As Rhino.Geometry.Point3d
      Public Property GravityCenter As Rhino.Geometry.Point3d
        Get
          Return _GravityCenter
        End Get
        Set(ByVal value As Rhino.Geometry.Point3d)
          _GravityCenter = value
        End Set
      End Property
      ''' <summary>
      ''' Viewport filter for DrawForeground, set once by the constructor.
      ''' </summary>
      Private _ID As Guid

      Public Sub New(ByVal GravityCenter As Rhino.Geometry.Point3d, ByVal ID As Guid)
        _GravityCenter = GravityCenter
        _ID = ID
        Enabled = True
      End Sub

      ''' <summary>
      ''' Adds the full extent of the cross to the scene bounds so ZoomExtents frames all three
      ''' lines. This runs without the viewport check DrawForeground uses, so the extents of other
      ''' views include the box as well.
      ''' </summary>
      Protected Overrides Sub CalculateBoundingBox(ByVal e As CalculateBoundingBoxEventArgs)
        MyBase.CalculateBoundingBox(e)
        Dim GravityCenterBox = New BoundingBox(New List(Of Point3d) From
                                             {New Point3d(GravityCenter.X + 200000, GravityCenter.Y, GravityCenter.Z),
                                              New Point3d(GravityCenter.X - 200000, GravityCenter.Y, GravityCenter.Z),
                                              New Point3d(GravityCenter.X, GravityCenter.Y + 200000, GravityCenter.Z),
                                              New Point3d(GravityCenter.X, GravityCenter.Y - 200000, GravityCenter.Z),
                                              New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z + 200000),
                                              New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z - 200000)}
                                               )
        e.IncludeBoundingBox(GravityCenterBox)
      End Sub

      Protected Overrides Sub DrawForeground(ByVal e As DrawEventArgs)
        MyBase.DrawForeground(e)
        ' Only the viewport created for the report gets the marker; other views of the same
        ' document draw nothing here.
        If e.Display.Viewport.Id = _ID Then
          e.Display.DrawPoint(GravityCenter, PointStyle.X, 5, System.Drawing.Color.Red)
          e.Display.DrawLine(New Point3d(GravityCenter.X + 200000, GravityCenter.Y, GravityCenter.Z), New Point3d(GravityCenter.X - 200000, GravityCenter.Y, GravityCenter.Z), System.Drawing.Color.Red, 2)
          e.Display.DrawLine(New Point3d(GravityCenter.X, GravityCenter.Y + 200000, GravityCenter.Z), New Point3d(GravityCenter.X, GravityCenter.Y - 200000, GravityCenter.Z), System.Drawing.Color.Red, 2)
          e.Display.DrawLine(New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z + 200000), New Point3d(GravityCenter.X, GravityCenter.Y, GravityCenter.Z - 200000), System.Drawing.Color.Red, 2)

        End If
      End Sub


    End Class

    ''' <summary>
    ''' Assigned by the constructor, so Instance returns Nothing until an object has been built, and
    ''' afterwards returns the most recent one.
    ''' </summary>
    Private Shared _instance As ExT_ProjectWeightReport
    Public Sub New()
      _instance = Me
    End Sub
    Public Overloads Shared ReadOnly Property Instance() As ExT_ProjectWeightReport
      Get
        Return _instance
      End Get
    End Property

    Public Overloads Overrides ReadOnly Property EnglishName() As String
      Get
        Return "ProjectWeightReport"
      End Get
    End Property

    ''' <summary>
    ''' Points the help button at a local file URL: UserManual.html in a Help folder beside the
    ''' application, opened at the bill-of-weights anchor.
    ''' </summary>
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
      Get
        Return SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#project_s_bill_of_weights"))
      End Get
    End Property

    ''' <summary>
    ''' Loads the template, fills it, asks where to save, writes it and opens it. Returns Failure
    ''' when filling or saving fails, Cancel when the save dialog is dismissed, and Success
    ''' otherwise; on Cancel the filled workbook is discarded.
    ''' </summary>
    Protected Overrides Function RunCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As Result

      ' The template is looked up next to the plugin assembly, not in the working folder, so it
      ' has to ship with the plugin binaries.
      Dim ExcelFile As String = IO.Path.Combine(My.Computer.FileSystem.GetFileInfo(PlugIn.Assembly.Location).DirectoryName, "PWE_Model.xlsx")
      Dim Wb As IWorkbook
      Try
        Using ExcelFileStream = New FileStream(ExcelFile, FileMode.Open, FileAccess.Read)
          Wb = New XSSFWorkbook(ExcelFileStream)
        End Using
      Catch ex As Exception
        ' A missing or locked template only produces a warning: an empty workbook takes its place,
        ' and the report step creates each sheet it needs, so a bare report is still produced
        ' without the template's layout or placeholders.
        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
        Wb = New XSSFWorkbook
      End Try

      ' The Result converts to Boolean here: Success is zero and reads as False, while any other
      ' value reads as True and ends the command with Failure before the save dialog appears.
      If WeigthEstimateReportToWorkBook(Wb, doc) Then Return Result.Failure

      ' Formulas written through NPOI carry no computed values, so each sheet is flagged for Excel
      ' to recalculate them when the file is opened.
      For Each Sheet As ISheet In Wb
        Sheet.ForceFormulaRecalculation = True
      Next

      Dim FileDlg As New SaveFileDialog With {.Filter = "Excel file (*.xlsx)|*.xlsx",
                                              .FilterIndex = 0,
                                              .RestoreDirectory = True,
                                              .AddExtension = True,
                                              .DefaultExt = ".xlsx"}
      ' The default file name follows the source. A worksession Hull.rws suggests
      ' hull_WeightEstimate.xlsx in the worksession's folder; otherwise a document named Deck.3dm
      ' suggests deck_WeightEstimate.xlsx in the document's folder. Lowercasing before Replace
      ' lets .3DM or .RWS match too, and leaves the rest of the name in lowercase.
      If String.IsNullOrEmpty(doc.Worksession.FileName) Then
        If Not String.IsNullOrEmpty(doc.Name) Then
          FileDlg.FileName = doc.Name.ToLower.Replace(".3dm", "_WeightEstimate.xlsx")
        End If
        If Not String.IsNullOrEmpty(doc.Path) Then
          FileDlg.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Path).DirectoryName
        End If
      Else
        FileDlg.FileName = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).Name.ToLower.Replace(".rws", "_WeightEstimate.xlsx")
        FileDlg.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).DirectoryName
      End If
      ' Dismissing the dialog writes no file and returns Cancel rather than Failure.
      If FileDlg.ShowDialog(RhinoWinApp.MainWindow) <> Windows.Forms.DialogResult.OK Then Return Result.Cancel
      Try
        ' FileMode.Create overwrites an existing file. After writing, the file is opened with its
        ' associated application. An error from either step is shown and turns into Failure, even
        ' when the file had already been written.
        Using ExcelFileStream = New FileStream(FileDlg.FileName, FileMode.Create, FileAccess.Write)
          Wb.Write(ExcelFileStream)
        End Using
        Diagnostics.Process.Start(FileDlg.FileName)
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
        Return Result.Failure
      End Try
      Return Result.Success
    End Function

    ''' <summary>
    ''' Fills the category sheets and the Results sheet of Workbook from doc, returning Success or
    ''' Failure. Order matters: title rows come first, then per-layer rows from EstimateLayerWeight,
    ''' then the total rows, because each total's ranges end at the row just above it. After any
    ''' layer error, no totals, pictures or placeholder values are written.
    ''' </summary>
    Private Function WeigthEstimateReportToWorkBook(ByRef Workbook As IWorkbook, ByVal doc As RhinoDoc) As Result
      Dim MySheet_Points As ISheet
      Dim MySheet_Curves As ISheet
      Dim MySheet_Surfaces As ISheet
      Dim MySheet_Volumes As ISheet
      Dim MyRow_Points As IRow

      ' Each category sheet is reused from the template when present and created otherwise. Its
      ' title row is the last row the sheet already holds, so layer rows land below any heading
      ' block the template carries; if that row is missing, it is created at the same index.
      MySheet_Points = Workbook.GetSheet("Points")
      If MySheet_Points Is Nothing Then
        MySheet_Points = Workbook.CreateSheet("Points")
      End If
      MyRow_Points = MySheet_Points.GetRow(MySheet_Points.LastRowNum)
      If MyRow_Points Is Nothing Then
        MyRow_Points = MySheet_Points.CreateRow(MySheet_Points.LastRowNum)
      End If

      MySheet_Curves = Workbook.GetSheet("Curves")
      If MySheet_Curves Is Nothing Then
        MySheet_Curves = Workbook.CreateSheet("Curves")
      End If
      Dim MyRow_Curve As IRow = MySheet_Curves.GetRow(MySheet_Curves.LastRowNum)
      If MyRow_Curve Is Nothing Then
        MyRow_Curve = MySheet_Curves.CreateRow(MySheet_Curves.LastRowNum)
      End If

      MySheet_Surfaces = Workbook.GetSheet("Surfaces")
      If MySheet_Surfaces Is Nothing Then
        MySheet_Surfaces = Workbook.CreateSheet("Surfaces")
      End If
      Dim MyRow_Surface As IRow = MySheet_Surfaces.GetRow(MySheet_Surfaces.LastRowNum)
      If MyRow_Surface Is Nothing Then
        MyRow_Surface = MySheet_Surfaces.CreateRow(MySheet_Surfaces.LastRowNum)
      End If

      MySheet_Volumes = Workbook.GetSheet("Volumes")
      If MySheet_Volumes Is Nothing Then
        MySheet_Volumes = Workbook.CreateSheet("Volumes")
      End If
      Dim MyRow_Volume As IRow = MySheet_Volumes.GetRow(MySheet_Volumes.LastRowNum)
      If MyRow_Volume Is Nothing Then
        MyRow_Volume = MySheet_Volumes.CreateRow(MySheet_Volumes.LastRowNum)
      End If

      ' Results only receives cells at fixed positions later, so no title row is looked up here.
      Dim MySheet_Results As ISheet = Workbook.GetSheet("Results")
      If MySheet_Results Is Nothing Then
        MySheet_Results = Workbook.CreateSheet("Results")
      End If

      ' Unit name of the model, used for the {0} markers in the labels below and for the %DocUnit%
      ' placeholder at the end.
      Dim DocSystemString As String = doc.GetUnitSystemName(True, False, True, True)
      ' All four category sheets share fourteen columns: item, quantity (count, length, area or
      ' volume), unit or specific mass, margin, mass, Xg Yg Zg, three geometric moments and three
      ' mass moments. EstimateLayerWeight, WriteItemToIRow and FillResultsRows address them by
      ' index 0 to 13, so only the labels can change here without moving data.
      NPOI_Tools.FillRow(MyRow_Points, New List(Of String) From {"Item", "Qty", "Unitary Mass (kg)", "Margin", "Mass(kg)",
                                        "Xg ({0})", "Yg ({0})", "Zg ({0})",
                                        "Ixx ({0}²)", "Iyy ({0}²)", "Izz ({0}²)",
                                        "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"},
                                 DocSystemString, True)
      NPOI_Tools.FillRow(MyRow_Curve, New List(Of String) From {"Item", "Length ({0})", "Lineic Mass (kg.m)", "Margin", "Mass(kg)",
                                                     "Xg ({0})", "Yg ({0})", "Zg ({0})",
                                                     "Ixx ({0}³)", "Iyy ({0}³)", "Izz ({0}³)",
                                                     "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"},
              DocSystemString, True)
      NPOI_Tools.FillRow(MyRow_Surface, New List(Of String) From {"Item", "Surface ({0}²)", "Surfacic Mass (kg.m²)", "Margin", "Mass(kg)",
                                                     "Xg ({0})", "Yg ({0})", "Zg ({0})",
                                                     "Ixx ({0}⁴)", "Iyy ({0}⁴)", "Izz ({0}⁴)",
                                                     "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"},
              DocSystemString, True)
      NPOI_Tools.FillRow(MyRow_Volume, New List(Of String) From {"Item", "Volume ({0}³)", "Volumic Mass (kg.m³)", "Margin", "Mass(kg)",
                                                     "Xg ({0})", "Yg ({0})", "Zg ({0})",
                                                     "Ixx ({0}⁵)", "Iyy ({0}⁵)", "Izz ({0}⁵)",
                                                     "Ixx (kg.{0}²)", "Iyy(kg.{0}²)", "Izz (kg.{0}²)"},
              DocSystemString, True)
      ' Rows are grouped by source: the file name of each worksession model in its listed order,
      ' then the active document's own layers under the marker ActiveDoc.
      Dim ModelNames As New List(Of String)

      For Each ModelPath In doc.Worksession.ModelPaths
        ' Only the file name is kept, to compare with the prefix carried by reference layer paths.
        ModelNames.Add(My.Computer.FileSystem.GetFileInfo(ModelPath).Name)
      Next
      ModelNames.Add("ActiveDoc")
      Dim Success As Boolean = True
      Dim ErrMsg As String = ""
      ' The meter's range is the layer count plus five, and it advances once per processed layer,
      ' so hidden or unmatched layers leave it short of its end.
      Rhino.UI.StatusBar.ShowProgressMeter(0, doc.Layers.Count + 5, "Computing..", False, True)

      ' Every visible layer is tested once per model name and kept only when its source matches,
      ' so each layer's rows appear under its own model. If two worksession models share a file
      ' name, that name is listed twice and the matching layers are written once per occurrence.
      For Each ModelName In ModelNames
        For Each CurrentLayer As Layer In doc.Layers
          ' Hidden layers are skipped outright, together with their objects and the block
          ' definitions attached to them.
          If Not CurrentLayer.IsVisible Then Continue For
          ' A layer goes on when its Name is set or when its FullPath is empty.
          If CurrentLayer.Name IsNot Nothing OrElse String.IsNullOrEmpty(CurrentLayer.FullPath) Then
            Dim LayerReference = ""
            ' A reference layer's source is the text before the first colon of its full path,
            ' compared with the model file names. An exception there, such as a missing path,
            ' leaves an empty source that matches no model. Layers of the document itself are
            ' tagged ActiveDoc.
            If CurrentLayer.IsReference Then
              Try
                LayerReference = CurrentLayer.FullPath.Split(":"c)(0)
              Catch ex As Exception
                LayerReference = ""
              End Try
            Else
              LayerReference = "ActiveDoc"
            End If
            If LayerReference <> ModelName Then Continue For

            ' Errors from all layers are collected before deciding, so one run reports every
            ' failing object at once instead of stopping at the first bad layer.
            Dim Res As ELW_Result = EstimateLayerWeight(doc, CurrentLayer, Workbook)
            If Not Res.Success Then
              Success = False
              ErrMsg = ErrMsg & Res.ErrMessage
            End If
            Rhino.UI.StatusBar.UpdateProgressMeter(1, False)
          End If
        Next
      Next
      Rhino.UI.StatusBar.HideProgressMeter()
      ' The redraw shows the objects EstimateLayerWeight selected as failing, before the message
      ' lists them. Rows already written stay in the workbook, which RunCommand then does not
      ' save.
      If Not Success Then
        doc.Views.Redraw()
        Rhino.UI.Dialogs.ShowMessage(ErrMsg, "Project Weight Estimate - ERROR")
        Return Result.Failure
      Else
        ' Each FillResultsRows call overwrites these references and the FillResultSheet call right
        ' after it reads them, so each pair has to stay adjacent.
        Dim MassSumRef As String = ""
        Dim XgRef As String = ""
        Dim YgRef As String = ""
        Dim ZgRef As String = ""
        Dim IxxRef As String = ""
        Dim IyyRef As String = ""
        Dim IzzRef As String = ""

        ' Each total row is created just below the last layer row. Points link to Results row 13,
        ' Curves to 12, Surfaces to 11 and Volumes to 10 (one-based), matching the labels written
        ' below.
        Dim _Row = MySheet_Points.CreateRow(MySheet_Points.LastRowNum + 1)
        FillResultsRows(_Row, MyRow_Points, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        FillResultSheet(MySheet_Results, 12, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        Dim _rowcurve = MySheet_Curves.CreateRow(MySheet_Curves.LastRowNum + 1)
        FillResultsRows(_rowcurve, MyRow_Curve, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        FillResultSheet(MySheet_Results, 11, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        Dim _rowsurface = MySheet_Surfaces.CreateRow(MySheet_Surfaces.LastRowNum + 1)
        FillResultsRows(_rowsurface, MyRow_Surface, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        FillResultSheet(MySheet_Results, 10, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        Dim _rowvolume = MySheet_Volumes.CreateRow(MySheet_Volumes.LastRowNum + 1)
        FillResultsRows(_rowvolume, MyRow_Volume, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)
        FillResultSheet(MySheet_Results, 9, MassSumRef, XgRef, YgRef, ZgRef, IxxRef, IyyRef, IzzRef)


        ' Row 15 of Results (index 14) is the project total: B15 sums the masses of rows 10 to 14,
        ' and C15 to E15 are mass-weighted centroids. Example: 4000 kg at Xg 10 and 1000 kg at Xg
        ' 20 give C15 = (40000 + 20000)/5000 = 12. Row 14 lies inside the ranges, but this method
        ' writes nothing there.
        Dim MyResultRowIntro As IRow = If(MySheet_Results.GetRow(14), MySheet_Results.CreateRow(14))
        Dim IntroCell As ICell
        IntroCell = MyResultRowIntro.GetCell(1)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(1)
        End If
        ' Existing template cells are reused rather than replaced, so their formatting survives.
        IntroCell.SetCellType(CellType.Formula)
        IntroCell.SetCellFormula("SUM(B10:B14)")

        IntroCell = MyResultRowIntro.GetCell(2)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(2)
        End If
        IntroCell.SetCellType(CellType.Formula)
        IntroCell.SetCellFormula("SUMPRODUCT($B10:$B14,C10:C14)/$B15")

        IntroCell = MyResultRowIntro.GetCell(3)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(3)
        End If
        IntroCell.SetCellType(CellType.Formula)
        IntroCell.SetCellFormula("SUMPRODUCT($B10:$B14,D10:D14)/$B15")

        IntroCell = MyResultRowIntro.GetCell(4)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(4)
        End If
        IntroCell.SetCellType(CellType.Formula)
        IntroCell.SetCellFormula("SUMPRODUCT($B10:$B14,E10:E14)/$B15")

        IntroCell = MyResultRowIntro.GetCell(5)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(5)
        End If
        IntroCell.SetCellType(CellType.Formula)
        ' Total moments use the parallel-axis (Huygens) theorem: each category's moment about its
        ' own centroid, plus its mass times the squared distance between its centroid and the
        ' project centroid in the plane normal to the axis. Ixx uses the Y and Z offsets (columns
        ' D and E), Iyy uses X and Z, and Izz uses X and Y.
        IntroCell.SetCellFormula("SUM(F10:F14)+SUMPRODUCT($B10:$B14,($D10:$D14-$D15)^2+($E10:$E14-$E15)^2)")
        IntroCell = MyResultRowIntro.GetCell(6)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(6)
        End If
        IntroCell.SetCellType(CellType.Formula)
        IntroCell.SetCellFormula("SUM(G10:G14)+SUMPRODUCT($B10:$B14,($C10:$C14-$C15)^2+($E10:$E14-$E15)^2)")

        IntroCell = MyResultRowIntro.GetCell(7)
        If IntroCell Is Nothing Then
          IntroCell = MyResultRowIntro.CreateCell(7)
        End If
        IntroCell.SetCellType(CellType.Formula)
        IntroCell.SetCellFormula("SUM(H10:H14)+SUMPRODUCT($B10:$B14,($D10:$D14-$D15)^2+($C10:$C14-$C15)^2)")

        ' Transfers the project moments to axes through a point the user types in B20, B21 and B22
        ' (X, Y, Z), again by Huygens: Ix is F15 plus B15 times the squared Y and Z offsets. With
        ' 1000 kg, Yg 2, Zg 3 and a point at Y 0, Z 0, Ix grows by 13000. Results land in E20 to
        ' E22, beside the Ix= labels.
        NPOI_Tools.SetCellFormula(MySheet_Results, 19, 4, "$F$15+$B$15*(($D$15-$B21)^2+($E$15-$B22)^2)")
        NPOI_Tools.SetCellFormula(MySheet_Results, 20, 4, "$G$15+$B$15*(($C$15-$B20)^2+($E$15-$B22)^2)")
        NPOI_Tools.SetCellFormula(MySheet_Results, 21, 4, "$H$15+$B$15*(($D$15-$B21)^2+($C$15-$B20)^2)")

        ' Header rows 8 and 9: the second carries inertia labels only in columns F to H and leaves
        ' the first five blank, so the two rows read as one header.
        NPOI_Tools.FillRow(If(MySheet_Results.GetRow(7), MySheet_Results.CreateRow(7)), New List(Of String) From {"Item", "Mass(kg)", "Xg ({0})", "Yg ({0})", "Zg ({0})"}, DocSystemString, True)
        NPOI_Tools.FillRow(If(MySheet_Results.GetRow(8), MySheet_Results.CreateRow(8)), New List(Of String) From {"", "", "", "", "", "Ixx (kg.{0}2)", "Iyy (kg.{0}2)", "Izz (kg.{0}2)"}, DocSystemString, True)

        ' Category labels in column A match the rows FillResultSheet filled: 10 volumes, 11
        ' surfaces, 12 curves, 13 points, and 15 total.
        NPOI_Tools.SetCellText(MySheet_Results, 9, 0, "Volumic Masses", True)
        NPOI_Tools.SetCellText(MySheet_Results, 10, 0, "Surfacic Masses", True)
        NPOI_Tools.SetCellText(MySheet_Results, 11, 0, "Lineic Masses", True)
        NPOI_Tools.SetCellText(MySheet_Results, 12, 0, "Ponctual Masses", True)
        NPOI_Tools.SetCellText(MySheet_Results, 14, 0, "Total", True)

        ' Labels for the point-transfer block whose formulas were set above; the user enters the
        ' point in B20 to B22.
        NPOI_Tools.SetCellText(MySheet_Results, 17, 0, "Huygens theorem", True)
        NPOI_Tools.SetCellText(MySheet_Results, 18, 0, "New Point Coordinates", True)
        NPOI_Tools.SetCellText(MySheet_Results, 19, 0, "X=", True)
        NPOI_Tools.SetCellText(MySheet_Results, 20, 0, "Y=", True)
        NPOI_Tools.SetCellText(MySheet_Results, 21, 0, "Z=", True)

        NPOI_Tools.SetCellText(MySheet_Results, 18, 3, "New Inertia", True)
        NPOI_Tools.SetCellText(MySheet_Results, 19, 3, "Ix=", True)
        NPOI_Tools.SetCellText(MySheet_Results, 20, 3, "Iy=", True)
        NPOI_Tools.SetCellText(MySheet_Results, 21, 3, "Iz=", True)

        ' The project center is read back from C15:E15, the cells holding the centroid formulas
        ' just written.
        Dim GCenter As New Point3d(
            NPOI_Tools.GetCellNumericValue(MySheet_Results, 14, 2),
            NPOI_Tools.GetCellNumericValue(MySheet_Results, 14, 3),
            NPOI_Tools.GetCellNumericValue(MySheet_Results, 14, 4))

        ' A NaN coordinate skips the view and the pictures; only a warning is shown, and the
        ' report is still completed.
        If Double.IsNaN(GCenter.X) OrElse Double.IsNaN(GCenter.Y) OrElse Double.IsNaN(GCenter.Z) Then
          MsgBox("Gravity center is Null!" & vbCrLf & GCenter.ToString, MsgBoxStyle.Exclamation, "MSW Error")
        Else
          'Add a view, set the position and orientation.
          Dim view As Rhino.Display.RhinoView = doc.Views.Add("ProjectWeightEstimate", Rhino.Display.DefinedViewportProjection.Perspective, New System.Drawing.Rectangle(100, 100, 800, 400), True)
          ' The new floating view is switched to parallel projection in Rendered mode before the
          ' snapshots, so the images are orthographic.
          view.MainViewport.ChangeToParallelProjection(True)
          view.MainViewport.DisplayMode = DisplayModeDescription.FindByName("Rendered")
          ' The conduit is bound to this view's active viewport and enables itself on
          ' construction, so the cross shows in this view from now on.
          Dim dc = New ProjectWeightEstimatePreview(GCenter, view.ActiveViewportID)

          ' The first snapshot looks along the Y axis, showing the XZ plane. ZoomExtents includes
          ' the conduit's box, so the 200000-unit cross sets the framing whenever it is larger
          ' than the model. The bitmap is resized to 600 × 480 before it is stored.
          view.MainViewport.SetCameraDirection(Vector3d.YAxis, True)
          view.MainViewport.ZoomExtents()
          view.Redraw()
          Dim MyBitmap As System.Drawing.Bitmap = view.CaptureToBitmap(False, False, False)
          SelteRen_DotNetFunctions.ResizeBitmap(MyBitmap, 600, 480)
          ' The bitmap's TypeDescriptor converter turns it into a byte array, which is added to
          ' the workbook and referenced by the index returned.
          Dim PictureBytes = CType(System.ComponentModel.TypeDescriptor.GetConverter(MyBitmap).ConvertTo(MyBitmap, GetType(Byte())), Byte())
          MyBitmap.Dispose()
          Dim pictureIdx As Integer = Workbook.AddPicture(PictureBytes, PictureType.JPEG)
          Dim helper As ICreationHelper = Workbook.GetCreationHelper()

          'create picture
          Dim drawing As IDrawing = MySheet_Results.CreateDrawingPatriarch()
          ' The picture is anchored by its top-left corner at column J, row 3 (indexes 9 and 2),
          ' and Resize gives it its natural size from there.
          Dim anchor = helper.CreateClientAnchor
          anchor.Col1 = 9
          anchor.Row1 = 2
          Dim pict As IPicture = drawing.CreatePicture(anchor, pictureIdx)

          pict.Resize()

          ' The second snapshot looks along the Z axis, showing the XY plane, and is anchored at
          ' J21 below the first.
          view.MainViewport.SetCameraDirection(Vector3d.ZAxis, True)
          view.MainViewport.ZoomExtents()
          view.Redraw()
          MyBitmap = view.CaptureToBitmap(False, False, False)
          SelteRen_DotNetFunctions.ResizeBitmap(MyBitmap, 600, 480)
          PictureBytes = CType(System.ComponentModel.TypeDescriptor.GetConverter(MyBitmap).ConvertTo(MyBitmap, GetType(Byte())), Byte())
          MyBitmap.Dispose()
          pictureIdx = Workbook.AddPicture(PictureBytes, PictureType.JPEG)

          'create picture
          helper = Workbook.GetCreationHelper()
          drawing = MySheet_Results.CreateDrawingPatriarch()
          anchor = helper.CreateClientAnchor
          anchor.Col1 = 9
          anchor.Row1 = 20
          pict = drawing.CreatePicture(anchor, pictureIdx)

          pict.Resize()

          ' Leaves the view on screen looking along (-100, -100, -100) in Ghosted mode, so the
          ' user sees the gravity cross through the model.
          view.MainViewport.SetCameraDirection(New Vector3d(-100, -100, -100), True)
          view.MainViewport.DisplayMode = DisplayModeDescription.FindByName("Ghosted")
          view.MainViewport.ZoomExtents()
          view.Redraw()

        End If

        ' Replaces template placeholders in every string cell of every sheet: %Date% with the
        ' current short date and time, %RhinoDoc% with the document name, and %DocUnit% with the
        ' unit name. Each check reads the cell afresh, so several placeholders in one cell are all
        ' replaced.
        For I1 = 0 To Workbook.NumberOfSheets - 1
          For K = 0 To Workbook.GetSheetAt(I1).LastRowNum
            Dim MyRow = Workbook.GetSheetAt(I1).GetRow(K)
            If MyRow Is Nothing Then Continue For
            ' LastCellNum is one past the last cell index; GetCell returns Nothing there, and the
            ' null check skips it.
            For I2 = 0 To MyRow.LastCellNum
              Dim MyCell As ICell = MyRow.GetCell(I2)
              If MyCell IsNot Nothing AndAlso MyCell.CellType = CellType.String Then
                If MyCell.StringCellValue.Contains("%Date%") Then MyCell.SetCellValue(MyCell.StringCellValue.Replace("%Date%", DateTime.Now.ToShortDateString & " (" & DateTime.Now.ToShortTimeString & ")"))
                If MyCell.StringCellValue.Contains("%RhinoDoc%") Then MyCell.SetCellValue(MyCell.StringCellValue.Replace("%RhinoDoc%", doc.Name))
                If MyCell.StringCellValue.Contains("%DocUnit%") Then MyCell.SetCellValue(MyCell.StringCellValue.Replace("%DocUnit%", DocSystemString))
              End If
            Next
          Next
        Next

      End If
      Return Result.Success
    End Function

    ''' <summary>
    ''' Writes seven formulas into columns B to H of one Results row. Each is just a cross-sheet
    ''' reference produced by FillResultsRows, such as Points!$E$7. Existing cells are reused so the
    ''' template's formatting survives.
    ''' </summary>
    Private Sub FillResultSheet(ByRef sheet_Results As ISheet, ByVal RowIndex As Integer, ByRef MassSumRef As String, ByRef XgRef As String, ByRef YgRef As String, ByRef ZgRef As String, ByRef IxxRef As String, ByRef IyyRef As String, ByRef IzzRef As String)
      Dim MyResultRowIntro As IRow = If(sheet_Results.GetRow(RowIndex), sheet_Results.CreateRow(RowIndex))
      Dim IntroCell As ICell

      IntroCell = MyResultRowIntro.GetCell(1)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(1)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(MassSumRef)
      IntroCell = MyResultRowIntro.GetCell(2)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(2)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(XgRef)
      IntroCell = MyResultRowIntro.GetCell(3)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(3)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(YgRef)
      IntroCell = MyResultRowIntro.GetCell(4)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(4)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(ZgRef)
      IntroCell = MyResultRowIntro.GetCell(5)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(5)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(IxxRef)
      IntroCell = MyResultRowIntro.GetCell(6)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(6)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(IyyRef)
      IntroCell = MyResultRowIntro.GetCell(7)
      If IntroCell Is Nothing Then
        IntroCell = MyResultRowIntro.CreateCell(7)
      End If
      IntroCell.SetCellType(CellType.Formula)
      IntroCell.SetCellFormula(IzzRef)

    End Sub

    ''' <summary>
    ''' Appends the total of one category sheet in ResultRow, using TitleRow for position and style,
    ''' and hands back sheet-qualified absolute references to the mass, centroid and mass-moment
    ''' cells for FillResultSheet. Mass is a SUM over column E, centroids are mass-weighted
    ''' averages, and mass moments use Huygens about the sheet's own centroid. All are live
    ''' formulas, so edited masses or margins flow into Results.
    ''' </summary>
    Private Sub FillResultsRows(ByVal ResultRow As IRow, ByVal TitleRow As IRow,
                                ByRef MassSumRef As String,
                                ByRef XgRef As String, ByRef YgRef As String, ByRef ZgRef As String,
                                ByRef IxxRef As String, ByRef IyyRef As String, ByRef IzzRef As String)
      ' When the total sits right under the title, the sheet has no layer rows; the centroids are
      ' then written as 0 instead of dividing by an empty sum.
      Dim FirstRowNeedDefault As Boolean = False
      If ResultRow.RowNum = TitleRow.RowNum + 1 Then FirstRowNeedDefault = True
      Dim MySheet As ISheet = ResultRow.Sheet
      ' Ranges are computed before any cell of ResultRow exists. GetRangeByColumn ends each range
      ' one row above the last row, which at this point is ResultRow itself.
      Dim MassRange = GetRangeByColumn(4, MySheet, TitleRow)
      Dim XgRange = GetRangeByColumn(5, MySheet, TitleRow)
      Dim YgRange = GetRangeByColumn(6, MySheet, TitleRow)
      Dim ZgRange = GetRangeByColumn(7, MySheet, TitleRow)
      Dim Cell = ResultRow.CreateCell(4, CellType.Formula)
      ' Total cells take the style of the title row's first cell.
      Cell.SetCellFormula($"SUM({MassRange})")
      Cell.CellStyle = TitleRow.Cells(0).CellStyle
      ' References are one-based: a total at row index 5 is written as Points!$E$6. Sheet names go
      ' in unquoted, so they need to stay free of spaces and special characters.
      MassSumRef = $"{MySheet.SheetName}!$E${ResultRow.RowNum + 1}"

      Dim CellXg = ResultRow.CreateCell(5, CellType.Formula)
      If FirstRowNeedDefault Then
        CellXg.SetCellFormula(0)
      Else
        ' Example: mass range E2:E5 with the total in E6 gives SUMPRODUCT(E2:E5,F2:F5)/$E6; rows
        ' of 100 kg at x 2 and 300 kg at x 6 yield (200 + 1800)/400 = 5.
        CellXg.SetCellFormula($"SUMPRODUCT({MassRange},{XgRange})/${New NPOI.SS.Util.CellReference(Cell).FormatAsString}")
      End If
      CellXg.CellStyle = TitleRow.Cells(0).CellStyle
      XgRef = $"{MySheet.SheetName}!$F${ResultRow.RowNum + 1}"
      Dim CellYg = ResultRow.CreateCell(6, CellType.Formula)
      If FirstRowNeedDefault Then
        CellYg.SetCellFormula(0)
      Else
        CellYg.SetCellFormula($"SUMPRODUCT({MassRange},{YgRange})/${New NPOI.SS.Util.CellReference(Cell).FormatAsString}")
      End If
      CellYg.CellStyle = TitleRow.Cells(0).CellStyle
      YgRef = $"{MySheet.SheetName}!$G${ResultRow.RowNum + 1}"
      Dim CellZg = ResultRow.CreateCell(7, CellType.Formula)
      If FirstRowNeedDefault Then
        CellZg.SetCellFormula(0)
      Else
        CellZg.SetCellFormula($"SUMPRODUCT({MassRange},{ZgRange})/${New NPOI.SS.Util.CellReference(Cell).FormatAsString}")
      End If
      CellZg.CellStyle = TitleRow.Cells(0).CellStyle
      ZgRef = $"{MySheet.SheetName}!$H${ResultRow.RowNum + 1}"

      ' Ixx sums the rows' own mass moments from column L. It then adds each row's mass times its
      ' squared Y and Z distance from this total's centroid, the parallel-axis shift. Iyy and Izz
      ' below do the same with X,Z and with X,Y.
      Dim CellIxx = ResultRow.CreateCell(11, CellType.Formula)
      Dim Formula = $"SUM({GetRangeByColumn(11, MySheet, TitleRow)})"
      Formula = Formula & $"+SUMPRODUCT({MassRange},"
      Formula = Formula & $"({YgRange}-{New NPOI.SS.Util.CellReference(CellYg).FormatAsString})^2+"
      Formula = Formula & $"({ZgRange}-{New NPOI.SS.Util.CellReference(CellZg).FormatAsString})^2)"
      CellIxx.SetCellFormula(Formula)
      CellIxx.CellStyle = TitleRow.Cells(0).CellStyle
      IxxRef = $"{MySheet.SheetName}!$L${ResultRow.RowNum + 1}"

      Dim CellIyy = ResultRow.CreateCell(12, CellType.Formula)
      Dim Formula2 = $"SUM({GetRangeByColumn(12, MySheet, TitleRow)})"
      Formula2 = Formula2 & $"+SUMPRODUCT({MassRange},"
      Formula2 = Formula2 & $"({XgRange}-{New NPOI.SS.Util.CellReference(CellXg).FormatAsString})^2+"
      Formula2 = Formula2 & $"({ZgRange}-{New NPOI.SS.Util.CellReference(CellZg).FormatAsString})^2)"
      CellIyy.SetCellFormula(Formula2)
      CellIyy.CellStyle = TitleRow.Cells(0).CellStyle
      IyyRef = $"{MySheet.SheetName}!$M${ResultRow.RowNum + 1}"

      Dim CellIzz = ResultRow.CreateCell(13, CellType.Formula)
      Dim Formula3 = $"SUM({GetRangeByColumn(13, MySheet, TitleRow)})"
      Formula3 = Formula3 & $"+SUMPRODUCT({MassRange},"
      Formula3 = Formula3 & $"({YgRange}-{New NPOI.SS.Util.CellReference(CellYg).FormatAsString})^2+"
      Formula3 = Formula3 & $"({XgRange}-{New NPOI.SS.Util.CellReference(CellXg).FormatAsString})^2)"
      CellIzz.SetCellFormula(Formula3)
      CellIzz.CellStyle = TitleRow.Cells(0).CellStyle
      IzzRef = $"{MySheet.SheetName}!$N${ResultRow.RowNum + 1}"
    End Sub

    ''' <summary>
    ''' Returns an A1 range in one column, from the first row under TitleRow to the row above the
    ''' sheet's last row. Example: with the title at index 0 and the total just created at index 5,
    ''' column 4 gives E2:E5. Cells is indexed by position among a row's existing cells, so the
    ''' column matches only while rows hold cells contiguously from column 0, as the rows written by
    ''' this class do.
    ''' </summary>
    Private Function GetRangeByColumn(ByVal ColumnIndex As Integer, ByVal Sheet As ISheet, ByVal TitleRow As IRow) As String
      Try
        Return $"{New NPOI.SS.Util.CellReference(Sheet.GetRow(TitleRow.RowNum + 1).Cells(ColumnIndex)).FormatAsString}:{New NPOI.SS.Util.CellReference(Sheet.GetRow(Sheet.LastRowNum - 1).Cells(ColumnIndex)).FormatAsString}"
      Catch ex As Exception
        ' Any failure, including a sheet with no layer rows, yields the Integer 0. That becomes
        ' the text "0", so the surrounding formula acts on zero.
        Return 0
      End Try
    End Function

    ''' <summary>
    ''' Measures every object on one layer, grouped as solids, open single surfaces, curves and
    ''' points, and appends one row per non-empty group plus one row per block definition tied to
    ''' the layer. Every object is checked before any row is written. If one fails, its id goes into
    ''' ErrMessage, it is selected, and the function returns without writing rows for this layer.
    ''' </summary>
    Private Function EstimateLayerWeight(ByVal doc As RhinoDoc, ByVal CurrentLayer As Layer, ByRef Workbook As IWorkbook) As ELW_Result
      ' Factor from model units to meters, e.g. 0.001 for millimetres. It is passed to the mass
      ' formulas raised to the power that matches the measured quantity.
      Dim UnitScale = RhinoMath.UnitScale(doc.ModelUnitSystem, Rhino.UnitSystem.Meters)
      Dim Res As ELW_Result
      Res.ErrMessage = ""
      Res.Success = True
      Dim _Row As IRow

      ' LayerInfos supplies the names, Mass, Margin and VerticalOffset used for this layer's rows.
      Dim CurrentLayerInfos As GCenterBlockDataClass.LayerInfos = GCenterBlockDataClass.GetLayerInfos(CurrentLayer)

      ' Sheets are fetched again by name; the two-argument If creates a sheet only when the lookup
      ' returns Nothing.
      Dim sheet_Points As ISheet = If(Workbook.GetSheet("Points"), Workbook.CreateSheet("Points"))
      Dim sheet_Curves As ISheet = If(Workbook.GetSheet("Curves"), Workbook.CreateSheet("Curves"))
      Dim sheet_Volumes As ISheet = If(Workbook.GetSheet("Volumes"), Workbook.CreateSheet("Volumes"))
      Dim sheet_Surfaces As ISheet = If(Workbook.GetSheet("Surfaces"), Workbook.CreateSheet("Surfaces"))

      ' Three bordered, centered styles that differ only in number format: whole numbers,
      ' scientific for large values, and percent with one decimal. They are created anew on every
      ' call.
      Dim ContentCellStyle As ICellStyle = Workbook.CreateCellStyle()
      ContentCellStyle.FillPattern = FillPattern.NoFill
      ContentCellStyle.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
      ContentCellStyle.VerticalAlignment = VerticalAlignment.Center
      ContentCellStyle.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyle.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyle.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyle.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyle.DataFormat = Workbook.CreateDataFormat().GetFormat("0")

      Dim ContentCellStyleBigNumber As ICellStyle = Workbook.CreateCellStyle()
      ContentCellStyleBigNumber.FillPattern = FillPattern.NoFill
      ContentCellStyleBigNumber.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
      ContentCellStyleBigNumber.VerticalAlignment = VerticalAlignment.Center
      ContentCellStyleBigNumber.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyleBigNumber.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyleBigNumber.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyleBigNumber.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellStyleBigNumber.DataFormat = Workbook.CreateDataFormat().GetFormat("0.00E+00")

      Dim ContentCellPercentStyle As ICellStyle = Workbook.CreateCellStyle()
      ContentCellPercentStyle.FillPattern = FillPattern.NoFill
      ContentCellPercentStyle.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
      ContentCellPercentStyle.VerticalAlignment = VerticalAlignment.Center
      ContentCellPercentStyle.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellPercentStyle.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellPercentStyle.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellPercentStyle.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
      ContentCellPercentStyle.DataFormat = Workbook.CreateDataFormat().GetFormat("0.0%")

      'Write Layer (and All Blocks) Direct Object Data
      Dim BlockDefsInThisLayer As List(Of InstanceDefinition) = GCenterBlockDataClass.GetModelUsedBlockDefsByLayer(CurrentLayer.Index)
      ' Geometry is sorted into four groups, each later reduced to one combined row.
      Dim PointsInThisLayer As New List(Of Point)
      Dim CurvesInThisLayer As New List(Of CurveMassProperties)
      Dim VolumesInThisLayer As New List(Of VolumeMassProperties)
      Dim SurfacesInThisLayer As New List(Of AreaMassProperties)

      Dim CurrentLayerObjects As RhinoObject() = doc.Objects.FindByLayer(CurrentLayer)
      For Each ObjectData As RhinoObject In CurrentLayerObjects
        ' Object types other than the five listed contribute nothing here; block contents reach
        ' the report through the definitions loop at the end.
        Select Case ObjectData.ObjectType
          Case ObjectType.Point
            Dim LayerPoint = TryCast(ObjectData.Geometry, Point)
            If LayerPoint Is Nothing Then Continue For
            PointsInThisLayer.Add(LayerPoint)
          Case ObjectType.Curve
            Dim TCurve = TryCast(ObjectData.Geometry, Curve)
            If TCurve Is Nothing Then Continue For

            CurvesInThisLayer.Add(New CurveMassProperties(TCurve))
          Case ObjectType.Surface
            Dim TSurface = TryCast(ObjectData.Geometry, Surface)
            If TSurface Is Nothing Then Continue For
            ' Closed surfaces count as solids and go to the Volumes sheet; open ones are measured
            ' by area.
            If TSurface.IsSolid Then
              Dim Props As VolumeMassProperties = VolumeMassProperties.Compute(TSurface)
              If Props Is Nothing Then
                Res.ErrMessage &= "Error: Rhino was not able to compute the solid's volume (ID:""" & ObjectData.Id.ToString & """)" & vbCrLf & vbCrLf
                ' Selecting the failing object lets the user find it once the caller redraws.
                ObjectData.Select(True, True, True, True, True, True)
                Res.Success = False
              Else
                VolumesInThisLayer.Add(Props)
              End If
            Else
              Dim AreaProp As AreaMassProperties = AreaMassProperties.Compute(TSurface)
              If AreaProp Is Nothing Then
                'Rhino has a bug that returns false for some surfaces with  degree (1,1) ... 
                'Rebuild Quick and retry
                AreaProp = AreaMassProperties.Compute(TSurface.Rebuild(TSurface.Degree(0), TSurface.Degree(1), TSurface.Degree(0) + 1, TSurface.Degree(1) + 1))
                If AreaProp Is Nothing Then
                  'error
                  Res.ErrMessage &= "Error: Rhino was not able to compute the surface's area (ID:""" & ObjectData.Id.ToString & """)" & vbCrLf & vbCrLf
                  ObjectData.Select(True, True, True, True, True, True)
                  Res.Success = False
                Else
                  SurfacesInThisLayer.Add(AreaProp)
                End If
              Else
                SurfacesInThisLayer.Add(AreaProp)
              End If
            End If
          Case ObjectType.Extrusion
            Dim TExtrusion = TryCast(ObjectData.Geometry, Extrusion)
            ' Extrusions without a Brep form are skipped silently.
            If TExtrusion Is Nothing OrElse TExtrusion.HasBrepForm = False Then Continue For
            If TExtrusion.ToBrep.IsSolid Then
              Dim Props As VolumeMassProperties = VolumeMassProperties.Compute(TExtrusion.ToBrep)
              If Props Is Nothing Then
                Res.ErrMessage &= "Error: Rhino was not able to compute the solid's volume (ID:""" & ObjectData.Id.ToString & """)" & vbCrLf & vbCrLf
                ObjectData.Select(True, True, True, True, True, True)
                Res.Success = False
              Else
                VolumesInThisLayer.Add(Props)
              End If
            Else
              ' An open extrusion is accepted only as a single face. Several faces make it an open
              ' polysurface, which is reported with its face count.
              If TExtrusion.ToBrep.Faces.Count = 1 Then
                Dim AreaProp As AreaMassProperties = AreaMassProperties.Compute(TExtrusion.ToBrep.Faces(0))
                If AreaProp Is Nothing Then
                  'Rhino has a bug that returns false for some surfaces with  degree (1,1) ... 
                  'Rebuild Quick and retry
                  AreaProp = AreaMassProperties.Compute(TExtrusion.ToBrep.Faces(0).Rebuild(TExtrusion.ToBrep.Faces(0).Degree(0), TExtrusion.ToBrep.Faces(0).Degree(1), TExtrusion.ToBrep.Faces(0).Degree(0) + 1, TExtrusion.ToBrep.Faces(0).Degree(1) + 1))
                  If AreaProp Is Nothing Then
                    'error
                    Res.ErrMessage &= "Error: Rhino was not able to compute the surface's area (ID:""" & ObjectData.Id.ToString & """)" & vbCrLf & vbCrLf
                    ObjectData.Select(True, True, True, True, True, True)
                    Res.Success = False
                  Else
                    SurfacesInThisLayer.Add(AreaProp)
                  End If
                Else
                  SurfacesInThisLayer.Add(AreaProp)
                End If
              Else
                Res.ErrMessage &= "Opened polysurfaces are not allowed: " & ObjectData.Name & "  (ID:""" & ObjectData.Id.ToString & """) _FaceCount: " & TExtrusion.ToBrep.Faces.Count & vbCrLf & vbCrLf
                ObjectData.Select(True, True, True, True, True, True)
                Res.Success = False
              End If
            End If
          Case ObjectType.Brep
            Dim TBrep = TryCast(ObjectData.Geometry, Brep)
            If TBrep Is Nothing Then Continue For
            If TBrep.IsSolid Then
              Dim Props As VolumeMassProperties = VolumeMassProperties.Compute(TBrep)
              If Props Is Nothing Then
                Res.ErrMessage &= "Error: Rhino was not able to compute the solid's volume (ID:""" & ObjectData.Id.ToString & """)" & vbCrLf & vbCrLf
                ObjectData.Select(True, True, True, True, True, True)
                Res.Success = False
              Else
                VolumesInThisLayer.Add(Props)
              End If
            Else
              ' Open Breps follow the same rule: one face is measured as a surface, and more faces
              ' are reported as an error.
              If TBrep.Faces.Count = 1 Then
                Dim AreaProp As AreaMassProperties = AreaMassProperties.Compute(TBrep.Faces(0))
                If AreaProp Is Nothing Then
                  'Rhino has a bug that returns false for some surfaces with  degree (1,1) ... 
                  'Rebuild Quick and retry
                  AreaProp = AreaMassProperties.Compute(TBrep.Faces(0).Rebuild(TBrep.Faces(0).Degree(0), TBrep.Faces(0).Degree(1), TBrep.Faces(0).Degree(0) + 1, TBrep.Faces(0).Degree(1) + 1))
                  If AreaProp Is Nothing Then
                    'error
                    Res.ErrMessage &= "Error: Rhino was not able to compute the surface's area (ID:""" & ObjectData.Id.ToString & """)" & vbCrLf & vbCrLf
                    ObjectData.Select(True, True, True, True, True, True)
                    Res.Success = False
                  Else
                    SurfacesInThisLayer.Add(AreaProp)
                  End If
                Else
                  SurfacesInThisLayer.Add(AreaProp)
                End If
              Else
                Res.ErrMessage &= "Opened polysurfaces are not allowed: " & ObjectData.Name & "  (ID:""" & ObjectData.Id.ToString & """) _FaceCount: " & TBrep.Faces.Count & vbCrLf & vbCrLf
                ObjectData.Select(True, True, True, True, True, True)
                Res.Success = False
              End If
            End If
        End Select
      Next

      ' Nothing is written for a layer with any failed object, so a partial layer never enters the
      ' totals.
      If Not Res.Success Then Return Res
      If VolumesInThisLayer.Count <> 0 Then
        'Compute Volume GCenter
        Dim TotalVolume As Double = 0
        For Each MyMass As VolumeMassProperties In VolumesInThisLayer
          TotalVolume += MyMass.Volume
        Next
        ' The combined solid centroid is weighted by volume, and a single solid uses its own
        ' centroid. Example: volumes 1 and 3 with centroid Z 0 and 4 give (0·1 + 4·3)/4 = 3.
        Dim TotalVolumesG As New Point3d(0, 0, 0)
        If VolumesInThisLayer.Count = 1 Then
          TotalVolumesG = VolumesInThisLayer(0).Centroid
        Else
          For Each MyMass As VolumeMassProperties In VolumesInThisLayer
            TotalVolumesG = TotalVolumesG + MyMass.Centroid * MyMass.Volume
          Next
          RhinoApp.WriteLine("{0}: {1} solid objects", CurrentLayerInfos.ShortName, VolumesInThisLayer.Count)
          TotalVolumesG = TotalVolumesG / TotalVolume
        End If
        ' VerticalOffset shifts only the reported centroid height: with offset 10, the example
        ' above reports Zg 13.
        TotalVolumesG.Z = TotalVolumesG.Z + CurrentLayerInfos.VerticalOffset
        Dim GInertia As New Point3d(0, 0, 0)
        ' Parallel-axis sum: each solid's moment about its own centroid, plus its volume times its
        ' squared distance from the combined centroid. Each centroid's Z gets the same offset as
        ' the total, so the offset cancels and the moments are those of the unshifted layout.
        For Each MyMass As VolumeMassProperties In VolumesInThisLayer
          GInertia.X = GInertia.X + (MyMass.CentroidCoordinatesMomentsOfInertia.X + MyMass.Volume * ((MyMass.Centroid.Y - TotalVolumesG.Y) ^ 2 + (MyMass.Centroid.Z + CurrentLayerInfos.VerticalOffset - TotalVolumesG.Z) ^ 2))
          GInertia.Y = GInertia.Y + (MyMass.CentroidCoordinatesMomentsOfInertia.Y + MyMass.Volume * ((MyMass.Centroid.X - TotalVolumesG.X) ^ 2 + (MyMass.Centroid.Z + CurrentLayerInfos.VerticalOffset - TotalVolumesG.Z) ^ 2))
          GInertia.Z = GInertia.Z + (MyMass.CentroidCoordinatesMomentsOfInertia.Z + MyMass.Volume * ((MyMass.Centroid.X - TotalVolumesG.X) ^ 2 + (MyMass.Centroid.Y - TotalVolumesG.Y) ^ 2))
        Next
        ' Appended after the sheet's last row. The volume is the quantity, and the unit ratio is
        ' the cube of UnitScale, written with the invariant culture so the formula always uses a
        ' point as decimal separator; in millimetres it is about 1E-09.
        _Row = sheet_Volumes.CreateRow(sheet_Volumes.LastRowNum + 1)
        WriteItemToIRow(_Row, CurrentLayerInfos, TotalVolumesG, GInertia, TotalVolume,
                         (UnitScale ^ 3).ToString("G", System.Globalization.CultureInfo.InvariantCulture),
                          ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
      End If

      'Compute Surface Masses
      If SurfacesInThisLayer.Count <> 0 Then
        'Compute Surface GCenter
        Dim TotalSurfaces As Double = 0
        For Each MyMass As AreaMassProperties In SurfacesInThisLayer
          TotalSurfaces += MyMass.Area
        Next

        ' Surfaces repeat the solid computation, with area as the weight and the square of
        ' UnitScale as the ratio.
        Dim TotalSurfaceG As New Point3d(0, 0, 0)
        If SurfacesInThisLayer.Count = 1 Then
          TotalSurfaceG = SurfacesInThisLayer(0).Centroid
        Else
          For Each MyMass As AreaMassProperties In SurfacesInThisLayer
            TotalSurfaceG = TotalSurfaceG + MyMass.Centroid * MyMass.Area
          Next
          RhinoApp.WriteLine("{0}: {1} surfaces objects", CurrentLayerInfos.ShortName, SurfacesInThisLayer.Count)
          TotalSurfaceG = TotalSurfaceG / TotalSurfaces
        End If
        TotalSurfaceG.Z = TotalSurfaceG.Z + CurrentLayerInfos.VerticalOffset
        Dim GInertia As New Point3d(0, 0, 0)
        For Each MyMass As AreaMassProperties In SurfacesInThisLayer
          GInertia.X = GInertia.X + (MyMass.CentroidCoordinatesMomentsOfInertia.X + MyMass.Area * ((MyMass.Centroid.Y - TotalSurfaceG.Y) ^ 2 + (MyMass.Centroid.Z + CurrentLayerInfos.VerticalOffset - TotalSurfaceG.Z) ^ 2))
          GInertia.Y = GInertia.Y + (MyMass.CentroidCoordinatesMomentsOfInertia.Y + MyMass.Area * ((MyMass.Centroid.X - TotalSurfaceG.X) ^ 2 + (MyMass.Centroid.Z + CurrentLayerInfos.VerticalOffset - TotalSurfaceG.Z) ^ 2))
          GInertia.Z = GInertia.Z + (MyMass.CentroidCoordinatesMomentsOfInertia.Z + MyMass.Area * ((MyMass.Centroid.X - TotalSurfaceG.X) ^ 2 + (MyMass.Centroid.Y - TotalSurfaceG.Y) ^ 2))
        Next
        _Row = sheet_Surfaces.CreateRow(sheet_Surfaces.LastRowNum + 1)
        WriteItemToIRow(_Row, CurrentLayerInfos, TotalSurfaceG, GInertia, TotalSurfaces,
                         (UnitScale ^ 2).ToString("G", System.Globalization.CultureInfo.InvariantCulture),
                          ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
      End If

      'Compute Curve Masses
      If CurvesInThisLayer.Count <> 0 Then
        'Compute Curve GCenter
        Dim TotalLength As Double = 0
        For Each MyMass As CurveMassProperties In CurvesInThisLayer
          TotalLength += MyMass.Length
        Next

        ' Curves use length as the weight and UnitScale itself as the ratio, with per-curve
        ' moments taken from CurveMassProperties.Inertia. The count goes to the command line even
        ' for a single curve, unlike solids and surfaces.
        Dim TotalCurveG As New Point3d(0, 0, 0)
        If CurvesInThisLayer.Count = 1 Then
          TotalCurveG = CurvesInThisLayer(0).Centroid
        Else
          For Each MyMass As CurveMassProperties In CurvesInThisLayer
            TotalCurveG = TotalCurveG + MyMass.Centroid * MyMass.Length
          Next
          TotalCurveG = TotalCurveG / TotalLength
        End If
        RhinoApp.WriteLine("{0}: {1} curve objects", CurrentLayerInfos.FullName, CurvesInThisLayer.Count)
        TotalCurveG.Z = TotalCurveG.Z + CurrentLayerInfos.VerticalOffset
        Dim GInertia As New Point3d(0, 0, 0)
        For Each MyMass As CurveMassProperties In CurvesInThisLayer
          GInertia.X = GInertia.X + (MyMass.Inertia.X + MyMass.Length * ((MyMass.Centroid.Y - TotalCurveG.Y) ^ 2 + (MyMass.Centroid.Z + CurrentLayerInfos.VerticalOffset - TotalCurveG.Z) ^ 2))
          GInertia.Y = GInertia.Y + (MyMass.Inertia.Y + MyMass.Length * ((MyMass.Centroid.X - TotalCurveG.X) ^ 2 + (MyMass.Centroid.Z + CurrentLayerInfos.VerticalOffset - TotalCurveG.Z) ^ 2))
          GInertia.Z = GInertia.Z + (MyMass.Inertia.Z + MyMass.Length * ((MyMass.Centroid.X - TotalCurveG.X) ^ 2 + (MyMass.Centroid.Y - TotalCurveG.Y) ^ 2))
        Next
        _Row = sheet_Curves.CreateRow(sheet_Curves.LastRowNum + 1)
        WriteItemToIRow(_Row, CurrentLayerInfos, TotalCurveG, GInertia, TotalLength, UnitScale.ToString("G", System.Globalization.CultureInfo.InvariantCulture), ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
      End If

      'Compute Points Unitary Masses
      If PointsInThisLayer.Count <> 0 Then
        ' Points count as unit masses, so the center is the plain average of their locations:
        ' (0,0,0) and (4,0,0) give (2,0,0).
        Dim TotalPointsG As New Point3d(0, 0, 0)
        For Each MyMass As Point In PointsInThisLayer
          TotalPointsG = TotalPointsG + MyMass.Location
        Next
        TotalPointsG = TotalPointsG / PointsInThisLayer.Count
        TotalPointsG.Z = TotalPointsG.Z + CurrentLayerInfos.VerticalOffset
        Dim GInertia As New Point3d(0, 0, 0)
        ' Moments are sums of squared perpendicular distances, one unit mass per point; the Z
        ' offset cancels as it does for solids.
        For Each MyMass As Point In PointsInThisLayer
          GInertia.X = GInertia.X + (((MyMass.Location.Y - TotalPointsG.Y) ^ 2 + (MyMass.Location.Z + CurrentLayerInfos.VerticalOffset - TotalPointsG.Z) ^ 2))
          GInertia.Y = GInertia.Y + (((MyMass.Location.X - TotalPointsG.X) ^ 2 + (MyMass.Location.Z + CurrentLayerInfos.VerticalOffset - TotalPointsG.Z) ^ 2))
          GInertia.Z = GInertia.Z + (((MyMass.Location.X - TotalPointsG.X) ^ 2 + (MyMass.Location.Y - TotalPointsG.Y) ^ 2))
        Next
        _Row = sheet_Points.CreateRow(sheet_Points.LastRowNum + 1)
        ' Quantity is the point count and the ratio is 1, so mass is unit mass × count × (1 +
        ' margin), with no unit scaling.
        WriteItemToIRow(_Row, CurrentLayerInfos, TotalPointsG, GInertia, PointsInThisLayer.Count, "1", ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
      End If

      ' Writes one row per block definition tied to the layer, always on the Points sheet.
      ' GetGblockDefinitionGroupedData supplies the name, instance count, unit mass, center and
      ' moments.
      For I1 = 0 To BlockDefsInThisLayer.Count - 1
        Dim CurrentBlockGCenter As Rhino.Geometry.Point3d = Point3d.Unset
        Dim CurrentBlockGInertia As Rhino.Geometry.Point3d = Point3d.Unset
        Dim CurrentBlockName As String = Nothing
        Dim CurrentBlockMass As Double = 0
        Dim CurrentBlockUnitaryMass As Double = 0
        Dim InstanceCount As Integer = 0

        If Not GCenterBlockDataClass.GetGblockDefinitionGroupedData(BlockDefsInThisLayer(I1),
                                                                     CurrentBlockName,
                                                                     CurrentBlockMass,
                                                                     CurrentBlockGCenter,
                                                                     CurrentBlockUnitaryMass,
                                                                     InstanceCount,
                                                                     CurrentBlockGInertia, True, CurrentLayer.Index) Then
          ' When that lookup returns False, the row is still written and named after the layer and
          ' the definition. Its numbers keep the defaults declared above: zero count and masses,
          ' and Point3d.Unset coordinates.
          CurrentBlockName = CurrentLayerInfos.ShortName & " // MissingData - " & BlockDefsInThisLayer(I1).Name
        End If
        _Row = sheet_Points.CreateRow(sheet_Points.LastRowNum + 1)
        With _Row.CreateCell(0, CellType.String)
          .SetCellValue(CurrentBlockName)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(1, CellType.Numeric)
          .SetCellValue(InstanceCount)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(2, CellType.Numeric)
          .SetCellValue(CurrentBlockUnitaryMass)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(3, CellType.Formula)
          ' The margin goes in as a percent formula: a Margin of 5 becomes =5%, i.e. 0.05, shown
          ' in the percent style.
          .SetCellFormula(CurrentLayerInfos.Margin & "%")
          .CellStyle = ContentCellPercentStyle
        End With
        With _Row.CreateCell(4, CellType.Formula)
          ' Block mass = unit mass × instance count × (1 + margin), with no unit ratio; e.g. 120
          ' kg × 4 × 1.05 = 504 kg.
          .SetCellFormula($"{New NPOI.SS.Util.CellReference(_Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(_Row.GetCell(1)).FormatAsString}*(1+{New NPOI.SS.Util.CellReference(_Row.GetCell(3)).FormatAsString})")
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(5, CellType.Numeric)
          .SetCellValue(CurrentBlockGCenter.X)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(6, CellType.Numeric)
          .SetCellValue(CurrentBlockGCenter.Y)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(7, CellType.Numeric)
          .SetCellValue(CurrentBlockGCenter.Z)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(8, CellType.Numeric)
          .SetCellValue(CurrentBlockGInertia.X)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(9, CellType.Numeric)
          .SetCellValue(CurrentBlockGInertia.Y)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(10, CellType.Numeric)
          .SetCellValue(CurrentBlockGInertia.Z)
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(11, CellType.Formula)
          ' Mass moments = column C × geometric moment × (1 + margin), with column-absolute
          ' references to C and D and no unit ratio.
          .SetCellFormula($"${New NPOI.SS.Util.CellReference(_Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(_Row.GetCell(8)).FormatAsString}*(1+${New NPOI.SS.Util.CellReference(_Row.GetCell(3)).FormatAsString})")
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(12, CellType.Formula)
          .SetCellFormula($"${New NPOI.SS.Util.CellReference(_Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(_Row.GetCell(9)).FormatAsString}*(1+${New NPOI.SS.Util.CellReference(_Row.GetCell(3)).FormatAsString})")
          .CellStyle = ContentCellStyle
        End With
        With _Row.CreateCell(13, CellType.Formula)
          .SetCellFormula($"${New NPOI.SS.Util.CellReference(_Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(_Row.GetCell(10)).FormatAsString}*(1+${New NPOI.SS.Util.CellReference(_Row.GetCell(3)).FormatAsString})")
          .CellStyle = ContentCellStyle
        End With
      Next
      Return Res
    End Function

    ''' <summary>
    ''' Writes one layer-group row in the shared fourteen-column layout. Quantity, specific mass and
    ''' the geometric results are stored as numbers, while margin, mass and mass moments are
    ''' formulas, so editing C or D in Excel updates the rest. Values above 9,999,999 switch to the
    ''' scientific style.
    ''' </summary>
    Private Sub WriteItemToIRow(ByRef Row As IRow, ByVal LInf As GCenterBlockDataClass.LayerInfos, ByVal G As Rhino.Geometry.Point3d, ByVal GInertia As Rhino.Geometry.Point3d, ByVal Quantity As Double, ByVal UnitRatioToMeters As String,
                                ByVal ContentCellStyle As XSSFCellStyle, ByVal ContentCellStyleBigNumber As XSSFCellStyle, ByVal ContentCellPercentStyle As XSSFCellStyle)
      With Row.CreateCell(0, CellType.String)
        .SetCellValue(LInf.FullNameWithStiffenner)
        .CellStyle = ContentCellStyle
      End With
      With Row.CreateCell(1, CellType.Numeric)
        .SetCellValue(Quantity)
        ' Only values above the threshold change style; large negative numbers keep the
        ' whole-number format.
        If Quantity > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      With Row.CreateCell(2, CellType.Numeric)
        .SetCellValue(LInf.Mass)
        If LInf.Mass > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      With Row.CreateCell(3, CellType.Formula)
        .SetCellFormula(LInf.Margin & "%")
        .CellStyle = ContentCellPercentStyle
      End With
      With Row.CreateCell(4, CellType.Formula)
        Try
          ' Mass = C × B × (1 + D) × unit ratio. Example: specific mass 7850, volume 2E9 mm³,
          ' margin 5% and ratio 1E-09 give 7850 × 2E9 × 1.05 × 1E-09 = 16485 kg.
          .SetCellFormula($"{New NPOI.SS.Util.CellReference(.Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(.Row.GetCell(1)).FormatAsString}*(1+{New NPOI.SS.Util.CellReference(.Row.GetCell(3)).FormatAsString})*{UnitRatioToMeters}")
        Catch ex As Exception
          ' If NPOI rejects the formula, its text is stored as a quoted string and echoed to the
          ' command line, so the row is kept and the rejected formula stays visible.
          .SetCellType(CellType.String)
          .SetCellValue($"""{New NPOI.SS.Util.CellReference(.Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(.Row.GetCell(1)).FormatAsString}*(1+{New NPOI.SS.Util.CellReference(.Row.GetCell(3)).FormatAsString})*{UnitRatioToMeters}""")
          RhinoApp.WriteLine("ERR:" & .StringCellValue)
        End Try

        .CellStyle = ContentCellStyle
      End With
      With Row.CreateCell(5, CellType.Numeric)
        .SetCellValue(G.X)
        If G.X > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If

      End With
      With Row.CreateCell(6, CellType.Numeric)
        .SetCellValue(G.Y)
        If G.Y > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      With Row.CreateCell(7, CellType.Numeric)
        .SetCellValue(G.Z)
        If G.Z > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      With Row.CreateCell(8, CellType.Numeric)
        .SetCellValue(GInertia.X)
        If GInertia.X > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      With Row.CreateCell(9, CellType.Numeric)
        .SetCellValue(GInertia.Y)
        .CellStyle = ContentCellStyle
        If GInertia.Y > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      With Row.CreateCell(10, CellType.Numeric)
        .SetCellValue(GInertia.Z)
        .CellStyle = ContentCellStyle
        If GInertia.Z > 9999999 Then
          .CellStyle = ContentCellStyleBigNumber
        Else
          .CellStyle = ContentCellStyle
        End If
      End With
      ' Mass moments: column C × geometric moment × (1 + D) × unit ratio, always in the scientific
      ' style.
      With Row.CreateCell(11, CellType.Formula)
        .SetCellFormula($"${New NPOI.SS.Util.CellReference(Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(Row.GetCell(8)).FormatAsString}*(1+${New NPOI.SS.Util.CellReference(Row.GetCell(3)).FormatAsString})*{UnitRatioToMeters}")
        .CellStyle = ContentCellStyleBigNumber
      End With
      With Row.CreateCell(12, CellType.Formula)
        .SetCellFormula($"${New NPOI.SS.Util.CellReference(Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(Row.GetCell(9)).FormatAsString}*(1+${New NPOI.SS.Util.CellReference(Row.GetCell(3)).FormatAsString})*{UnitRatioToMeters}")
        .CellStyle = ContentCellStyleBigNumber
      End With
      With Row.CreateCell(13, CellType.Formula)
        .SetCellFormula($"${New NPOI.SS.Util.CellReference(Row.GetCell(2)).FormatAsString}*{New NPOI.SS.Util.CellReference(Row.GetCell(10)).FormatAsString}*(1+${New NPOI.SS.Util.CellReference(Row.GetCell(3)).FormatAsString})*{UnitRatioToMeters}")
        .CellStyle = ContentCellStyleBigNumber
      End With
    End Sub
  End Class

End Namespace
