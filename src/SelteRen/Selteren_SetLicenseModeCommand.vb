' Asks on the Rhino command line whether floating licenses should be released when Rhino closes,
' starting a True/False toggle from the current license setting and passing the chosen value to
' SelteRen_License.SetLicenseMode.
Namespace SelteRen
Public Class Selteren_SetLicenseModeCommand
    Inherits Rhino.Commands.Command
    Public Sub New()
    End Sub

    ' Returns the one and only instance of this command.
    Public Shared ReadOnly Property Instance() As Selteren_SetLicenseModeCommand
        Get
            Return _instance
        End Get
    End Property
    Private Shared _instance As Selteren_SetLicenseModeCommand

    ' Returns the command name which will be used on the Rhino command line.
    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "TK_SetLicenseMode"
        End Get
    End Property
    Public Overrides ReadOnly Property Id() As System.Guid
        Get
            Return Guid.Parse("9E3E19D8-9FE6-4D0B-94C4-D3E85F48C7D5")
        End Get
    End Property
    Protected Overrides Function RunCommand(ByVal doc As Rhino.RhinoDoc, ByVal mode As Rhino.Commands.RunMode) As Rhino.Commands.Result
        Dim gc = New Rhino.Input.Custom.GetOption
        gc.SetCommandPrompt("Release licenses when rhino is closing (Floating licenses): ")
        ' The "False" and "True" labels are the toggle's off and on states, so a CurrentValue of
        ' True is shown as "True".
        Dim optionToggle = New Rhino.Input.Custom.OptionToggle(SelteRen_License.LicenseShouldBeReleasedOnLeave(False), "False", "True")
        gc.AddOptionToggle("SelteRenLicenseMode", optionToggle)
        ' The result of Get is not checked, so however the prompt ends, the toggle's value at that
        ' moment is saved; a single click on the option ends the prompt.
        gc.Get()
        SelteRen_License.SetLicenseMode(optionToggle.CurrentValue)
        Return Rhino.Commands.Result.Success
    End Function
End Class
End Namespace
