namespace SIPActiveXLib
{
    /// <summary>
    /// Handler of the control's OnConnected event, raised when a call is established on a line.
    /// </summary>
    public delegate void _ISIPClientCtlEvents_OnConnectedEventHandler(int Line);
}
