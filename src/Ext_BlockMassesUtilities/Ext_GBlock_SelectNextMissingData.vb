' Selects and zooms to one block instance lacking gravity-centre data on each run, stepping
' through such instances across repeated runs. Candidates come from in-use definitions, and only
' their visible model-space instances are tested with GetGBlockData. A position stored in plugin
' settings is advanced, wrapped and saved before the selection is made. If the set of candidates
' changes between runs, the same position can land on a different instance.
Imports System.Globalization
Imports System.Threading
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports MarineWeightSchedule.SelteRen

Namespace Ext_BlockMassesUtilities
<System.Runtime.InteropServices.Guid("b8298887-85d8-4a30-b0b1-3031f021c304")>
Public Class Ext_GBlock_SelectNextMissingData
  Inherits Command

  Public Sub New()
    _instance = Me
  End Sub

  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      Return SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#project_s_bill_of_weights"))
    End Get
  End Property

  ''' <summary>The only instance of the Ext_GBlock_SelectNextMissingData command.</summary>
  Public Shared ReadOnly Property Instance As Ext_GBlock_SelectNextMissingData
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "GBlock_SelectNextMissingData"
    End Get
  End Property

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Dim i_Language As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Thread.CurrentThread.CurrentUICulture = New CultureInfo(i_Language)

    '--Find the block instances without gravity center data
    Dim l_Missing As New List(Of Rhino.DocObjects.InstanceObject)
    Dim i_Index As Integer
    Dim o_Selected As Rhino.DocObjects.InstanceObject
    ' Only the first failing instance of each definition is collected, because of the Exit For
    ' below. The list therefore holds at most one instance per definition.
    For Each o_Block As Rhino.DocObjects.InstanceDefinition In RhinoDoc.ActiveDoc.InstanceDefinitions
      If o_Block.InUse(0) Then
        For Each item As Rhino.DocObjects.InstanceObject In o_Block.GetReferences(0)
          If item.Attributes.Space = Rhino.DocObjects.ActiveSpace.ModelSpace AndAlso item.Visible Then
            Dim o_bk As GCenterBlockDataClass = Nothing
            Dim o_GLocation As New Point3d
            If Not GCenterBlockDataClass.GetGBlockData(item, o_bk, o_GLocation) Then
              l_Missing.Add(item)
              Exit For
            End If
          End If
        Next
      End If
    Next

    ' When nothing is missing, the stored position is left untouched.
    If l_Missing.Count = 0 Then
      RhinoApp.WriteLine(My.Resources.Gblock_Str_ModelEveryGBlocValid)
      Return Result.Success
    End If

    '--Select the next one
    i_Index = PlugIn.Settings.GetInteger("Ext_GBlock_MissingIndex", 0)
    ' The position wraps to 0 past the last item. With three candidates and a stored 2, the new
    ' value is 3, which exceeds 2, so it becomes 0. The very first run starts from the default 0
    ' and so picks the second candidate when there are two or more.
    i_Index += 1
    If i_Index > l_Missing.Count - 1 Then
      i_Index = 0
    End If
    PlugIn.Settings.SetInteger("Ext_GBlock_MissingIndex", i_Index)

    o_Selected = l_Missing(i_Index)
    ' Clearing the selection first leaves only the found instance selected.
    doc.Objects.UnselectAll(False)
    o_Selected.Select(True, True)
    ' The zoom fits the active viewport to the instance's bounding box.
    doc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(o_Selected.Geometry.GetBoundingBox(False))

    Return Result.Success
  End Function

  Private Shared _instance As Ext_GBlock_SelectNextMissingData

End Class
End Namespace
