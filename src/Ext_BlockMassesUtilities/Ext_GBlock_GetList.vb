' Lists every block definition in the document and reports whether each one carries gravity-centre
' data, as read by GCenterBlockDataClass.ReadFromGBlockDef, along with its mass and stored name. A
' first pass finds the longest definition name. A second pass then pads each quoted name with
' FixNameLength so the report lines up in a column. Scripted runs echo each line to the command
' line. Interactive runs gather all lines into one report shown in a text dialog.
Imports System.Globalization
Imports System.Threading
Imports Rhino
Imports Rhino.Commands
Imports MarineWeightSchedule.SelteRen

Namespace Ext_BlockMassesUtilities
<System.Runtime.InteropServices.Guid("128f6238-230c-4943-b0d8-f4579a397b53")>
Public Class Ext_GBlock_GetList
  Inherits Command

  Public Sub New()
    _instance = Me
  End Sub

  Protected Overrides ReadOnly Property CommandContextHelpUrl As String
    Get
      Return SelteRen_DotNetFunctions.FileUrlFromPath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "Help/UserManual.html#project_s_bill_of_weights"))
    End Get
  End Property

  ''' <summary>The only instance of the Ext_GBlock_GetList command.</summary>
  Public Shared ReadOnly Property Instance As Ext_GBlock_GetList
    Get
      Return _instance
    End Get
  End Property

  Public Overrides ReadOnly Property EnglishName As String
    Get
      Return "GBlock_GetList"
    End Get
  End Property

  Protected Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
    Dim i_Language As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
    Thread.CurrentThread.CurrentUICulture = New CultureInfo(i_Language)

    '--Find the longest block name
    Dim i_MaxLength As Integer = 1
    ' The report is built in every mode, but only an interactive run displays it. With no
    ' definitions it stays empty and the width stays 1.
    Dim s_Report As String
    For Each o_Block As Rhino.DocObjects.InstanceDefinition In doc.InstanceDefinitions
      If o_Block.Name.Length > i_MaxLength Then
        i_MaxLength = o_Block.Name.Length
      End If
    Next

    RhinoApp.WriteLine(My.Resources.Gblock_Title_ModelAnalysis)
    s_Report = ""
    For Each o_Block As Rhino.DocObjects.InstanceDefinition In doc.InstanceDefinitions
      Dim o_bk As GCenterBlockDataClass = GCenterBlockDataClass.ReadFromGBlockDef(o_Block, doc)
      ' The name is wrapped in quotes, which adds two characters, so the width is the longest name
      ' plus 2. For example, if the longest name is Hull (4), the width is 6, and "A" (3
      ' characters with its quotes) gets 3 trailing spaces.
      Dim s_Name As String = FixNameLength("""" & o_Block.Name & """", i_MaxLength + 2)
      Dim s_Line As String
      If o_bk Is Nothing Then
        s_Line = String.Format("{0}  {1}", s_Name, My.Resources.Gblock_Str_IsNotAGBlock)
        If mode = RunMode.Scripted Then
          RhinoApp.WriteLine(s_Line)
        End If
      Else
        s_Line = String.Format("{0}  {1}      {2}={3}   {4}: ""{5}""", s_Name, My.Resources.Gblock_Str_IsAGBlock, My.Resources.STD_Mass, o_bk.MassWithUnit, My.Resources.Gblock_Str_GBlockName, o_bk.Name)
        If mode = RunMode.Scripted Then
          RhinoApp.WriteLine(s_Line)
        End If
      End If
      ' Lines end with CR LF so the text dialog shows one definition per line.
      s_Report = s_Report & s_Line & vbCrLf
    Next

    If mode = RunMode.Interactive Then
      Rhino.UI.Dialogs.ShowTextDialog(s_Report, My.Resources.Gblock_Title_ModelAnalysis)
    End If

    Return Result.Success
  End Function

  '--Pad a name with spaces up to the given length
  Private Function FixNameLength(name As String, MaxLength As Integer) As String
    ' The loop adds one space per missing character. For example, length 5 and MaxLength 8 give
    ' 3 passes and a result of length 8.
    If name.Length < MaxLength Then
      Dim s_Result As String = name
      For i As Integer = name.Length + 1 To MaxLength
        s_Result &= " "
      Next
      Return s_Result
    Else
      Return name
    End If
  End Function

  Private Shared _instance As Ext_GBlock_GetList

End Class
End Namespace
