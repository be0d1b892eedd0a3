' Each test starts a built program under Mono in a folder of its own, with UPV_READINGS naming the
' readings the UPx stand-in answers, and reads the files and the analyzer commands it leaves behind.
Public Class CalibrationTests
    Implements IDisposable
    Const DecoderProgram As String = "DecoderCal.exe"
    Const EncoderProgram As String = "SELDANORGPP1CommonEncoderCal.exe"
    ' The programs' Windows paths are plain file names in the working folder here.
    Const DecoderFile As String = "D:\UPV\DecoderCalibration.txt"
    Const DecoderLog As String = "D:\UPV\DecoderCalError.log"
    Const EncoderFile As String = "D:\UPV\EncoderCalibration.txt"
    Const MobileFile As String = "D:\UPV\MobileDLCalibration.txt"
    Const EncoderLog As String = "D:\UPV\EncoderCalError.log"

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cal-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Shared Function Lines(ByVal Query As String, ByVal ParamArray Values() As Double) As IEnumerable(Of String)
        Return Values.Select(Function(Value) Query & " " & Value.ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Runs the program on these readings and returns what it told the analyzer.</summary>
    Private Function Run(ByVal Program As String, ByVal Readings As IEnumerable(Of String)) As String
        File.WriteAllLines(Path.Combine(Folder, "readings.txt"), Readings)
        Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Program) & """") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Start.EnvironmentVariables("UPV_READINGS") = Path.Combine(Folder, "readings.txt")
        ' A locale with a decimal comma: the files and commands must still carry a decimal point.
        Start.EnvironmentVariables("LANG") = "de_DE.UTF-8"
        Using Runner As Process = Process.Start(Start)
            Dim Output = Runner.StandardOutput.ReadToEndAsync()
            If Not Runner.WaitForExit(60000) Then Runner.Kill()
            Assert.True(Runner.HasExited AndAlso Runner.ExitCode = 0, Program & " did not end by itself")
            Return Output.Result
        End Using
    End Function

    Private Function Calibration(ByVal Name As String, ByVal Header As String) As Double
        Dim Content = File.ReadAllLines(Path.Combine(Folder, Name))
        Assert.Equal(Header, Content(0))
        Return Double.Parse(Content(1), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The number a command carried, e.g. -3.3 from "> SOURce:VOLTage:REFerence -3.3 DBV".</summary>
    Private Shared Function Sent(ByVal Output As String, ByVal Command As String) As Double
        Dim Line = Output.Split({vbLf}, StringSplitOptions.None).Single(Function(Text) Text.StartsWith("> " & Command & " "))
        Return Double.Parse(Line.Split(" "c)(2), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Exists(ByVal Name As String) As Boolean
        Return File.Exists(Path.Combine(Folder, Name))
    End Function

    Private Function Log(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, Name))
    End Function

    Private Sub WriteDecoderCalibration(ByVal Level As Double)
        File.WriteAllLines(Path.Combine(Folder, DecoderFile), {"Decoder FS output level dBV", Level.ToString(Globalization.CultureInfo.InvariantCulture)})
    End Sub

    <Fact>
    Public Sub DecoderSteadyReadingsWriteTheirMean()
        ' The first two readings are equal, so the ring of ten holds the last ten readings.
        Dim Pins = {-7.0, -7.0, -7.1, -6.95, -7.05, -7.02, -6.98, -7.08, -7.01, -6.99, -7.04}
        Dim Output = Run(DecoderProgram, Lines("SENS:DATA2?", Pins))

        Assert.Equal(Pins.Skip(1).Average(), Calibration(DecoderFile, "Decoder FS output level dBV"), 9)
        Assert.Equal("", Log(DecoderLog))
        Assert.Contains("> Syst:Mem:Str1 'OK'", Output)
    End Sub

    <Fact>
    Public Sub DecoderUnsteadyReadingsAreInstable()
        Dim Pins = Enumerable.Range(0, 500).Select(Function(Index) If(Index Mod 2 = 0, -7.0, -6.0)).ToArray()
        Dim Output = Run(DecoderProgram, Lines("SENS:DATA2?", Pins))

        Assert.False(Exists(DecoderFile))
        Assert.Contains("Level instable", Log(DecoderLog))
        Assert.Contains("> Syst:Mem:Str1 'ERR'", Output)
    End Sub

    ''' <summary>A first pin of -7, ten pins and levels for the ALC loop, and the extra pin that overwrites slot 1.</summary>
    Private Shared Function EncoderReadings(ByVal LoopPins() As Double, ByVal LoopLevels() As Double) As IEnumerable(Of String)
        Return Lines("SENS:DATA2?", {-7.0}.Concat(LoopPins).ToArray()).Concat(Lines("SENS:DATA?", {-10.0}.Concat(LoopLevels).ToArray()))
    End Function

    <Fact>
    Public Sub EncoderCalibratesFromTheDecoderLevel()
        WriteDecoderCalibration(-7.5)
        ' Slot 1 and the extra pin are equal, so the pins the loop holds are the first ten.
        Dim Pins = {-7.1, -7.3, -6.9, -7.2, -7.0, -7.4, -6.8, -7.1, -7.2, -7.0, -7.3}
        Dim Levels = {-10.3, -9.6, -10.1, -9.9, -10.0, -9.8, -10.2, -9.7, -10.05, -9.95}
        Dim Output = Run(EncoderProgram, EncoderReadings(Pins, Levels))

        Dim Offset = Pins.Take(10).Average() + 7.5
        Dim Encoder = Calibration(EncoderFile, "Encoder FS input level dBV")
        Dim Mobile = Calibration(MobileFile, "Mobile FS output level dBV")
        Assert.Equal(-6 - Offset, Encoder, 9)
        Assert.Equal(-9.6 - Offset, Mobile, 9)
        Assert.Equal(Encoder + 3, Sent(Output, "SOURce:VOLTage:REFerence"), 9)
        Assert.Equal(10 ^ (Mobile / 20), Sent(Output, "SENSe:VOLTage:RANGe:VALue"), 9)
        Assert.Equal("", Log(EncoderLog))
        Assert.Contains("> Syst:Mem:Str1 'OK'", Output)
    End Sub

    <Fact>
    Public Sub EncoderWithoutDecoderCalibrationFails()
        Dim Output = Run(EncoderProgram, EncoderReadings({-7.0}, {-10.0}))

        Assert.Contains("Decoder calibration file missing", Log(EncoderLog))
        Assert.False(Exists(EncoderFile))
        Assert.False(Exists(MobileFile))
        Assert.Contains("> Syst:Mem:Str1 'ERR'", Output)
    End Sub

    <Fact>
    Public Sub EncoderAcceptsASteadyPinNearZero()
        WriteDecoderCalibration(-7.5)
        Dim Pins = {0.49, 0.51, 0.52, 0.48, 0.5, 0.51, 0.49, 0.5, 0.52, 0.48, 0.5}
        Run(EncoderProgram, EncoderReadings(Pins, {-10.0}))

        ' The extra eleventh pin overwrites slot 1.
        Dim Held = Pins.Take(10).ToArray()
        Held(1) = Pins(10)
        Assert.Equal(-6 - (Held.Average() + 7.5), Calibration(EncoderFile, "Encoder FS input level dBV"), 9)
        Assert.True(Exists(MobileFile))
    End Sub
End Class
