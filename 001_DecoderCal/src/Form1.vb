' Runs one unattended decoder calibration when the form loads and then closes the form. It
' connects to the instrument, loads a stored setup and samples a level until ten readings settle,
' then writes their mean to the result file. Every instrument call goes through UPVCommand or
' UPVQuery, which follow each command with an error query. Failures are appended to the shared
' Errors array, which the Closing handler writes to the log file. A status string ('RUN', 'ERR' or
' 'OK') is set on the instrument so the caller can see the outcome.
Imports System.IO

Public Class Form1

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für Windows Form Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu

    End Sub

    Private UPV As UPx.Application = New UPx.Application()
    Private UPVError As Boolean = False

    Const PathName As String = "D:\UPV\DecoderCalibration.txt"
    Const LogPathName As String = "D:\UPV\DecoderCalError.log"
    ''' <summary>
    ''' Sentinel for "no result"; Form1_Load treats any result of 1.0E+38 or more as this value and
    ''' writes no result file.
    ''' </summary>
    Const NaN As Double = 3.402823466385E+38
    ''' <summary>
    ''' Slot 0 is an empty placeholder, so Errors.Length &gt; 1 means at least one error was
    ''' recorded, and WriteErrorLog starts at index 1.
    ''' </summary>
    Dim Errors(0) As String

    ''' <summary>
    ''' Busy-waits for DelayTime milliseconds of TickCount while pumping messages, so the form stays
    ''' responsive.
    ''' </summary>
    Private Sub Delay(ByVal DelayTime As Long)

        Dim Time As Long

        Time = Environment.TickCount
        Do
            Application.DoEvents()
        Loop While Environment.TickCount - Time <= DelayTime
    End Sub

    ''' <summary>
    ''' Sets up the TCP link, then polls the error queue until a reply starts with "0" (no error),
    ''' giving up after 10001 polls.
    ''' </summary>
    Private Function InitiateUpx(ByVal Input As String) As Boolean
        Dim ConnectionEstablished As Boolean = False  'in case initiation of communication is successful set to true
        Dim Counter As Integer = 0
        Dim ErrorString As String

        Try
            UPV.InitTCP(Input)  'initiate 
            UPV.Timeout = 60001            'initilaize time out of UPV remote control ports 
            Do
                UPV.Write("SYST:ERR?")                'request error from UPV remote control library 
                ErrorString = UPV.Read()
                If ErrorString.StartsWith("0") Then
                    ConnectionEstablished = True
                End If
                Counter = Counter + 1
            Loop Until ConnectionEstablished = True Or Counter > 10000
        Catch ex As Exception
            ' Chr(13) + Chr(10) puts the hint on its own line.
            MessageBox.Show("Initialization of UPV remote control failed." + Chr(13) + Chr(10) + "Check whether UPV firmware is running and try again!")
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ("Initialization of UPV remote control failed.")
            Application.Exit()
        End Try

        Return ConnectionEstablished
    End Function

    Private Sub CloseUpx()
        UPV.Close()
        Delay(200)

    End Sub

    ''' <summary>
    ''' Reads error entries until the "0" reply shows the queue is empty, so old errors are not
    ''' blamed on the next command.
    ''' </summary>
    Private Sub ClearErrorQueue()
        Dim ErrorString As String

        Do
           UPV.Write("SYST:ERR?")
           ErrorString = UPV.Read
        Loop Until ErrorString.StartsWith("0")
    End Sub

    ''' <summary>
    ''' Each command is followed by an error query, and an empty read is retried until the reply
    ''' arrives. A non-zero code is recorded, sets UPVError and ends the application.
    ''' </summary>
    Private Sub UPVCommand(ByVal CommandString As String)
        Dim ErrorString As String

        UPV.Write(CommandString)
        UPV.Write("Syst:Err?")
        Do
            ErrorString = UPV.Read
        Loop Until ErrorString <> String.Empty
        If Not ErrorString.StartsWith("0") Then
            UPVError = True
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ErrorString
            Application.Exit()
        End If

    End Sub

    ''' <summary>
    ''' An empty read means no answer yet, so the query is sent again before reading. The
    ''' instrument's error queue is then checked as in UPVCommand.
    ''' </summary>
    Private Function UPVQuery(ByVal QueryString As String) As String
        Dim ReadString As String
        Dim ErrorString As String
        Dim Result As String

        Try
            UPV.Write(QueryString)
            Delay(50)
            Do
                ReadString = UPV.Read
                If ReadString = String.Empty Then
                    UPV.Write(QueryString)
                End If
            Loop Until ReadString <> String.Empty
            UPV.Write("Syst:Err?")
            Do
                ErrorString = UPV.Read
            Loop Until ErrorString <> String.Empty
            If Not ErrorString.StartsWith("0") Then
                UPVError = True
                ReDim Preserve Errors(Errors.Length)
                Errors(Errors.Length - 1) = ErrorString
                Application.Exit()
            End If
            Result = ReadString
        Catch ex As Exception
            MessageBox.Show("UPV query error")
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the mean of the last ten readings once they are steady, or NaN after about 10 s
    ''' without steady readings.
    ''' </summary>
    Private Function DecoderCalibration() As Double
        Dim SteadyState As Boolean = False
        Dim Mean As Double
        Dim MinValue As Double
        Dim MaxLevel As Double
        Dim Level(9) As Double
        Dim Count As Integer
        Dim Measurements As Integer
        Dim AnwString As String
        Dim StartTime As Integer
        Dim Result As Double = NaN

        Try
            UPVCommand("*CLS")
            UPVCommand("MMEMory:LOAD:STATe 'C:\Program Files\Bellefen&Prisator\CMUCal_PESQ\DecoderCal.SET'")
            StartTime = Environment.TickCount
            ' Fills the ring buffer first, so the mean and spread are taken over ten real
            ' readings.
            For Count = 0 To 9
                UPVCommand("INIT:CONT OFF;*WAI")
                AnwString = UPVQuery("SENS:DATA2?")
                Level(Count) = Val(AnwString)                                      'read value from UPV (nyquist LF level)
            Next
            Do
                ' After the fill loop Count is 10, so the first pass writes slot 1 (11 - 10).
                ' Later passes go 2…9, then 0, always replacing the oldest reading.
                Count = Count + 1
                If Count > 9 Then Count = Count - 10
                UPVCommand("INIT:CONT OFF;*WAI")
                AnwString = UPVQuery("SENS:DATA2?")
                Level(Count) = Val(AnwString)                                      'read value from UPV (nyquist LF level)
                ' The start values are outside the accepted mean range, so the first reading
                ' replaces them.
                MaxLevel = -1000
                MinValue = 1000
                Mean = 0
                For Measurements = 0 To 9
                    If Level(Measurements) > MaxLevel Then MaxLevel = Level(Measurements)   'determme highest and lowest proof formant value
                    If Level(Measurements) < MinValue Then MinValue = Level(Measurements)   'find highest and lowest value
                    Mean = Mean + Level(Measurements)                             'calculate mean of proof formant level values
                Next
                Mean = Mean / 10
                ' Steady means the mean is within -60…200 and the spread is under 0.2. Example:
                ' readings from -20.05 to -19.90 give a spread of 0.15, so they count as steady.
                SteadyState = Mean > -60 And Mean < 200 And MaxLevel - MinValue < 0.2     'test whether mean value is steady state
            Loop Until Environment.TickCount > StartTime + 10000 Or SteadyState = True
            If SteadyState = True And Not UPVError Then
                Result = Mean
            Else
                Result = NaN                                                                   'in case of no steady state condition ouput voltage level = nan
                ' The reason is chosen from the last buffer: a spread over 0.2 is reported as
                ' instability, anything else as a level problem.
                If MaxLevel - MinValue > 0.2 Then
                    ReDim Preserve Errors(Errors.Length)
                    Errors(Errors.Length - 1) = "Level instable"
                Else
                    ReDim Preserve Errors(Errors.Length)
                    Errors(Errors.Length - 1) = "Level too small"
                End If
            End If
            DecoderCalibration = Result

        Catch ex As Exception
            DecoderCalibration = NaN
            UPVCommand("Output Off")
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Replaces any old log with one line per recorded error. With no errors recorded, an empty
    ''' file is created. File errors are ignored.
    ''' </summary>
    Private Sub WriteErrorLog(ByVal Errors() As String)
        Dim Index As Integer

        Try

            If File.Exists(LogPathName) Then
                File.Delete(LogPathName)
            End If
            FileOpen(4, LogPathName, OpenMode.Output)
            For Index = 1 To Errors.Length - 1
                PrintLine(4, Errors(Index))
            Next
            FileClose(4)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in order: connect, set status 'RUN', clear errors, measure, write the result, then
    ''' set status 'ERR' or 'OK'.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Result As Double
        Try
            Delay(10)
            ' The old result is deleted before measuring, so a failed run leaves no result file.
            If File.Exists(PathName) Then
                File.Delete(PathName)
            End If
            Label1.Text = "Connecting UPV ..."
            InitiateUpx("localhost")
            UPVCommand("Syst:Mem:Str1 'RUN'")
            Label1.Text = "UPV Connected"
            ClearErrorQueue()

            If File.Exists(PathName) Then
                File.Delete(PathName)
            End If
            Label1.Text = "Measuring decoder output voltage"
            Result = DecoderCalibration()
            If Result < 1.0E+38 Then
                Label1.Text = "Writing result"
                FileOpen(4, PathName, OpenMode.Output)
                PrintLine(4, "Decoder FS output level dBV")
                PrintLine(4, Result.ToString(Globalization.CultureInfo.InvariantCulture))
                FileClose(4)
                Label1.Text = "Done"
            End If
            If Errors.Length > 1 Then
                UPVCommand("Syst:Mem:Str1 'ERR'")
            Else
                UPVCommand("Syst:Mem:Str1 'OK'")
            End If
            Me.Close()

        Catch ex As Exception
            ' Releases file number 4 in case the exception came while the result file was open.
            FileClose(4)
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ex.ToString
            ' The status write is guarded because the link itself may be what failed.
            Try
                UPVCommand("Syst:Mem:Str1 'ERR'")
            Catch
            End Try
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Logging runs on close, so errors from every exit path through Me.Close are written.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        WriteErrorLog(Errors)
    End Sub
End Class
