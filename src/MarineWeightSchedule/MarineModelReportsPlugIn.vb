' Plugin entry class. On load it checks the license and refuses to load if the check fails, then
' prints any message the check returns. It also looks for updates, at most once every seven days,
' and registers command aliases with the "TK_" prefix. The activation email and product key live
' in plugin settings. On shutdown, when the license mode calls for it, the license is released for
' this computer before base shutdown runs.
Imports System.Data.OleDb
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports MarineWeightSchedule.SelteRen


Namespace MarineWeightSchedule
Public Class MarineModelReportsPlugIn
  Inherits PlugIns.PlugIn

  Public Sub New()
    _instance = Me
  End Sub

  Private Const ProductName As String = "Marine Weigth Schedule 1.x"
  Public Shared ReadOnly Property Instance() As MarineModelReportsPlugIn
    Get
      Return _instance
    End Get
  End Property

  Private Shared _instance As MarineModelReportsPlugIn

  Public Shared SqlErrorMessage As String = Nothing

  ''' <summary>
  ''' Each assignment writes the setting and saves plugin settings at once. This holds for
  ''' ProductKey below as well.
  ''' </summary>
  Private Property ActivationEmail As String
    Get
      Return Settings.GetString("ActivationEmail", "")
    End Get
    Set(ByVal lSerial As String)
      Settings.SetString("ActivationEmail", lSerial)
      SaveSettings()
    End Set
  End Property

  Private Property ProductKey As String
    Get
      Return Settings.GetString("ProductKey", "")
    End Get
    Set(ByVal lSerial As String)
      Settings.SetString("ProductKey", lSerial)
      SaveSettings()
    End Set
  End Property

  Protected Overrides Function OnLoad(ByRef errorMessage As String) As PlugIns.LoadReturnCode
    Dim o_SqlDbClient As New SelteRen_SqlConnexion("SelteRen_License", "license-server.example", "license_client", "YOUR_DB_PASSWORD")
    Dim s As String = ""
    ' The check reads the stored key, email, last-activation value and offline hash, and returns a
    ' message for the user in s. Returning ErrorNoDialog stops the load without showing Rhino's
    ' error dialog.
    If Not SelteRen_License.SelteRenLicenseIsValid(o_SqlDbClient, ProductKey, ProductName, Instance.Id, ActivationEmail, My.Resources.Logo_Plugin_Report, s, My.Settings.Protected_LastValidActivation, My.Settings.OfflineLicenseHash) Then
      '--License is no more valid.. not allow plugin to run
      Return PlugIns.LoadReturnCode.ErrorNoDialog
    End If
    If Not String.IsNullOrEmpty(s) Then
      RhinoApp.WriteLine(s)
    End If

    '--Check for updates
    If Date.Today - My.Settings.LastUpdateCheck > New TimeSpan(7, 0, 0, 0) Then
      RhinoApp.Write("Checking updates... ")
      RhinoApp.WriteLine(SelteRen_License.LookForUpdates(o_SqlDbClient, ProductName, Instance.Id))
      My.Settings.LastUpdateCheck = Date.Today
      My.Settings.Save()
    End If

    ' The aliases let this plugin's commands be run by their "TK_" prefixed names.
    RhinoFunctions.AddCommandAliasesWithPrefix(Me, "TK_")

    Return PlugIns.LoadReturnCode.Success

  End Function


  Protected Overrides Sub OnShutdown()
    '--If current license mode is activation-limited, and license Mode is LimitationPerComputer then release the license
    If SelteRen_License.GetLicenseMode_NeedReleaseLicenseOnLeave(False) Then
      Dim tmp As String = ""
      Dim ProductStoreID As Integer = SelteRen_License.GetProductStoreID(New SelteRen_SqlConnexion("SelteRen_License", "license-server.example", "license_client", "YOUR_DB_PASSWORD"), ProductName, Instance.Id, tmp)
      ' The store ID is converted to text and sent together with this computer's unique ID, so
      ' only this machine's activation is released.
      SelteRen_License.DeactivateSelteRenLicense(ActivationEmail, ProductKey, CStr(ProductStoreID), Selteren_WebAndCryptography.GetComputerUniqueID())
    End If

    MyBase.OnShutdown()
  End Sub

End Class
End Namespace
