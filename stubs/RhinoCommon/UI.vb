' Stand-in of Rhino's SDK (RhinoCommon and RhinoWindows): dialogs print their text on the console and
' read their answer from standard input; the status bar's progress meter is kept as numbers.
Namespace Rhino.UI

    Public NotInheritable Class Dialogs
        Public Shared Sub ShowTextDialog(message As String, title As String)
            RhinoApp.WriteLine("[" & title & "]" & vbNewLine & message)
        End Sub

        Public Shared Sub ShowMessage(message As String, title As String)
            RhinoApp.WriteLine("[" & title & "]" & vbNewLine & message)
        End Sub

        ''' <summary>An empty line keeps the default text; False at the end of input.</summary>
        Public Shared Function ShowEditBox(title As String, message As String, defaultText As String, multiline As Boolean, ByRef text As String) As Boolean
            Dim line As String = RhinoApp.ReadLine("[" & title & "] " & message & " <" & defaultText & ">")
            If line Is Nothing Then Return False
            text = If(line.Length = 0, defaultText, line)
            Return True
        End Function

        ''' <summary>The chosen item is typed as its text; Nothing when the line is empty or the input ends.</summary>
        Public Shared Function ShowListBox(title As String, message As String, items As IList) As Object
            Dim choices As List(Of String) = items.Cast(Of Object).Select(Function(i) i.ToString()).ToList()
            Dim chosen As Object = Nothing
            Input.RhinoGet.Ask(ListPrompt(title, message, choices), True,
                Function(line)
                    chosen = items.Cast(Of Object).FirstOrDefault(Function(i) i.ToString() = line)
                    Return chosen IsNot Nothing
                End Function)
            Return chosen
        End Function

        ''' <summary>The chosen items are typed on one line, separated by ";"; Nothing when the line is empty or the input ends.</summary>
        Public Shared Function ShowMultiListBox(title As String, message As String, items As IList(Of String)) As String()
            Dim chosen As String() = Nothing
            Input.RhinoGet.Ask(ListPrompt(title, message, items), True,
                Function(line)
                    chosen = line.Split(";"c).Select(Function(s) s.Trim()).Distinct().ToArray()
                    Return chosen.All(Function(s) items.Contains(s))
                End Function)
            Return chosen
        End Function

        Private Shared Function ListPrompt(title As String, message As String, items As IEnumerable(Of String)) As String
            Return "[" & title & "] " & message & vbNewLine & String.Join(vbNewLine, items.Select(Function(i) "  " & i)) & vbNewLine & "Choice"
        End Function
    End Class

    Public NotInheritable Class StatusBar
        Private Shared _lower, _upper, _position As Integer

        Public Shared Function ShowProgressMeter(lowerLimit As Integer, upperLimit As Integer, label As String, embedLabel As Boolean, showPercentComplete As Boolean) As Integer
            _lower = lowerLimit
            _upper = upperLimit
            _position = lowerLimit
            RhinoApp.WriteLine(label)
            Return 1
        End Function

        Public Shared Function UpdateProgressMeter(position As Integer, absolute As Boolean) As Integer
            _position = Math.Min(_upper, If(absolute, position, _position + position))
            Return _position
        End Function

        Public Shared Sub HideProgressMeter()
            _position = _lower
        End Sub
    End Class

End Namespace

Namespace RhinoWindows

    Public NotInheritable Class RhinoWinApp
        ''' <summary>The console host has no main window, so dialogs get no owner.</summary>
        Public Shared ReadOnly Property MainWindow As Windows.Forms.IWin32Window
            Get
                Return Nothing
            End Get
        End Property
    End Class

End Namespace
