' Builds a project weight report for the open Rhino document as an Excel workbook. A template
' workbook is loaded from the plug-in folder. Each visible layer of the active model and of every
' worksession reference then becomes one row per geometry kind (points, curves, surfaces, volumes)
' holding quantity, unit mass, margin, centroid and inertia. Summary rows and the Results sheet
' are written as spreadsheet formulas, so Excel works out the totals, gravity centres and
' parallel-axis inertias when the file is opened. A bill-of-materials object is filled during the
' layer pass and written to its own sheet afterwards, preview captures are embedded, template tags
' are replaced, and the user then picks where to save.
Imports MarineWeightSchedule.SelteRen
Imports Rhino.Commands
Imports Rhino
Imports Rhino.Geometry
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace MarineWeightSchedule
''' <summary>
''' Rhino command whose work starts in RunTkCommand. That method calls
''' WeigthEstimateReportToWorkBook, which runs EstimateLayerWeight once per selected layer and then
''' FillResultsRows and FillResultSheet once per geometry sheet. These methods share no fields: the
''' workbook, the bill of materials and the formula reference strings are passed between them as
''' arguments.
''' </summary>
Public Class TK_Command_ProjectWeightReport
    Inherits SelteRenCommand

    ''' <summary>
    ''' Name under which the command is typed at the Rhino command line.
    ''' </summary>
    Public Overrides ReadOnly Property EnglishName As String
        Get
            Return "ProjectWeightReport"
        End Get
    End Property

    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://docs.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#projectweightreport"
        End Get
    End Property

    ''' <summary>
    ''' Runs the whole report: load the template, fill it, flag it for recalculation, ask for a
    ''' target path, write the file and open it. It returns Failure if the fill or the write fails,
    ''' Cancel if the save dialog is dismissed, and Success only after the file has been written.
    ''' </summary>
    Protected Overrides Function RunTkCommand(ByVal doc As RhinoDoc, ByVal mode As RunMode) As [Result]
        'Opening Template File Source
        Dim ExcelSourceFileFullname As String = IO.Path.Combine(My.Computer.FileSystem.GetFileInfo(Me.PlugIn.Assembly.Location).DirectoryName, "PWE_Model.xlsx")
        Dim Workbook As IWorkbook
        ' The stream is opened read-only and closed as soon as NPOI has parsed it, so the template
        ' file is never locked or modified by the report.
        Try
            Using Flux As New System.IO.FileStream(ExcelSourceFileFullname, IO.FileMode.Open, IO.FileAccess.Read)
                Workbook = New XSSFWorkbook(Flux)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
            ' When the template is missing or unreadable the user is warned and an empty workbook
            ' is used instead. Every sheet is later fetched or created by name, so the report
            ' still builds, only without the template's layout.
            Workbook = New XSSFWorkbook
        End Try

        'Ask for Reference Axis Length in meters for Preview
        Dim AxisLengthInMeters As Double = 1
        ' In a scripted run the prompt is skipped and the preview axis keeps its 1 m default. The
        ' command ignores GetNumber's return value and uses AxisLengthInMeters as it stands after
        ' the call.
        If mode = RunMode.Interactive Then Rhino.Input.RhinoGet.GetNumber("AxisLengthInMeters", True, AxisLengthInMeters)

        'Fill Sheets with Generated Tables
        Dim WorkbookFillResult = WeigthEstimateReportToWorkBook(Workbook, doc, AxisLengthInMeters)
        ' A failed fill (unreadable geometry on some layer) aborts before the save dialog, so no
        ' partial workbook is ever written.
        If WorkbookFillResult <> [Result].Success Then
            Return [Result].Failure
        End If

        'Force DataFormula reevaluation
        For Each Sheet As ISheet In Workbook
            ' NPOI writes formulas without their computed results. This flag makes Excel
            ' recalculate every sheet on opening, so the mass, centroid and inertia cells show
            ' values.
            Sheet.ForceFormulaRecalculation = True
        Next

        'Saving the file
        Dim saveFileDialog1 As New System.Windows.Forms.SaveFileDialog With {
                .Filter = "Excel file (*.xlsx)|*.xlsx",
                .FilterIndex = 0,
                .RestoreDirectory = True,
                .AddExtension = True,
                .DefaultExt = ".xlsx"
            }

        ' With no saved worksession, the suggested name and folder come from the model file;
        ' otherwise they come from the worksession file.
        If String.IsNullOrEmpty(doc.Worksession.FileName) Then
            If Not String.IsNullOrEmpty(doc.Name) Then
                ' The name is lower-cased before the extension is swapped, so "Hull.3dm" is
                ' suggested as "hull_WeightEstimate.xlsx". A name whose extension is not ".3dm"
                ' keeps it and gets no suffix.
                saveFileDialog1.FileName = doc.Name.ToLower.Replace(".3dm", "_WeightEstimate.xlsx")
            End If
            If Not String.IsNullOrEmpty(doc.Path) Then
                saveFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Path).DirectoryName
            End If
        Else
            ' Same rule for the worksession: "Project.rws" becomes "project_WeightEstimate.xlsx"
            ' in the worksession's folder.
            saveFileDialog1.FileName = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).Name.ToLower.Replace(".rws", "_WeightEstimate.xlsx")
            saveFileDialog1.InitialDirectory = My.Computer.FileSystem.GetFileInfo(doc.Worksession.FileName).DirectoryName
        End If

        ' The dialog is owned by the Rhino main window so it stays modal over it. Only an OK
        ' result leads to writing.
        If saveFileDialog1.ShowDialog(RhinoWindows.RhinoWinApp.MainWindow) = System.Windows.Forms.DialogResult.OK Then
            Try
                Using Flux As New System.IO.FileStream(saveFileDialog1.FileName, IO.FileMode.Create, IO.FileAccess.Write)
                    ' FileMode.Create overwrites an existing file with the same name without
                    ' asking again beyond the dialog's own prompt.
                    Workbook.Write(Flux)
                End Using

                'Opening the file
                Process.Start(saveFileDialog1.FileName)
            Catch ex As Exception
                ' Covers both a failed write (for example, the file already open in Excel) and a
                ' failure to launch the associated application after writing.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW-Error")
                Return [Result].Failure
            End Try
            Return [Result].Success
        End If

        ' Reached only when the save dialog is cancelled; the filled workbook is discarded.
        Return [Result].Cancel
    End Function

    ''' <summary>
    ''' Fills the workbook in three stages. First, headers are written and every visible layer is
    ''' passed to EstimateLayerWeight, which appends data rows and fills the bill of materials; any
    ''' layer failure stops everything here. Second, per-sheet summary rows and the Results sheet
    ''' formulas are added, and a preview view is captured into the Results sheet. Third, the
    ''' bill-of-materials sheet is written and template tags are replaced. The sheet names here must
    ''' match those used in EstimateLayerWeight, because both fetch sheets by name.
    ''' </summary>
    Private Function WeigthEstimateReportToWorkBook(ByRef Workbook As IWorkbook, ByVal doc As RhinoDoc, Optional ByVal AxisLengthMeters As Double = 1) As [Result]
        'Preparing Result Excel Table
        Dim sheet_Points As ISheet = If(Workbook.GetSheet("Points"), Workbook.CreateSheet("Points"))
        ' The header row is the template sheet's last existing row, so anything a template puts
        ' above it (titles, logos) is kept. On an empty sheet LastRowNum is 0 and the header lands
        ' in row 0. Data rows are then appended below it with LastRowNum + 1.
        Dim row_Points_GCHead As IRow = If(sheet_Points.GetRow(sheet_Points.LastRowNum), sheet_Points.CreateRow(sheet_Points.LastRowNum))

        Dim sheet_Curves As ISheet = If(Workbook.GetSheet("Curves"), Workbook.CreateSheet("Curves"))
        Dim row_Curves_GCHead As IRow = If(sheet_Curves.GetRow(sheet_Curves.LastRowNum), sheet_Curves.CreateRow(sheet_Curves.LastRowNum))

        Dim sheet_Surfaces As ISheet = If(Workbook.GetSheet("Surfaces"), Workbook.CreateSheet("Surfaces"))
        Dim row_Surfaces_GCHead As IRow = If(sheet_Surfaces.GetRow(sheet_Surfaces.LastRowNum), sheet_Surfaces.CreateRow(sheet_Surfaces.LastRowNum))

        Dim sheet_Volumes As ISheet = If(Workbook.GetSheet("Volumes"), Workbook.CreateSheet("Volumes"))
        Dim row_Volumes_GCHead As IRow = If(sheet_Volumes.GetRow(sheet_Volumes.LastRowNum), sheet_Volumes.CreateRow(sheet_Volumes.LastRowNum))

        Dim sheet_Results As ISheet = If(Workbook.GetSheet("Results"), Workbook.CreateSheet("Results"))

        Dim sheet_BoM As ISheet = If(Workbook.GetSheet("BillOfMaterials"), Workbook.CreateSheet("BillOfMaterials"))

        ' Unit name of the model's length system, used both in the header texts and in the
        ' bill-of-materials unit column.
        Dim RhinoLinearUnit As String = doc.GetUnitSystemName(True, False, True, True)
        ' Each header carries a {0} slot, and the unit name is passed alongside for it. Column
        ' order here fixes the indexes used later: 0 item, 1 quantity, 2 unit mass, 3 margin, 4
        ' mass, 5–7 centroid, 8–10 geometric inertia, 11–13 mass inertia.
        NPOI_Tools.FillRow(row_Points_GCHead, New List(Of String)({"Item",
                                                          "Qty",
                                                          "Unitary Mass (kg)",
                                                          "Margin",
                                                          "Mass(kg)",
                                                          "Xg ({0})",
                                                          "Yg ({0})",
                                                          "Zg ({0})",
                                                          "Ixx ({0}²)",
                                                          "Iyy ({0}²)",
                                                          "Izz ({0}²)",
                                                          "Ixx (kg.{0}²)",
                                                          "Iyy(kg.{0}²)",
                                                          "Izz (kg.{0}²)"}), RhinoLinearUnit, True)

        ' Same fourteen columns as points. Only the quantity and geometric-inertia headers change,
        ' because a curve's quantity is a length and its inertia integrates over length.
        NPOI_Tools.FillRow(row_Curves_GCHead, New List(Of String)({"Item",
                                                          "Length ({0})",
                                                          "Lineic Mass (kg.m)",
                                                          "Margin",
                                                          "Mass(kg)",
                                                          "Xg ({0})",
                                                          "Yg ({0})",
                                                          "Zg ({0})",
                                                          "Ixx ({0}³)",
                                                          "Iyy ({0}³)",
                                                          "Izz ({0}³)",
                                                          "Ixx (kg.{0}²)",
                                                          "Iyy(kg.{0}²)",
                                                          "Izz (kg.{0}²)"}), RhinoLinearUnit, True)

        ' For surfaces the quantity is an area, so the geometric-inertia headers carry one more
        ' power of the unit than curves.
        NPOI_Tools.FillRow(row_Surfaces_GCHead, New List(Of String)({"Item",
                                                          "Surface ({0}²)",
                                                          "Surfacic Mass (kg.m²)",
                                                          "Margin",
                                                          "Mass(kg)",
                                                          "Xg ({0})",
                                                          "Yg ({0})",
                                                          "Zg ({0})",
                                                          "Ixx ({0}⁴)",
                                                          "Iyy ({0}⁴)",
                                                          "Izz ({0}⁴)",
                                                          "Ixx (kg.{0}²)",
                                                          "Iyy(kg.{0}²)",
                                                          "Izz (kg.{0}²)"}), RhinoLinearUnit, True)

        ' For volumes the quantity is a volume, so the geometric inertias carry the fifth power of
        ' the unit.
        NPOI_Tools.FillRow(row_Volumes_GCHead, New List(Of String)({"Item",
                                                          "Volume ({0}³)",
                                                          "Volumic Mass (kg.m³)",
                                                          "Margin",
                                                          "Mass(kg)",
                                                          "Xg ({0})",
                                                          "Yg ({0})",
                                                          "Zg ({0})",
                                                          "Ixx ({0}⁵)",
                                                          "Iyy ({0}⁵)",
                                                          "Izz ({0}⁵)",
                                                          "Ixx (kg.{0}²)",
                                                          "Iyy(kg.{0}²)",
                                                          "Izz (kg.{0}²)"}), RhinoLinearUnit, True)


        'Preparing BillOfMaterialsList
        Dim ModelNames As New List(Of String)
        ' Names of the worksession's referenced model files; reference layers are matched against
        ' these names below.
        For Each RefPath As String In doc.Worksession.ModelPaths
            ModelNames.Add(My.Computer.FileSystem.GetFileInfo(RefPath).Name)
        Next
        ' The active model is handled last, after every reference model, under the fixed key
        ' "ActiveDoc".
        ModelNames.Add("ActiveDoc")


        ' One bill of materials is shared across all layers, so equal names coming from different
        ' layers or models land under the same key.
        Dim BillOfMaterialsList As New BoM

        Dim TotalSuccess As Boolean = True
        Dim TotalErrMessage As String = ""

        ' Range is the layer count plus a margin of 5. The meter moves by one step only when a
        ' layer actually gets processed.
        Rhino.UI.StatusBar.ShowProgressMeter(0, doc.Layers.Count + 5, "Computing..", False, True)
        ' Model-outer, layer-inner order groups the data rows by model, in the order of the names
        ' collected above. Each layer is still tested once per model name, and processed only for
        ' the model it belongs to.
        For Each ModelName As String In ModelNames

            For Each RhLayer As Rhino.DocObjects.Layer In doc.Layers
                ' Hidden layers are skipped entirely, so their objects contribute nothing to any
                ' sheet or to the bill of materials.
                If RhLayer.IsVisible Then
                    ' Keeps a layer when it has a name or a non-empty full path; only a layer with
                    ' neither is skipped.
                    If RhLayer.Name IsNot Nothing OrElse Not String.IsNullOrEmpty(RhLayer.FullPath) Then
                        'Test the Layer's Reference
                        Dim CurrentLayerReference As String = ""
                        If RhLayer.IsReference Then
                            Try
                                ' For a reference layer, the text before the first ':' of its full
                                ' path is compared with the reference file names. If the split
                                ' fails, the reference stays empty and matches no model.
                                CurrentLayerReference = RhLayer.FullPath.Split(":"c)(0)
                            Catch ex As Exception
                                CurrentLayerReference = ""
                            End Try
                        Else
                            ' Non-reference layers always belong to the active model entry.
                            CurrentLayerReference = "ActiveDoc"
                        End If
                        '=======================================================

                        If CurrentLayerReference = ModelName Then
                            ' Writes this layer's rows straight into the workbook and adds to the
                            ' shared bill of materials. Error messages from all layers are
                            ' concatenated so the user sees every failing object at once.
                            Dim LayerResult As ELW_Result = EstimateLayerWeight(doc, RhLayer, Workbook, BillOfMaterialsList)
                            If Not LayerResult.Success Then
                                TotalSuccess = False
                                TotalErrMessage &= LayerResult.ErrMessage
                            End If
                            ' Relative step (absolute = False), so each processed layer advances
                            ' the meter by one.
                            Rhino.UI.StatusBar.UpdateProgressMeter(1, False)
                            LayerResult = Nothing
                        End If

                    End If
                End If
            Next

        Next

        Rhino.UI.StatusBar.HideProgressMeter()
        If Not TotalSuccess Then
            ' The redraw makes the failing objects, which EstimateLayerWeight left selected,
            ' visible before the message box. Rows already written for other layers are abandoned
            ' along with the workbook.
            doc.Views.Redraw()
            Rhino.UI.Dialogs.ShowMessage(TotalErrMessage, "Project Weight Estimate - ERROR")
            Return [Result].Failure
        End If


        'Fill Results
        Dim ResultMass As String = ""
        Dim ResultXg As String = ""
        Dim ResultYg As String = ""
        Dim ResultZg As String = ""
        Dim ResultIxx As String = ""
        Dim ResultIyy As String = ""
        Dim ResultIzz As String = ""

        ' The summary row is created before FillResultsRows runs, so it becomes the sheet's last
        ' row and GetRangeByColumn can end its ranges at LastRowNum − 1, the last data row.
        Dim row_PointResults = sheet_Points.CreateRow(sheet_Points.LastRowNum + 1)
        FillResultsRows(row_PointResults, row_Points_GCHead, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)
        ' Points go to Results row index 12, which is Excel row 13. Curves, surfaces and volumes
        ' follow at 11, 10 and 9, matching the labels written further down.
        FillResultSheet(sheet_Results, 12, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)

        Dim row_CurveResults = sheet_Curves.CreateRow(sheet_Curves.LastRowNum + 1)
        FillResultsRows(row_CurveResults, row_Curves_GCHead, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)
        FillResultSheet(sheet_Results, 11, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)

        Dim row_SurfaceResults = sheet_Surfaces.CreateRow(sheet_Surfaces.LastRowNum + 1)
        FillResultsRows(row_SurfaceResults, row_Surfaces_GCHead, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)
        FillResultSheet(sheet_Results, 10, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)

        Dim row_VolumeResults = sheet_Volumes.CreateRow(sheet_Volumes.LastRowNum + 1)
        FillResultsRows(row_VolumeResults, row_Volumes_GCHead, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)
        FillResultSheet(sheet_Results, 9, ResultMass, ResultXg, ResultYg, ResultZg, ResultIxx, ResultIyy, ResultIzz)

        ' 10-18 TOTAL BEFORE HUYGENS
        Dim row_Result_Total_GCHead As IRow = If(sheet_Results.GetRow(14), sheet_Results.CreateRow(14))

        Dim Cell_Sum_Mass As ICell = If(row_Result_Total_GCHead.GetCell(1), row_Result_Total_GCHead.CreateCell(1))
        Cell_Sum_Mass.SetCellType(CellType.Formula)
        ' Total mass is the sum of the category masses in column B.
        Cell_Sum_Mass.SetCellFormula("SUM(B10:B14)")

        Dim Cell_Avg_Xg As ICell = If(row_Result_Total_GCHead.GetCell(2), row_Result_Total_GCHead.CreateCell(2))
        Cell_Avg_Xg.SetCellType(CellType.Formula)
        ' The mass-weighted mean gives the overall X gravity centre. The IF guard returns 0
        ' instead of dividing by zero when the total mass is 0. Example: masses 100 and 300 at X =
        ' 2 and 6 give (200 + 1800) / 400 = 5.
        Cell_Avg_Xg.SetCellFormula("IF($B$15=0,0,SUMPRODUCT($B10:$B14,C10:C14)/$B15)")

        Dim Cell_Avg_Yg As ICell = If(row_Result_Total_GCHead.GetCell(3), row_Result_Total_GCHead.CreateCell(3))
        Cell_Avg_Yg.SetCellType(CellType.Formula)
        Cell_Avg_Yg.SetCellFormula("IF($B$15=0,0,SUMPRODUCT($B10:$B14,D10:D14)/$B15)")

        Dim Cell_Avg_Zg As ICell = If(row_Result_Total_GCHead.GetCell(4), row_Result_Total_GCHead.CreateCell(4))
        Cell_Avg_Zg.SetCellType(CellType.Formula)
        Cell_Avg_Zg.SetCellFormula("IF($B$15=0,0,SUMPRODUCT($B10:$B14,E10:E14)/$B15)")

        Dim Cell_Sum_Ixx As ICell = If(row_Result_Total_GCHead.GetCell(5), row_Result_Total_GCHead.CreateCell(5))
        Cell_Sum_Ixx.SetCellType(CellType.Formula)
        ' Each category's own inertia is summed, then each category mass times its squared offset
        ' from the overall centre is added (parallel-axis theorem). For Ixx the offsets are in Y
        ' (column D) and Z (column E), measured against the totals in D15 and E15.
        Cell_Sum_Ixx.SetCellFormula("SUM(F10:F14)+SUMPRODUCT($B10:$B14,($D10:$D14-$D15)^2+($E10:$E14-$E15)^2)")

        Dim Cell_Sum_Iyy As ICell = If(row_Result_Total_GCHead.GetCell(6), row_Result_Total_GCHead.CreateCell(6))
        Cell_Sum_Iyy.SetCellType(CellType.Formula)
        ' Iyy uses offsets in X (column C) and Z (column E).
        Cell_Sum_Iyy.SetCellFormula("SUM(G10:G14)+SUMPRODUCT($B10:$B14,($C10:$C14-$C15)^2+($E10:$E14-$E15)^2)")

        Dim Cell_Sum_Izz As ICell = If(row_Result_Total_GCHead.GetCell(7), row_Result_Total_GCHead.CreateCell(7))
        Cell_Sum_Izz.SetCellType(CellType.Formula)
        ' Izz uses offsets in Y (column D) and X (column C).
        Cell_Sum_Izz.SetCellFormula("SUM(H10:H14)+SUMPRODUCT($B10:$B14,($D10:$D14-$D15)^2+($C10:$C14-$C15)^2)")
        row_Result_Total_GCHead = Nothing

        'TOTAL AFTER HUYGENS
        NPOI_Tools.SetCellFormula(sheet_Results, 19, 4, "$F$15+$B$15*(($D$15-$B21)^2+($E$15-$B22)^2)")
        NPOI_Tools.SetCellFormula(sheet_Results, 20, 4, "$G$15+$B$15*(($C$15-$B20)^2+($E$15-$B22)^2)")
        NPOI_Tools.SetCellFormula(sheet_Results, 21, 4, "$H$15+$B$15*(($D$15-$B21)^2+($C$15-$B20)^2)")

        'TOTAL RESUME
        Dim row_Resume_Title As IRow = If(sheet_Results.GetRow(7), sheet_Results.CreateRow(7))
        NPOI_Tools.FillRow(row_Resume_Title, New List(Of String)({"Item",
                                                          "Mass(kg)",
                                                          "Xg ({0})",
                                                          "Yg ({0})",
                                                          "Zg ({0})"}), RhinoLinearUnit, True)

        Dim row_Resume_Col As IRow = If(sheet_Results.GetRow(8), sheet_Results.CreateRow(8))
        NPOI_Tools.FillRow(row_Resume_Col, New List(Of String)({"",
                                                          "",
                                                          "",
                                                          "",
                                                          "",
                                                          "Ixx (kg.{0}2)",
                                                          "Iyy (kg.{0}2)",
                                                          "Izz (kg.{0}2)"}), RhinoLinearUnit, True)

        ' Row indexes 9–12 match the FillResultSheet calls above: volumes 9, surfaces 10, curves
        ' 11, points 12.
        NPOI_Tools.SetCellText(sheet_Results, 9, 0, "Volumic Masses", True)
        NPOI_Tools.SetCellText(sheet_Results, 10, 0, "Surfacic Masses", True)
        NPOI_Tools.SetCellText(sheet_Results, 11, 0, "Lineic Masses", True)
        NPOI_Tools.SetCellText(sheet_Results, 12, 0, "Ponctual Masses", True)
        NPOI_Tools.SetCellText(sheet_Results, 14, 0, "Total", True)

        ' Labels for the block at rows 17–21: coordinates the user enters in column B and the
        ' resulting inertias computed in column E.
        NPOI_Tools.SetCellText(sheet_Results, 17, 0, "Huygens theorem", True)
        NPOI_Tools.SetCellText(sheet_Results, 18, 0, "New Point Coordinates", True)
        NPOI_Tools.SetCellText(sheet_Results, 19, 0, "X=", True)
        NPOI_Tools.SetCellText(sheet_Results, 20, 0, "Y=", True)
        NPOI_Tools.SetCellText(sheet_Results, 21, 0, "Z=", True)

        NPOI_Tools.SetCellText(sheet_Results, 18, 3, "New Inertia", True)
        NPOI_Tools.SetCellText(sheet_Results, 19, 3, "Ix=", True)
        NPOI_Tools.SetCellText(sheet_Results, 20, 3, "Iy=", True)
        NPOI_Tools.SetCellText(sheet_Results, 21, 3, "Iz=", True)

        'Building Preview Picture
        Dim GeneralGCenter As New Point3d(NPOI_Tools.GetCellNumericValue(sheet_Results, 14, 2), NPOI_Tools.GetCellNumericValue(sheet_Results, 14, 3), NPOI_Tools.GetCellNumericValue(sheet_Results, 14, 4))
        If Double.IsNaN(GeneralGCenter.X) OrElse Double.IsNaN(GeneralGCenter.Y) OrElse Double.IsNaN(GeneralGCenter.Z) Then
            MsgBox("Gravity center is Null!" & vbNewLine & GeneralGCenter.ToString, MsgBoxStyle.Exclamation, "MSW Error")
        Else
            ' Converts the requested length from metres to model units. Example: in a millimetre
            ' model UnitScale is 0.001, so 1 m becomes 1000 model units.
            Dim AxisLength As Double = AxisLengthMeters / Rhino.RhinoMath.UnitScale(doc.ModelUnitSystem, Rhino.UnitSystem.Meters)

            'Creating the Preview View
            Dim CurrentView As Rhino.Display.RhinoView = doc.Views.Add("ProjectWeightEstimate", Rhino.Display.DefinedViewportProjection.Perspective, New System.Drawing.Rectangle(100, 100, 800, 400), True)
            CurrentView.MainViewport.ChangeToParallelProjection(True)
            CurrentView.MainViewport.DisplayMode = Rhino.Display.DisplayModeDescription.FindByName("Rendered")
            ' The conduit draws the gravity-centre axes only in this new view's viewport. Its
            ' bounding box makes the ZoomExtents below include the full axes.
            Dim Preview As New ProjectWeightEstimatePreview(GeneralGCenter, CurrentView.ActiveViewportID, AxisLength)

            CurrentView.MainViewport.SetCameraDirection(Vector3d.YAxis, True)
            ' Camera along the Y axis gives an elevation view. Zoom and redraw come before the
            ' capture so the bitmap shows the final framing.
            CurrentView.MainViewport.ZoomExtents()
            CurrentView.Redraw()

            'Capturing view
            Dim ViewCapture As System.Drawing.Bitmap = CurrentView.CaptureToBitmap(False, False, False)
            ' Every capture is passed through ResizeBitmap with the same 600 × 480 target before
            ' being embedded.
            SelteRen_DotNetFunctions.ResizeBitmap(ViewCapture, 600, 480)

            'View Capture Image to excel Drawing
            Dim bytes() As Byte = ComponentModel.TypeDescriptor.GetConverter(ViewCapture).ConvertTo(ViewCapture, GetType(Byte()))
            ViewCapture.Dispose()
            ' The picture is registered with the workbook as PNG; the returned index is what the
            ' drawing refers to.
            Dim idpic = Workbook.AddPicture(bytes, PictureType.PNG)
            Dim helper As ICreationHelper = Workbook.GetCreationHelper
            Dim Draw1 As IDrawing = sheet_Results.CreateDrawingPatriarch()
            Dim Anchor1 As IClientAnchor = helper.CreateClientAnchor

            Anchor1.Col1 = 9
            Anchor1.Row1 = 2
            ' Anchored at column 9, row 2, to the right of the Results tables. Resize() gives the
            ' picture its own size instead of a cell-bounded frame.
            Draw1.CreatePicture(Anchor1, idpic).Resize()

            'Change to Top View
            CurrentView.MainViewport.SetCameraDirection(Vector3d.ZAxis, True)
            ' The same view is reused for a second capture looking down the Z axis (plan view).
            CurrentView.MainViewport.ZoomExtents()
            CurrentView.Redraw()

            '--- TOP VIEW ---
            'Capturing view
            ViewCapture = CurrentView.CaptureToBitmap(False, False, False)
            ' Same size as the elevation so the two images line up in the sheet.
            SelteRen_DotNetFunctions.ResizeBitmap(ViewCapture, 600, 480)

            'View Capture Image to excel Drawing
            bytes = ComponentModel.TypeDescriptor.GetConverter(ViewCapture).ConvertTo(ViewCapture, GetType(Byte()))
            ViewCapture.Dispose()
            idpic = Workbook.AddPicture(bytes, PictureType.PNG)
            helper = Workbook.GetCreationHelper
            Dim Draw2 As IDrawing = sheet_Results.CreateDrawingPatriarch()
            Anchor1 = helper.CreateClientAnchor

            Anchor1.Col1 = 9
            ' Placed at row 20, below the elevation picture in the same column.
            Anchor1.Row1 = 20
            Draw2.CreatePicture(Anchor1, idpic).Resize()


            'Reset Parallel View
            CurrentView.MainViewport.SetCameraDirection(New Vector3d(-100, -100, -100), True)
            ' After capturing, the view is left in a "Ghosted" display with a diagonal camera so
            ' the user can keep inspecting the gravity centre in Rhino.
            CurrentView.MainViewport.DisplayMode = Rhino.Display.DisplayModeDescription.FindByName("Ghosted")
            CurrentView.MainViewport.ZoomExtents()
            CurrentView.Redraw()
        End If


        'Fill Material Data Sheet
        Dim ci As Integer = 9

        ' The row counter starts at index 9. Each section gets a title row and one blank row, and
        ' each loop increments before writing. Example: with two surface entries, the title is at
        ' 9 and the entries at 11 and 12, then "EXTRUDED PROFILES" goes at 14 and its first entry
        ' at 16.
        NPOI_Tools.SetCellText(sheet_BoM, ci, 0, "LAMINATED PLATES", False)
        ci += 1
        ' Entries come out sorted by name because the bill of materials stores them in
        ' SortedDictionary collections.
        For Each Item As KeyValuePair(Of String, Double) In BillOfMaterialsList.BoM_Surfaces
            ci += 1
            NPOI_Tools.SetCellText(sheet_BoM, ci, 0, Item.Key, False)
            NPOI_Tools.SetCellNumeric(sheet_BoM, ci, 1, Item.Value, False)
            ' Surface quantities are areas, so the unit column shows the squared unit; curves
            ' below show plain length.
            NPOI_Tools.SetCellText(sheet_BoM, ci, 2, RhinoLinearUnit & "²", False)
        Next
        ci += 2
        NPOI_Tools.SetCellText(sheet_BoM, ci, 0, "EXTRUDED PROFILES", False)
        ci += 1
        For Each Item As KeyValuePair(Of String, Double) In BillOfMaterialsList.BoM_Curves
            ci += 1
            NPOI_Tools.SetCellText(sheet_BoM, ci, 0, Item.Key, False)
            NPOI_Tools.SetCellNumeric(sheet_BoM, ci, 1, Item.Value, False)
            NPOI_Tools.SetCellText(sheet_BoM, ci, 2, RhinoLinearUnit, False)
        Next
        ci += 2
        NPOI_Tools.SetCellText(sheet_BoM, ci, 0, "OTHERS", False)
        ci += 1
        ' Point entries are counts (objects or block instances) and get no unit cell.
        For Each Item As KeyValuePair(Of String, Double) In BillOfMaterialsList.BoM_Points
            ci += 1
            NPOI_Tools.SetCellText(sheet_BoM, ci, 0, Item.Key, False)
            NPOI_Tools.SetCellNumeric(sheet_BoM, ci, 1, Item.Value, False)
        Next
        ' Solids share the "OTHERS" section with points, separated by one blank row, and are
        ' labelled with the cubed unit.
        ci += 1
        For Each Item As KeyValuePair(Of String, Double) In BillOfMaterialsList.BoM_Solids
            ci += 1
            NPOI_Tools.SetCellText(sheet_BoM, ci, 0, Item.Key, False)
            NPOI_Tools.SetCellNumeric(sheet_BoM, ci, 1, Item.Value, False)
            NPOI_Tools.SetCellText(sheet_BoM, ci, 2, RhinoLinearUnit & "³", False)
        Next


        'Final operation = Search and replace %Date% Tag 
        For eSheet = 0 To Workbook.NumberOfSheets - 1
            ' Every row of every sheet, template rows included, is scanned; rows that were never
            ' created come back as Nothing and are skipped.
            For eRow = 0 To Workbook.GetSheetAt(eSheet).LastRowNum
                Dim CurrentRow As IRow = Workbook.GetSheetAt(eSheet).GetRow(eRow)
                If CurrentRow IsNot Nothing Then
                    ' LastCellNum is one past the last cell index, so the final iteration asks for
                    ' a missing cell and gets Nothing, which the check below skips.
                    For eCol = 0 To CurrentRow.LastCellNum
                        Dim CurrentCell As ICell = CurrentRow.GetCell(eCol)
                        If CurrentCell IsNot Nothing Then
                            If CurrentCell.CellType = NPOI.SS.UserModel.CellType.String Then
                                ' The three replacements run one after another on the updated
                                ' text, so a single cell may contain several tags. Only string
                                ' cells are touched; formula cells are left as they are.
                                If CurrentCell.StringCellValue.Contains("%Date%") Then CurrentCell.SetCellValue(CurrentCell.StringCellValue.Replace("%Date%", Date.Now.ToShortDateString & " (" & Date.Now.ToShortTimeString & ")"))
                                If CurrentCell.StringCellValue.Contains("%RhinoDoc%") Then CurrentCell.SetCellValue(CurrentCell.StringCellValue.Replace("%RhinoDoc%", doc.Name))
                                If CurrentCell.StringCellValue.Contains("%DocUnit%") Then CurrentCell.SetCellValue(CurrentCell.StringCellValue.Replace("%DocUnit%", RhinoLinearUnit))
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Success here means all layers were read; the preview and bill-of-materials steps have no
        ' failure path.
        Return [Result].Success

    End Function

    ''' <summary>
    ''' Writes one category line of the Results sheet. Columns B–H each get a formula that is just a
    ''' cross-sheet reference (for example "Points!$E$20"), as produced by FillResultsRows. Existing
    ''' template cells are reused so their styles are kept; missing ones are created.
    ''' </summary>
    Private Sub FillResultSheet(ByRef sheet_Results As ISheet, ByVal RowIndex As Integer,
                                ByRef MassSumRef As String, ByRef XgRef As String, ByRef YgRef As String, ByRef ZgRef As String,
                                ByRef IxxRef As String, ByRef IyyRef As String, ByRef IzzRef As String)


        ' Rows and cells are fetched before being created, so template formatting on the Results
        ' sheet survives.
        Dim row_Result As IRow = If(sheet_Results.GetRow(RowIndex), sheet_Results.CreateRow(RowIndex))

        Dim Cell_MassSum As ICell = If(row_Result.GetCell(1), row_Result.CreateCell(1))
        Cell_MassSum.SetCellType(CellType.Formula)
        ' The reference string is set as the whole formula, so the Results cell always mirrors the
        ' summary cell on the category sheet.
        Cell_MassSum.SetCellFormula(MassSumRef)

        Dim Cell_Xg As ICell = If(row_Result.GetCell(2), row_Result.CreateCell(2))
        Cell_Xg.SetCellType(CellType.Formula)
        Cell_Xg.SetCellFormula(XgRef)

        Dim Cell_Yg As ICell = If(row_Result.GetCell(3), row_Result.CreateCell(3))
        Cell_Yg.SetCellType(CellType.Formula)
        Cell_Yg.SetCellFormula(YgRef)

        Dim Cell_Zg As ICell = If(row_Result.GetCell(4), row_Result.CreateCell(4))
        Cell_Zg.SetCellType(CellType.Formula)
        Cell_Zg.SetCellFormula(ZgRef)

        Dim Cell_Ixx As ICell = If(row_Result.GetCell(5), row_Result.CreateCell(5))
        Cell_Ixx.SetCellType(CellType.Formula)
        Cell_Ixx.SetCellFormula(IxxRef)

        Dim Cell_Iyy As ICell = If(row_Result.GetCell(6), row_Result.CreateCell(6))
        Cell_Iyy.SetCellType(CellType.Formula)
        Cell_Iyy.SetCellFormula(IyyRef)

        Dim Cell_Izz As ICell = If(row_Result.GetCell(7), row_Result.CreateCell(7))
        Cell_Izz.SetCellType(CellType.Formula)
        Cell_Izz.SetCellFormula(IzzRef)

        row_Result = Nothing
    End Sub

    ''' <summary>
    ''' Appends the summary formulas to a category sheet and reports their addresses through the
    ''' ByRef strings. Mass is the sum of column E; the centroid is the mass-weighted mean of
    ''' columns F–H; the mass inertias in L–N are the sum of each row's own inertia plus each row's
    ''' mass times its squared distance to the summary centroid. ResultRow must already be the
    ''' sheet's last row when this is called.
    ''' </summary>
    Private Sub FillResultsRows(ByVal ResultRow As IRow, ByVal TitleRow As IRow,
                                ByRef MassSumRef As String, ByRef XgRef As String, ByRef YgRef As String, ByRef ZgRef As String,
                                ByRef IxxRef As String, ByRef IyyRef As String, ByRef IzzRef As String)

        Dim IsEmptyEntry As Boolean = False
        ' When the summary row directly follows the header, the sheet has no data rows. The
        ' centroid formulas are then replaced by the constant 0, to avoid dividing by a zero mass.
        If ResultRow.RowNum = TitleRow.RowNum + 1 Then IsEmptyEntry = True

        Dim CurSheet As ISheet = ResultRow.Sheet


        'Ranges of the mass and gravity center columns
        Dim MassRange As String = GetRangeByColumn(4, CurSheet, TitleRow)
        ' Ranges run from the first data row to the row just above the summary. With no data rows
        ' the lookup fails and GetRangeByColumn returns "0", so SUM(0) still yields a valid
        ' formula.
        Dim XgRange As String = GetRangeByColumn(5, CurSheet, TitleRow)
        Dim YgRange As String = GetRangeByColumn(6, CurSheet, TitleRow)
        Dim ZgRange As String = GetRangeByColumn(7, CurSheet, TitleRow)



        ' The summary cells copy the header's first-cell style, so the totals look like headings
        ' rather than data.
        Dim Cell_MassSum As ICell = ResultRow.CreateCell(4, CellType.Formula)
        Cell_MassSum.SetCellFormula(String.Format("SUM({0})", MassRange))
        Cell_MassSum.CellStyle = TitleRow.Cells(0).CellStyle
        ' RowNum is zero-based and Excel rows are one-based, hence the + 1. Example: a summary at
        ' index 19 gives "Points!$E$20".
        MassSumRef = CurSheet.SheetName & "!$E$" & ResultRow.RowNum + 1

        'Compute XGravityCenter
        Dim Cell_Xg As ICell = ResultRow.CreateCell(5, CellType.Formula)
        If IsEmptyEntry Then
            ' The integer 0 becomes the formula text "0", a constant zero centroid.
            Cell_Xg.SetCellFormula(0)
        Else
            ' Divides the mass-weighted sum of X by the mass total. The "$" placed before the
            ' formatted reference makes the column absolute, giving for example
            ' "SUMPRODUCT(E3:E18,F3:F18)/$E19".
            Cell_Xg.SetCellFormula(String.Format("SUMPRODUCT({0},{1})/${2}", MassRange, XgRange, New NPOI.SS.Util.CellReference(Cell_MassSum).FormatAsString))
        End If

        Cell_Xg.CellStyle = TitleRow.Cells(0).CellStyle
        XgRef = CurSheet.SheetName & "!$F$" & ResultRow.RowNum + 1


        'Compute YGravityCenter
        Dim Cell_Yg As ICell = ResultRow.CreateCell(6, CellType.Formula)
        If IsEmptyEntry Then
            Cell_Yg.SetCellFormula(0)
        Else
            Cell_Yg.SetCellFormula(String.Format("SUMPRODUCT({0},{1})/${2}", MassRange, YgRange, New NPOI.SS.Util.CellReference(Cell_MassSum).FormatAsString))
        End If
        Cell_Yg.CellStyle = TitleRow.Cells(0).CellStyle
        YgRef = CurSheet.SheetName & "!$G$" & ResultRow.RowNum + 1

        'Compute ZGravityCenter
        Dim Cell_Zg As ICell = ResultRow.CreateCell(7, CellType.Formula)
        If IsEmptyEntry Then
            Cell_Zg.SetCellFormula(0)
        Else
            Cell_Zg.SetCellFormula(String.Format("SUMPRODUCT({0},{1})/${2}", MassRange, ZgRange, New NPOI.SS.Util.CellReference(Cell_MassSum).FormatAsString))
        End If
        Cell_Zg.CellStyle = TitleRow.Cells(0).CellStyle
        ZgRef = CurSheet.SheetName & "!$H$" & ResultRow.RowNum + 1

        'Compute IGravityCenter
        Dim Cell_Ixx As ICell = ResultRow.CreateCell(11, CellType.Formula)
        ' The Ixx total sums column L (mass inertia per row) and adds mass times the squared Y and
        ' Z offsets from this row's own Yg and Zg cells, following the parallel-axis theorem.
        ' Example: rows of 2 kg at Y = 0 and Y = 4 (Z equal) give Yg = 2 and add 2·4 + 2·4 = 16.
        Dim Ixx_Formula As String = String.Format("SUM({0})", GetRangeByColumn(11, CurSheet, TitleRow)) _
                                  & String.Format("+SUMPRODUCT({0},", MassRange) _
                                  & String.Format("({0}-{1})^2+", YgRange, New NPOI.SS.Util.CellReference(Cell_Yg).FormatAsString) _
                                  & String.Format("({0}-{1})^2)", ZgRange, New NPOI.SS.Util.CellReference(Cell_Zg).FormatAsString)
        Cell_Ixx.SetCellFormula(Ixx_Formula)
        Cell_Ixx.CellStyle = TitleRow.Cells(0).CellStyle
        ' Published address of the Ixx total, read by the Results sheet's category row.
        IxxRef = CurSheet.SheetName & "!$L$" & ResultRow.RowNum + 1

        Dim Cell_Iyy As ICell = ResultRow.CreateCell(12, CellType.Formula)
        ' Iyy uses the offsets in X and Z against Xg and Zg.
        Dim Iyy_Formula As String = String.Format("SUM({0})", GetRangeByColumn(12, CurSheet, TitleRow)) _
                                  & String.Format("+SUMPRODUCT({0},", MassRange) _
                                  & String.Format("({0}-{1})^2+", XgRange, New NPOI.SS.Util.CellReference(Cell_Xg).FormatAsString) _
                                  & String.Format("({0}-{1})^2)", ZgRange, New NPOI.SS.Util.CellReference(Cell_Zg).FormatAsString)
        Cell_Iyy.SetCellFormula(Iyy_Formula)
        Cell_Iyy.CellStyle = TitleRow.Cells(0).CellStyle
        IyyRef = CurSheet.SheetName & "!$M$" & ResultRow.RowNum + 1

        Dim Cell_Izz As ICell = ResultRow.CreateCell(13, CellType.Formula)
        ' Izz uses the offsets in Y and X against Yg and Xg.
        Dim Izz_Formula As String = String.Format("SUM({0})", GetRangeByColumn(13, CurSheet, TitleRow)) _
                                  & String.Format("+SUMPRODUCT({0},", MassRange) _
                                  & String.Format("({0}-{1})^2+", YgRange, New NPOI.SS.Util.CellReference(Cell_Yg).FormatAsString) _
                                  & String.Format("({0}-{1})^2)", XgRange, New NPOI.SS.Util.CellReference(Cell_Xg).FormatAsString)
        Cell_Izz.SetCellFormula(Izz_Formula)
        Cell_Izz.CellStyle = TitleRow.Cells(0).CellStyle
        IzzRef = CurSheet.SheetName & "!$N$" & ResultRow.RowNum + 1
    End Sub

    Private Function GetRangeByColumn(ByVal ColumnIndex As Integer, ByVal Sheet As ISheet, ByVal TitleRow As IRow) As String
        Try
            ' Builds an A1-style range such as "F3:F18" from the row under the header down to the
            ' row before the last. The caller guarantees the last row is the summary row.
            ' Cells(ColumnIndex) indexes the row's cell list, so it matches the column only while
            ' every cell up to that one exists.
            Return String.Format(
                "{0}:{1}",
                New NPOI.SS.Util.CellReference(Sheet.GetRow(TitleRow.RowNum + 1).Cells(ColumnIndex)).FormatAsString,
                New NPOI.SS.Util.CellReference(Sheet.GetRow(Sheet.LastRowNum - 1).Cells(ColumnIndex)).FormatAsString
            )
        Catch ex As Exception
            ' Any failure, such as a sheet with no data rows or a row without enough cells, yields
            ' the literal "0", which keeps the surrounding SUM and SUMPRODUCT formulas valid.
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Reads every object on one layer, sorts it into points, curves, area items or volume items,
    ''' and computes each group's mass properties. For each non-empty group it appends one row to
    ''' the matching sheet (plus one row per block definition used on the layer) and records
    ''' quantities in the bill of materials. If any object cannot be measured, it returns failure
    ''' before writing anything for this layer.
    ''' </summary>
    Private Function EstimateLayerWeight(ByVal doc As RhinoDoc, ByVal CurrentLayer As Rhino.DocObjects.Layer, ByRef Workbook As IWorkbook, ByRef BillOfMaterials As BoM) As ELW_Result
        ' Guards against a Nothing argument; being ByRef, the new instance is also handed back to
        ' the caller.
        If BillOfMaterials Is Nothing Then BillOfMaterials = New BoM
        ' Factor from model units to metres (0.001 for millimetres). Its powers turn lengths,
        ' areas and volumes into metre-based quantities in the mass formulas.
        Dim RhinoUnitInMeters As Double = Rhino.RhinoMath.UnitScale(doc.ModelUnitSystem, Rhino.UnitSystem.Meters)


        'Initialize Result
        Dim LayerWeightResult As ELW_Result
        ' Structures start with default values, so both fields are set explicitly before any
        ' object can report an error.
        LayerWeightResult.ErrMessage = ""
        LayerWeightResult.Success = True

        'Recovering CurrentLayer general settings
        Dim NewRow As IRow
        ' Layer settings such as the names, unit mass, margin, vertical offset and stiffener
        ' definitions all come from this one object.
        Dim LInfos As GCenterBlockDataClass.LayerInfos = GCenterBlockDataClass.GetLayerInfos(CurrentLayer)


        'Preparing Result Excel Table
        Dim sheet_Points As ISheet = If(Workbook.GetSheet("Points"), Workbook.CreateSheet("Points"))
        Dim sheet_Curves As ISheet = If(Workbook.GetSheet("Curves"), Workbook.CreateSheet("Curves"))
        Dim sheet_Volumes As ISheet = If(Workbook.GetSheet("Volumes"), Workbook.CreateSheet("Volumes"))
        Dim sheet_Surfaces As ISheet = If(Workbook.GetSheet("Surfaces"), Workbook.CreateSheet("Surfaces"))


        'Creating Styles
        Dim ContentCellStyle As ICellStyle = Workbook.CreateCellStyle
        ' Three cell styles differ only in number format: whole numbers ("0"), scientific notation
        ' for large values, and percentages for the margin. They are created anew on every call,
        ' that is once per processed layer.
        ContentCellStyle.FillPattern = FillPattern.NoFill
        ContentCellStyle.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
        ContentCellStyle.VerticalAlignment = VerticalAlignment.Center
        ContentCellStyle.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyle.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyle.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyle.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyle.DataFormat = Workbook.CreateDataFormat().GetFormat("0")

        Dim ContentCellStyleBigNumber As ICellStyle = Workbook.CreateCellStyle
        ContentCellStyleBigNumber.FillPattern = FillPattern.NoFill
        ContentCellStyleBigNumber.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
        ContentCellStyleBigNumber.VerticalAlignment = VerticalAlignment.Center
        ContentCellStyleBigNumber.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyleBigNumber.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyleBigNumber.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyleBigNumber.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellStyleBigNumber.DataFormat = Workbook.CreateDataFormat().GetFormat("0.00E+00")

        Dim ContentCellPercentStyle As ICellStyle = Workbook.CreateCellStyle
        ContentCellPercentStyle.FillPattern = FillPattern.NoFill
        ContentCellPercentStyle.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
        ContentCellPercentStyle.VerticalAlignment = VerticalAlignment.Center
        ContentCellPercentStyle.BorderRight = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellPercentStyle.BorderLeft = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellPercentStyle.BorderBottom = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellPercentStyle.BorderTop = NPOI.SS.UserModel.BorderStyle.Thin
        ContentCellPercentStyle.DataFormat = Workbook.CreateDataFormat().GetFormat("0.0%")

        'Checking if BlockLayer and Generating Data
        Dim UsedBlockDefs As List(Of Rhino.DocObjects.InstanceDefinition) = GCenterBlockDataClass.GetModelUsedBlockDefsByLayer(CurrentLayer.Index)

        '1) Points
        Dim ListOfPoints As New List(Of Rhino.Geometry.Point)

        '2) Curves
        Dim ListOfCurvesProp As New List(Of CurveMassProperties)

        '3) Volume (Breps and Extrusions)
        Dim ListOfVolumesProp As New List(Of VolumeMassProperties)

        '4) Surface (Mesh, Single Breps non Solid, (Patches, Networks and PlanarSrf))
        Dim ListOfAreasProp As New List(Of AreaMassProperties)


        ' Only the object types listed below are measured; any other type found on the layer is
        ' ignored. Every unreadable object is recorded and selected before the layer returns, so
        ' one run reports all problems on the layer.
        Dim Objects As Rhino.DocObjects.RhinoObject() = doc.Objects.FindByLayer(CurrentLayer)
        For Each Obj As DocObjects.RhinoObject In Objects
            Select Case Obj.ObjectType
                Case DocObjects.ObjectType.Point
                    Dim PointData As Rhino.Geometry.Point = TryCast(Obj.Geometry, Rhino.Geometry.Point)
                    ' An object whose geometry is not of the expected type is skipped silently,
                    ' without being reported as an error.
                    If PointData Is Nothing Then Continue For 'ignoring invalid point object

                    'Add the new Point
                    ListOfPoints.Add(PointData)
                Case DocObjects.ObjectType.Curve
                    Dim Crv As Curve = TryCast(Obj.Geometry, Curve)
                    If Crv Is Nothing Then Continue For 'ignoring invalid curve object

                    'Add all the new curves
                    ListOfCurvesProp.Add(New CurveMassProperties(Crv))

                ' A surface is measured as a volume when it is closed (IsSolid) and as an area
                ' otherwise.
                Case DocObjects.ObjectType.Surface
                    Dim srf As Rhino.Geometry.Surface = TryCast(Obj.Geometry, Rhino.Geometry.Surface)
                    If srf Is Nothing Then Continue For 'ignoring invalid surface object

                    'Adding Planar Surface Volume and Margin to volume or area list
                    If srf.IsSolid Then
                        Dim VolumeProp As VolumeMassProperties = VolumeMassProperties.Compute(srf)
                        If VolumeProp Is Nothing Then
                            LayerWeightResult.ErrMessage &= "Error: Rhino was not able to compute the solid's volume (ID:""" & Obj.Id.ToString & """)" & vbNewLine & vbNewLine
                            ' Selecting the failing object lets the user find it once the error
                            ' message is shown.
                            Obj.Select(True, True, True, True, True, True)
                            LayerWeightResult.Success = False
                        Else
                            ListOfVolumesProp.Add(VolumeProp)
                        End If
                    Else
                        Dim NewProp As AreaMassProperties = AreaMassProperties.Compute(srf)
                        If NewProp Is Nothing Then
                            ' If the area cannot be computed, the surface is rebuilt with its own
                            ' degrees and degree + 1 control points in each direction (the fewest
                            ' allowed), and measurement is tried once more. Example: a bicubic
                            ' surface is retried with 4 × 4 points.
                            NewProp = AreaMassProperties.Compute(srf.Rebuild(srf.Degree(0), srf.Degree(1), srf.Degree(0) + 1, srf.Degree(1) + 1))
                            If NewProp Is Nothing Then
                                LayerWeightResult.ErrMessage &= "Error: Rhino was not able to compute the surface's area (ID:""" & Obj.Id.ToString & """)" & vbNewLine & vbNewLine
                                Obj.Select(True, True, True, True, True, True)
                                LayerWeightResult.Success = False
                            Else
                                'Rebuilt surface
                                ListOfAreasProp.Add(NewProp)
                            End If
                            ' Skips the rest of this object's handling; the rebuilt result or the
                            ' error is already recorded.
                            Continue For
                        Else
                            'No rebuild was needed
                            ListOfAreasProp.Add(NewProp)
                        End If
                    End If

                Case DocObjects.ObjectType.Extrusion
                    'Adding Extrusion Volume and Margin to volume list
                    Dim Extrusion As Rhino.Geometry.Extrusion = TryCast(Obj.Geometry, Rhino.Geometry.Extrusion)
                    If Extrusion Is Nothing Then Continue For 'ignoring invalid extrusion object
                    ' An extrusion with no Brep form is skipped without an error.
                    If Extrusion.HasBrepForm Then

                        ' A closed extrusion counts as a volume; an open one is accepted only if
                        ' it has exactly one face.
                        If Extrusion.ToBrep.IsSolid Then
                            Dim VolumeProp As VolumeMassProperties = VolumeMassProperties.Compute(Extrusion.ToBrep)
                            If VolumeProp Is Nothing Then
                                LayerWeightResult.ErrMessage &= "Error: Rhino was not able to compute the solid's volume (ID:""" & Obj.Id.ToString & """)" & vbNewLine & vbNewLine
                                Obj.Select(True, True, True, True, True, True)
                                LayerWeightResult.Success = False
                            Else
                                ListOfVolumesProp.Add(VolumeProp)
                            End If
                        Else
                            ' A single open face is measured as an area, with the same rebuild
                            ' retry as plain surfaces.
                            If Extrusion.ToBrep.Faces.Count = 1 Then
                                Dim NewProp As AreaMassProperties = AreaMassProperties.Compute(Extrusion.ToBrep.Faces(0))
                                If NewProp Is Nothing Then
                                    NewProp = AreaMassProperties.Compute(Extrusion.ToBrep.Faces(0).Rebuild(Extrusion.ToBrep.Faces(0).Degree(0), Extrusion.ToBrep.Faces(0).Degree(1), Extrusion.ToBrep.Faces(0).Degree(0) + 1, Extrusion.ToBrep.Faces(0).Degree(1) + 1))

                                    If NewProp Is Nothing Then
                                        LayerWeightResult.ErrMessage &= "Error: Rhino was not able to compute the surface's area (ID:""" & Obj.Id.ToString & """)" & vbNewLine & vbNewLine
                                        Obj.Select(True, True, True, True, True, True)
                                        LayerWeightResult.Success = False
                                        Continue For
                                    Else
                                        'Rebuilt surface
                                        ListOfAreasProp.Add(NewProp)
                                    End If
                                Else
                                    'No rebuild was needed
                                    ListOfAreasProp.Add(NewProp)
                                End If

                            Else
                                ' An open extrusion with more than one face is rejected; the
                                ' message includes the object name, its id and its face count.
                                LayerWeightResult.ErrMessage &= "Opened polysurfaces are not allowed: " & Obj.Name & "  (ID:""" & Obj.Id.ToString & """) " & "_FaceCount: " & Extrusion.ToBrep.Faces.Count & vbNewLine & vbNewLine
                                Obj.Select(True, True, True, True, True, True)
                                LayerWeightResult.Success = False
                                Continue For
                            End If
                        End If

                    End If

                Case DocObjects.ObjectType.Brep
                    Dim polySrf As Brep = TryCast(Obj.Geometry, Brep)
                    If polySrf Is Nothing Then Continue For 'ignoring invalid polySrf object

                    'Adding polySrf Volume and Margin to volume list
                    If polySrf.IsSolid Then
                        ' Closed polysurfaces go to the volume list; failure to compute the volume
                        ' is an error, not a skip.
                        Dim VolumeProp As VolumeMassProperties = VolumeMassProperties.Compute(polySrf)
                        If VolumeProp Is Nothing Then
                            LayerWeightResult.ErrMessage &= "Error: Rhino was not able to compute the solid's volume (ID:""" & Obj.Id.ToString & """)" & vbNewLine & vbNewLine
                            Obj.Select(True, True, True, True, True, True)
                            LayerWeightResult.Success = False
                        Else
                            ListOfVolumesProp.Add(VolumeProp)
                        End If

                        'Adding simple Single Surface to Surface List
                    ElseIf polySrf.Faces.Count = 1 Then
                        ' An open Brep with one face is treated like a plain surface, including
                        ' the rebuild retry.
                        Dim NewProp As AreaMassProperties = AreaMassProperties.Compute(polySrf.Faces(0))
                        If NewProp Is Nothing Then
                            NewProp = AreaMassProperties.Compute(polySrf.Faces(0).Rebuild(polySrf.Faces(0).Degree(0), polySrf.Faces(0).Degree(1), polySrf.Faces(0).Degree(0) + 1, polySrf.Faces(0).Degree(1) + 1))
                            If NewProp Is Nothing Then
                                LayerWeightResult.ErrMessage &= "Error: Rhino was not able to compute the surface's area (ID:""" & Obj.Id.ToString & """)" & vbNewLine & vbNewLine
                                Obj.Select(True, True, True, True, True, True)
                                LayerWeightResult.Success = False
                            Else
                                'Rebuilt surface
                                ListOfAreasProp.Add(NewProp)
                            End If
                        Else
                            'No rebuild was needed
                            ListOfAreasProp.Add(NewProp)
                        End If


                    Else
                        ' Open polysurfaces with several faces are rejected: they are neither
                        ' solids nor single surfaces.
                        LayerWeightResult.ErrMessage &= "Opened polysurfaces are not allowed: " & Obj.Name & "  (ID:""" & Obj.Id.ToString & """) " & "_FaceCount: " & polySrf.Faces.Count & vbNewLine & vbNewLine
                        Obj.Select(True, True, True, True, True, True)
                        LayerWeightResult.Success = False
                    End If

            End Select
        Next


        'If a problem occurs during the mass properties compute
        If Not LayerWeightResult.Success Then Return LayerWeightResult


        'SOLID
        If ListOfVolumesProp.Count <> 0 Then
            ' Reached only when every object on the layer was measured. All volumes on the layer
            ' are merged into a single row: quantity is the total volume, and the centroid is the
            ' volume-weighted mean.
            Dim TotalVolume As Double = 0
            For Each Volume As VolumeMassProperties In ListOfVolumesProp
                TotalVolume += Volume.Volume
            Next
            Dim CentroidVolumic As New Point3d(0, 0, 0)
            ' With one item its centroid is used directly; with several, each centroid is weighted
            ' by its volume. Example: volumes 1 and 3 at X = 0 and 4 give X = 12 / 4 = 3.
            If ListOfVolumesProp.Count = 1 Then
                'Storing Centroid Since only one volumeItem
                CentroidVolumic = ListOfVolumesProp.Item(0).Centroid
            Else
                For Each Volume As VolumeMassProperties In ListOfVolumesProp
                    CentroidVolumic += Volume.Centroid * Volume.Volume
                Next
                RhinoApp.WriteLine("{0}: {1} solid objects", LInfos.ShortName, ListOfVolumesProp.Count)
                ' Division by the total volume; the count is logged to the command line for the
                ' user.
                CentroidVolumic /= TotalVolume
            End If

            'Adding Offset to estimation after
            CentroidVolumic.Z += LInfos.VerticalOffset

            'Computing Huygens theorem Inertia Shifting
            Dim InertiaVolumic As New Point3d(0, 0, 0)
            For Each Volume As VolumeMassProperties In ListOfVolumesProp
                'Adding Volume Huygens to total inertia
                InertiaVolumic.X += Volume.CentroidCoordinatesMomentsOfInertia.X + Volume.Volume * ((Volume.Centroid.Y - CentroidVolumic.Y) ^ 2 + (Volume.Centroid.Z + LInfos.VerticalOffset - CentroidVolumic.Z) ^ 2)
                InertiaVolumic.Y += Volume.CentroidCoordinatesMomentsOfInertia.Y + Volume.Volume * ((Volume.Centroid.X - CentroidVolumic.X) ^ 2 + (Volume.Centroid.Z + LInfos.VerticalOffset - CentroidVolumic.Z) ^ 2)
                InertiaVolumic.Z += Volume.CentroidCoordinatesMomentsOfInertia.Z + Volume.Volume * ((Volume.Centroid.X - CentroidVolumic.X) ^ 2 + (Volume.Centroid.Y - CentroidVolumic.Y) ^ 2)
            Next

            ' The row is appended after the sheet's current last row, below the header and any
            ' rows from earlier layers.
            NewRow = sheet_Volumes.CreateRow(sheet_Volumes.LastRowNum + 1)
            ' The ratio string is the model-to-metre factor cubed in invariant culture, so the
            ' formula always uses a dot decimal. Example: in millimetres 0.001³ is written
            ' "1E-09".
            WriteItemToIRow(NewRow, LInfos, CentroidVolumic, InertiaVolumic, TotalVolume, (RhinoUnitInMeters ^ 3).ToString("G", System.Globalization.CultureInfo.InvariantCulture), ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
            ' The bill of materials gets the volume under the layer's short name, along with the
            ' layer margin.
            BillOfMaterials.AddSolid(LInfos.ShortName, TotalVolume, LInfos.Margin)

        End If

        'SURFACE
        If ListOfAreasProp.Count <> 0 Then
            ' Surfaces follow the same merge as volumes, weighted by area, with their own centroid
            ' and parallel-axis inertia.
            Dim TotalArea As Double = 0
            For Each SrfArea As AreaMassProperties In ListOfAreasProp
                TotalArea += SrfArea.Area
            Next

            Dim CentroidSurface As New Point3d(0, 0, 0)
            If ListOfAreasProp.Count = 1 Then
                'Storing Centroid Since only one surfaceItem
                CentroidSurface = ListOfAreasProp.Item(0).Centroid
            Else
                For Each SrfArea As AreaMassProperties In ListOfAreasProp
                    CentroidSurface += SrfArea.Centroid * SrfArea.Area
                Next
                RhinoApp.WriteLine("{0}: {1} surfaces objects", LInfos.ShortName, ListOfAreasProp.Count)
                ' Area-weighted mean; the surface count is logged per layer.
                CentroidSurface /= TotalArea
            End If

            'Adding Offset to estimation after
            CentroidSurface.Z += LInfos.VerticalOffset

            'Computing Huygens theorem Inertia Shifting
            Dim InertiaSurface As New Point3d(0, 0, 0)
            For Each SrfArea As AreaMassProperties In ListOfAreasProp
                'Adding Surface Huygens to total inertia
                InertiaSurface.X += SrfArea.CentroidCoordinatesMomentsOfInertia.X + SrfArea.Area * ((SrfArea.Centroid.Y - CentroidSurface.Y) ^ 2 + (SrfArea.Centroid.Z + LInfos.VerticalOffset - CentroidSurface.Z) ^ 2)
                InertiaSurface.Y += SrfArea.CentroidCoordinatesMomentsOfInertia.Y + SrfArea.Area * ((SrfArea.Centroid.X - CentroidSurface.X) ^ 2 + (SrfArea.Centroid.Z + LInfos.VerticalOffset - CentroidSurface.Z) ^ 2)
                InertiaSurface.Z += SrfArea.CentroidCoordinatesMomentsOfInertia.Z + SrfArea.Area * ((SrfArea.Centroid.X - CentroidSurface.X) ^ 2 + (SrfArea.Centroid.Y - CentroidSurface.Y) ^ 2)
            Next

            NewRow = sheet_Surfaces.CreateRow(sheet_Surfaces.LastRowNum + 1)
            ' The area is scaled by the squared model-to-metre factor, so a surfacic mass in kg/m²
            ' gives kilograms.
            WriteItemToIRow(NewRow, LInfos, CentroidSurface, InertiaSurface, TotalArea, (RhinoUnitInMeters ^ 2).ToString("G", System.Globalization.CultureInfo.InvariantCulture), ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
            If LInfos.IsSurfacicStiffener Then
                ' A surfacic stiffener layer is booked as a profile length: area divided by the
                ' stiffener width. Example: 12 m² at 0.3 m width gives 40.
                BillOfMaterials.AddCurve(LInfos.SurfacicStiffenerDef, TotalArea / LInfos.SurfacicStiffenerWidth, LInfos.Margin)
            Else
                BillOfMaterials.AddSurface(LInfos.ShortName, TotalArea, LInfos.Margin)
                If LInfos.HasSurfaceImplicitStiffener Then
                    ' With a zero factor a zero-length entry is added instead of dividing, so the
                    ' implicit stiffener name still appears in the bill of materials.
                    If LInfos.SurfaceImplicitStiffenerFactorS = 0 Then
                        BillOfMaterials.AddCurve(LInfos.SurfaceImplicitStiffenerName, 0, LInfos.Margin)
                    Else
                        ' Otherwise the implicit stiffener length is the layer area divided by its
                        ' factor, booked in addition to the surface itself.
                        BillOfMaterials.AddCurve(LInfos.SurfaceImplicitStiffenerName, TotalArea / LInfos.SurfaceImplicitStiffenerFactorS, LInfos.Margin)
                    End If

                End If
            End If
        End If


        'CURVE
        If ListOfCurvesProp.Count <> 0 Then
            Dim TotalLength As Double = 0
            For Each Curve As CurveMassProperties In ListOfCurvesProp
                TotalLength += Curve.Length
            Next

            Dim CentroidCurve As New Point3d(0, 0, 0)
            If ListOfCurvesProp.Count = 1 Then
                'Storing Centroid Since only one CurveItem
                CentroidCurve = ListOfCurvesProp.Item(0).Centroid
            Else
                For Each CurvInertia As CurveMassProperties In ListOfCurvesProp
                    CentroidCurve += CurvInertia.Centroid * CurvInertia.Length
                Next
                ' Curves use the length-weighted mean. Unlike the other groups, the count is
                ' logged even for a single curve.
                CentroidCurve /= TotalLength
            End If
            RhinoApp.WriteLine("{0}: {1} curve objects", LInfos.FullName, ListOfCurvesProp.Count)


            'Adding Offset to estimation after
            CentroidCurve.Z += LInfos.VerticalOffset

            'Computing Huygens theorem Inertia Shifting
            Dim InertiaCurve As New Point3d(0, 0, 0)
            For Each CurvInertia As CurveMassProperties In ListOfCurvesProp
                'Adding Curve Huygens to total inertia
                InertiaCurve.X += CurvInertia.Inertia.X + CurvInertia.Length * ((CurvInertia.Centroid.Y - CentroidCurve.Y) ^ 2 + (CurvInertia.Centroid.Z + LInfos.VerticalOffset - CentroidCurve.Z) ^ 2)
                InertiaCurve.Y += CurvInertia.Inertia.Y + CurvInertia.Length * ((CurvInertia.Centroid.X - CentroidCurve.X) ^ 2 + (CurvInertia.Centroid.Z + LInfos.VerticalOffset - CentroidCurve.Z) ^ 2)
                InertiaCurve.Z += CurvInertia.Inertia.Z + CurvInertia.Length * ((CurvInertia.Centroid.X - CentroidCurve.X) ^ 2 + (CurvInertia.Centroid.Y - CentroidCurve.Y) ^ 2)
            Next

            NewRow = sheet_Curves.CreateRow(sheet_Curves.LastRowNum + 1)
            ' Curves use the plain model-to-metre factor, so a lineic mass multiplies a length in
            ' metres.
            WriteItemToIRow(NewRow, LInfos, CentroidCurve, InertiaCurve, TotalLength, RhinoUnitInMeters.ToString("G", System.Globalization.CultureInfo.InvariantCulture), ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
            'BoM
            If LInfos.HasLineicStiffener Then
                If LInfos.IsFoldedLineicStiffener Then
                    ' A folded lineic stiffener is booked as plate area: total length times the
                    ' sum of its width and fold width. Example: 10 m at 0.2 + 0.05 gives 2.5.
                    BillOfMaterials.AddSurface(LInfos.LineicStiffenerDef, TotalLength * (LInfos.LineicStiffenerWidth + LInfos.LineicStiffenerFoldWidth), LInfos.Margin)
                Else
                    ' An unfolded stiffener adds its plate area plus, when it has one, a secondary
                    ' profile of the full length.
                    BillOfMaterials.AddSurface(LInfos.LineicStiffenerDef, TotalLength * LInfos.LineicStiffenerWidth, LInfos.Margin)
                    If LInfos.LineicStiffenerSecondaryDef <> "" Then BillOfMaterials.AddCurve(LInfos.LineicStiffenerSecondaryDef, TotalLength, LInfos.Margin)
                End If
            Else
                ' Layers without a lineic stiffener book their curves as a plain profile length
                ' under the layer's short name.
                BillOfMaterials.AddCurve(LInfos.ShortName, TotalLength, LInfos.Margin)
            End If
        End If

        'POINT
        If ListOfPoints.Count <> 0 Then
            ' Computing GravityCenter
            Dim CentroidPoint As New Point3d(0, 0, 0)
            For Each Pt As Rhino.Geometry.Point In ListOfPoints
                CentroidPoint += Pt.Location
            Next
            ' Points all weigh the same, so the centroid is the plain average of their locations.
            CentroidPoint /= ListOfPoints.Count

            'Adding Offset to estimation after
            CentroidPoint.Z += LInfos.VerticalOffset

            'Computing Huygens theorem Inertia Shifting
            Dim InertiaPoint As New Point3d(0, 0, 0)
            For Each Pt As Rhino.Geometry.Point In ListOfPoints
                'Adding Point Huygens to total inertia
                InertiaPoint.X += (Pt.Location.Y - CentroidPoint.Y) ^ 2 + (Pt.Location.Z + LInfos.VerticalOffset - CentroidPoint.Z) ^ 2
                InertiaPoint.Y += (Pt.Location.X - CentroidPoint.X) ^ 2 + (Pt.Location.Z + LInfos.VerticalOffset - CentroidPoint.Z) ^ 2
                InertiaPoint.Z += (Pt.Location.X - CentroidPoint.X) ^ 2 + (Pt.Location.Y - CentroidPoint.Y) ^ 2
            Next


            NewRow = sheet_Points.CreateRow(sheet_Points.LastRowNum + 1)
            ' Quantity is the point count and the unit ratio is "1", because a count needs no unit
            ' conversion.
            WriteItemToIRow(NewRow, LInfos, CentroidPoint, InertiaPoint, ListOfPoints.Count, "1", ContentCellStyle, ContentCellStyleBigNumber, ContentCellPercentStyle)
            ' Points are booked as a count under the layer's short name.
            BillOfMaterials.AddPoint(LInfos.ShortName, ListOfPoints.Count)
        End If


        'Computing the BlockDef of the Layer and Adding point element
        For iBlockDef As Integer = 0 To UsedBlockDefs.Count - 1
            ' Every block definition used on this layer gets its own row on the Points sheet. The
            ' defaults stay in place when no grouped data is found.
            Dim BlockGCenter As Point3d = Point3d.Unset
            Dim BlockGInertia As Point3d = Point3d.Unset
            Dim BlockName As String = Nothing
            Dim BlockMass As Double = 0
            Dim BlockUnitaryMass As Double = 0
            Dim BlockQuantity As Integer = 0
            ' On failure the defaults remain (unset centre, zero mass and quantity) and the row
            ' name is tagged "MissingData" plus the definition name, so the gap shows in the
            ' report.
            If Not GCenterBlockDataClass.GetGblockDefinitionGroupedData(UsedBlockDefs(iBlockDef), BlockName, BlockMass, BlockGCenter, BlockUnitaryMass, BlockQuantity, BlockGInertia, True, CurrentLayer.Index) Then
                'block Definition has no GCenter Recorded
                BlockName = LInfos.ShortName & " // MissingData - " & UsedBlockDefs.Item(iBlockDef).Name
            End If
            ' Block rows are appended directly to the Points sheet, after the layer's point row if
            ' there is one.
            NewRow = sheet_Points.CreateRow(sheet_Points.LastRowNum + 1)

            Dim ItemCell As ICell = NewRow.CreateCell(0, CellType.String)
            ItemCell.SetCellValue(BlockName)
            ItemCell.CellStyle = ContentCellStyle

            Dim QtyCell As ICell = NewRow.CreateCell(1, CellType.Numeric)
            QtyCell.SetCellValue(BlockQuantity)
            QtyCell.CellStyle = ContentCellStyle

            Dim UnitMassCell As ICell = NewRow.CreateCell(2, CellType.Numeric)
            UnitMassCell.SetCellValue(BlockUnitaryMass)
            UnitMassCell.CellStyle = ContentCellStyle

            Dim MarginCell As ICell = NewRow.CreateCell(3, CellType.Numeric)
            ' Same percent convention as WriteItemToIRow: a margin of 5 is stored as 0.05 and
            ' shown as 5.0%.
            MarginCell.SetCellValue(LInfos.Margin / 100)
            MarginCell.CellStyle = ContentCellPercentStyle

            Dim SumMassCell As ICell = NewRow.CreateCell(4, CellType.Formula)
            ' Block mass is unit mass × quantity × (1 + margin), without a unit ratio. Example: 12
            ' kg × 3 × 1.05 = 37.8 kg.
            SumMassCell.SetCellFormula(String.Format("{1}*{2}*(1+{0})", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(QtyCell).FormatAsString))
            SumMassCell.CellStyle = ContentCellStyle

            Dim XgCell As ICell = NewRow.CreateCell(5, CellType.Numeric)
            XgCell.SetCellValue(BlockGCenter.X)
            XgCell.CellStyle = ContentCellStyle

            Dim YgCell As ICell = NewRow.CreateCell(6, CellType.Numeric)
            YgCell.SetCellValue(BlockGCenter.Y)
            YgCell.CellStyle = ContentCellStyle

            Dim ZgCell As ICell = NewRow.CreateCell(7, CellType.Numeric)
            ZgCell.SetCellValue(BlockGCenter.Z)
            ZgCell.CellStyle = ContentCellStyle

            Dim IxxCell As ICell = NewRow.CreateCell(8, CellType.Numeric)
            IxxCell.SetCellValue(BlockGInertia.X)
            IxxCell.CellStyle = ContentCellStyle

            Dim IyyCell As ICell = NewRow.CreateCell(9, CellType.Numeric)
            IyyCell.SetCellValue(BlockGInertia.Y)
            IyyCell.CellStyle = ContentCellStyle

            Dim IzzCell As ICell = NewRow.CreateCell(10, CellType.Numeric)
            IzzCell.SetCellValue(BlockGInertia.Z)
            IzzCell.CellStyle = ContentCellStyle

            Dim IxxMassUnitCell As ICell = NewRow.CreateCell(11, CellType.Formula)
            ' Block mass inertia multiplies the geometric inertia by unit mass and (1 + margin).
            ' The "$" makes the unit-mass and margin columns absolute.
            IxxMassUnitCell.SetCellFormula(String.Format("${1}*{2}*(1+${0})", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(IxxCell).FormatAsString))
            IxxMassUnitCell.CellStyle = ContentCellStyle

            Dim IyyMassUnitCell As ICell = NewRow.CreateCell(12, CellType.Formula)
            IyyMassUnitCell.SetCellFormula(String.Format("${1}*{2}*(1+${0})", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(IyyCell).FormatAsString))
            IyyMassUnitCell.CellStyle = ContentCellStyle

            Dim IzzMassUnitCell As ICell = NewRow.CreateCell(13, CellType.Formula)
            IzzMassUnitCell.SetCellFormula(String.Format("${1}*{2}*(1+${0})", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(IzzCell).FormatAsString))
            IzzMassUnitCell.CellStyle = ContentCellStyle

            'Adding Point to BoM
            BillOfMaterials.AddPoint(BlockName, BlockQuantity)
        Next

        ' Success is always true here, because any failure returned before the rows were written.
        Return LayerWeightResult
    End Function

    ''' <summary>
    ''' Writes one merged group as a data row in the fourteen-column layout set by the headers.
    ''' Columns 0–3 and 5–10 receive values; the mass (4) and mass inertias (11–13) are formulas, so
    ''' edits to unit mass or margin in Excel carry through. UnitRatioToMeters is pasted into those
    ''' formulas as a literal factor.
    ''' </summary>
    Private Sub WriteItemToIRow(ByRef Row As IRow, ByVal LInf As GCenterBlockDataClass.LayerInfos, ByVal G As Point3d, ByVal GInertia As Point3d, ByVal Quantity As Double, ByVal UnitRatioToMeters As String, ByVal ContentCellStyle As XSSFCellStyle, ByVal ContentCellStyleBigNumber As XSSFCellStyle, ByVal ContentCellPercentStyle As XSSFCellStyle)


        'Writing Item name
        Dim ItemCell As ICell = Row.CreateCell(0, CellType.String)
        ' The item label includes stiffener information from the layer settings, not only the
        ' layer name.
        ItemCell.SetCellValue(LInf.FullNameWithStiffenner)
        ItemCell.CellStyle = ContentCellStyle

        'Writing Item quantity
        Dim QtyCell As ICell = Row.CreateCell(1, CellType.Numeric)
        QtyCell.SetCellValue(Quantity)
        ' Values above 9,999,999 switch to scientific notation so large quantities stay readable
        ' in the column; the same threshold is used for all numeric cells below.
        If Quantity > 9999999 Then
            QtyCell.CellStyle = ContentCellStyleBigNumber
        Else
            QtyCell.CellStyle = ContentCellStyle
        End If


        'Writing Item unit mass
        Dim UnitMassCell As ICell = Row.CreateCell(2, CellType.Numeric)
        UnitMassCell.SetCellValue(LInf.Mass)
        If LInf.Mass > 9999999 Then
            UnitMassCell.CellStyle = ContentCellStyleBigNumber
        Else
            UnitMassCell.CellStyle = ContentCellStyle
        End If

        'Writing Margin Percentage
        Dim MarginCell As ICell = Row.CreateCell(3, CellType.Numeric)
        ' The margin is stored as a percentage in the layer settings and written as a fraction.
        ' Example: 10 becomes 0.1, shown as 10.0%.
        MarginCell.SetCellValue(LInf.Margin / 100)
        MarginCell.CellStyle = ContentCellPercentStyle

        Dim SumMassCell As ICell = Row.CreateCell(4, CellType.Formula)
        Try
            ' Mass = unit mass × quantity × (1 + margin) × unit ratio, for example
            ' "C5*B5*(1+D5)*1E-09" for a volume row in a millimetre model.
            SumMassCell.SetCellFormula(String.Format("{1}*{2}*(1+{0})*", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(QtyCell).FormatAsString) & UnitRatioToMeters)
        Catch ex As Exception
            ' If NPOI rejects the formula text, the same expression is stored as quoted text and
            ' echoed to the command line. The row stays complete, but that mass cell holds no
            ' number.
            SumMassCell.SetCellType(CellType.String)
            SumMassCell.SetCellValue(String.Format("""{1}*{2}*(1+{0})*{3}""", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(QtyCell).FormatAsString, UnitRatioToMeters))
            RhinoApp.WriteLine("ERR:" & SumMassCell.StringCellValue)
        End Try

        SumMassCell.CellStyle = ContentCellStyle
        SumMassCell = Nothing

        'Writing Item Gravity center x y z
        Dim XgCell As ICell = Row.CreateCell(5, CellType.Numeric)
        XgCell.SetCellValue(G.X)
        ' Centroid coordinates are raw model-unit values; the layer's vertical offset is already
        ' included in G.Z by the caller.
        If G.X > 9999999 Then
            XgCell.CellStyle = ContentCellStyleBigNumber
        Else
            XgCell.CellStyle = ContentCellStyle
        End If
        XgCell = Nothing

        Dim YgCell As ICell = Row.CreateCell(6, CellType.Numeric)
        YgCell.SetCellValue(G.Y)
        If G.Y > 9999999 Then
            YgCell.CellStyle = ContentCellStyleBigNumber
        Else
            YgCell.CellStyle = ContentCellStyle
        End If
        YgCell = Nothing

        Dim ZgCell As ICell = Row.CreateCell(7, CellType.Numeric)
        ZgCell.SetCellValue(G.Z)
        If G.Z > 9999999 Then
            ZgCell.CellStyle = ContentCellStyleBigNumber
        Else
            ZgCell.CellStyle = ContentCellStyle
        End If
        ZgCell = Nothing


        'Writing Item Gravity center inertia xx yy zz
        Dim IxxCell As ICell = Row.CreateCell(8, CellType.Numeric)
        IxxCell.SetCellValue(GInertia.X)
        If GInertia.X > 9999999 Then
            IxxCell.CellStyle = ContentCellStyleBigNumber
        Else
            IxxCell.CellStyle = ContentCellStyle
        End If

        Dim IyyCell As ICell = Row.CreateCell(9, CellType.Numeric)
        IyyCell.SetCellValue(GInertia.Y)
        ' The default style is set first and then replaced when the value crosses the threshold;
        ' the end result matches the Ixx cell's logic.
        IyyCell.CellStyle = ContentCellStyle
        If GInertia.Y > 9999999 Then
            IyyCell.CellStyle = ContentCellStyleBigNumber
        Else
            IyyCell.CellStyle = ContentCellStyle
        End If

        Dim IzzCell As ICell = Row.CreateCell(10, CellType.Numeric)
        IzzCell.SetCellValue(GInertia.Z)
        IzzCell.CellStyle = ContentCellStyle
        If GInertia.Z > 9999999 Then
            IzzCell.CellStyle = ContentCellStyleBigNumber
        Else
            IzzCell.CellStyle = ContentCellStyle
        End If

        Dim IxxMassUnitCell As ICell = Row.CreateCell(11, CellType.Formula)
        ' Mass inertia = unit mass × geometric inertia × (1 + margin) × unit ratio. These columns
        ' always use scientific notation, whatever the value.
        IxxMassUnitCell.SetCellFormula(String.Format("${1}*{2}*(1+${0})*{3}", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(IxxCell).FormatAsString, UnitRatioToMeters))
        IxxMassUnitCell.CellStyle = ContentCellStyleBigNumber
        IxxMassUnitCell = Nothing

        Dim IyyMassUnitCell As ICell = Row.CreateCell(12, CellType.Formula)
        IyyMassUnitCell.SetCellFormula(String.Format("${1}*{2}*(1+${0})*{3}", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(IyyCell).FormatAsString, UnitRatioToMeters))
        IyyMassUnitCell.CellStyle = ContentCellStyleBigNumber
        IyyMassUnitCell = Nothing

        Dim IzzMassUnitCell As ICell = Row.CreateCell(13, CellType.Formula)
        IzzMassUnitCell.SetCellFormula(String.Format("${1}*{2}*(1+${0})*{3}", New NPOI.SS.Util.CellReference(MarginCell).FormatAsString, New NPOI.SS.Util.CellReference(UnitMassCell).FormatAsString, New NPOI.SS.Util.CellReference(IzzCell).FormatAsString, UnitRatioToMeters))
        IzzMassUnitCell.CellStyle = ContentCellStyleBigNumber
        IzzMassUnitCell = Nothing

    End Sub

    ''' <summary>
    ''' Bill of materials collected across all layers: four name-keyed, sorted tables for counted
    ''' items, lengths, areas and volumes. Keys are unique per table, so adding an existing name
    ''' updates that one entry instead of adding a row.
    ''' </summary>
    Private Class BoM
        ''' <summary>
        ''' Counts of points and block instances by name; solids and the other kinds follow the same
        ''' pattern.
        ''' </summary>
        Private _BoM_Points As SortedDictionary(Of String, Double)

        Private _BoM_Curves As SortedDictionary(Of String, Double)

        Private _BoM_Surfaces As SortedDictionary(Of String, Double)

        Private _BoM_Solids As SortedDictionary(Of String, Double)

        ''' <summary>
        ''' All four tables are created up front, so the properties never return Nothing even when a
        ''' category stays empty.
        ''' </summary>
        Public Sub New()
            _BoM_Points = New SortedDictionary(Of String, Double)
            _BoM_Curves = New SortedDictionary(Of String, Double)
            _BoM_Surfaces = New SortedDictionary(Of String, Double)
            _BoM_Solids = New SortedDictionary(Of String, Double)
        End Sub

        Public ReadOnly Property BoM_Points As SortedDictionary(Of String, Double)
            Get
                Return _BoM_Points
            End Get
        End Property

        Public ReadOnly Property BoM_Curves As SortedDictionary(Of String, Double)
            Get
                Return _BoM_Curves
            End Get
        End Property

        Public ReadOnly Property BoM_Surfaces As SortedDictionary(Of String, Double)
            Get
                Return _BoM_Surfaces
            End Get
        End Property

        Public ReadOnly Property BoM_Solids As SortedDictionary(Of String, Double)
            Get
                Return _BoM_Solids
            End Get
        End Property

        ''' <summary>
        ''' Counts go through CreateOrIncrement with a default quantity of 1; no margin argument is
        ''' passed for points.
        ''' </summary>
        Public Sub AddPoint(ByVal name As String, Optional Qty As Integer = 1)
            _BoM_Points.CreateOrIncrement(name, Qty)
        End Sub

        ''' <summary>
        ''' Curves, surfaces and solids also pass the layer margin along with the amount.
        ''' </summary>
        Public Sub AddCurve(ByVal name As String, ByVal Length As Double, Optional margin As Double = 0)
            _BoM_Curves.CreateOrIncrement(name, Length, margin)
        End Sub

        Public Sub AddSurface(ByVal name As String, ByVal Area As Double, Optional margin As Double = 0)
            _BoM_Surfaces.CreateOrIncrement(name, Area, margin)
        End Sub

        Public Sub AddSolid(ByVal name As String, ByVal Volume As Double, Optional margin As Double = 0)
            _BoM_Solids.CreateOrIncrement(name, Volume, margin)
        End Sub

    End Class

    ''' <summary>
    ''' Display conduit that draws the gravity centre as a red point with three red axis lines of
    ''' half-length AxisLength, only in the viewport whose id it was given. It also widens the scene
    ''' bounding box so zooming to extents frames the full axes.
    ''' </summary>
    Public Class ProjectWeightEstimatePreview
        Inherits Rhino.Display.DisplayConduit

        ''' <summary>
        ''' Point the axes cross at; the Results sheet's total centroid when created by the command.
        ''' </summary>
        Private _GravityCenter As Point3d
        Private _ID As Guid
        ''' <summary>
        ''' Half-length of each axis in model units; the axes extend this far on both sides of the
        ''' centre.
        ''' </summary>
        Private _AxisLength As Double

        Public Property GravityCenter As Point3d
            Get
                Return _GravityCenter
            End Get
            Set(ByVal value As Point3d)
                _GravityCenter = value
            End Set
        End Property

        Public Property AxisLength As Double
            Get
                Return _AxisLength
            End Get
            Set(ByVal value As Double)
                _AxisLength = value
            End Set
        End Property

        Public Sub New(ByVal GravityCenter As Point3d, ByVal ID As Guid, ByVal AxisLength As Double)
            ' The following assignment of the argument replaces this value, so the length passed
            ' in is the one drawn.
            Me.AxisLength = 200000
            _GravityCenter = GravityCenter
            _ID = ID
            _AxisLength = AxisLength
            ' The conduit starts drawing immediately on construction.
            Me.Enabled = True
        End Sub

        Protected Overrides Sub CalculateBoundingBox(ByVal e As Rhino.Display.CalculateBoundingBoxEventArgs)
            MyBase.CalculateBoundingBox(e)
            ' Includes the six axis end points so ZoomExtents covers the whole cross. Example:
            ' centre (0,0,0) with length 1000 adds the box ±1000 on each axis.
            Dim UpdatedBBox As New BoundingBox(New List(Of Point3d)({
                                               New Point3d(Me.GravityCenter.X + _AxisLength, Me.GravityCenter.Y, Me.GravityCenter.Z),
                                               New Point3d(Me.GravityCenter.X - _AxisLength, Me.GravityCenter.Y, Me.GravityCenter.Z),
                                               New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y + _AxisLength, Me.GravityCenter.Z),
                                               New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y - _AxisLength, Me.GravityCenter.Z),
                                               New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y, Me.GravityCenter.Z + _AxisLength),
                                               New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y, Me.GravityCenter.Z - _AxisLength)
            }))
            e.IncludeBoundingBox(UpdatedBBox)
        End Sub
        Protected Overrides Sub DrawForeground(ByVal e As Rhino.Display.DrawEventArgs)
            MyBase.DrawForeground(e)

            'Check Viewport ID
            If e.Display.Viewport.Id = _ID Then

                ' Drawing is limited to the matching viewport id, so other views of the document
                ' do not show the cross.
                e.Display.DrawPoint(Me.GravityCenter, Rhino.Display.PointStyle.RoundSimple, 2, System.Drawing.Color.Red)
                e.Display.DrawLine(New Point3d(Me.GravityCenter.X + _AxisLength, Me.GravityCenter.Y, Me.GravityCenter.Z), New Point3d(Me.GravityCenter.X - _AxisLength, Me.GravityCenter.Y, Me.GravityCenter.Z), System.Drawing.Color.Red, 2)
                e.Display.DrawLine(New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y + _AxisLength, Me.GravityCenter.Z), New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y - _AxisLength, Me.GravityCenter.Z), System.Drawing.Color.Red, 2)
                e.Display.DrawLine(New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y, Me.GravityCenter.Z + _AxisLength), New Point3d(Me.GravityCenter.X, Me.GravityCenter.Y, Me.GravityCenter.Z - _AxisLength), System.Drawing.Color.Red, 2)

            End If

        End Sub

    End Class


    ''' <summary>
    ''' Outcome of one layer: a success flag plus the accumulated, user-readable error text for
    ''' every object that could not be measured.
    ''' </summary>
    Private Structure ELW_Result
        Public Success As Boolean
        Public ErrMessage As String
    End Structure

End Class
End Namespace
