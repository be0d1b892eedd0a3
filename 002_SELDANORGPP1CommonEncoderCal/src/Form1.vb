' Runs an encoder level calibration on a UPV audio analyzer as soon as the form loads. It connects
' to the instrument over TCP on localhost and reads a decoder reference level from a text file. It
' then measures an encoder input level and a mobile downlink level, writes both to calibration
' files, and loads a second setup using those values. Every remote step goes through UPVCommand or
' UPVQuery, which read the instrument's error queue afterwards. Problems from anywhere in the form
' are appended to the shared Errors array, which is written to a log file when the form closes.
Option Strict Off
Option Explicit On
Imports UPx
Public Class Form1

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''
    ''''Erase all variables and properties''''
    '''''''''''''''''''''''''''''''''''''''''''

    'Form Properties
    'Form Variables and Constants
    Private UPV As UPx.Application = New UPx.ApplicationClass
    ''' <summary>
    ''' Set to True by UPVCommand and UPVQuery whenever the instrument's error queue answers with
    ''' anything not starting with "0".
    ''' </summary>
    Private UPVError As Boolean = False
    Const DecoderCalPathName As String = "D:\UPV\DecoderCalibration.txt"
    Const EncoderCalPathName As String = "D:\UPV\EncoderCalibration.txt"
    Const MobileCalPathName As String = "D:\UPV\MobileDLCalibration.txt"
    Const LogPathName As String = "D:\UPV\EncoderCalError.log"
    ''' <summary>
    ''' Sentinel for "no measured value"; Form1_Load treats any encoder level at or above 1.0E+38 as
    ''' this marker.
    ''' </summary>
    Const NaN = 3.402823466385E+38
    ''' <summary>
    ''' Starts with one slot, and index 0 is never filled. Each error grows the array by one via
    ''' ReDim Preserve and writes to the new last index, so after the first error Length is 2. A
    ''' Length above 1 therefore means at least one error occurred.
    ''' </summary>
    Dim Errors(0) As String

#Region " Upx functions"

    ''' <summary>
    ''' Busy-waits for DelayTime milliseconds while pumping DoEvents, so the form keeps repainting
    ''' during the wait.
    ''' </summary>
    Private Sub Delay(ByVal DelayTime As Long)
        Dim WaitTime As Long
        WaitTime = Environment.TickCount
        Do
            Windows.Forms.Application.DoEvents()
        Loop While Environment.TickCount - WaitTime <= DelayTime
    End Sub
    ''' <summary>
    ''' Polls SYST:ERR? until a reply starts with "0" (empty error queue) or 10001 reads have been
    ''' made. On an exception it logs the failure, requests application exit and returns False.
    ''' </summary>
    Private Function InitiateUpx(ByVal Input As String) As Boolean
        Dim Reply As String = String.Empty
        Dim Counter As Integer = 0
        Dim Success As Boolean = False
        Try
            UPV.InitTCP(Input)
            UPV.Timeout = 60001

            Do
                UPV.Write("SYST:ERR?")
                Reply = UPV.Read()
                If Reply.StartsWith("0") Then Success = True 'Success: Answer shows no error
                Counter = Counter + 1
            Loop Until Success Or Counter > 10000
        Catch ex As Exception
            MessageBox.Show("Initialization of UPV remote control failed." + Chr(13) + Chr(10) + _
                            "Check whether UPV firmware is running and try again!")
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = "Initialization of UPV remote control failed."
            Windows.Forms.Application.Exit()
        End Try
        Return Success 'To show if Initialization was successful
    End Function
    Private Sub CloseUpx()
        UPV.Close()
        Delay(200)
    End Sub
    ''' <summary>
    ''' Drains the instrument's error queue by reading entries until the "0" no-error reply arrives;
    ''' there is no retry limit.
    ''' </summary>
    Private Sub ClearErrorQueue()
        Dim Answer As String
        Do
            UPV.Write("SYST:ERR?")
            Answer = UPV.Read()
        Loop Until Answer.StartsWith("0")
    End Sub
    ''' <summary>
    ''' Sends the command and immediately asks for the error queue, re-reading while the reply is
    ''' empty. A reply not starting with "0" is recorded in Errors and an application exit is
    ''' requested.
    ''' </summary>
    Private Sub UPVCommand(ByVal CommandString As String)
        Dim ErrorMessage As String
        UPV.Write(CommandString)
        UPV.Write("Syst:Err?")

        Do
            ErrorMessage = UPV.Read
        Loop While ErrorMessage = String.Empty

        If Not ErrorMessage.StartsWith("0") Then
            UPVError = True
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ErrorMessage
            Windows.Forms.Application.Exit()
        End If
    End Sub
    ''' <summary>
    ''' Waits 50 ms after sending, then re-sends the same query each time a read comes back empty.
    ''' After that it checks the error queue the same way UPVCommand does. Exceptions are shown and
    ''' rethrown, so the caller's Catch also sees them.
    ''' </summary>
    Private Function UPVQuery(ByVal QueryString As String) As String
        Dim Reply, ErrorMessage As String
        Try
            UPV.Write(QueryString)
            Delay(50)

            Do
                Reply = UPV.Read()
                If Reply = String.Empty Then
                    UPV.Write(QueryString)
                End If
            Loop While Reply = String.Empty

            UPV.Write("Syst:Err?")
            Do
                ErrorMessage = UPV.Read
            Loop While ErrorMessage = String.Empty

            If Not ErrorMessage.StartsWith("0") Then
                UPVError = True
                ReDim Preserve Errors(Errors.Length)
                Errors(Errors.Length - 1) = ErrorMessage
                Windows.Forms.Application.Exit()
            End If
            Return Reply

        Catch ex As Exception
            MessageBox.Show("UPV query error")
            Throw
        End Try
    End Function

#End Region

#Region " Encoder Cal Function"

    ''' <summary>
    ''' AValue carries the encoder input level in dBV and BValue the mobile output level, both NaN
    ''' when not measured.
    ''' </summary>
    Private Structure ValuePair
        Dim AValue, BValue As Double
    End Structure
    ''' <summary>
    ''' DecoderCalValue has no declared type, so it is an Object and the subtractions below are
    ''' late-bound under Option Strict Off. Both results are shifted by the difference between the
    ''' measured average pin voltage and this decoder reference.
    ''' </summary>
    Private Function EncoderCalibration(ByVal DecoderCalValue) As ValuePair
        Dim Counter As Integer
        Dim Voltage_DBV As Double
        Dim VoltageArray(9), Average, Max, Min, LowerLimit, MobileLevel, OutputLevelArray(9) As Double
        Dim ALCAvailable As Boolean
        Dim Answer As String
        Dim UpperLimit As Double

        'default ALC instable
        ALCAvailable = False
        Dim EncoderValue As ValuePair

        'Set Default return value
        Voltage_DBV = NaN
        MobileLevel = NaN
        Try

            UPVCommand("*CLS")
            UPVCommand("MMEMory:LOAD:STATe 'C:\Program Files\Bellefen&Prisator\CMUCal_PESQ\DecoderCal.SET'") 'Decoder Calibration

            UPVCommand("INPut:CHANnel CH1A")
            UPVCommand("Output On") 'Set output ON
            UPVCommand("INIT:CONT OFF;*WAI")
            Answer = UPVQuery("SENS:DATA2?") 'Read pin
            ' This single first reading decides whether the stabilising loop below runs at all; a
            ' value of -5 or higher goes straight to "Output level out of range".
            VoltageArray(1) = Val(Answer)
            Answer = UPVQuery("SENS:DATA?") 'Read level
            OutputLevelArray(1) = Val(Answer)

            If VoltageArray(1) < -5 Then 'Check if output level or pin makes sense
                'start while loop that catches low output VOltage (due to high ALC)
                Dim StartTime As Integer = Environment.TickCount

                Do

                    UPVCommand("SOUR:VOLT -6 DBV") 'ALC instable; level high

                    For Counter = 0 To 9 'Determine fluctuation
                        UPVCommand("INIT:CONT OFF;*WAI")
                        Answer = UPVQuery("SENS:DATA2?") 'Read pin
                        VoltageArray(Counter) = Val(Answer)
                        Answer = UPVQuery("SENS:DATA?") 'Read level
                        OutputLevelArray(Counter) = Val(Answer)
                    Next
                    ' After the For loop Counter is 10, so this makes it 11 and then 1. The extra
                    ' pin reading therefore overwrites VoltageArray(1) before the statistics are
                    ' taken.
                    Counter += 1
                    If Counter > 9 Then Counter -= 10
                    UPVCommand("INIT:CONT OFF;*WAI")
                    Answer = UPVQuery("SENS:DATA2?") 'Read pin 
                    VoltageArray(Counter) = Val(Answer)

                    'Determine average values
                    Max = -1000
                    UpperLimit = -1000
                    Min = 1000
                    LowerLimit = 1000
                    Average = 0
                    For Counter = 0 To 9
                        If VoltageArray(Counter) > Max Then
                            Max = VoltageArray(Counter)
                        End If
                        If VoltageArray(Counter) < Min Then
                            Min = VoltageArray(Counter)
                        End If
                        If OutputLevelArray(Counter) > UpperLimit Then
                            UpperLimit = OutputLevelArray(Counter)
                        End If
                        If OutputLevelArray(Counter) < LowerLimit Then
                            LowerLimit = OutputLevelArray(Counter)
                        End If
                        Average += VoltageArray(Counter)
                    Next
                    Average = Average / 10
                    ' The ALC counts as stable if the average lies strictly between -10 and -5, or
                    ' strictly between -1 and 2 with a max-min spread under 0.2. For example, ten
                    ' readings of -7 give an average of -7, so the result is True.
                    ALCAvailable = ((Average > -10) And (Average < -5)) Or ((Average > -1) And (Average < 2) And ((Max - Min) < 0.2))
                Loop Until (Environment.TickCount > StartTime + 10000) Or ALCAvailable
                UPVCommand("Output Off")

                If ALCAvailable Then
                    ' Example: Average -7 and DecoderCalValue -8 give a difference of 1.
                    ' Voltage_DBV is then -6 - 1 = -7, and MobileLevel is the highest output level
                    ' minus 1.
                    Voltage_DBV = -6 - (Average - DecoderCalValue)
                    MobileLevel = UpperLimit - (Average - DecoderCalValue)
                Else
                    Voltage_DBV = NaN
                    ' On timeout, the spread of the last sample block decides which message is
                    ' logged.
                    If Max - Min > 0.2 Then
                        ReDim Preserve Errors(Errors.Length)
                        Errors(Errors.Length - 1) = "Level instable"
                    Else
                        ReDim Preserve Errors(Errors.Length)
                        Errors(Errors.Length - 1) = "Level out of range"
                    End If
                End If
            Else
                Voltage_DBV = NaN
                ReDim Preserve Errors(Errors.Length)
                Errors(Errors.Length - 1) = "Output level out of range"
            End If

            ' The output is switched off on every path, even when it was already switched off
            ' after the loop.
            UPVCommand("Output Off")
            EncoderValue.AValue = Voltage_DBV
            EncoderValue.BValue = MobileLevel
            Return EncoderValue

        Catch ex As Exception
            ' The encoder value becomes NaN, while MobileLevel keeps whatever it held when the
            ' exception occurred.
            Voltage_DBV = NaN
            UPVCommand("Output Off")
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ex.ToString
            EncoderValue.AValue = Voltage_DBV
            EncoderValue.BValue = MobileLevel
            Return EncoderValue
        End Try

    End Function

