namespace SIPActiveXLib
{
    /// <summary>
    /// Handler of the control's OnOutgoingSipRequest event, raised by the control; nothing here raises it, so it carries no parameters.
    /// </summary>
    public delegate void _ISIPClientCtlEvents_OnOutgoingSipRequestEventHandler();
}
