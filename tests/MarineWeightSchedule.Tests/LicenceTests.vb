Imports System.IO
Imports Rhino
Imports Rhino.Commands
Imports Rhino.PlugIns
Imports MarineWeightSchedule.SelteRen

''' <summary>
''' The licence check and what stands on it. The licence server is not here, so every online call is
''' refused; no licence made here passes the check.
''' </summary>
Public Class LicenceTests

    ''' <summary>
    ''' Each licence is serialized and then encrypted with the same key string, so a licence built
    ''' here can be fed to the plug-in as stored text, and a refusal then comes from its fields
    ''' rather than from decoding.
    ''' </summary>
    Private Function Encrypted(license As EncryptedOfflineLicense) As String
        Return New Selteren_WebAndCryptography.TripleEncryption("<license-encryption-key>").EncryptData(SelteRen_DotNetExtensions.Serialize(license))
    End Function

    ''' <summary>Loads a plug-in with the given stored licence text; returns its load code and what it printed.</summary>
    Private Function LoadWith(stored As String, ByRef output As String) As LoadReturnCode
        ' A fresh document and a fresh plug-in object on each call keep one case's state out of
        ' the next.
        TestHost.NewDoc()
        Dim plugIn As New PlugInUnderTest
        Dim code As LoadReturnCode
        Try
            ' The stored text is set before Load reads it, and the Finally empties it again even
            ' when Load or an assertion throws, so later tests start with no stored licence.
            plugIn.EncryptedOfflineLicense = stored
            ' Typing gives Load no input lines and captures everything it prints, which is what
            ' the refusal messages are checked against.
            output = TestHost.Typing("", Sub() code = plugIn.Load())
        Finally
            plugIn.EncryptedOfflineLicense = ""
        End Try
        ' This check comes after the stored text is cleared: whatever Load did, the status must
        ' not end up valid.
        Assert.False(plugIn.LicenseStatus.IsValid)
        Return code
    End Function

    <Fact>
    Public Sub StoredLicencesThatDoNotFitAreRefused()
        Dim id As Guid = New PlugInUnderTest().Id
        Dim here As String = Selteren_WebAndCryptography.GetComputerUniqueID()
        ' Each key is stored text and each value is a fragment the refusal must print. A fitting
        ' licence would be for this product and this computer, ending in seven days. Each
        ' encrypted case changes exactly one of those fields: the computer, the product (a new
        ' Guid), or an end date of yesterday.
        Dim cases As New Dictionary(Of String, String) From {
            {"", "No licence is stored"},
            {"not a licence", "cannot be read"},
            {Encrypted(New EncryptedOfflineLicense("user@example.com", id, "another computer", Date.Today.AddDays(7), "KEY")), "another computer"},
            {Encrypted(New EncryptedOfflineLicense("user@example.com", Guid.NewGuid(), here, Date.Today.AddDays(7), "KEY")), "another product"},
            {Encrypted(New EncryptedOfflineLicense("user@example.com", id, here, Date.Today.AddDays(-1), "KEY")), "ended"}}
        For Each refusal In cases
            Dim output As String = ""
            ' Each refusal must give ErrorNoDialog, so none of these cases may open a dialog while
            ' loading.
            Assert.Equal(LoadReturnCode.ErrorNoDialog, LoadWith(refusal.Key, output))
            Assert.Contains(refusal.Value, output)
        Next
    End Sub

    <Fact>
    Public Sub LicensedCommandsDoNotRunWithoutAValidLicence()
        TestHost.NewDoc()
        Dim outcome As Result = Result.Success
        ' The gate is expected to stop the command before its body runs. The missing list heading
        ' shows that nothing of the command's own output was printed.
        Dim output As String = TestHost.Typing("", Sub() outcome = New GetListUnderTest().RunThroughGate(RunMode.Scripted))
        Assert.Equal(Result.Failure, outcome)
        Assert.Contains("no valid licence", output)
        Assert.DoesNotContain("GBlocks of the model", output)
    End Sub

    <Fact>
    Public Sub OfflineLicenceFileRoundTripAndFilesThatAreNotLicences()
        ' GetTempFileName creates the file empty, and the Finally deletes it even when an
        ' assertion fails.
        Dim file As String = Path.GetTempFileName()
        Try
            ' The end date lies in the past, yet writing and reading still succeed: the file round
            ' trip checks only the stored fields, not expiry.
            Dim license As New EncryptedOfflineLicense("user@example.com", Guid.NewGuid(), "computer", New Date(2020, 1, 2), "KEY")
            Assert.True(license.EncryptToFile(file))
            Dim back = EncryptedOfflineLicense.DecryptFromFile(file)
            Assert.Equal("user@example.com", back.ActivationEmail)
            Assert.Equal(license.ProductID, back.ProductID)
            Assert.Equal("computer", back.ComputerID)
            Assert.Equal(New Date(2020, 1, 2), back.EndDate)

            IO.File.WriteAllText(file, "not a licence")
            ' A file of plain text gives Nothing rather than an exception.
            Assert.Null(EncryptedOfflineLicense.DecryptFromFile(file))
        Finally
            IO.File.Delete(file)
        End Try
        ' A file that no longer exists also gives Nothing.
        Assert.Null(EncryptedOfflineLicense.DecryptFromFile(file))
    End Sub

    <Fact>
    Public Sub SetLicenseModeStoresItsAnswerForTheNextRun()
        TestHost.NewDoc()
        TestHost.Typing("SelteRenLicenseMode=True" & vbLf, Sub() Call New SetLicenseModeUnderTest().Run(RunMode.Scripted))
        ' The argument does not decide the result. It is False here and at 87 while the answer is
        ' True, and True at 89 while the answer is False, so each check follows the stored answer.
        Assert.True(SelteRen_License.LicenseShouldBeReleasedOnLeave(False))
        ' A bare Enter keeps the current answer, and the prompt shows it as
        ' SelteRenLicenseMode=True.
        Dim prompt As String = TestHost.Typing(vbLf, Sub() Call New SetLicenseModeUnderTest().Run(RunMode.Scripted))
        Assert.Contains("SelteRenLicenseMode=True", prompt)
        Assert.True(SelteRen_License.LicenseShouldBeReleasedOnLeave(False))
        ' The option name typed alone, with no value, turns the mode off for the next run.
        TestHost.Typing("SelteRenLicenseMode" & vbLf, Sub() Call New SetLicenseModeUnderTest().Run(RunMode.Scripted))
        Assert.False(SelteRen_License.LicenseShouldBeReleasedOnLeave(True))
    End Sub

    <Fact>
    Public Sub ShutdownInReleaseModeAsksTheServerAndClearsTheStoredLicence()
        Dim plugIn As New PlugInUnderTest
        ' Release mode makes Shutdown try to give the licence back. With no server that fails, yet
        ' the stored licence must still be emptied. The Finally restores keep mode and clears the
        ' text for the tests that follow.
        SelteRen_License.SetLicenseMode(True)
        Try
            plugIn.EncryptedOfflineLicense = "stored licence"
            Dim output As String = TestHost.Typing("", AddressOf plugIn.Shutdown)
            Assert.Contains("could not be released", output)
            Assert.Equal("", plugIn.EncryptedOfflineLicense)
        Finally
            SelteRen_License.SetLicenseMode(False)
            plugIn.EncryptedOfflineLicense = ""
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsNameUpdatesLicenceChangeLogAndCommands()
        TestHost.NewDoc()
        Dim output As String = TestHost.Typing("", Sub() Call New AboutUnderTest().Run(RunMode.Scripted))
        Assert.Contains("Marine Weigth Schedule 1.x", output)
        Assert.Contains("Could not check for updates", output)
        ' The expected licence message is read from the plug-in the host loaded, so the test
        ' follows that status rather than fixing its wording.
        Assert.Contains(DirectCast(TestHost.LoadedPlugIn(), Selteren_PluginAbstractClass).LicenseStatus.MessageFeedback, output)
        Assert.Contains("Marine Weight Schedule - change log", output)
        Assert.Contains("available commands:", output)
        Assert.Contains("GBlock_SetData", output)
        Assert.Contains("MarineWeightScheduleAbout", output)
    End Sub

End Class
