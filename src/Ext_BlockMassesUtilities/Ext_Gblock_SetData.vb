' Prompts for a block instance and writes a gravity centre, mass and name to it through
' GCenterBlockDataClass.SetGBlockData. Any data already stored seeds the prompts. Without stored
' data, the name prompt is seeded with the definition's name. The prompts run in order: point,
' then mass, then name. A cancelled or failed prompt returns Failure before the write, so data is
' stored only after all three succeed.
Imports System.Globalization
Imports System.Threading
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports MarineWeightSchedule.SelteRen

Namespace Ext_BlockMassesUtilities
<System.Runtime.InteropServices.Guid("ba9c717b-6075-404c-942b-3f210566b10e")>
Public Class Ext_GBlock_SetData
  Inherits Command

  Public Sub New()
    _instance = Me
  End Sub

  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      Return SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.filesystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#project_s_bill_of_weights"))
    End Get
  End Property

  ''' <summary>The only instance of the Ext_GBlock_SetData command.</summary>
  Public Shared ReadOnly Property Instance As Ext_GBlock_SetData
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "GBlock_SetData"
    End Get
  End Property

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Dim i_Language As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Thread.CurrentThread.CurrentUICulture = New CultureInfo(i_Language)

    Dim go As New GCenterBlockDataClass.GetInstanceRef
    go.SetCommandPrompt(My.Resources.Gblock_Str_SelectABlockInst)
    go.EnablePreSelect(True, True)

    go.Get()
    ' Cancelling the instance pick returns Nothing rather than Failure.
    If go.CommandResult() <> Result.Success Then Return Result.Nothing

    If go.Object(0) Is Nothing Then Return Result.Failure
    Dim rh_obj As RhinoObject = go.Object(0).Object

    '--Read the existing data
    Dim o_GLocation As New Point3d(0, 0, 0)
    Dim d_mass As Double = 0
    Dim s_Name As String = ""
    Dim o_bk As New GCenterBlockDataClass
    Dim o_instanceGLocation As New Point3d
    ' When stored data exists, its mass, name and centre become the defaults for the prompts
    ' below.
    Dim HasData As Boolean = GCenterBlockDataClass.GetGBlockData(rh_obj, o_bk, o_instanceGLocation)

    If HasData Then
      o_GLocation = o_instanceGLocation
      d_mass = o_bk.Mass
      s_Name = o_bk.Name
    Else
      Try
        Dim o_instRef As Rhino.Geometry.InstanceReferenceGeometry = TryCast(rh_obj.Geometry, Rhino.Geometry.InstanceReferenceGeometry)
        ' If the geometry is not an instance reference or its definition cannot be found, the
        ' exception is swallowed and the name stays empty.
        s_Name = doc.InstanceDefinitions.Find(o_instRef.ParentIdefId, True).Name
      Catch ex As Exception

      End Try
    End If

    If Rhino.Input.RhinoGet.GetPoint(My.Resources.Gblock_Str_SelectBlockGravityCenter, True, o_GLocation) <> Commands.Result.Success Then Return Result.Failure
    ' Enter is accepted only when data already exists, and then it keeps the stored mass. A new
    ' gravity block must be given a number. The prompt states the unit as kilograms.
    If Rhino.Input.RhinoGet.GetNumber(My.Resources.Gblock_Str_BlockMass & " (kg)", HasData, d_mass) <> Commands.Result.Success Then Return Result.Failure
    ' Scripted runs read the name from the command line, so scripts can supply it. Interactive
    ' runs use a single-line edit box.
    If mode = RunMode.Scripted Then
      If Rhino.Input.RhinoGet.GetString(My.Resources.Gblock_Str_GBlockName, True, s_Name) <> Commands.Result.Success Then Return Result.Failure
    Else
      ' A cancelled edit box returns False, which aborts the command without writing anything.
      If Not Rhino.UI.Dialogs.ShowEditBox(My.Resources.STD_Name, My.Resources.Gblock_Str_GBlockName, s_Name, False, s_Name) Then Return Result.Failure
    End If

    GCenterBlockDataClass.SetGBlockData(rh_obj, d_mass, o_GLocation, s_Name)

    Return Result.Success

  End Function

  Private Shared _instance As Ext_GBlock_SetData

End Class
End Namespace
