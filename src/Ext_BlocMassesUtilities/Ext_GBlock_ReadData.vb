Imports System.Globalization
Imports System.Threading
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports MarineWeightSchedule.SelteRen

Namespace Ext_BlocMassesUtilities
<System.Runtime.InteropServices.Guid("365b2eee-3415-4053-b7cc-15df0d563ea2")>
Public Class Ext_GBlock_ReadData
  Inherits Command

  Public Sub New()
    _instance = Me
  End Sub

  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      Return SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.filesystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#project_s_bill_of_weights"))
    End Get
  End Property

  ''' <summary>The only instance of the Ext_GBlock_ReadData command.</summary>
  Public Shared ReadOnly Property Instance As Ext_GBlock_ReadData
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "GBlock_ReadData"
    End Get
  End Property

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    ' Sets the UI culture from Rhino's language so resource strings match it; masses still format
    ' with CurrentCulture, points with dots whatever the culture.
    Dim i_Language As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Thread.CurrentThread.CurrentUICulture = New CultureInfo(i_Language)

    '--Read the existing data
    Dim go As New GCenterBlockDataClass.GetInstanceRef
    go.SetCommandPrompt(My.Resources.Gblock_Str_SelectABlockInst)
    go.EnablePreSelect(True, True)

    go.Get()
    If go.CommandResult() <> Result.Success Then Return Result.Nothing

    If go.Object(0) Is Nothing Then Return Result.Failure
    Dim rh_obj As RhinoObject = go.Object(0).Object

    ' o_bk is read only in the True branch of GetGBlockData.
    Dim o_bk As GCenterBlockDataClass = Nothing
    Dim instanceGLocation As New Point3d
    If GCenterBlockDataClass.GetGBlockData(rh_obj, o_bk, instanceGLocation) Then
      RhinoApp.WriteLine(o_bk.Name & ": " & o_bk.MassWithUnit & "  (" & Pt3DToStr(instanceGLocation) & ")")
    Else
      RhinoApp.WriteLine(My.Resources.Gblock_Str_MissingGCenterData)
      ' Missing data ends the command here, before the definition's grouped data is read.
      Return Result.Failure
    End If

    Dim groupGLocation As New Point3d(0, 0, 0)
    Dim instRef As InstanceReferenceGeometry = CType(rh_obj.Geometry, InstanceReferenceGeometry)
    Dim s_GroupName As String = ""
    Dim d_GroupMass As Double = 0
    ' Only the returned group centre is printed; the group name and mass are not shown.
    GCenterBlockDataClass.GetGblockDefinitionGroupedData(instRef, s_GroupName, d_GroupMass, groupGLocation)
    RhinoApp.WriteLine(My.Resources.Gblock_Str_GroupGLocation & ": " & Pt3DToStr(groupGLocation))

    Return Result.Success

  End Function

  Private Shared _instance As Ext_GBlock_ReadData

  '--Convert a Point3D in a string Separeted by Comas
  Private Function Pt3DToStr(obj As Point3d) As String
    Return Math.Round(obj.X, 3).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(obj.Y, 3).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(obj.Z, 3).ToString(CultureInfo.InvariantCulture)
  End Function

End Class
End Namespace
