Imports System.IO

Namespace SelteRen
''' <summary>
''' The text of a plug-in's About command.
''' </summary>
Public NotInheritable Class AboutTemplate

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Product name, update status, licence message and the change log read beside the plug-in DLL,
    ''' ending with an empty line.
    ''' </summary>
    Public Shared Function GetAboutMessage(ProductName As String, UpdateStatus As String, LicenseMessage As String, ChangelogFileName As String) As String
        Dim ChangelogPath As String = Path.Combine(Path.GetDirectoryName(GetType(AboutTemplate).Assembly.Location), ChangelogFileName)
        Dim Changelog As String
        Try
            Changelog = File.ReadAllText(ChangelogPath).TrimEnd()
        Catch ex As Exception
            Changelog = "(no change log: " & ChangelogPath & " could not be read)"
        End Try

        Return ProductName & vbNewLine & vbNewLine &
               "Updates: " & UpdateStatus & vbNewLine &
               "Licence: " & LicenseMessage & vbNewLine & vbNewLine &
               "Change log:" & vbNewLine & Changelog & vbNewLine & vbNewLine
    End Function

End Class
End Namespace
