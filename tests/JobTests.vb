Imports System.Drawing
Imports System.IO
Imports AWWin7
Imports Xunit

''' <summary>
''' Each job end to end: the built AWWin7.exe runs under Mono as a user would start it, against the
''' stand-in for Windows in stubs/ and a desktop state file of the test's own, which is read after.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Seven keys with distinct values, so AssertColoursSeeded can tell which one a run changed;
    ''' only Color1 is ever expected to differ.
    ''' </summary>
    Private Const SeededColours As String = "Color1=11" & vbLf & "Color2=12" & vbLf & "Intensity=13" & vbLf & "Unknown1=14" & vbLf & "Unknown2=15" & vbLf & "Unknown3=16" & vbLf & "Opaque=17" & vbLf

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random folder, which
    ''' Dispose deletes with its contents.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly statePath As String = Path.Combine(folder, "desktop.state")
    Private ReadOnly picture As String = Path.Combine(folder, "picture.jpg")

    Public Sub New()
        Directory.CreateDirectory(folder)
        File.WriteAllText(picture, "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Seeds the state, runs the program with the arguments and gives the state's keys after.
    ''' </summary>
    Private Function Run(ByVal state As String, ByVal ParamArray args() As String) As Dictionary(Of String, String)
        Dim exe As String = GetType(RGBHSL).Assembly.Location
        Dim start As New ProcessStartInfo("mono", """" & exe & """ """ & String.Join(""" """, args) & """")
        ' This must be False for the EnvironmentVariables below to reach the child process.
        start.UseShellExecute = False
        ' This is four levels up from the test output folder, so shared libraries in stubs/ are
        ' found first.
        start.EnvironmentVariables("LD_LIBRARY_PATH") = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
        start.EnvironmentVariables("STUB_DESKTOP") = statePath
        ' The state file is rewritten before each start, so a second Run in one test begins from
        ' the given state, not the last run's.
        File.WriteAllText(statePath, state)

        Using program As Process = Process.Start(start)
            Assert.True(program.WaitForExit(60000), "AWWin7.exe did not end")
        End Using
        ' Each line is split on its first '=' only; a line without '=' or a repeated key makes
        ' this throw.
        Return File.ReadAllLines(statePath).Select(Function(line) line.Split({"="c}, 2)).ToDictionary(Function(pair) pair(0), Function(pair) pair(1))
    End Function

    Private Shared Sub AssertColoursSeeded(ByVal state As Dictionary(Of String, String), ByVal color1 As String)
        Assert.Equal({color1, "12", "13", "14", "15", "16", "17"}, {state("Color1"), state("Color2"), state("Intensity"), state("Unknown1"), state("Unknown2"), state("Unknown3"), state("Opaque")})
    End Sub

    <Fact>
    Public Sub WallpaperIsSetToAnExistingPicture()
        ' The arguments are the picture path, a True/False flag, then four numbers; with False the
        ' colour keys stay as seeded.
        Dim state = Run(SeededColours, picture, "False", "1", "1", "1", "1")
        Assert.Equal(picture, state("Wallpaper"))
        AssertColoursSeeded(state, "11")

        ' A missing picture leaves no Wallpaper key, and the colours stay untouched even with the
        ' flag True.
        state = Run(SeededColours, Path.Combine(folder, "missing.jpg"), "True", "200", "100", "50", "75")
        Assert.False(state.ContainsKey("Wallpaper"))
        AssertColoursSeeded(state, "11")
    End Sub

    <Fact>
    Public Sub GlassColourIsTintedWhenCompositionIsOn()
        Dim state = Run(SeededColours, picture, "True", "200", "100", "50", "75")
        ' ToArgb gives a signed Integer, negative for alpha 255, which becomes its decimal text to
        ' match the state file; the last argument, 75, enters as saturation 0.75.
        AssertColoursSeeded(state, RGBHSL.SetSaturation(Color.FromArgb(255, 200, 100, 50), 0.75).ToArgb())

        state = Run(SeededColours, picture, "True", "1", "1", "1", "1")
        AssertColoursSeeded(state, RGBHSL.SetSaturation(Color.FromArgb(255, 150, 150, 150), 0.75).ToArgb())

        ' With Composition=0 in the state, the colour stays as seeded while the wallpaper is still
        ' set.
        state = Run("Composition=0" & vbLf & SeededColours, picture, "True", "200", "100", "50", "75")
        Assert.Equal(picture, state("Wallpaper"))
        AssertColoursSeeded(state, "11")
    End Sub

End Class
