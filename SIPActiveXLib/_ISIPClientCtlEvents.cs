using System.Runtime.InteropServices;

namespace SIPActiveXLib
{
    /// <summary>
    /// The control's outgoing event interface. A connection point of this IID calls these
    /// methods on every advised sink. OnAlerting, OnConnected and OnTerminatedLine are the events
    /// the control raises for a call; the others take no parameters.
    /// </summary>
    [Guid("B55B9385-2A97-4761-BDA1-18EA0709ACA4")]
    public interface _ISIPClientCtlEvents
    {
        void OnStunSuccess();
        void OnStunFailure();
        void OnRegistrationSuccess();
        void OnRegistrationFailure();
        void OnUnregistration();
        void OnReregistration();
        void OnAlerting(int Line, string RemoteUri);
        void OnConnected(int Line);
        void OnRedirectSuccess();
        void OnRedirectFailure();
        void OnDTMF();
        void OnTerminatedLine(int Line);
        void OnConnectingLine();
        void OnPlayfileStop();
        void OnHold();
        void OnRemoteHold();
        void OnPIMIncomingMessage();
        void OnLocalMediaStarted();
        void OnLocalMediaStoped();
        void OnRemoteMediaStarted();
        void OnRemoteMediaStoped();
        void OnOutgoingSipRequest();
        void OnOutgoingSipResponse();
        void OnIncomingSipRequest();
        void OnIncomingSipResponse();
    }
}
