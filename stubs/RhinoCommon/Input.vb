' Stand-in of Rhino's SDK (RhinoCommon): typed input. Every prompt reads one line from standard input,
' as Rhino's command line would; the end of input cancels.
Imports System.Globalization
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Rhino.Input

    Public Enum GetResult
        NoResult = 0
        Cancel = 1
        [Nothing] = 2
        [Option] = 3
        Number = 4
        Point = 8
        [Object] = 12
        [String] = 13
    End Enum

    Public NotInheritable Class RhinoGet
        ''' <summary>
        ''' Reads a line and hands it to parse until it accepts it. An empty line keeps the default and
        ''' succeeds when acceptNothing allows it; the end of input cancels.
        ''' </summary>
        Friend Shared Function Ask(prompt As String, acceptNothing As Boolean, parse As Func(Of String, Boolean)) As Result
            Do
                Dim line As String = RhinoApp.ReadLine(prompt)
                If line Is Nothing Then Return Result.Cancel
                If line.Length = 0 Then
                    ' An accepted empty line returns Success here and keeps the incoming value. In
                    ' RhinoCommon, the RhinoGet methods report Result.Nothing when Enter is
                    ' pressed and acceptNothing is set.
                    If acceptNothing Then Return Result.Success
                ElseIf parse(line) Then
                    Return Result.Success
                End If
                RhinoApp.WriteLine("Invalid entry: """ & line & """")
            Loop
        End Function

        ''' <summary>A point typed as x,y,z (dot decimals).</summary>
        Public Shared Function GetPoint(prompt As String, acceptNothing As Boolean, ByRef point As Point3d) As Result
            Dim current As Point3d = point
            Dim result As Result = Ask(prompt & " <" & current.ToString() & ">", acceptNothing,
                Function(line)
                    Dim parts As String() = line.Split(","c)
                    Dim x, y, z As Double
                    If parts.Length <> 3 OrElse Not (RhinoApp.Parse(parts(0), x) AndAlso RhinoApp.Parse(parts(1), y) AndAlso RhinoApp.Parse(parts(2), z)) Then Return False
                    current = New Point3d(x, y, z)
                    Return True
                End Function)
            point = current
            Return result
        End Function

        Public Shared Function GetNumber(prompt As String, acceptNothing As Boolean, ByRef outputNumber As Double) As Result
            Dim current As Double = outputNumber
            Dim result As Result = Ask(prompt & " <" & current.ToString(CultureInfo.InvariantCulture) & ">", acceptNothing,
                Function(line) RhinoApp.Parse(line, current))
            outputNumber = current
            Return result
        End Function

        Public Shared Function GetString(prompt As String, acceptNothing As Boolean, ByRef outputString As String) As Result
            Dim current As String = outputString
            Dim result As Result = Ask(prompt & " <" & current & ">", acceptNothing,
                Function(line)
                    current = line
                    Return True
                End Function)
            outputString = current
            Return result
        End Function
    End Class

End Namespace

Namespace Rhino.Input.Custom

    Public MustInherit Class GetBaseClass
        Protected _prompt As String = ""
        Protected _commandResult As Result = Result.Cancel

        Public Sub SetCommandPrompt(prompt As String)
            _prompt = prompt
        End Sub

        Public Function CommandResult() As Result
            Return _commandResult
        End Function
    End Class

    ''' <summary>
    ''' Picks objects: the preselected ones first when allowed, else a typed line holding an object's
    ''' Id or name.
    ''' </summary>
    Public Class GetObject
        Inherits GetBaseClass

        Private _preSelect As Boolean
        Private ReadOnly _picked As New List(Of ObjRef)

        ''' <summary>
        ''' The second argument is ignored in this stub. Preselected objects that fail
        ''' CustomGeometryFilter are always skipped.
        ''' </summary>
        Public Sub EnablePreSelect(enable As Boolean, ignoreUnacceptablePreselectedObjects As Boolean)
            _preSelect = enable
        End Sub

        Public Overridable Function CustomGeometryFilter(rhObject As RhinoObject, geometry As GeometryBase, componentIndex As ComponentIndex) As Boolean
            Return True
        End Function

        Public Function [Object](index As Integer) As ObjRef
            Return If(index >= 0 AndAlso index < _picked.Count, _picked(index), Nothing)
        End Function

        Private Function Accepts(o As RhinoObject) As Boolean
            Return o IsNot Nothing AndAlso CustomGeometryFilter(o, o.Geometry, New ComponentIndex)
        End Function

        Public Function [Get]() As GetResult
            _picked.Clear()
            Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
            If _preSelect Then
                _picked.AddRange(doc.Objects.GetSelectedObjects(False, False).Where(AddressOf Accepts).Take(1).Select(Function(o) New ObjRef(o)))
            End If
            If _picked.Count = 0 Then
                _commandResult = RhinoGet.Ask(_prompt, False,
                    Function(line)
                        Dim id As Guid
                        Dim found As RhinoObject = If(Guid.TryParse(line, id), doc.Objects.Find(id), doc.Objects.FirstOrDefault(Function(o) o.Name = line))
                        If Not Accepts(found) Then Return False
                        _picked.Add(New ObjRef(found))
                        Return True
                    End Function)
                If _commandResult <> Result.Success Then Return GetResult.Cancel
            End If
            _commandResult = Result.Success
            Return GetResult.Object
        End Function
    End Class

    Public Class OptionToggle
        Private ReadOnly _offValue, _onValue As String

        Public Sub New(initialValue As Boolean, offValue As String, onValue As String)
            CurrentValue = initialValue
            _offValue = offValue
            _onValue = onValue
        End Sub

        Public Property CurrentValue As Boolean

        Friend ReadOnly Property Label As String
            Get
                Return If(CurrentValue, _onValue, _offValue)
            End Get
        End Property

        ''' <summary>Takes a typed label; False when the text is neither.</summary>
        Friend Function SetFromLabel(text As String) As Boolean
            If String.Equals(text, _onValue, StringComparison.OrdinalIgnoreCase) Then
                CurrentValue = True
            ElseIf String.Equals(text, _offValue, StringComparison.OrdinalIgnoreCase) Then
                CurrentValue = False
            Else
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Offers command-line options: typing an option's name flips a toggle, "Name=Label" sets it; an empty
    ''' line ends with Nothing and the end of input cancels.
    ''' </summary>
    Public Class GetOption
        Inherits GetBaseClass

        Private ReadOnly _toggles As New List(Of KeyValuePair(Of String, OptionToggle))

        Public Function AddOptionToggle(englishName As String, ByRef toggleValue As OptionToggle) As Integer
            _toggles.Add(New KeyValuePair(Of String, OptionToggle)(englishName, toggleValue))
            Return _toggles.Count
        End Function

        Public Function [Get]() As GetResult
            Dim options As String = String.Join(" ", _toggles.Select(Function(t) t.Key & "=" & t.Value.Label))
            Dim line As String = RhinoApp.ReadLine(_prompt & " ( " & options & " )")
            If line Is Nothing Then
                _commandResult = Result.Cancel
                Return GetResult.Cancel
            End If
            _commandResult = Result.Success
            If line.Length = 0 Then Return GetResult.Nothing
            Dim parts As String() = line.Split("="c)
            For Each t In _toggles
                If String.Equals(parts(0).Trim(), t.Key, StringComparison.OrdinalIgnoreCase) Then
                    If parts.Length = 1 Then
                        t.Value.CurrentValue = Not t.Value.CurrentValue
                        Return GetResult.Option
                    ElseIf t.Value.SetFromLabel(parts(1).Trim()) Then
                        Return GetResult.Option
                    End If
                End If
            Next
            RhinoApp.WriteLine("Unknown option: """ & line & """")
            _commandResult = Result.Cancel
            Return GetResult.Cancel
        End Function
    End Class

End Namespace
