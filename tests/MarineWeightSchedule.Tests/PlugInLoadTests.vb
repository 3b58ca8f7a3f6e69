Imports Rhino
Imports Rhino.PlugIns

''' <summary>
''' With no licence the host must refuse the plug-in, and its commands must then stay unregistered,
''' so running one reports an unknown command instead of failing inside it.
''' </summary>
Public Class PlugInLoadTests

    <Fact>
    Public Sub LoadThroughTheHostIsRefusedWithoutLicenceAndItsCommandsDoNotRun()
        Dim code As LoadReturnCode
        Dim output As String = ""
        TestHost.LoadedPlugIn(code, output)

        Assert.Equal(LoadReturnCode.ErrorNoDialog, code)
        Assert.Contains("not loaded", output)
        Dim ran As Boolean
        Dim typed As String = TestHost.Typing("", Sub() ran = RhinoApp.RunScript("GBlock_GetList", True))
        Assert.False(ran)
        Assert.Contains("Unknown command: GBlock_GetList", typed)
    End Sub

End Class
