Imports Rhino
Imports Rhino.Commands

Namespace SelteRen
''' <summary>
''' A licensed command: it runs only while its plug-in's licence is valid.
''' </summary>
Public MustInherit Class SelteRenCommand
    Inherits Command

    ''' <summary>
    ''' Runs RunTkCommand when the licence of the plug-in is valid; else prints the licence message and fails.
    ''' </summary>
    Protected NotOverridable Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        Dim Licensed As Selteren_PluginAbstractClass = TryCast(PlugIn, Selteren_PluginAbstractClass)
        If Licensed Is Nothing Then
            RhinoApp.WriteLine(EnglishName & " does not belong to a licensed plug-in and will not run.")
            Return Result.Failure
        End If
        If Not Licensed.LicenseStatus.IsValid Then
            RhinoApp.WriteLine(Licensed.LicenseStatus.MessageFeedback)
            Return Result.Failure
        End If
        Return RunTkCommand(doc, mode)
    End Function

    ''' <summary>The work of the command, run behind the licence check.</summary>
    Protected MustOverride Function RunTkCommand(doc As RhinoDoc, mode As RunMode) As Result

End Class
End Namespace
