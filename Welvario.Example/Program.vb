''' <summary>
''' Hosts a SipAxControl in a window and starts it on the local IP and port given as arguments.
''' Writes the local addresses and the result of the start, then stays open until closed.
''' </summary>
Module Program

    <STAThread()> _
    Sub Main(ByVal args As String())
        Dim frmMain As New Form()
        Dim sipControl As New SipAxControl()
        frmMain.Text = "SipAxControl"
        frmMain.ClientSize = sipControl.Size
        frmMain.Controls.Add(sipControl)

        Console.WriteLine(String.Join(", ", sipControl.fnGetIpAddress()))
        Console.WriteLine(sipControl.fnVoipSipStart(args(0), CInt(args(1))))
        Application.Run(frmMain)
    End Sub

End Module
