' Stand-in of the Rhino program: creates an empty document, loads one plug-in DLL (its plug-in class and
' commands, then OnLoad), runs each line of standard input as a command and calls OnShutdown at the end.
Imports System.Reflection
Imports Rhino
Imports Rhino.Commands
Imports Rhino.PlugIns

Public Module RhinoHost

    Public Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: mono Rhino.exe <plug-in dll>")
            Return 2
        End If
        RhinoDoc.Create(Nothing)
        Dim plugIn As PlugIn = Nothing
        LoadPlugIn(args(0), plugIn)
        Do
            Dim line As String = Console.In.ReadLine()
            If line Is Nothing Then Exit Do
            If line.Trim().Length > 0 Then RhinoApp.RunScript(line, True)
        Loop
        If plugIn IsNot Nothing Then plugIn.CallOnShutdown()
        Return 0
    End Function

    ''' <summary>
    ''' Creates the plug-in class of the DLL and its commands, in the assembly's type order; a command whose
    ''' Id or English name is already registered is refused with a warning. Then calls OnLoad: only a
    ''' plug-in that loads keeps its commands on the command line.
    ''' </summary>
    Public Function LoadPlugIn(path As String, ByRef loaded As PlugIn) As LoadReturnCode
        Dim asm As Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(path))
        Dim concrete As Type() = asm.GetTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).ToArray()
        loaded = DirectCast(Activator.CreateInstance(concrete.First(Function(t) GetType(PlugIn).IsAssignableFrom(t))), PlugIn)
        PlugIn.Loaded.Add(loaded)
        Dim added As New List(Of Command)
        For Each t In concrete.Where(Function(c) GetType(Command).IsAssignableFrom(c))
            Dim cmd As Command = DirectCast(Activator.CreateInstance(t), Command)
            Dim twin As Command = Command.Registered.Concat(added).FirstOrDefault(Function(c) c.Id = cmd.Id OrElse String.Equals(c.EnglishName, cmd.EnglishName, StringComparison.OrdinalIgnoreCase))
            If twin IsNot Nothing Then
                RhinoApp.WriteLine("Warning: command " & t.FullName & " (" & cmd.EnglishName & ") not registered: " & twin.GetType().FullName & " holds its Id or name")
                Continue For
            End If
            loaded.AddCommand(cmd)
            added.Add(cmd)
        Next
        Dim errorMessage As String = ""
        Dim code As LoadReturnCode = loaded.CallOnLoad(errorMessage)
        If code = LoadReturnCode.Success Then
            Command.Registered.AddRange(added)
            RhinoApp.WriteLine("Plug-in " & asm.GetName().Name & " loaded with " & added.Count & " commands")
        Else
            RhinoApp.WriteLine("Plug-in " & asm.GetName().Name & " not loaded (" & code.ToString() & ")" & If(String.IsNullOrEmpty(errorMessage), "", ": " & errorMessage))
        End If
        Return code
    End Function

End Module
