/*
 * Turns each call the control makes on its event interface into a call of the matching delegate
 * field, and hands the line number and remote URI on unchanged. The fields are public and are read
 * on every call. Whatever sets them decides which of the twenty-five methods do anything, and a
 * field set after Advise takes effect from the next call. The methods run on whatever thread the
 * control calls them on, because the sink does no marshaling. The wrapper moves its three events
 * to the window's thread itself.
 */
namespace SIPActiveXLib
{
    /// <summary>
    /// The sink advised on the control's connection point for one subscription. Only the delegate
    /// of the subscribed event is set; every other method finds its delegate null and does
    /// nothing.
    /// </summary>
    internal sealed class _ISIPClientCtlEvents_SinkHelper : _ISIPClientCtlEvents
    {
        /// <summary>
        /// The cookie Advise returned, handed to Unadvise when the subscription ends.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// There is one field per interface method, in the interface's order. Each field is typed
        /// with the handler delegate of the same name, so a method and its field always agree on
        /// parameters.
        /// </summary>
        public _ISIPClientCtlEvents_OnStunSuccessEventHandler m_OnStunSuccessDelegate;
        public _ISIPClientCtlEvents_OnStunFailureEventHandler m_OnStunFailureDelegate;
        public _ISIPClientCtlEvents_OnRegistrationSuccessEventHandler m_OnRegistrationSuccessDelegate;
        public _ISIPClientCtlEvents_OnRegistrationFailureEventHandler m_OnRegistrationFailureDelegate;
        public _ISIPClientCtlEvents_OnUnregistrationEventHandler m_OnUnregistrationDelegate;
        public _ISIPClientCtlEvents_OnReregistrationEventHandler m_OnReregistrationDelegate;
        /// <summary>
        /// Of all the delegates, only this one, m_OnConnectedDelegate and
        /// m_OnTerminatedLineDelegate take arguments. The sink does not check the line number or
        /// the URI.
        /// </summary>
        public _ISIPClientCtlEvents_OnAlertingEventHandler m_OnAlertingDelegate;
        public _ISIPClientCtlEvents_OnConnectedEventHandler m_OnConnectedDelegate;
        public _ISIPClientCtlEvents_OnRedirectSuccessEventHandler m_OnRedirectSuccessDelegate;
        public _ISIPClientCtlEvents_OnRedirectFailureEventHandler m_OnRedirectFailureDelegate;
        public _ISIPClientCtlEvents_OnDTMFEventHandler m_OnDTMFDelegate;
        public _ISIPClientCtlEvents_OnTerminatedLineEventHandler m_OnTerminatedLineDelegate;
        public _ISIPClientCtlEvents_OnConnectingLineEventHandler m_OnConnectingLineDelegate;
        public _ISIPClientCtlEvents_OnPlayfileStopEventHandler m_OnPlayfileStopDelegate;
        public _ISIPClientCtlEvents_OnHoldEventHandler m_OnHoldDelegate;
        public _ISIPClientCtlEvents_OnRemoteHoldEventHandler m_OnRemoteHoldDelegate;
        public _ISIPClientCtlEvents_OnPIMIncomingMessageEventHandler m_OnPIMIncomingMessageDelegate;
        public _ISIPClientCtlEvents_OnLocalMediaStartedEventHandler m_OnLocalMediaStartedDelegate;
        public _ISIPClientCtlEvents_OnLocalMediaStopedEventHandler m_OnLocalMediaStopedDelegate;
        public _ISIPClientCtlEvents_OnRemoteMediaStartedEventHandler m_OnRemoteMediaStartedDelegate;
        public _ISIPClientCtlEvents_OnRemoteMediaStopedEventHandler m_OnRemoteMediaStopedDelegate;
        public _ISIPClientCtlEvents_OnOutgoingSipRequestEventHandler m_OnOutgoingSipRequestDelegate;
        public _ISIPClientCtlEvents_OnOutgoingSipResponseEventHandler m_OnOutgoingSipResponseDelegate;
        public _ISIPClientCtlEvents_OnIncomingSipRequestEventHandler m_OnIncomingSipRequestDelegate;
        public _ISIPClientCtlEvents_OnIncomingSipResponseEventHandler m_OnIncomingSipResponseDelegate;

        /// <summary>
        /// The null test lets the control call any method of the interface on any sink. Without it,
        /// a sink set up for another event would throw NullReferenceException back into the
        /// control's call.
        /// </summary>
        public void OnStunSuccess()
        {
            if (m_OnStunSuccessDelegate != null)
                m_OnStunSuccessDelegate();
        }

