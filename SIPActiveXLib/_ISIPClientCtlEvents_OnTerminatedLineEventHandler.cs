namespace SIPActiveXLib
{
    /// <summary>
    /// Handler of the control's OnTerminatedLine event, raised when a call on a line ends.
    /// </summary>
    public delegate void _ISIPClientCtlEvents_OnTerminatedLineEventHandler(int Line);
}
