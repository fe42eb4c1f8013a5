Imports System.IO
Imports System.Reflection
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs HeliCombat in the example host, in a temporary copy of the game folder, and collects what
''' the stand-ins print.
''' </summary>
Public MustInherit Class HostTest
    Implements IDisposable
    Protected ReadOnly host As Host
    Protected ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "helicombat-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly startFolder As String = Environment.CurrentDirectory
    Private ReadOnly output As New StringWriter()
    Private ReadOnly console As TextWriter = System.Console.Out

    Protected Sub New()
        Dim repo As String = Path.GetDirectoryName(New Uri(GetType(HostTest).Assembly.CodeBase).LocalPath)
        While Not Directory.Exists(Path.Combine(repo, "Scripts"))
            repo = Path.GetDirectoryName(repo)
        End While
        For Each dir As String In {"scripts", "Scripts"}
            For Each file As String In Directory.GetFiles(Path.Combine(repo, dir), "*", SearchOption.AllDirectories)
                Dim target As String = Path.Combine(folder, file.Substring(repo.Length + 1))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                If Not target.EndsWith("HeliCombat.ini") Then IO.File.Copy(file, target)
            Next
        Next
        Environment.CurrentDirectory = folder
        System.Console.SetOut(output)
        Game.Reset()
        Microsoft.Xna.Framework.Input.GamePad.Disconnect()
        ' The script's Shared state outlives an instance; a new host starts from a fresh one.
        DirectCast(SharedField("flaresList"), IList).Clear()
        DirectCast(SharedField("fakeTrainList"), IList).Clear()
        GetType(HeliCombat).GetField("flaresReleasedTime", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, 0.0)
        GetType(HeliCombat).GetField("bIncreaseWanted", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        host = New Host()
    End Sub

    Private Shared Function SharedField(ByVal name As String) As Object
        Return GetType(HeliCombat).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    ''' <summary>A private field of the running script, or of an object it holds.</summary>
    Protected Function Field(ByVal name As String, Optional ByVal owner As Object = Nothing) As Object
        If owner Is Nothing Then owner = host.Script
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).GetValue(owner)
    End Function

    Protected Sub SetField(ByVal name As String, ByVal value As Object)
        host.Script.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(host.Script, value)
    End Sub

    ''' <summary>Runs the host lines and returns what was printed meanwhile.</summary>
    Protected Function Run(ByVal ParamArray lines() As String) As String
        Return RunOn(host, lines)
    End Function

    ''' <summary>The same for another host, e.g. a second script instance in this game folder.</summary>
    Protected Function RunOn(ByVal other As Host, ByVal ParamArray lines() As String) As String
        output.GetStringBuilder().Clear()
        For Each line As String In lines
            other.Run(line)
        Next
        Dim text As String = output.ToString()
        Assert.True(Not text.Contains("exception in script"), text.Substring(Math.Max(0, text.IndexOf("exception in script"))))
        Return text
    End Function

    ''' <summary>The script loaded, then an annihl spawned with the player in it.</summary>
    Protected Function StartInHeli() As String
        Return Run("tick 60", "console helispawn annihl", "tick 5")
    End Function

    Protected ReadOnly Property Player As Ped
        Get
            Return Game.LocalPlayer.Character
        End Get
    End Property

    Protected Shared Function Count(ByVal text As String, ByVal part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Console.SetOut(console)
        Environment.CurrentDirectory = startFolder
        Directory.Delete(folder, True)
    End Sub
End Class
