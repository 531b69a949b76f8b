' Stand-in for the universal counter (a device, not to be had here). It sits on the bus of the
' VISA stand-in (visa32.vb) and answers the SCPI commands that the program sends, measuring the
' rise or fall time of the signal on channel 1 that its settings describe:
'   COUNTER_ADDRESS  its address (default GPIB0::3::INSTR)
'   COUNTER_MODEL    the model that *IDN? names (default 53131A)
'   COUNTER_PEAK     the signal's peak in volts, from 0 V (default 5)
'   COUNTER_RISE     the time the rising edge takes from 0 to 100 % in seconds (default 1E-07)
'   COUNTER_FALL     the time the falling edge takes from 100 to 0 % in seconds (default 2E-07)

Public Class Counter

    ' One counter per process; it keeps its state from one session to the next.
    Public Shared ReadOnly Instance As New Counter()

    Private ReadOnly output As New Queue(Of String)
    Private ReadOnly errors As New Queue(Of String)
    Private eventStatus As Integer
    Private fallTime As Boolean
    ' Start (0) and stop (1) levels: a percent of peak with auto on, else volts.
    Private ReadOnly autoLevel() As Boolean = {True, True}
    Private ReadOnly relativeLevel() As Double = {50, 50}
    Private ReadOnly absoluteLevel() As Double = {0, 0}
    Private measured As Boolean
    Private lastTime As Double

    Public ReadOnly Property Address() As String
        Get
            Return Setting("COUNTER_ADDRESS", "GPIB0::3::INSTR")
        End Get
    End Property

    Private Shared Function Setting(ByVal name As String, ByVal defaultValue As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Return value
    End Function

    ' Takes the commands, each ending in a line feed.
    Public Sub Write(ByVal text As String)
        For Each command As String In text.Split(Chr(10))
            If command.Trim() <> "" Then Execute(command.Trim())
        Next
    End Sub

    ' The next reply in the output queue, or Nothing.
    Public Function Read() As String
        If output.Count = 0 Then Return Nothing
        Return output.Dequeue()
    End Function

    ' Device clear: drops the replies not yet read.
    Public Sub Clear()
        output.Clear()
    End Sub

    Private Sub Reply(ByVal text As String)
        output.Enqueue(text & Chr(10))
    End Sub

    Private Sub Execute(ByVal command As String)
        Dim header As String = UCase(command.Split(" "c)(0))
        Dim argument As String = UCase(Mid(command, header.Length + 1).Trim())
        Select Case header
            Case "*IDN?"
                Reply("STANDIN," & Setting("COUNTER_MODEL", "53131A") & ",0,1.0")
            Case "*RST", "*SRE", "*ESE", "STATUS:PRESET", "INPUT1:COUPLING", "INPUT2:COUPLING"
            Case "*CLS"
                eventStatus = 0
                errors.Clear()
            Case "*OPC"
                If measured Then eventStatus = eventStatus Or 1
            Case "*OPC?"
                Reply("1")
            Case "*ESR?"
                Reply(CStr(eventStatus))
                eventStatus = 0
            Case "FETCH?"
                Reply(lastTime.ToString("+0.000000E+00;-0.000000E+00", Globalization.CultureInfo.InvariantCulture))
            Case "SYSTEM:ERROR?"
                If errors.Count = 0 Then Reply("+0,""No error""") Else Reply(errors.Dequeue())
            Case "INITIATE"
                Initiate()
            Case "SENSE:FUNCTION:ON"
                If argument = "':XNONE:RISE:TIME 1'" Then
                    fallTime = False
                ElseIf argument = "':XNONE:FALL:TIME 1'" Then
                    fallTime = True
                Else
                    errors.Enqueue("-113,""Undefined header""")
                End If
            Case "SENSE:EVENT1:LEVEL:ABSOLUTE:AUTO", "SENSE:EVENT2:LEVEL:ABSOLUTE:AUTO"
                autoLevel(EventOf(header)) = (argument = "ON" Or argument = "1")
            Case "SENSE:EVENT1:LEVEL:RELATIVE", "SENSE:EVENT2:LEVEL:RELATIVE"
                relativeLevel(EventOf(header)) = Val(argument)
            Case "SENSE:EVENT1:LEVEL:ABSOLUTE", "SENSE:EVENT2:LEVEL:ABSOLUTE"
                absoluteLevel(EventOf(header)) = Val(argument)
            Case Else
                errors.Enqueue("-113,""Undefined header""")
        End Select
    End Sub

    ' 0 for EVENt1 (start), 1 for EVENt2 (stop).
    Private Shared Function EventOf(ByVal header As String) As Integer
        Return CInt(header.Substring("SENSE:EVENT".Length, 1)) - 1
    End Function

    ' Measures the selected edge from the start level to the stop level. A level outside the
    ' signal's swing is never crossed, so the measurement does not complete.
    Private Sub Initiate()
        Dim peak As Double = Val(Setting("COUNTER_PEAK", "5"))
        Dim edgeTime As Double = Val(If(fallTime, Setting("COUNTER_FALL", "2E-07"), Setting("COUNTER_RISE", "1E-07")))
        Dim levels(1) As Double
        For n As Integer = 0 To 1
            levels(n) = If(autoLevel(n), relativeLevel(n) / 100 * peak, absoluteLevel(n))
        Next
        measured = levels(0) >= 0 And levels(0) <= peak And levels(1) >= 0 And levels(1) <= peak
        If measured Then lastTime = Math.Abs(levels(1) - levels(0)) / peak * edgeTime
    End Sub

End Class
