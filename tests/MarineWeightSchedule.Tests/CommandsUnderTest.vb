Imports Rhino
Imports Rhino.Commands
Imports Cmd = MarineWeightSchedule.MarineWeightSchedule

' The registered command classes, run behind the licence gate: each subclass calls RunTkCommand on the
' active document, as the gate would once a licence is valid.

Public Class SetDataUnderTest
    Inherits Cmd.TK_Command_GBlock_SetData
    Public Function Run(mode As RunMode) As Result
        Return RunTkCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class ReadDataUnderTest
    Inherits Global.MarineWeightSchedule.Ext_BlocMassesUtilities.TK_Command_GBlock_ReadData
    Public Function Run(mode As RunMode) As Result
        Return RunTkCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class GetListUnderTest
    Inherits Cmd.TK_Command_GBlock_GetList
    Public Function Run(mode As RunMode) As Result
        Return RunTkCommand(RhinoDoc.ActiveDoc, mode)
    End Function
    ' Runs the command as Rhino would, through the licence gate.
    Public Function RunThroughGate(mode As RunMode) As Result
        Return RunCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class SelectUnderTest
    Inherits Cmd.TK_Command_Gblock_Select
    Public Function Run(mode As RunMode) As Result
        Return RunTkCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class SelectNextMissingDataUnderTest
    Inherits Cmd.TK_Command_GBlock_SelectNextMissingData
    Public Function Run(mode As RunMode) As Result
        Return RunTkCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class RenameUnderTest
    Inherits Cmd.Command_GBlock_Rename
    Public Function Run(mode As RunMode) As Result
        Return RunTkCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

' Commands without the gate, and the plug-in class's own load and shutdown.

Public Class AboutUnderTest
    Inherits Cmd.TK_Command_About
    Public Function Run(mode As RunMode) As Result
        Return RunCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class SetLicenseModeUnderTest
    Inherits Global.MarineWeightSchedule.SelteRen.Selteren_SetLicenseModeCommand
    Public Function Run(mode As RunMode) As Result
        Return RunCommand(RhinoDoc.ActiveDoc, mode)
    End Function
End Class

Public Class PlugInUnderTest
    Inherits Cmd.MarineWeightSchedulePlugIn
    Public Function Load() As PlugIns.LoadReturnCode
        Return OnLoad("")
    End Function
    Public Sub Shutdown()
        OnShutdown()
    End Sub
End Class
