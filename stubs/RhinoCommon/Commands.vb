' Stand-in of Rhino's SDK (RhinoCommon): commands and plug-ins, and the registry the host fills.
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Rhino.Commands

    Public Enum Result
        Success = 0
        Cancel = 1
        [Nothing] = 2
        Failure = 3
        UnknownCommand = 4
        CancelModelessDialog = 5
        ExitRhino = &HFFFFFFF
    End Enum

    Public Enum RunMode
        Interactive = 0
        Scripted = 1
    End Enum

    Public MustInherit Class Command
        ''' <summary>Commands the host has registered, in registration order.</summary>
        Friend Shared ReadOnly Registered As New List(Of Command)

        Private _plugIn As PlugIns.PlugIn

        ''' <summary>The Guid attribute of the command class, else a Guid made from the class's full name.</summary>
        Public Overridable ReadOnly Property Id As Guid
            Get
                Return TypeGuid(Me.GetType())
            End Get
        End Property

        ''' <summary>The type's Guid attribute, else the MD5 hash of its full name (Mono gives no Guid to types without the attribute).</summary>
        Friend Shared Function TypeGuid(t As Type) As Guid
            Dim attribute = t.GetCustomAttributes(GetType(GuidAttribute), False).OfType(Of GuidAttribute)().FirstOrDefault()
            If attribute IsNot Nothing Then Return New Guid(attribute.Value)
            Using md5 = Security.Cryptography.MD5.Create()
                Return New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(t.FullName)))
            End Using
        End Function

        Public MustOverride ReadOnly Property EnglishName As String

        Public Overridable ReadOnly Property LocalName As String
            Get
                Return EnglishName
            End Get
        End Property

        Protected Overridable ReadOnly Property CommandContextHelpUrl As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>The plug-in that registered this command, else the loaded plug-in of the command's assembly (or of a base class's).</summary>
        Public Property PlugIn As PlugIns.PlugIn
            Get
                If _plugIn IsNot Nothing Then Return _plugIn
                Dim t As Type = Me.GetType()
                While t IsNot Nothing
                    Dim owner = PlugIns.PlugIn.Loaded.FirstOrDefault(Function(p) p.Assembly Is t.Assembly)
                    If owner IsNot Nothing Then Return owner
                    t = t.BaseType
                End While
                Return Nothing
            End Get
            Friend Set(value As PlugIns.PlugIn)
                _plugIn = value
            End Set
        End Property

        Protected MustOverride Function RunCommand(doc As RhinoDoc, mode As RunMode) As Result

        Friend Function Execute(doc As RhinoDoc, mode As RunMode) As Result
            Return RunCommand(doc, mode)
        End Function
    End Class

End Namespace

Namespace Rhino.PlugIns

    Public Enum LoadReturnCode
        Success = 0
        ErrorShowDialog = 1
        ErrorNoDialog = 2
    End Enum

    ''' <summary>Named values a plug-in keeps for the session.</summary>
    Public Class PersistentSettings
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetString(key As String, defaultValue As String) As String
            Return If(_values.ContainsKey(key), CStr(_values(key)), defaultValue)
        End Function

        Public Sub SetString(key As String, value As String)
            _values(key) = value
        End Sub

        Public Function GetInteger(key As String, defaultValue As Integer) As Integer
            Return If(_values.ContainsKey(key), CInt(_values(key)), defaultValue)
        End Function

        Public Sub SetInteger(key As String, value As Integer)
            _values(key) = value
        End Sub
    End Class

    Public MustInherit Class PlugIn
        ''' <summary>Plug-ins the host has created, whether their OnLoad succeeded or not.</summary>
        Friend Shared ReadOnly Loaded As New List(Of PlugIn)

        Private ReadOnly _commands As New List(Of Commands.Command)

        ''' <summary>The Guid attribute of the plug-in's assembly, else the plug-in class's Guid.</summary>
        Public ReadOnly Property Id As Guid
            Get
                Dim attribute = Assembly.GetCustomAttribute(Of GuidAttribute)()
                Return If(attribute Is Nothing, Commands.Command.TypeGuid(Me.GetType()), New Guid(attribute.Value))
            End Get
        End Property

        Public ReadOnly Property Assembly As Assembly
            Get
                Return Me.GetType().Assembly
            End Get
        End Property

        Public ReadOnly Property Settings As New PersistentSettings

        Public Function GetCommands() As Commands.Command()
            Return _commands.ToArray()
        End Function

        Protected Overridable Function OnLoad(ByRef errorMessage As String) As LoadReturnCode
            Return LoadReturnCode.Success
        End Function

        Protected Overridable Sub OnShutdown()
        End Sub

        Friend Sub AddCommand(cmd As Commands.Command)
            cmd.PlugIn = Me
            _commands.Add(cmd)
        End Sub

        Friend Function CallOnLoad(ByRef errorMessage As String) As LoadReturnCode
            Return OnLoad(errorMessage)
        End Function

        Friend Sub CallOnShutdown()
            OnShutdown()
        End Sub
    End Class

End Namespace
