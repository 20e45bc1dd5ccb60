/*
 * Presents the control's outgoing calls as .NET events, so subscribers attach delegates instead of
 * implementing the sink interface. Each event matches one method of _ISIPClientCtlEvents, in the
 * same order, and its delegate has that method's parameters. The wrapper assigns the provider to a
 * variable of this interface type and subscribes to only three of these events: OnAlerting,
 * OnConnected and OnTerminatedLine. Events nobody subscribes to are ignored, since no handler is
 * attached for them.
 */
namespace SIPActiveXLib
{
    /// <summary>
    /// The control's events as .NET events. _ISIPClientCtlEvents_EventProvider implements it by
    /// advising one sink per subscription.
    /// </summary>
    public interface _ISIPClientCtlEvents_Event
    {
        event _ISIPClientCtlEvents_OnStunSuccessEventHandler OnStunSuccess;
        event _ISIPClientCtlEvents_OnStunFailureEventHandler OnStunFailure;
        event _ISIPClientCtlEvents_OnRegistrationSuccessEventHandler OnRegistrationSuccess;
        event _ISIPClientCtlEvents_OnRegistrationFailureEventHandler OnRegistrationFailure;
        event _ISIPClientCtlEvents_OnUnregistrationEventHandler OnUnregistration;
        event _ISIPClientCtlEvents_OnReregistrationEventHandler OnReregistration;
        /// <summary>
        /// Only this event, OnConnected and OnTerminatedLine carry arguments: a line number, and
        /// for alerting also the remote URI. The sink passes them on as the control gave them.
        /// </summary>
        event _ISIPClientCtlEvents_OnAlertingEventHandler OnAlerting;
        event _ISIPClientCtlEvents_OnConnectedEventHandler OnConnected;
        event _ISIPClientCtlEvents_OnRedirectSuccessEventHandler OnRedirectSuccess;
        event _ISIPClientCtlEvents_OnRedirectFailureEventHandler OnRedirectFailure;
        event _ISIPClientCtlEvents_OnDTMFEventHandler OnDTMF;
        event _ISIPClientCtlEvents_OnTerminatedLineEventHandler OnTerminatedLine;
        event _ISIPClientCtlEvents_OnConnectingLineEventHandler OnConnectingLine;
        event _ISIPClientCtlEvents_OnPlayfileStopEventHandler OnPlayfileStop;
        event _ISIPClientCtlEvents_OnHoldEventHandler OnHold;
        event _ISIPClientCtlEvents_OnRemoteHoldEventHandler OnRemoteHold;
        event _ISIPClientCtlEvents_OnPIMIncomingMessageEventHandler OnPIMIncomingMessage;
        event _ISIPClientCtlEvents_OnLocalMediaStartedEventHandler OnLocalMediaStarted;
        event _ISIPClientCtlEvents_OnLocalMediaStopedEventHandler OnLocalMediaStoped;
        event _ISIPClientCtlEvents_OnRemoteMediaStartedEventHandler OnRemoteMediaStarted;
        event _ISIPClientCtlEvents_OnRemoteMediaStopedEventHandler OnRemoteMediaStoped;
        event _ISIPClientCtlEvents_OnOutgoingSipRequestEventHandler OnOutgoingSipRequest;
        event _ISIPClientCtlEvents_OnOutgoingSipResponseEventHandler OnOutgoingSipResponse;
        event _ISIPClientCtlEvents_OnIncomingSipRequestEventHandler OnIncomingSipRequest;
        event _ISIPClientCtlEvents_OnIncomingSipResponseEventHandler OnIncomingSipResponse;
    }
}
