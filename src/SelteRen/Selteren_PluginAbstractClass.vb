Imports System.Security.Cryptography
Imports Rhino
Imports Rhino.PlugIns

Namespace SelteRen
''' <summary>
''' The outcome of a licence check: whether the licensed commands may run, and the message for the user.
''' </summary>
Public Class SelteRen_LicenseStatus
    Public Sub New(IsValid As Boolean, MessageFeedback As String)
        Me.IsValid = IsValid
        Me.MessageFeedback = MessageFeedback
    End Sub

    Public ReadOnly Property IsValid As Boolean
    Public ReadOnly Property MessageFeedback As String
End Class

''' <summary>
''' Base class of a licensed plug-in: its load checks the licence stored on this computer, its shutdown
''' releases the licence when the user's licence mode says so.
''' </summary>
Public MustInherit Class Selteren_PluginAbstractClass
    Inherits PlugIn

    Private Const LicenseEncryptionKey As String = "<license-encryption-key>"

    ''' <summary>The offline licence stored for the user, encrypted with TripleEncryption ("" when none).</summary>
    Public MustOverride Property EncryptedOfflineLicense As String
    ''' <summary>The day of the last update check.</summary>
    Public MustOverride Property LastUpdateCheck As Date
    Public MustOverride ReadOnly Property ProductCommercialName As String
    Public MustOverride ReadOnly Property Logo As Drawing.Icon
    ''' <summary>Name of the change log file that lies beside the plug-in DLL.</summary>
    Public MustOverride ReadOnly Property ChangelogFileName As String

    ''' <summary>
    ''' The outcome of the last licence check. Until the plug-in has loaded it is not valid.
    ''' </summary>
    Public Property LicenseStatus As SelteRen_LicenseStatus
        Get
            Return _LicenseStatus
        End Get
        Private Set(value As SelteRen_LicenseStatus)
            _LicenseStatus = value
        End Set
    End Property
    Private _LicenseStatus As New SelteRen_LicenseStatus(False, "The licence has not been checked: the plug-in is not loaded.")

    Private Shared Function GetLicensor() As SelteRen_SqlConnexion
        Return New SelteRen_SqlConnexion(DBName, SelteRenSqlServerURL, DBUserID, DBPassword)
    End Function

    ''' <summary>
    ''' Checks the licence; when it is not valid, prints its message and refuses the load without a dialog.
    ''' When it is valid, looks for updates once a week.
    ''' </summary>
    Protected Overrides Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
        Dim Licensor As SelteRen_SqlConnexion = GetLicensor()
        LicenseStatus = CheckLicense(Licensor)
        RhinoApp.WriteLine(LicenseStatus.MessageFeedback)
        If Not LicenseStatus.IsValid Then Return LoadReturnCode.ErrorNoDialog

        If Date.Today - LastUpdateCheck > New TimeSpan(7, 0, 0, 0) Then
            RhinoApp.Write("Checking updates... ")
            RhinoApp.WriteLine(SelteRen_License.LookForUpdates(Licensor, ProductCommercialName, Id))
            LastUpdateCheck = Date.Today
        End If
        Return LoadReturnCode.Success
    End Function

    ''' <summary>
    ''' Checks the stored offline licence: it must be for this plug-in and this computer; a confirmation of the
    ''' licence server renews it for OfflineLicenseDuration days, else it holds until its end date.
    ''' </summary>
    Private Function CheckLicense(Licensor As SelteRen_SqlConnexion) As SelteRen_LicenseStatus
        Dim Refused As String = ProductCommercialName & ": no valid licence, the commands will not run. "
        If String.IsNullOrWhiteSpace(EncryptedOfflineLicense) Then
            Return New SelteRen_LicenseStatus(False, Refused & "No licence is stored on this computer.")
        End If

        Dim License As EncryptedOfflineLicense = ReadStoredLicense()
        If License Is Nothing Then
            Return New SelteRen_LicenseStatus(False, Refused & "The stored licence cannot be read.")
        End If
        If License.ProductID <> Id Then
            Return New SelteRen_LicenseStatus(False, Refused & "The stored licence is for another product.")
        End If
        If License.ComputerID <> Selteren_WebAndCryptography.GetComputerUniqueID() Then
            Return New SelteRen_LicenseStatus(False, Refused & "The stored licence is for another computer.")
        End If

        Dim ServerMessage As String = Nothing
        If SelteRen_License.ConfirmOfflineLicense(Licensor, License, ServerMessage) Then
            License.EndDate = Date.Today.AddDays(OfflineLicenseDuration)
            EncryptedOfflineLicense = New Selteren_WebAndCryptography.TripleEncryption(LicenseEncryptionKey).EncryptData(SelteRen_DotNetExtensions.Serialize(Of EncryptedOfflineLicense)(License))
            Return New SelteRen_LicenseStatus(True, ServerMessage & " Licensed to " & License.ActivationEmail & " until " & License.EndDate.ToShortDateString() & ".")
        End If
        If License.EndDate.Date < Date.Today Then
            Return New SelteRen_LicenseStatus(False, Refused & "The offline licence ended on " & License.EndDate.ToShortDateString() & ". " & ServerMessage)
        End If
        Return New SelteRen_LicenseStatus(True, "Offline licence of " & License.ActivationEmail & " valid until " & License.EndDate.ToShortDateString() & ". " & ServerMessage)
    End Function

    ''' <summary>The stored offline licence, or Nothing when none can be read.</summary>
    Private Function ReadStoredLicense() As EncryptedOfflineLicense
        Try
            Dim Text As String = New Selteren_WebAndCryptography.TripleEncryption(LicenseEncryptionKey).DecryptData(EncryptedOfflineLicense)
            Return SelteRen_DotNetExtensions.Deserialize(Of EncryptedOfflineLicense)(Text, "The stored licence cannot be read.", True)
        Catch ex As CryptographicException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When the licence mode says so, asks the licence server to release this computer's seat and clears the
    ''' stored offline licence; then shuts down.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        If SelteRen_License.LicenseShouldBeReleasedOnLeave(False) Then
            Dim Message As String = Nothing
            SelteRen_License.ReleaseComputerLicense(GetLicensor(), Id, Selteren_WebAndCryptography.GetComputerUniqueID(), Message)
            RhinoApp.WriteLine(Message)
            EncryptedOfflineLicense = ""
            LicenseStatus = New SelteRen_LicenseStatus(False, "The licence of this computer was given back when Rhino closed.")
        End If
        MyBase.OnShutdown()
    End Sub

End Class
End Namespace
