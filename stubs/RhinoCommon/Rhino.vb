' Stand-in of Rhino's SDK (RhinoCommon): the document, the command line and the application settings.
Imports System.Globalization
Imports Rhino.DocObjects.Tables

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Rhino")>

Namespace Rhino

    Public Enum UnitSystem
        None = 0
        Microns = 1
        Millimeters = 2
        Centimeters = 3
        Meters = 4
        Kilometers = 5
        Inches = 8
        Feet = 9
    End Enum

    Public Class RhinoDoc
        Public Shared Property ActiveDoc As RhinoDoc

        Public ReadOnly Property Objects As ObjectTable
        Public ReadOnly Property Layers As New LayerTable
        Public ReadOnly Property InstanceDefinitions As InstanceDefinitionTable
        Public ReadOnly Property Views As ViewTable
        Public ReadOnly Property Worksession As New Worksession
        Public Property ModelUnitSystem As UnitSystem = UnitSystem.Millimeters
        ''' <summary>File name of the model ("" until saved); Path is its full path.</summary>
        Public Property Name As String = ""
        Public Property Path As String = ""

        Private Sub New()
            Objects = New ObjectTable(Me)
            InstanceDefinitions = New InstanceDefinitionTable(Me)
            Views = New ViewTable(Me)
            Layers.Add(New DocObjects.Layer With {.Name = "Default"})
        End Sub

        ''' <summary>Creates an empty document with one layer and a perspective view; it becomes the active document.</summary>
        Public Shared Function Create(modelTemplateFileName As String) As RhinoDoc
            Dim doc As New RhinoDoc
            doc.Views.Add("Perspective", Display.DefinedViewportProjection.Perspective, New Drawing.Rectangle(0, 0, 800, 400), False)
            ActiveDoc = doc
            Return doc
        End Function

        Private Shared ReadOnly UnitNames As New Dictionary(Of UnitSystem, String()) From {
            {UnitSystem.None, {"", "", ""}},
            {UnitSystem.Microns, {"micron", "microns", "um"}},
            {UnitSystem.Millimeters, {"millimeter", "millimeters", "mm"}},
            {UnitSystem.Centimeters, {"centimeter", "centimeters", "cm"}},
            {UnitSystem.Meters, {"meter", "meters", "m"}},
            {UnitSystem.Kilometers, {"kilometer", "kilometers", "km"}},
            {UnitSystem.Inches, {"inch", "inches", "in"}},
            {UnitSystem.Feet, {"foot", "feet", "ft"}}}

        ''' <summary>Name of the model unit system (the page units are the same here).</summary>
        Public Function GetUnitSystemName(modelUnits As Boolean, capitalize As Boolean, singular As Boolean, abbreviate As Boolean) As String
            Dim names = UnitNames(ModelUnitSystem)
            Dim name As String = If(abbreviate, names(2), If(singular, names(0), names(1)))
            If capitalize AndAlso name.Length > 0 Then name = Char.ToUpper(name(0)) & name.Substring(1)
            Return name
        End Function
    End Class

    ''' <summary>A worksession without reference models.</summary>
    Public Class Worksession
        Public Property FileName As String = ""
        Public ReadOnly Property ModelPaths As String() = New String() {}
    End Class

    Public NotInheritable Class RhinoMath
        Private Shared ReadOnly MetersPerUnit As New Dictionary(Of UnitSystem, Double) From {
            {UnitSystem.None, 1.0}, {UnitSystem.Microns, 0.000001}, {UnitSystem.Millimeters, 0.001}, {UnitSystem.Centimeters, 0.01},
            {UnitSystem.Meters, 1.0}, {UnitSystem.Kilometers, 1000.0}, {UnitSystem.Inches, 0.0254}, {UnitSystem.Feet, 0.3048}}

        ''' <summary>Factor that turns a length in unitsFrom into unitsTo: millimeters to meters gives 0.001.</summary>
        Public Shared Function UnitScale(unitsFrom As UnitSystem, unitsTo As UnitSystem) As Double
            Return MetersPerUnit(unitsFrom) / MetersPerUnit(unitsTo)
        End Function
    End Class

    Public NotInheritable Class ApplicationSettings
        Public NotInheritable Class AppearanceSettings
            ''' <summary>English (United States).</summary>
            Public Shared ReadOnly Property LanguageIdentifier As Integer = 1033
        End Class
    End Class

    ''' <summary>The command line: output goes to standard output, typed input comes from standard input.</summary>
    Public NotInheritable Class RhinoApp
        Public Shared Sub Write(message As String)
            Console.Out.Write(message)
        End Sub

        Public Shared Sub WriteLine(message As String)
            Console.Out.WriteLine(message)
        End Sub

        Public Shared Sub WriteLine(format As String, ParamArray args As Object())
            Console.Out.WriteLine(String.Format(format, args))
        End Sub

        ''' <summary>Reads one typed line; Nothing at end of input.</summary>
        Friend Shared Function ReadLine(prompt As String) As String
            Console.Out.Write(prompt & ": ")
            Dim line As String = Console.In.ReadLine()
            Console.Out.WriteLine(If(line, "<end of input>"))
            Return If(line Is Nothing, Nothing, line.Trim())
        End Function

        ''' <summary>
        ''' Runs a command by its English name, like a typed command: interactive, or scripted when the
        ''' name is prefixed with "-". Unknown names are reported and give False.
        ''' </summary>
        Public Shared Function RunScript(script As String, echo As Boolean) As Boolean
            Dim name As String = script.Trim()
            Dim mode As Commands.RunMode = Commands.RunMode.Interactive
            If name.StartsWith("-") Then
                mode = Commands.RunMode.Scripted
                name = name.Substring(1)
            End If
            name = name.TrimStart("_"c)
            If name.Length = 0 Then Return False
            Dim cmd As Commands.Command = Commands.Command.Registered.FirstOrDefault(Function(c) String.Equals(c.EnglishName, name, StringComparison.OrdinalIgnoreCase))
            If cmd Is Nothing Then
                WriteLine("Unknown command: " & name)
                Return False
            End If
            If echo Then WriteLine("Command: " & cmd.EnglishName)
            Dim result As Commands.Result = cmd.Execute(RhinoDoc.ActiveDoc, mode)
            If echo Then WriteLine(cmd.EnglishName & " result: " & result.ToString())
            Return True
        End Function

        Friend Shared Function Parse(text As String, ByRef value As Double) As Boolean
            Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function
    End Class

End Namespace
