' Lets the user pick stored gravity-block names from a list and selects the model-space instances
' of every definition carrying a chosen name. The name list comes from definitions for which
' ReadFromGBlockDef returns data. The current selection is cleared before the dialog opens. Each
' chosen name then triggers a fresh scan of all definitions, so two definitions that store the
' same name are both selected.
Imports System.Globalization
Imports System.Threading
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports MarineWeightSchedule.SelteRen

Namespace Ext_BlockMassesUtilities
<System.Runtime.InteropServices.Guid("ce765157-0cf5-4359-ab9a-33b09363d983")>
Public Class Ext_Gblock_Select
  Inherits Command

  Public Sub New()
    _instance = Me
  End Sub

  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      Return SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.filesystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#project_s_bill_of_weights"))
    End Get
  End Property

  ''' <summary>The only instance of the Ext_Gblock_Select command.</summary>
  Public Shared ReadOnly Property Instance As Ext_Gblock_Select
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "Gblock_Select"
    End Get
  End Property

  Protected Overrides Function RunCommand(doc As RhinoDoc, ByVal mode As RunMode) As Result
    Dim i_Language As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Thread.CurrentThread.CurrentUICulture = New CultureInfo(i_Language)

    '--Find all gblocks
    Dim l_Blocks As New List(Of String)
    For Each o_Block As Rhino.DocObjects.InstanceDefinition In doc.InstanceDefinitions
      Dim o_bk As GCenterBlockDataClass = GCenterBlockDataClass.ReadFromGBlockDef(o_Block, doc)
      If o_bk IsNot Nothing Then
        ' Duplicate names are kept, so a name shared by two definitions appears twice in the
        ' dialog.
        l_Blocks.Add(o_bk.Name)
      End If
    Next
    ' When no definition has data, the command returns without clearing the selection or showing
    ' the dialog.
    If l_Blocks.Count = 0 Then Return Result.Nothing

    doc.Objects.UnselectAll(False)

    Dim reponses() As String = Rhino.UI.Dialogs.ShowMultiListBox("Ext_Gblock_Find", My.Resources.Gblock_Str_SelectGBlockInList, l_Blocks)
    If reponses Is Nothing Then
      Return Result.Cancel
    End If

    ' Work grows with the number of chosen names times the number of definitions, because each
    ' definition's data is reread for every name.
    For Each S As String In reponses

      For Each o_Block As Rhino.DocObjects.InstanceDefinition In doc.InstanceDefinitions
        Dim o_bk As GCenterBlockDataClass = GCenterBlockDataClass.ReadFromGBlockDef(o_Block, doc)
        If o_bk IsNot Nothing AndAlso o_bk.Name = S Then

          For Each item As Rhino.DocObjects.InstanceObject In o_Block.GetReferences(0)
            If item.Attributes.Space = Rhino.DocObjects.ActiveSpace.ModelSpace Then
              ' The last three flags ignore grips state, layer locking and layer visibility. This
              ' means instances on locked or hidden layers are still selected.
              item.Select(True, True, True, True, True, True)
            End If
          Next
        End If

      Next

    Next

    ' The redraw is needed for the new selection to appear.
    doc.Views.Redraw()

    Return Result.Success
  End Function

  Private Shared _instance As Ext_Gblock_Select
End Class
End Namespace