#End Region

#Region " Calibration File functions"

    ''' <summary>
    ''' Deletes the previous log and writes each entry from index 1 as its own line. With no errors
    ''' the loop runs zero times, leaving an empty log. Exceptions are swallowed so that closing the
    ''' form never fails here.
    ''' </summary>
    Private Sub WriteErrorLog(ByVal Errors() As String)
        Dim Counter As Integer

        Try

            If System.IO.File.Exists(LogPathName) Then
                System.IO.File.Delete(LogPathName)
            End If

            FileOpen(4, LogPathName, OpenMode.Output)

            For Counter = 1 To Errors.Length - 1
                PrintLine(4, Errors(Counter))
            Next

            FileClose(4)

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Expects the exact header line followed by a numeric line read with Val, which yields 0 for
    ''' text that is not a number. If the header line is present but the second line is missing,
    ''' LineInput throws and the Catch logs a read error.
    ''' </summary>
    Private Function GetDecoderCalibration(ByVal PathName As String) As Double
        Dim Value As Double = NaN
        Dim Line As String
        Try
            If System.IO.File.Exists(PathName) Then

                FileOpen(1, PathName, OpenMode.Input)

                If Not EOF(1) Then
                    Line = LineInput(1)
                    If Line = "Decoder FS output level dBV" Then
                        Value = Val(LineInput(1))
                    Else
                        Value = NaN
                        ReDim Preserve Errors(Errors.Length)
                        Errors(Errors.Length - 1) = "Decoder calibration file damaged"
                    End If
                Else
                    Value = NaN
                    ReDim Preserve Errors(Errors.Length)
                    Errors(Errors.Length - 1) = "Decoder calibration file damaged"
                End If
                FileClose(1)
                Return Value
            Else
                ReDim Preserve Errors(Errors.Length)
                Errors(Errors.Length - 1) = "Decoder calibration file missing"
                Return NaN
            End If

        Catch ex As Exception
            FileClose(1)
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = "Error while reading decoder calibration"
            Return NaN
        End Try
    End Function

