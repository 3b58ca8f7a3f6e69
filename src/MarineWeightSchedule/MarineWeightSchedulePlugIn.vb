' Defines the plug-in class and keeps the last constructed instance in a shared field for global
' access. The offline license and last update check are stored in the application's My.Settings,
' and each assignment saves at once. Product name, logo and changelog file name are fixed values.
Namespace MarineWeightSchedule
Public Class MarineWeightSchedulePlugIn
    Inherits SelteRen.Selteren_PluginAbstractClass

    Private Shared _instance As MarineWeightSchedulePlugIn
    Public Sub New()
        ' Instance returns whichever object was constructed last, and Nothing before any
        ' construction.
        _instance = Me
    End Sub

    Public Shared ReadOnly Property Instance As MarineWeightSchedulePlugIn
        Get
            Return _instance
        End Get
    End Property

    Public Overrides Property EncryptedOfflineLicense As String

        Get
            Return My.Settings.EncryptedOfflineLicense
        End Get

        Set(value As String)
            My.Settings.EncryptedOfflineLicense = value
            ' Saving on every set persists the value right away, with no separate save step needed
            ' elsewhere.
            My.Settings.Save()
        End Set
    End Property

    Public Overrides Property LastUpdateCheck As Date
        Get
            Return My.Settings.LastUpdateCheck
        End Get
        Set(value As Date)
            My.Settings.LastUpdateCheck = value
            My.Settings.Save()
        End Set
    End Property

    Public Overrides ReadOnly Property ProductCommercialName As String
        Get
            Return "Marine Weigth Schedule 1.x"
        End Get
    End Property

    Public Overrides ReadOnly Property Logo As Drawing.Icon
        Get
            Return My.Resources.Logo_Plugin_Report
        End Get
    End Property

    Public Overrides ReadOnly Property ChangelogFileName As String
        Get
            Return "MarineWeightSchedule-ChangeLog.txt"
        End Get
    End Property
End Class
End Namespace
