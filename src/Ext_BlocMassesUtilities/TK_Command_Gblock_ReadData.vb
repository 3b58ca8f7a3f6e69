Imports System.Globalization
Imports System.Threading
Imports Rhino

Namespace Ext_BlocMassesUtilities

<System.Runtime.InteropServices.Guid("365b2eee-3415-4053-b7cc-15df0d563ea2")> _
Public Class TK_Command_GBlock_ReadData
    Inherits SelteRen.SelteRenCommand
    Protected Overrides ReadOnly Property CommandContextHelpUrl As String
        Get
            Return "https://wiki.vendor.example/doku.php?id=start:plugins:marineweightschedule:mws-usermanual#gblock_readdata"
        End Get
    End Property

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "GBlock_ReadData"
        End Get
    End Property

    Protected Overloads Overrides Function RunTkCommand(doc As Rhino.RhinoDoc, mode As Rhino.Commands.RunMode) As Rhino.Commands.Result
        Dim intLanguage As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        ' The UI culture only sets the resource language; the mass below still formats with the
        ' thread's current culture.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(intLanguage)

        '1. Vérifie que l'objet selectionné est bien un GBlock
        Dim go As New SelteRen.GCenterBlockDataClass.GetInstanceRef()
        go.SetCommandPrompt(My.Resources.Gblock_Str_SelectABlockInst)
        go.EnablePreSelect(True, True)
        go.Get()

        ' Check if command was cancelled
        If (go.CommandResult() <> Rhino.Commands.Result.Success) Then Return Rhino.Commands.Result.Nothing
        ' Check if object is a gblock with ptG data
        If (go.Object(0) Is Nothing) Then
            Return Rhino.Commands.Result.Failure
        End If

        ' Check if port GBlock, if it's, extract data
        Dim rhObject As Rhino.DocObjects.RhinoObject = go.Object(0).Object()
        Dim gClass As SelteRen.GCenterBlockDataClass = Nothing
        Dim ptGWorld As Geometry.Point3d
        ' GetGBlockData fills gClass and ptGWorld by reference. On failure the command stops
        ' before reading the group data.
        If SelteRen.GCenterBlockDataClass.GetGBlockData(rhObject, gClass, ptGWorld) Then
            ' Display gblock information (name, mass and Point3d)
            Rhino.RhinoApp.WriteLine(gClass.Name & ": " &
                                     gClass.MassWithUnit &
                                     "  (" &
                                     Pt3DToStr(ptGWorld) & ")")
        Else
            Rhino.RhinoApp.WriteLine(My.Resources.Gblock_Str_MissingGCenterData)
            Return Rhino.Commands.Result.Failure
        End If

        ' Get the GBlock Definition parent data
        Dim ptGParent As New Geometry.Point3d(0, 0, 0)
        ' This implicit narrowing compiles only because Option Strict is not on in this file, and
        ' it throws if the geometry is not an instance reference.
        Dim geoRef As Geometry.InstanceReferenceGeometry = rhObject.Geometry
        Dim strObjName As String = ""
        Dim dblMass As Double = 0
        ' The grouped name and mass are filled but only the point is printed.
        SelteRen.GCenterBlockDataClass.GetGblockDefinitionGroupedData(geoRef, strObjName, dblMass, ptGParent)
        Rhino.RhinoApp.WriteLine(My.Resources.Gblock_Str_GroupGLocation & ": " & Pt3DToStr(ptGParent))
        Return Rhino.Commands.Result.Success
    End Function

    Private Function Pt3DToStr(obj As Geometry.Point3d) As String
        ' Rounding to 3 decimals, the point (1.23456, 2, 0) prints as "1.235,2,0" whatever the
        ' current culture's decimal separator.
        Return Math.Round(obj.X, 3).ToString(CultureInfo.InvariantCulture) & "," &
            Math.Round(obj.Y, 3).ToString(CultureInfo.InvariantCulture) & "," &
            Math.Round(obj.Z, 3).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
End Namespace
