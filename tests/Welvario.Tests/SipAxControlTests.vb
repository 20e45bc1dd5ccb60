''' <summary>
''' The jobs of SipAxControl, through the AxSIPClientCtl it holds and the stand-in control behind
''' it, with calls over 127.0.0.1 on free ports. The licence is refused here, so every job after
''' the start begins behind it: Started sets the control up as fnVoipSipStart does after its
''' licence line.
''' </summary>
Public Class SipAxControlTests
    Implements IDisposable

    ''' <summary>
    ''' Every SipAxControl a test creates goes in this list, so that Dispose shuts down and disposes
    ''' it after the test, whether or not it was ever started.
    ''' </summary>
    Private ReadOnly m_lstStarted As New List(Of SipAxControl)

    ''' <summary>
    ''' Binding port 0 makes the system assign an unused loopback port. The listener is stopped
    ''' before the number is returned, so the caller can bind that port itself.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim intPort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return intPort
    End Function

    ''' <summary>
    ''' Single throws unless exactly one AxSIPClientCtl is among the direct child controls, so every
    ''' test that calls this depends on that layout.
    ''' </summary>
    Private Shared Function Ax(ByVal sip As SipAxControl) As AxSIPClientCtl
        Return sip.Controls.OfType(Of AxSIPClientCtl)().Single()
    End Function

    Private Function Started() As SipAxControl
        ' One port serves as both the registration proxy and TCPPort. PlaceCall later reads
        ' TCPPort back to address this control.
        Dim intPort As Integer = FreePort()
        Dim sip As New SipAxControl()
        Dim ctl As AxSIPClientCtl = Ax(sip)
        ctl.MaxPhoneLines = 1
        ctl.UserID = "TS-990"
        ctl.RegistrationProxy = "127.0.0.1:" & intPort
        ctl.TCPPort = intPort
        ctl.UDPPort = -1
        ctl.Initialize("127.0.0.1")
        ctl.SelectAllVoiceCodecs()
        ' Registering here means Dispose later calls Shutdown on the initialized control.
        m_lstStarted.Add(sip)
        Return sip
    End Function

    ''' <summary>
    ''' Polls for up to 10000 ms and pumps this thread's messages every 20 ms. The final Assert
    ''' checks the condition once more, so a timeout fails the test instead of returning quietly.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition())
    End Sub

    ''' <summary>
    ''' A calls B, B answers by itself, and both report the call up. WaitFor runs this thread's
    ''' messages, so a control in a shown window gets its events here.
    ''' </summary>
    Private Sub PlaceCall(ByVal sipA As SipAxControl, ByVal sipB As SipAxControl)
        ' A True result from sbConnect is required first. The wait below then requires both sides
        ' to report connected.
        Assert.True(sipA.sbConnect("sip:radio@127.0.0.1:" & Ax(sipB).TCPPort))
        WaitFor(Function() sipA.ptyIsConnect AndAlso sipB.ptyIsConnect)
    End Sub

    ''' <summary>
    ''' Shutdown runs before Dispose for each listed control, including those that were never
    ''' initialized.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sip As SipAxControl In m_lstStarted
            Ax(sip).Shutdown()
            sip.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub StartIsRefusedWithTheShippedLicence()
        Dim sip As New SipAxControl()
        m_lstStarted.Add(sip)

        ' With the licence refused, the start returns False and leaves ptyIsInitialized False.
        Assert.False(sip.fnVoipSipStart("127.0.0.1", FreePort()))
        Assert.False(sip.ptyIsInitialized)
    End Sub

    <Fact>
    Public Sub CallAndHangUp()
        Dim sipA As SipAxControl = Started()
        Dim sipB As SipAxControl = Started()
        Dim intChangesA As Integer = 0
        Dim intChangesB As Integer = 0
        Dim lstThreadsA As New List(Of Integer)
        ' This handler records the thread id of each IsConnectChange. The final assertion expects
        ' exactly two entries, one for the connect and one for the hang-up.
        AddHandler sipA.IsConnectChange, Sub()
                                             intChangesA += 1
                                             lstThreadsA.Add(Threading.Thread.CurrentThread.ManagedThreadId)
                                         End Sub
        AddHandler sipB.IsConnectChange, Sub() intChangesB += 1
        ' Only sipA is placed on a shown form, so its events arrive through the messages that
        ' WaitFor pumps.
        Using frm As New Form()
            frm.Controls.Add(sipA)
            frm.Show()

            PlaceCall(sipA, sipB)
            ' Each side must report exactly one change after connecting. If either side raised a
            ' second change here, its count would pass 1 and this wait would time out.
            WaitFor(Function() intChangesA = 1 AndAlso intChangesB = 1)

            Assert.True(sipA.sbDisconnect())
            WaitFor(Function() Not sipA.ptyIsConnect AndAlso Not sipB.ptyIsConnect)
            ' Removing sipA before the form is disposed keeps the form's disposal from disposing
            ' it too, which leaves that to Dispose.
            frm.Controls.Remove(sipA)
        End Using

        ' A window's control raises its events on the window's thread, between the calls made there.
        Assert.Equal({Threading.Thread.CurrentThread.ManagedThreadId, Threading.Thread.CurrentThread.ManagedThreadId}, lstThreadsA)
    End Sub

    <Fact>
    Public Sub SecondCallerIsRefusedDuringACall()
        Dim sipA As SipAxControl = Started()
        Dim sipB As SipAxControl = Started()
        Dim sipC As SipAxControl = Started()
        Dim blnDisconnectC As Boolean = False
        ' C calls B while B is already in a call with A. The test expects C to see OnDisconnect
        ' while the call between A and B continues.
        AddHandler sipC.OnDisconnect, Sub() blnDisconnectC = True
        PlaceCall(sipA, sipB)

        Assert.True(sipC.sbConnect("sip:radio@127.0.0.1:" & Ax(sipB).TCPPort))

        WaitFor(Function() blnDisconnectC)
        Assert.False(sipC.ptyIsConnect)
        Assert.True(sipA.ptyIsConnect AndAlso sipB.ptyIsConnect)
    End Sub

    <Fact>
    Public Sub StopWaitsForTheCallToEnd()
        Dim sipA As SipAxControl = Started()
        Dim sipB As SipAxControl = Started()
        PlaceCall(sipA, sipB)

        ' A stop during a call only raises ptyIsShutDownReq and keeps the control initialized. The
        ' shutdown completes after the call ends, which then clears all three flags.
        sipA.sbVoipSipStop()
        Assert.True(sipA.ptyIsShutDownReq)
        Assert.True(sipA.ptyIsInitialized)

        sipB.sbDisconnect()
        WaitFor(Function() Not sipA.ptyIsInitialized AndAlso Not sipA.ptyIsShutDownReq AndAlso Not sipA.ptyIsConnect)

        ' B waits until it no longer sees the call before stopping, so its stop takes effect at
        ' once and both flags read False immediately.
        WaitFor(Function() Not sipB.ptyIsConnect)
        sipB.sbVoipSipStop()
        Assert.False(sipB.ptyIsInitialized)
        Assert.False(sipB.ptyIsShutDownReq)
    End Sub

    <Fact>
    Public Sub ConnectFailsWithoutAddressOrListener()
        Dim sip As SipAxControl = Started()

        ' Both a missing address and a port with no listener make sbConnect return False.
        Assert.False(sip.sbConnect(Nothing))
        Assert.False(sip.sbConnect("sip:radio@127.0.0.1:" & FreePort()))
    End Sub

    <Fact>
    Public Sub LocalAddressesIncludeLoopback()
        Dim sip As New SipAxControl()
        m_lstStarted.Add(sip)

        Assert.Contains("127.0.0.1", sip.fnGetIpAddress())
    End Sub

    <Fact>
    Public Sub SoundDevicesAreListedAndChosen()
        Dim sipIdle As New SipAxControl()
        m_lstStarted.Add(sipIdle)
        ' A control that has not been initialized lists the single entry "Not initialized" instead
        ' of devices.
        Assert.Equal({"Not initialized"}, sipIdle.fnGetOutSoundDeviceList())
        Assert.Equal({"Not initialized"}, sipIdle.fnGetInSoundDeviceList())

        Dim sip As SipAxControl = Started()
        Dim strOut As String() = sip.fnGetOutSoundDeviceList()
        Dim strIn As String() = sip.fnGetInSoundDeviceList()
        Assert.Equal(2, strOut.Length)
        Assert.Equal(2, strIn.Length)
        Assert.DoesNotContain("Not initialized", strOut)

        sip.ptyOutDeviceName = strOut(1)
        sip.ptyInDeviceName = strIn(1)
        Assert.Equal(strOut(1), sip.ptyOutDeviceName)
        Assert.Equal(strIn(1), sip.ptyInDeviceName)

        ' After index 1 was chosen, these four assignments are expected to leave index 1 reported
        ' on both lists.
        sip.ptyOutDeviceName = strOut(0)
        sip.ptyOutDeviceName = "No such device"
        sip.ptyInDeviceName = strIn(0)
        sip.ptyInDeviceName = "No such device"
        Assert.Equal(strOut(1), sip.ptyOutDeviceName)
        Assert.Equal(strIn(1), sip.ptyInDeviceName)
    End Sub

    ''' <summary>
    ''' The SDP media line of the INVITE that sbConnect sends to a plain listener, which then
    ''' closes the connection and so ends the call.
    ''' </summary>
    Private Shared Function OfferedMedia(ByVal sip As SipAxControl) As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        Dim blnEnded As Boolean = False
        Dim strLine As String
        ' The delegate is kept in a variable so that the Finally block can detach the same
        ' handler, and repeated calls do not pile up handlers.
        Dim ended As SipAxControl.OnDisconnectEventHandler = Sub() blnEnded = True
        AddHandler sip.OnDisconnect, ended
        listener.Start()
        Try
            Assert.True(sip.sbConnect("sip:radio@127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port))
            ' Lines of the INVITE are read until the SDP media line. Closing the client afterwards
            ' ends the call.
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim reader As New IO.StreamReader(client.GetStream())
                Do
                    strLine = reader.ReadLine()
                Loop Until strLine.StartsWith("m=audio")
            End Using
            ' Waiting for OnDisconnect ensures the next OfferedMedia on the same control starts
            ' with no call in progress.
            WaitFor(Function() blnEnded)
        Finally
            listener.Stop()
            RemoveHandler sip.OnDisconnect, ended
        End Try
        Return strLine
    End Function

    <Fact>
    Public Sub CodecsAreListedAndChosen()
        Dim sipIdle As New SipAxControl()
        m_lstStarted.Add(sipIdle)
        Assert.Equal("Not initialized", sipIdle.fnSetCodec("PCMA"))

        Dim sip As SipAxControl = Started()
        Dim strCodecs As String() = sip.fnGetCodec()
        Assert.Equal({"PCMU", "PCMA", "GSM", "G722"}, strCodecs)

        Assert.Equal("PCMA", sip.fnSetCodec("PCMA"))
        ' Choosing PCMA offers only static RTP payload type 8. After sbSetAllCodecs, the offer
        ' lists 0 8 3 9, which are the payload types of PCMU, PCMA, GSM and G722 in the order
        ' fnGetCodec returns them.
        Assert.EndsWith("RTP/AVP 8", OfferedMedia(sip))

        sip.sbSetAllCodecs()
        Assert.EndsWith("RTP/AVP 0 8 3 9", OfferedMedia(sip))

        ' An unknown codec name falls back to the first listed codec, while Nothing throws
        ' ArgumentNullException.
        Assert.Equal(strCodecs(0), sip.fnSetCodec("No such codec"))
        Assert.Throws(Of ArgumentNullException)(Function() sip.fnSetCodec(CType(Nothing, String)))
    End Sub

    <Fact>
    Public Sub PrefetchWorksInTensRoundingHalfToEven()
        Dim sip As New SipAxControl()
        m_lstStarted.Add(sip)

        ' Both values are stored as multiples of ten with halves rounded to even: 25 becomes 20
        ' (2.5 rounds to 2) and 35 becomes 40 (3.5 rounds to 4).
        sip.ptyMinPerfetch = 25
        sip.ptyMaxPerfetch = 35

        Assert.Equal(20, sip.ptyMinPerfetch)
        Assert.Equal(40, sip.ptyMaxPerfetch)
    End Sub

    <Fact>
    Public Sub ShowsOnAForm()
        Using frm As New Form()
            Dim sip As New SipAxControl()
            frm.Controls.Add(sip)

            frm.Show()
            ' A single DoEvents lets the form finish showing before the control's visibility and
            ' its four child controls are checked.
            Application.DoEvents()

            Assert.True(sip.Visible)
            Assert.Equal(4, sip.Controls.Count)
        End Using
    End Sub

End Class
