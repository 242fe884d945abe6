Imports System.Globalization
Imports MyFITS

''' <summary>Runs ZentatiaPP32.exe and ZentatiaPP32AllSky.exe as the program does, with the PinPoint stand-in.</summary>
Public Class SolverProgramTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own empty folder.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pp32-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>Runs the program with the arguments and returns the one line of PinPoint32result.txt.</summary>
    Private Function Run(program As String, ParamArray arguments As String()) As String
        ' The programs run under mono. Arguments are joined with spaces and not quoted, so none
        ' may contain a space.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) & """ " & String.Join(" ", arguments)) With {.UseShellExecute = False}
        ' HOME points at Folder, and the programs write PinPoint32result.txt and the Memory folder
        ' there, which Run and the tests read back.
        start.EnvironmentVariables("HOME") = Folder
        ' MONO_IOMAP=all lets Mono ignore case and backslash differences in paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The process must exit before its result file is read.
        Process.Start(start).WaitForExit()
        Return File.ReadAllText(Path.Combine(Folder, "PinPoint32result.txt")).Trim()
    End Function

    ''' <summary>A 100 x 80 field with three Gaussian stars, as 16-bit camera data.</summary>
    Private Function StarField(Optional keys As String() = Nothing) As String
        Dim file As String = Path.Combine(Folder, "field.fit")
        Dim image(99, 79) As Double
        Dim stars = {New Double() {30, 25, 3000}, New Double() {60, 40, 2000}, New Double() {75, 55, 1500}}
        For x As Integer = 0 To 99
            For y As Integer = 0 To 79
                ' Each star is a Gaussian with 2σ² = 4.5, so σ = 1.5 px. It adds a peak of 3000,
                ' 2000 or 1500 above a background of 100.
                image(x, y) = 100 + stars.Sum(Function(s) s(2) * Math.Exp(-((x - s(0)) ^ 2 + (y - s(1)) ^ 2) / 4.5))
            Next
        Next
        Dim fits As New FITSImage(file, True)
        fits.SetImage(image)
        ' With no keys the upper bound is -1, so the loop is skipped.
        For i As Integer = 0 To If(keys Is Nothing, -1, keys.Length - 1) Step 2
            fits.Header.SetKey(keys(i), keys(i + 1))
        Next
        ' The pixel values stay under 3100, so they fit 16-bit unsigned data.
        fits.WriteImage(file, TypeCode.UInt16, False)
        Return file
    End Function

    Private Function Solve(program As String, fits As String, ra As String, dec As String) As String
        ' The arguments are positional, and the tests vary only the program, the file and the
        ' position.
        Return Run(program, "Solve", fits, Path.Combine(Folder, "out"), ra, dec, Path.Combine(Folder, "UCAC4"), "1.5", "10", "500", "3", "20", "False")
    End Function

    <Fact>
    Public Sub ConnectReportsTheEngineVersion()
        Assert.Equal("Connected Stand-in 1.0", Run("ZentatiaPP32.exe", "Connect", StarField()))
    End Sub

    <Fact>
    Public Sub SolveWithAPositionWritesTheWcsAndTheExtractedStars()
        Assert.Equal("Solved", Solve("ZentatiaPP32.exe", StarField(), "5.5", "-20"))
        Dim wcs = File.ReadAllLines(Path.Combine(Folder, "out", "field.wcs"))
        Assert.Equal(12, wcs.Length)
        Assert.Equal("PinPoint 32-bit", wcs(0))
        Assert.Equal(82.5, Double.Parse(wcs(7), CultureInfo.InvariantCulture), 9)
        Assert.Equal(-20, Double.Parse(wcs(8), CultureInfo.InvariantCulture), 9)
        Dim stars = File.ReadAllLines(Path.Combine(Folder, "Memory", "field.exs")).Select(Function(l) l.Split(" "c)).ToArray()
        ' The coordinates are sorted because the order in which stars are extracted is not fixed.
        Assert.Equal({"30 25", "60 40", "75 55"}, stars.Select(Function(s) s(0) & " " & s(1)).OrderBy(Function(s) s))
        Assert.All(stars, Sub(s) Assert.InRange(Double.Parse(s(7), CultureInfo.InvariantCulture), 2.0, 5.0))
    End Sub

    <Fact>
    Public Sub SolveWithoutAPositionOrWcsFails()
        ' Passing -999 for both coordinates means no position, and the file carries no WCS, so
        ' nothing can be solved and no .wcs file is written.
        Assert.Equal("Solve operation failed", Solve("ZentatiaPP32.exe", StarField(), "-999", "-999"))
        Assert.False(File.Exists(Path.Combine(Folder, "out", "field.wcs")))
    End Sub

    <Fact>
    Public Sub AllSkySolvesAFileThatCarriesAWcs()
        Dim fits = StarField({"CRPIX1", "50.5", "CRPIX2", "40.5", "CRVAL1", "120.25", "CRVAL2", "45.5", "CD1_1", "-0.0004", "CD1_2", "0", "CD2_1", "0", "CD2_2", "0.0004"})
        Assert.Equal("Solved", Solve("ZentatiaPP32AllSky.exe", fits, "-999", "-999"))
        Dim wcs = File.ReadAllLines(Path.Combine(Folder, "out", "field.wcs"))
        Assert.Equal("120.25", wcs(7))
        Assert.Equal(3, File.ReadAllLines(Path.Combine(Folder, "Memory", "field.exs")).Length)
        ' The same field without header keys fails, so the all-sky program needs the file's WCS
        ' when no position is given.
        Assert.Equal("Solve operation failed", Solve("ZentatiaPP32AllSky.exe", StarField(), "-999", "-999"))
    End Sub
End Class
