Imports System.IO
Imports Rhino
Imports Rhino.PlugIns

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the plug-in as the stand-in of Rhino does: one load of the built DLL through the host, a new
''' document for each test, typed input given as lines and the command line's output read back.
''' </summary>
Public Module TestHost

    Private _plugIn As PlugIn
    Private _loadCode As LoadReturnCode
    Private _loadOutput As String

    ''' <summary>Loads the plug-in once through the host and returns its load code and what it printed.</summary>
    Public Function LoadedPlugIn(Optional ByRef loadCode As LoadReturnCode = 0, Optional ByRef loadOutput As String = "") As PlugIn
        If _plugIn Is Nothing Then
            RhinoDoc.Create(Nothing)
            _loadOutput = Typing("", Sub() _loadCode = RhinoHost.LoadPlugIn(GetType(MarineWeightSchedule.MarineWeightSchedulePlugIn).Assembly.Location, _plugIn))
        End If
        loadCode = _loadCode
        loadOutput = _loadOutput
        Return _plugIn
    End Function

    ''' <summary>A new empty document, with the plug-in loaded.</summary>
    Public Function NewDoc() As RhinoDoc
        LoadedPlugIn()
        Return RhinoDoc.Create(Nothing)
    End Function

    ''' <summary>Runs the action with the given lines as standard input; returns what it printed.</summary>
    Public Function Typing(lines As String, action As Action) As String
        Dim oldIn = Console.In, oldOut = Console.Out
        Dim output As New StringWriter
        Console.SetIn(New StringReader(lines))
        Console.SetOut(output)
        Try
            action()
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
        End Try
        Return output.ToString()
    End Function

End Module
