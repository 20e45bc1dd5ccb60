namespace SIPActiveXLib
{
    /// <summary>
    /// Handler of the control's OnRegistrationFailure event, raised by the control; nothing here raises it, so it carries no parameters.
    /// </summary>
    public delegate void _ISIPClientCtlEvents_OnRegistrationFailureEventHandler();
}
