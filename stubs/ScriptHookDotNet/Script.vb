' Stand-in for ScriptHookDotNet's Script base class and its settings file. The host (the example)
' raises the events through the Raise* methods, as the script hook does inside the game.
Imports System.IO
Imports System.Windows.Forms

Namespace GTA

    Public Class Script
        Private scriptSettings As ScriptSettings
        ''' <summary>
        ''' Interval is only stored; ticks come when the host raises them rather than on a timer as
        ''' in ScriptHookDotNet.
        ''' </summary>
        Public Property Interval As Integer
        Public Event Tick As EventHandler
        Public Event KeyDown(ByVal sender As System.Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As System.Object, ByVal e As KeyEventArgs)
        Public Event ConsoleCommand(ByVal sender As System.Object, ByVal e As ConsoleEventArgs)
        Public Event PerFrameDrawing(ByVal sender As System.Object, ByVal e As GraphicsEventArgs)

        ''' <summary>Returns at once: the stand-in has no other scripts to run meanwhile.</summary>
        Public Sub Wait(ByVal ms As Integer)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>scripts/(script class name).ini</summary>
        Public ReadOnly Property Settings As ScriptSettings
            Get
                If scriptSettings Is Nothing Then scriptSettings = New ScriptSettings(Path.Combine("scripts", Me.GetType().Name & ".ini"))
                Return scriptSettings
            End Get
        End Property

        ''' <summary>False for Nothing and for deleted entities and blips; True for any other object.</summary>
        Public Shared Function Exists(ByVal obj As System.Object) As Boolean
            If obj Is Nothing Then Return False
            If TypeOf obj Is Entity Then Return Not DirectCast(obj, Entity).Deleted
            If TypeOf obj Is Blip Then Return Not DirectCast(obj, Blip).Deleted
            Return True
        End Function

        Public Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub RaiseKeyDown(ByVal key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub

        Public Sub RaiseKeyUp(ByVal key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        ''' <summary>A console line: the first word is the command, the others its parameters.</summary>
        Public Sub RaiseConsoleCommand(ByVal line As String)
            ' A line with no words makes words(0) throw IndexOutOfRange here, before any handler
            ' runs.
            Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(words(0), words.Skip(1).ToArray()))
        End Sub

        Public Sub RaisePerFrameDrawing()
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs())
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys

        Public Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Property Command As String
        Public ReadOnly Property Parameter As ParameterCollection

        Public Sub New(ByVal command As String, ByVal parameters() As String)
            Me.Command = command
            Parameter = New ParameterCollection(parameters)
        End Sub

        Public ReadOnly Property ParameterCount As Integer
            Get
                Return Parameter.Count
            End Get
        End Property
    End Class

    Public Class ParameterCollection
        Private ReadOnly items() As String

        Friend Sub New(ByVal items() As String)
            Me.items = items
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Length
            End Get
        End Property
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Property Graphics As New Graphics()
    End Class

    ''' <summary>An INI file: [category] lines, then name=value lines.</summary>
    Public Class ScriptSettings
        Private ReadOnly file As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal file As String)
            Me.file = file
            ' Opened rather than tested with File.Exists: with MONO_IOMAP only opening finds a
            ' file that was saved into Scripts/ for scripts/.
            Dim lines() As String
            Try
                ' The file is read once, when Settings is first used; a missing file leaves every
                ' value at its default.
                lines = IO.File.ReadAllLines(file)
            Catch ex As IOException
                Return
            End Try
            Dim category As String = ""
            For Each line As String In lines
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), category, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, Optional ByVal defaultValue As String = "") As String
            Dim section As Dictionary(Of String, String) = Nothing
            If values.TryGetValue(category, section) AndAlso section.ContainsKey(name) Then Return section(name)
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As System.Object)
            ' Keys that come before any [category] line go into the "" category, and a repeated
            ' key keeps its last value.
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = value.ToString()
        End Sub

        Public Sub Save()
            Dim text As New Text.StringBuilder()
            For Each category In values
                text.AppendLine("[" & category.Key & "]")
                For Each pair In category.Value
                    text.AppendLine(pair.Key & "=" & pair.Value)
                Next
            Next
            ' Save rewrites the whole file from the loaded values, so lines other than [category]
            ' and name=value are not written back.
            IO.File.WriteAllText(file, text.ToString())
            Game.Log("settings saved to " & file)
        End Sub
    End Class

End Namespace