#End Region

#Region " Form Event Functions"

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim EncoderCal, DecoderCal, EncoderFSDLCal, PowerSupply As Double
        Dim EncoderValue As ValuePair
        Try

            Delay(10)
            ' Old encoder and mobile files are removed first, so a run that fails leaves no stale
            ' calibration behind.
            If System.IO.File.Exists(EncoderCalPathName) Then
                System.IO.File.Delete(EncoderCalPathName)
            End If
            If System.IO.File.Exists(MobileCalPathName) Then
                System.IO.File.Delete(MobileCalPathName)
            End If

            Label1.Text = "Connecting UPV ..."
            InitiateUpx("localhost")
            ' The instrument's memory string 1 holds a run status: RUN now, then OK or ERR at the
            ' end.
            UPVCommand("Syst:Mem:Str1 'RUN'")

            Label1.Text = "UPV Connected"
            ClearErrorQueue()

            Label1.Text = "Measuring decoder output voltage"
            DecoderCal = GetDecoderCalibration(DecoderCalPathName)

            EncoderValue = EncoderCalibration(DecoderCal)
            EncoderCal = EncoderValue.AValue
            EncoderFSDLCal = EncoderValue.BValue

            ' Converts the dBV level to volts; for example, 0 dBV gives 1 V and -6 dBV about 0.501
            ' V. It is only used inside the guarded block below.
            PowerSupply = 10 ^ (EncoderFSDLCal / 20)

            ' 1.0E+38 lies just below the NaN sentinel, so only measured encoder levels pass.
            If EncoderCal < 1.0E+38 Then
                Label1.Text = "Writing encoder calibration"
                FileOpen(4, EncoderCalPathName, OpenMode.Output)
                PrintLine(4, "Encoder FS input level dBV")
                PrintLine(4, EncoderCal.ToString(Globalization.CultureInfo.InvariantCulture))
                FileClose(4)

                Label1.Text = "Writing encoder calibration"
                FileOpen(3, MobileCalPathName, OpenMode.Output)
                PrintLine(3, "Mobile FS output level dBV")
                PrintLine(3, EncoderFSDLCal.ToString(Globalization.CultureInfo.InvariantCulture))
                FileClose(3)

                Label1.Text = "Done"

                'Änderung der Output level von 3dB's
                UPVCommand("MMEMory:LOAD:STATe 'C:\Program Files\Bellefen&Prisator\CMUCal_PESQ\DL_PESQ.SET'")
                ' The reference is the measured encoder level plus 3 dB, so -7 becomes -4 DBV.
                ' Invariant culture keeps the decimal point as a period.
                UPVCommand("SOURce:VOLTage:REFerence " + (EncoderCal + 3).ToString(Globalization.CultureInfo.InvariantCulture) + " DBV")

                UPVCommand("SENSe:VOLTage:RANGe:VALue " + PowerSupply.ToString(Globalization.CultureInfo.InvariantCulture) + " V")

            End If

            ' Any entry beyond the unused slot 0 marks the run as failed.
            If Errors.Length > 1 Then
                UPVCommand("Syst:Mem:Str1 'ERR'")
            Else
                UPVCommand("Syst:Mem:Str1 'OK'")
            End If
            UPVCommand("OUTPUT ON")

            ' Closing the form raises Closing, which writes the error log.
            Me.Close()

        Catch ex As Exception
            ' Releases file number 4 in case the exception struck while the encoder calibration
            ' file was open.
            FileClose(4)
            ReDim Preserve Errors(Errors.Length)
            Errors(Errors.Length - 1) = ex.ToString
            ' The status writes are wrapped in their own Try so that a lost connection still lets
            ' the form close and write the log.
            Try
                UPVCommand("Syst:Mem:Str1 'Error'")
                UPVCommand("Syst:Mem:Str1 'ERR'")
            Catch
            End Try

            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The log is rewritten on every close, whether the run succeeded or not.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        WriteErrorLog(Errors)
    End Sub

#End Region

End Class
