' The program's jobs, run through its form as a user runs them, on the counter stand-in.
Public Class FormTests

    ''' <summary>
    ''' Show raises the form's Load, so whatever the form lists at start is in place before a test
    ''' reads it.
    ''' </summary>
    Private Shared Function ShowForm() As VISAExample
        Dim form As New VISAExample()
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Looks the button up by its control name and runs its click handler as a user's click would.
    ''' </summary>
    Private Shared Sub Click(ByVal form As Form, ByVal button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' The list box entries in order, as strings.
    ''' </summary>
    Private Shared Function Lines(ByVal form As Form) As String()
        Return CType(form.Controls("List1"), ListBox).Items.Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub StartListsTheInstructions()
        Using form As VISAExample = ShowForm()
            Assert.Equal({"Connect a 1kHz, 5V peak signal to Ch 1;", "then click on 'Make Measurements' button."}, Lines(form))
        End Using
    End Sub

    <Fact>
    Public Sub MakeMeasurementsListsTheTimesOfTheSignal()
        ' Counter reads these on each INITIATE, so they apply at once: with a 10 V peak, 5 % to 85
        ' % of a 1E-06 s rise is 0.8 × 1E-06 = 8E-07 s.
        Environment.SetEnvironmentVariable("COUNTER_PEAK", "10")
        Environment.SetEnvironmentVariable("COUNTER_RISE", "1E-06")
        Environment.SetEnvironmentVariable("COUNTER_FALL", "4E-07")
        Try
            Using form As VISAExample = ShowForm()
                Click(form, "GetReadings")
                ' Percent times: 5 % to 85 % of each edge; level times: 0.5 V to 4.5 V of 10 V.
                Assert.Equal({"Percent times.", "Rise Time: +8.000000E-07 Sec.", "Fall Time: +3.200000E-07 Sec.",
                              "", "Level times.", "Rise Time: +4.000000E-07 Sec.", "Fall Time: +1.600000E-07 Sec.",
                              "", "DONE!"}, Lines(form))
            End Using
        Finally
            ' Removes the variables so later tests get the counter's defaults again.
            Environment.SetEnvironmentVariable("COUNTER_PEAK", Nothing)
            Environment.SetEnvironmentVariable("COUNTER_RISE", Nothing)
            Environment.SetEnvironmentVariable("COUNTER_FALL", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub SelectAddressOpensTheCounterForTheMeasurements()
        Using form As VISAExample = ShowForm()
            ' Lower case still reaches the counter, because the bus matches addresses ignoring
            ' case.
            form.Controls("ioType").Text = "gpib0::3"
            Click(form, "Address")
            Click(form, "Address")
            ' Measurements use the session that Select Address opened, not the address now typed.
            form.Controls("ioType").Text = "GPIB0::5"
            Click(form, "GetReadings")
            Assert.Equal("DONE!", Lines(form).Last())
        End Using
    End Sub

End Class