        public void OnStunFailure()
        {
            if (m_OnStunFailureDelegate != null)
                m_OnStunFailureDelegate();
        }

        public void OnRegistrationSuccess()
        {
            if (m_OnRegistrationSuccessDelegate != null)
                m_OnRegistrationSuccessDelegate();
        }

        public void OnRegistrationFailure()
        {
            if (m_OnRegistrationFailureDelegate != null)
                m_OnRegistrationFailureDelegate();
        }

        public void OnUnregistration()
        {
            if (m_OnUnregistrationDelegate != null)
                m_OnUnregistrationDelegate();
        }

        public void OnReregistration()
        {
            if (m_OnReregistrationDelegate != null)
                m_OnReregistrationDelegate();
        }

        /// <summary>
        /// A handler set here receives exactly the control's Line and RemoteUri. Any exception it
        /// throws comes back through this method to the control.
        /// </summary>
        public void OnAlerting(int Line, string RemoteUri)
        {
            if (m_OnAlertingDelegate != null)
                m_OnAlertingDelegate(Line, RemoteUri);
        }

        public void OnConnected(int Line)
        {
            if (m_OnConnectedDelegate != null)
                m_OnConnectedDelegate(Line);
        }

        public void OnRedirectSuccess()
        {
            if (m_OnRedirectSuccessDelegate != null)
                m_OnRedirectSuccessDelegate();
        }

        public void OnRedirectFailure()
        {
            if (m_OnRedirectFailureDelegate != null)
                m_OnRedirectFailureDelegate();
        }

        public void OnDTMF()
        {
            if (m_OnDTMFDelegate != null)
                m_OnDTMFDelegate();
        }

        /// <summary>
        /// The handler sees only the line number. The sink keeps no state for each line, so
        /// matching this to an earlier OnAlerting or OnConnected for the same line is the handler's
        /// job.
        /// </summary>
        public void OnTerminatedLine(int Line)
        {
            if (m_OnTerminatedLineDelegate != null)
                m_OnTerminatedLineDelegate(Line);
        }

        public void OnConnectingLine()
        {
            if (m_OnConnectingLineDelegate != null)
                m_OnConnectingLineDelegate();
        }

        public void OnPlayfileStop()
        {
            if (m_OnPlayfileStopDelegate != null)
                m_OnPlayfileStopDelegate();
        }

        public void OnHold()
        {
            if (m_OnHoldDelegate != null)
                m_OnHoldDelegate();
        }

        public void OnRemoteHold()
        {
            if (m_OnRemoteHoldDelegate != null)
                m_OnRemoteHoldDelegate();
        }

        public void OnPIMIncomingMessage()
        {
            if (m_OnPIMIncomingMessageDelegate != null)
                m_OnPIMIncomingMessageDelegate();
        }

        public void OnLocalMediaStarted()
        {
            if (m_OnLocalMediaStartedDelegate != null)
                m_OnLocalMediaStartedDelegate();
        }

        public void OnLocalMediaStoped()
        {
            if (m_OnLocalMediaStopedDelegate != null)
                m_OnLocalMediaStopedDelegate();
        }

        public void OnRemoteMediaStarted()
        {
            if (m_OnRemoteMediaStartedDelegate != null)
                m_OnRemoteMediaStartedDelegate();
        }

        public void OnRemoteMediaStoped()
        {
            if (m_OnRemoteMediaStopedDelegate != null)
                m_OnRemoteMediaStopedDelegate();
        }

        /// <summary>
        /// Like the other parameterless methods from here to the end, this one hands nothing on. A
        /// handler learns only that the control made the call.
        /// </summary>
        public void OnOutgoingSipRequest()
        {
            if (m_OnOutgoingSipRequestDelegate != null)
                m_OnOutgoingSipRequestDelegate();
        }

        public void OnOutgoingSipResponse()
        {
            if (m_OnOutgoingSipResponseDelegate != null)
                m_OnOutgoingSipResponseDelegate();
        }

        public void OnIncomingSipRequest()
        {
            if (m_OnIncomingSipRequestDelegate != null)
                m_OnIncomingSipRequestDelegate();
        }

        public void OnIncomingSipResponse()
        {
            if (m_OnIncomingSipResponseDelegate != null)
                m_OnIncomingSipResponseDelegate();
        }
    }
}
