Namespace MarineWeightSchedule

''' <summary>
''' Shows the product name, update status, licence status, change log and commands of the plug-in.
''' It runs without a licence, so that the licence message can be read.
''' </summary>
<System.Runtime.InteropServices.Guid("07851607-6c28-47d9-ace8-ba406a9e6c1c")> _
Public Class TK_Command_About
    Inherits SelteRen.Command_About

    Public Overrides ReadOnly Property EnglishName() As String
        Get
            Return "MarineWeightScheduleAbout"
        End Get
    End Property
End Class
End Namespace
