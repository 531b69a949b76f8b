Imports System.Environment

' VISA example for 53130 / 53131 / 53132A / 53132C Counters

Public Class VISAExample

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Windows Forms requires a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        System.Windows.Forms.Application.Run(New VISAExample)
    End Sub

    ' In component area since it is accessed from all
    ' routines and functions of the program
    Dim videfaultRM As Int64
    ' In component area since it is accessed from all
    ' routines and functions of the program
    Dim vi As Int64
    Dim errorStatus As Int64

    ''' <summary>
    ''' Only OpenPort sets this to True. RunProgram opens the port on first use.
    ''' </summary>
    Dim connected As Boolean = False
    Dim ReturnedData As String


    Private Sub VISAExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        List1.Items.Add("Connect a 1kHz, 5V peak signal to Ch 1;")
        List1.Items.Add("then click on 'Make Measurements' button.")

    End Sub

    ' Run sequence of commands that defines measurement and reads measured data
    Private Sub RunProgram()

        Try
            ' Send Initial commands to instrument

            If connected = False Then OpenPort()

            ' Check connection by asking the instrument to identify itself. If the
            ' returned string contains the correct instrument ID, then list
            ' pertinent instrument information.
            SendCmd("*IDN?")
            ReturnedData = GetData()
            ' InStr returns a position, so any nonzero result counts as a match. Only replies
            ' containing 53131A or 53132A are accepted.
            If InStr(ReturnedData, "53131A") Or InStr(ReturnedData, "53132A") Then
                List1.Items.Clear()
                List1.Items.Add("Instrument ID is:")
                List1.Items.Add(ReturnedData)
            Else
                MsgBox("Incorrect GPIB address selected; use the correct address!")
                ' Both sessions are closed and connected is reset, so the next click opens the
                ' port again.
                errorStatus = viClose(vi)
                errorStatus = viClose(videfaultRM)
                connected = False
                Return
            End If

            ' Normal initialization
            SendCmd("*RST")
            SendCmd("*CLS")
            ' With service requests and standard events disabled, the *OPC completion only sets
            ' the status bit that is polled and raises no SRQ.
            SendCmd("*SRE 0")
            SendCmd("*ESE 0")
            SendCmd("STATus:PRESet")
            List1.Items.Add("")
            List1.Items.Add("Making measurements; please wait!")
            ' Measurements block the UI thread, so the list is repainted now to show the wait
            ' message before they start.
            List1.Refresh()

            ' Configure measurement and read results using Rise Time and Fall Time
            ' functions.
            ' The 0% times and the 100% times are not explicity entered; they are
            ' automatically determined by the counter.
            ' Rise time from 5% to 85% of peak.
            RiseTimePercent()
            ' Each step is followed by an error-queue check, so an error is reported with the name
            ' of the step that caused it.
            Check_Error("RiseTimePercent")

            ' Fall time from 85% to 5% of peak.
            FallTimePercent()
            Check_Error("FallTimePercent")

            ' Now measure rise and fall times using level settings.
            ' Note that since the levels are not automatically set they must
            ' be explicitly set for the measurements to make sense. This is especially
            ' true for the rise time, where the stop level needs to be explicitly
            ' set; since it not set by default, any setting left over from previous
            ' measurements still applies and must be reset.
            ' Also note that the clocks are used as channel references for rise and
            ' fall time measurements except where already set to manual reference (VOLTage).
            List1.Items.Add("")
            ' Rise time
            RiseTimeLevel()
            Check_Error("RiseTimeLevel")
            ' Fall time
            FallTimeLevel()
            Check_Error("FallTimeLevel")
            List1.Items.Add("")
            List1.Items.Add("DONE!")
            EndProg.Focus()

        Catch ex As Exception
            MsgBox(ex.ToString())
            ' Every handler ends the whole process here. End_Prog also ends it, after closing the
            ' sessions.
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Rise time from 5% to 85% of peak.
    Private Sub RiseTimePercent()

        Try

            ' Put counter in known state making sure not to cause spurious SRQs.
            SendCmd("INPut1:COUPling DC")
            SendCmd("INPut2:COUPling DC")

            ' Set up measurement according to following parameters:
            '   Channel 1 is tied to channel 2 of the of counter
            '   Channel for reference for percent and level times is clock
            '   Rise time is 5% to 85% of peak
            '   There are no thresholds (absolute levels)
            '   Channel reference is a clock
            '   There are no levels (absolute levels)
            SendCmd("SENSe:FUNCtion:ON ':XNONe:RISE:TIME 1'")
            ' Auto level must be on for the relative percent levels below to take effect. EVENt1
            ' is the start level and EVENt2 is the stop level.
            SendCmd("SENSe:EVENt1:LEVel:ABSolute:AUTO ON")
            SendCmd("SENSe:EVENt2:LEVel:ABSolute:AUTO ON")
            SendCmd("SENSe:EVENt1:Level:RELative 5")
            SendCmd("SENSe:EVENt2:Level:RELative 85")

            ' Take measurement and print result.
            SendCmd("*OPC?")
            ' *OPC? answers only after all earlier setup commands finish. Reading the reply
            ' empties the output queue, so the next read gets the *ESR? answer and not this one.
            ReturnedData = GetData()
            SendCmd("INITiate")
            ' *OPC sets the Operation Complete bit in the event status register when the
            ' measurement ends. WaitForMeasurement polls for that bit.
            SendCmd("*OPC")
            WaitForMeasurement(60)
            SendCmd("FETCh?")
            ReturnedData = GetData()
            ' This clears the instrument ID lines that RunProgram listed, so only the results
            ' remain.
            List1.Items.Clear()
            List1.Items.Add("Percent times.")
            List1.Items.Add("Rise Time: " & ReturnedData & " Sec.")

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Fall time from 85% to 5% of peak.
    Private Sub FallTimePercent()

        Try

            ' Set up measurement according to following parameters:
            '   Channel 1 is tied to channel 2 of the of counter
            '   Channel for reference for percent and level times is clock
            '   There are no thresholds (absolute levels)
            '   Channel reference is a clock
            '   Fall time is from 85% to 5% of peak
            '   There are no levels (absolute levels)
            SendCmd("INPut1:COUPling DC")
            SendCmd("INPut2:COUPling DC")
            SendCmd("SENSe:FUNCtion:ON ':XNONe:FALL:TIME 1'")
            SendCmd("SENSe:EVENt1:LEVel:ABSolute:AUTO ON")
            SendCmd("SENSe:EVENt2:LEVel:ABSolute:AUTO ON")
            ' Start and stop are swapped from the rise case: the measurement starts at 85% and
            ' stops at 5% on the falling edge.
            SendCmd("SENSe:EVENt1:Level:RELative 85")
            SendCmd("SENSe:EVENt2:Level:RELative 5")

            ' Take measurement and print result.
            SendCmd("*OPC?")
            ReturnedData = GetData()
            SendCmd("INITiate")
            SendCmd("*OPC")
            WaitForMeasurement(60)
            SendCmd("FETCh?")
            ReturnedData = GetData()
            List1.Items.Add("Fall Time: " & ReturnedData & " Sec.")

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Set up to measure rise time from 0.5V to 4.5V.
    Private Sub RiseTimeLevel()

        Try

            ' Set up measurement according to following parameters:
            '   Channel 1 is tied to channel 2 of the of counter
            '   Channel for reference for percent and level times is clock
            '   Rise time measured from 0.5V to 4.5V.
            '   Channel reference is a clock
            SendCmd("INPut1:COUPling DC")
            SendCmd("INPut2:COUPling DC")
            SendCmd("SENSe:FUNCtion:ON ':XNONe:RISE:TIME 1'")
            ' Auto level is switched off so that the fixed volts below apply. On a 5 V peak
            ' signal, 0.5 V and 4.5 V are 10% and 90% of peak.
            SendCmd("SENSe:EVENt1:LEVel:ABSolute:AUTO OFF")
            SendCmd("SENSe:EVENt2:LEVel:ABSolute:AUTO OFF")
            SendCmd("SENSe:EVENt1:LEVel:ABSolute .5")
            SendCmd("SENSe:EVENt2:LEVel:ABSolute 4.5")

            ' Take measurement and print result.
            SendCmd("*OPC?")
            ReturnedData = GetData()
            SendCmd("INITiate")
            SendCmd("*OPC")
            WaitForMeasurement(60)
            SendCmd("FETCh?")
            ReturnedData = GetData()
            List1.Items.Add("Level times.")
            List1.Items.Add("Rise Time: " & ReturnedData & " Sec.")

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Set up to measure fall time from 4.5V to 0.5V.
    Private Sub FallTimeLevel()

        Try

            ' Set up measurement according to following parameters:
            '   Channel 1 is tied to channel 2 of the of counter
            '   Channel for reference for percent and level times is clock
            '   Fall time measured from 4.5V to 0.5V.
            '   Channel reference is a clock
            SendCmd("INPut1:COUPling DC")
            SendCmd("INPut2:COUPling DC")
            SendCmd("SENSe:FUNCtion:ON ':XNONe:FALL:TIME 1'")
            SendCmd("SENSe:EVENt1:LEVel:ABSolute:AUTO OFF")
            SendCmd("SENSe:EVENt2:LEVel:ABSolute:AUTO OFF")
            SendCmd("SENSe:EVENt1:LEVel:ABSolute 4.5")
            SendCmd("SENSe:EVENt2:LEVel:ABSolute .5")

            ' Take measurement and print result.
            SendCmd("*OPC?")
            ReturnedData = GetData()
            SendCmd("INITiate")
            SendCmd("*OPC")
            WaitForMeasurement(60)
            SendCmd("FETCh?")
            ReturnedData = GetData()
            List1.Items.Add("Fall Time: " & ReturnedData & " Sec.")

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    Private Sub OpenPort()

        Dim tempStr As String

        Try

            ' Initialize VISA
            tempStr = UCase(ioType.Text)
            errorStatus = viOpenDefaultRM(videfaultRM)
            ' The typed address is upper-cased and given the INSTR suffix. For example, GPIB0::3
            ' becomes GPIB0::3::INSTR.
            errorStatus = viOpen(videfaultRM, tempStr + "::INSTR", VI_NULL, VI_NULL, vi)
            ' Every later viRead and viWrite waits at most 2000 ms.
            errorStatus = viSetAttribute(vi, VI_ATTR_TMO_VALUE, 2000)
            If errorStatus < 0 Then
                ' Open Port Failed
                MsgBox("Unable to Open port; check address")
                End
            End If
            connected = True

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Send SCPI command to instrument
    Private Sub SendCmd(ByVal SCPICmd As String)

        Dim count As Int64
        Dim tempStr As String

        Try
            ' The line feed marks the end of each command for the instrument.
            tempStr = SCPICmd + Chr(10)
            errorStatus = viWrite(vi, tempStr, Len(tempStr), count)

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Query instrument for data
    Private Function GetData() As String

        Dim count As Int64
        ' viRead fills a fixed 2048-character buffer. The unused part stays as padding, which is
        ' why the reply is cut at the first line feed below.
        Dim text As New Compatibility.VB6.FixedLengthString(2048)
        Dim tempStr As String

        Try
            errorStatus = viRead(vi, text.Value, 2048, count)
            tempStr = text.ToString()
            If InStr(tempStr, vbLf) Then
                ' InStr is 1-based and Remove is 0-based, so this cuts from the first line feed to
                ' the end. Example: LF at position 10 of 2048 chars gives Remove(9, 2039), which
                ' leaves the 9 characters before it.
                tempStr = tempStr.Remove((InStr(tempStr, vbLf) - 1), (Len(tempStr) - InStr(tempStr, vbLf)) + 1)
            End If
            ' A read that returns no bytes ends the program through End_Prog.
            If count = VI_NULL Then
                ' I/O Error
                MsgBox("I/O Error!")
                End_Prog()
            End If
            GetData = tempStr

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Function

    Private Sub WaitForMeasurement(ByVal Delay As Integer)

        Dim TimeOut, StartTime As Int64

        Try
            StartTime = TickCount
            ' Delay is in seconds and TickCount is in milliseconds. A Delay of 60 gives a deadline
            ' 60000 ms after the start. Each poll can also block for up to the 2000 ms read
            ' timeout.
            TimeOut = StartTime + (Delay * 1000)
            ReturnedData = "0"
            ' *ESR? returns the register as one integer and clears it when read. Any set bit ends
            ' the loop, including error bits, not only Operation Complete.
            Do While Val(ReturnedData) = 0
                SendCmd("*ESR?")
                ReturnedData = GetData()
                StartTime = TickCount
                ' End_Prog ends the process, so the loop never continues after a timeout.
                If (StartTime > TimeOut) Then
                    MsgBox("Measurement Timed Out")
                    viClear(vi)
                    SendCmd("*CLS")
                    End_Prog()
                End If
            Loop

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Query the instrument error queue until all errors are cleared.  Display
    ' each error to the user.  'msg' can be used to specifiy specific context
    ' on where the error occurred (e.g. calling function name).
    Private Sub Check_Error(ByVal msg As String)

        Dim error_num As Integer, error_msg As String, errfound As Integer, error_text As String

        Try

            SendCmd("SYSTem:ERRor?")
            error_msg = GetData()
            ' Val reads only the leading number of a reply such as -113,"Undefined header". A
            ' reply starting with 0 ends the loop.
            error_num = Val(error_msg)
            errfound = 0
            Do While error_num <> 0
                errfound = 1
                error_text = "Error in: " & msg & Chr(10)
                error_text = error_text + "Error Number: " & Str(error_num) & Chr(10)
                error_text = error_text + "Error Message: " & error_msg
                MsgBox(error_text)
                SendCmd("SYSTem:ERRor?")
                error_msg = GetData()
                error_num = Val(error_msg)
            Loop
            ' Any queued error ends the program here, so later measurements in the sequence never
            ' run.
            If errfound = 1 Then
                SendCmd("*CLS")
                ' Close VISA sessions & exit
                errorStatus = viClose(vi)
                errorStatus = viClose(videfaultRM)
                End
            End If

        Catch ex As Exception
            MsgBox(ex.ToString())
            If connected = True Then End_Prog()
            End

        End Try

    End Sub

    ' Reset and close I/O port
    Private Sub End_Prog()

        ' The sessions are closed only after OpenPort has succeeded. Before that, exit just ends
        ' the process.
        If connected = True Then
            ' Reset Intrument
            SendCmd("*CLS")
            ' Close VISA sessions & exit
            errorStatus = viClose(vi)
            errorStatus = viClose(videfaultRM)
        End If
        End

    End Sub

    Private Sub GetReadings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetReadings.Click
        ' Run Measurement Sequence
        List1.Items.Clear()
        RunProgram()

    End Sub

    Private Sub EndProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndProg.Click

        End_Prog()

    End Sub

    Private Sub Address_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Address.Click
        ' Old sessions are closed before the new address is opened, so only one instrument session
        ' is held at a time.
        If connected = True Then
            errorStatus = viClose(vi)
            errorStatus = viClose(videfaultRM)
        End If
        OpenPort()

    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

    End Sub

    Private Sub ioType_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ioType.TextChanged

    End Sub

End Class
