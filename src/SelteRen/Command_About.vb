Imports Rhino
Imports Rhino.Commands


Namespace SelteRen

Public MustInherit Class Command_About
    Inherits Command

    Public Sub New()
        ' Rhino only creates one instance of each command class defined in a
        ' plug-in, so it is safe to store a refence in a static property.
        _instance = Me
    End Sub

    Private Shared _instance As Command_About
    Public Shared ReadOnly Property Instance() As Command_About
        Get
            Return _instance
        End Get
    End Property

    ' You must override EnglishName as a sanity check otherwise Rhino will not be able to resolve command ID
    Public Overrides MustOverride ReadOnly Property EnglishName As String

    Protected NotOverridable Overrides Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result
        ' Use the Rhino interface language
        Dim LangParameter As Integer = ApplicationSettings.AppearanceSettings.LanguageIdentifier
        System.Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(LangParameter)

        ' Load necessary data
        Dim Licensor As New SelteRen_SqlConnexion("SelteRen_License", "license-server.example", "LicenseClient", "<db-password>")
        Dim Plugin As Selteren_PluginAbstractClass = TryCast(MyBase.PlugIn, Selteren_PluginAbstractClass)

        ' Generate about message
        Dim aboutMsg As String = AboutTemplate.GetAboutMessage(Plugin.ProductCommercialName, SelteRen_License.LookForUpdates(Licensor, Plugin.ProductCommercialName, MyBase.PlugIn.Id), Plugin.LicenseStatus.MessageFeedback, Plugin.ChangelogFileName)

        ' List all available commands
        aboutMsg &= MyBase.PlugIn.GetCommands().Length & " available commands:" & vbNewLine & vbNewLine

        For Each cmd In MyBase.PlugIn.GetCommands()
            aboutMsg &= cmd.LocalName & vbNewLine
        Next

        ' Show the dialog to the user
        If mode = RunMode.Interactive Then
            UI.Dialogs.ShowTextDialog(aboutMsg, "About")
        Else
            RhinoApp.WriteLine("***" & vbNewLine & aboutMsg & vbNewLine & "***")
        End If

        Return Result.Success

    End Function
End Class

End Namespace
