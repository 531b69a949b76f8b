' Stand-in for the VISA library (visa32.dll, a Windows DLL that is not to be had here).
' It holds the calls and constants that the program uses, and a bus on which the counter
' stand-in (Counter.vb) sits at its address.

Public Module visa32

    Public Const VI_NULL As Integer = 0
    Public Const VI_ATTR_TMO_VALUE As Integer = &H3FFF001A
    Public Const VI_ERROR_INV_OBJECT As Integer = &HBFFF000E
    Public Const VI_ERROR_RSRC_NFOUND As Integer = &HBFFF0011
    Public Const VI_ERROR_TMO As Integer = &HBFFF0015

    ' An open session: a resource manager's has no device.
    Private Class Session
        Public Device As Counter
        Public Timeout As Integer = 2000
    End Class

    Private ReadOnly sessions As New Dictionary(Of Integer, Session)
    Private lastSession As Integer = VI_NULL

    Private Function NewSession(ByVal device As Counter) As Integer
        lastSession += 1
        sessions(lastSession) = New Session With {.Device = device}
        Return lastSession
    End Function

    ' The instrument behind an open session, or Nothing.
    Private Function DeviceOf(ByVal vi As Integer) As Counter
        If Not sessions.ContainsKey(vi) Then Return Nothing
        Return sessions(vi).Device
    End Function

    Public Function viOpenDefaultRM(ByRef sesn As Integer) As Integer
        sesn = NewSession(Nothing)
        Return 0
    End Function

    Public Function viOpen(ByVal sesn As Integer, ByVal name As String, ByVal mode As Integer, ByVal timeout As Integer, ByRef vi As Integer) As Integer
        vi = VI_NULL
        If Not String.Equals(name, Counter.Instance.Address, StringComparison.OrdinalIgnoreCase) Then Return VI_ERROR_RSRC_NFOUND
        vi = NewSession(Counter.Instance)
        Return 0
    End Function

    Public Function viSetAttribute(ByVal vi As Integer, ByVal attribute As Integer, ByVal attrState As Integer) As Integer
        If Not sessions.ContainsKey(vi) Then Return VI_ERROR_INV_OBJECT
        If attribute = VI_ATTR_TMO_VALUE Then sessions(vi).Timeout = attrState
        Return 0
    End Function

    Public Function viWrite(ByVal vi As Integer, ByVal buf As String, ByVal count As Integer, ByRef retCount As Integer) As Integer
        Dim device As Counter = DeviceOf(vi)
        If device Is Nothing Then Return VI_ERROR_INV_OBJECT
        device.Write(Left(buf, count))
        retCount = count
        Return 0
    End Function

    ' Puts the instrument's next reply at the start of buf; waits the session's timeout when
    ' the instrument has nothing to send.
    Public Function viRead(ByVal vi As Integer, ByRef buf As String, ByVal count As Integer, ByRef retCount As Integer) As Integer
        Dim device As Counter = DeviceOf(vi)
        If device Is Nothing Then Return VI_ERROR_INV_OBJECT
        Dim reply As String = device.Read()
        retCount = 0
        If reply Is Nothing Then
            Threading.Thread.Sleep(sessions(vi).Timeout)
            Return VI_ERROR_TMO
        End If
        reply = Left(reply, count)
        buf = reply & Mid(buf, reply.Length + 1)
        retCount = reply.Length
        Return 0
    End Function

    Public Function viClear(ByVal vi As Integer) As Integer
        Dim device As Counter = DeviceOf(vi)
        If device Is Nothing Then Return VI_ERROR_INV_OBJECT
        device.Clear()
        Return 0
    End Function

    Public Function viClose(ByVal vi As Integer) As Integer
        If Not sessions.Remove(vi) Then Return VI_ERROR_INV_OBJECT
        Return 0
    End Function

End Module
