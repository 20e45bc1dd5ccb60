namespace SIPActiveXLib
{
    /// <summary>
    /// Handler of the control's OnAlerting event, raised when an incoming call rings on a line.
    /// </summary>
    public delegate void _ISIPClientCtlEvents_OnAlertingEventHandler(int Line, string RemoteUri);
}
