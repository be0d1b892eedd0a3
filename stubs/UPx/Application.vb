' Plain stand-in for the UPV audio analyzer and its remote-control library UPx. The device and its
' maker's library are not rebuilt here; this class only lets both calibration programs run.
' Every query other than SYST:ERR? answers the next value listed for it in the readings file named
' by the environment variable UPV_READINGS, one "QUERY VALUE" a line; a query's last value repeats
' once its values are used up. A query the file does not list answers 9.91E37 and queues an error.
' Each command, query and answer is written to standard output.

Public Class Application
    Private ReadOnly ErrorQueue As New Queue(Of String)
    Private ReadOnly Readings As New Dictionary(Of String, Queue(Of String))(StringComparer.OrdinalIgnoreCase)
    Private Answer As String = String.Empty

    Public Property Timeout As Integer

    Public Sub InitTCP(ByVal Host As String)
        Console.WriteLine("InitTCP " & Host)
        Dim ReadingsFile As String = Environment.GetEnvironmentVariable("UPV_READINGS")
        If String.IsNullOrEmpty(ReadingsFile) Then Return
        For Each Entry As String In File.ReadAllLines(ReadingsFile)
            Dim Line As String = Entry.Trim()
            Dim Gap As Integer = Line.LastIndexOf(" "c)
            If Gap < 0 Then Continue For
            Dim Query As String = Line.Substring(0, Gap).Trim()
            If Not Readings.ContainsKey(Query) Then Readings(Query) = New Queue(Of String)
            Readings(Query).Enqueue(Line.Substring(Gap + 1))
        Next
    End Sub

    Public Sub Write(ByVal Text As String)
        Console.WriteLine("> " & Text)
        If String.Equals(Text, "*CLS", StringComparison.OrdinalIgnoreCase) Then
            ErrorQueue.Clear()
        ElseIf String.Equals(Text, "SYST:ERR?", StringComparison.OrdinalIgnoreCase) Then
            Answer = If(ErrorQueue.Count > 0, ErrorQueue.Dequeue(), "0,""No error""")
        ElseIf Text.EndsWith("?") Then
            If Readings.ContainsKey(Text) Then
                Dim Values As Queue(Of String) = Readings(Text)
                Answer = If(Values.Count > 1, Values.Dequeue(), Values.Peek())
            Else
                Answer = "9.91E37"
                ErrorQueue.Enqueue("-113,""Undefined header;" & Text & """")
            End If
        End If
    End Sub

    Public Function Read() As String
        Read = Answer
        Answer = String.Empty
        If Read <> String.Empty Then Console.WriteLine("< " & Read)
    End Function

    Public Sub Close()
        Console.WriteLine("Close")
    End Sub
End Class

Public Class ApplicationClass
    Inherits Application
End Class
