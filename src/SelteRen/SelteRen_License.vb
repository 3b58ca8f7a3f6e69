Imports System.Data
Imports System.Data.SqlClient

Namespace SelteRen
''' <summary>
''' Calls to the licence server (tables Products: ProductID, LatestVersion; Activations: ProductID, ProductKey,
''' ActivationEmail, ComputerID, Active) and the user's licence mode. A server that can't be reached is a refusal.
''' </summary>
Public NotInheritable Class SelteRen_License

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Asks the licence server for the latest version of the product and compares it with this plug-in's version.
    ''' </summary>
    ''' <returns>A message in every case: up to date, a newer version, or why it could not check.</returns>
    Public Shared Function LookForUpdates(SqlClient As SelteRen_SqlConnexion, ProductName As String, ProductID As Guid) As String
        Dim ThisVersion As Version = GetType(SelteRen_License).Assembly.GetName().Version
        Dim ErrorMessage As String = Nothing
        Dim Latest As Object = SqlClient.ExecuteScalar("SELECT LatestVersion FROM Products WHERE ProductID = @ProductID",
                                                       ErrorMessage, New SqlParameter("@ProductID", SqlDbType.UniqueIdentifier) With {.Value = ProductID})
        If ErrorMessage IsNot Nothing Then Return "Could not check for updates of " & ProductName & ": " & ErrorMessage

        Dim LatestVersion As Version = Nothing
        If Latest Is Nothing OrElse Not Version.TryParse(CStr(Latest).Trim(), LatestVersion) Then
            Return "Could not check for updates of " & ProductName & ": the licence server does not know this product."
        End If
        If LatestVersion > ThisVersion Then
            Return "A newer version of " & ProductName & " is available: " & LatestVersion.ToString() & " (this one is " & ThisVersion.ToString() & "), see https://" & SelteRenDomain
        End If
        Return ProductName & " is up to date (version " & ThisVersion.ToString() & ")."
    End Function

    ''' <summary>
    ''' Asks the licence server whether the licence's activation on this computer is still active.
    ''' </summary>
    ''' <param name="Message">Says why when the licence is not confirmed.</param>
    Public Shared Function ConfirmOfflineLicense(SqlClient As SelteRen_SqlConnexion, License As EncryptedOfflineLicense, ByRef Message As String) As Boolean
        Dim ErrorMessage As String = Nothing
        Dim Count As Object = SqlClient.ExecuteScalar(
            "SELECT COUNT(*) FROM Activations WHERE ProductID = @ProductID AND ProductKey = @ProductKey " &
            "AND ActivationEmail = @ActivationEmail AND ComputerID = @ComputerID AND Active = 1", ErrorMessage,
            New SqlParameter("@ProductID", SqlDbType.UniqueIdentifier) With {.Value = License.ProductID},
            New SqlParameter("@ProductKey", SqlDbType.NVarChar, 64) With {.Value = If(License.ProductKey, "")},
            New SqlParameter("@ActivationEmail", SqlDbType.NVarChar, 256) With {.Value = If(License.ActivationEmail, "")},
            New SqlParameter("@ComputerID", SqlDbType.NVarChar, 64) With {.Value = If(License.ComputerID, "")})
        If ErrorMessage IsNot Nothing Then
            Message = "The licence could not be confirmed: " & ErrorMessage
            Return False
        End If
        If Count Is Nothing OrElse CInt(Count) = 0 Then
            Message = "The licence server holds no active licence of this product for this computer."
            Return False
        End If
        Message = "The licence is confirmed by the licence server."
        Return True
    End Function

    ''' <summary>
    ''' Asks the licence server to release the seat that this computer holds for the product.
    ''' </summary>
    ''' <param name="Message">What the server answered, or why it could not.</param>
    Public Shared Function ReleaseComputerLicense(SqlClient As SelteRen_SqlConnexion, ProductID As Guid, ComputerID As String, ByRef Message As String) As Boolean
        Dim ErrorMessage As String = Nothing
        Dim Rows As Integer = SqlClient.ExecuteNonQuery(
            "UPDATE Activations SET Active = 0 WHERE ProductID = @ProductID AND ComputerID = @ComputerID AND Active = 1", ErrorMessage,
            New SqlParameter("@ProductID", SqlDbType.UniqueIdentifier) With {.Value = ProductID},
            New SqlParameter("@ComputerID", SqlDbType.NVarChar, 64) With {.Value = ComputerID})
        If ErrorMessage IsNot Nothing Then
            Message = "The licence of this computer could not be released: " & ErrorMessage
            Return False
        End If
        If Rows = 0 Then
            Message = "The licence server holds no licence of this product for this computer to release."
            Return False
        End If
        Message = "The licence of this computer was released."
        Return True
    End Function

    ''' <summary>
    ''' Whether the licence is released when Rhino closes (floating licences), as the user last set it.
    ''' </summary>
    ''' <param name="DefaultValue">The answer while the user has never set it.</param>
    Public Shared Function LicenseShouldBeReleasedOnLeave(DefaultValue As Boolean) As Boolean
        Dim Stored As Boolean
        If Boolean.TryParse(My.Settings.ReleaseLicenseOnLeave, Stored) Then Return Stored
        Return DefaultValue
    End Function

    ''' <summary>
    ''' Stores for the user whether the licence is released when Rhino closes.
    ''' </summary>
    Public Shared Sub SetLicenseMode(Value As Boolean)
        My.Settings.ReleaseLicenseOnLeave = Value.ToString()
        My.Settings.Save()
    End Sub

End Class
End Namespace
