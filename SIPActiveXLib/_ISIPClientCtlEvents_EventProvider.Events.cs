/*
 * Routes every event of _ISIPClientCtlEvents_Event to the provider's own add_ and remove_ method
 * of the same name, and detaches from the control's connection point at teardown. Teardown relies
 * on two fields: m_ConnectionPoint and m_aEventSinkHelpers. Each sink in the list carries the
 * cookie needed to unadvise it. Teardown walks that list before it releases the connection point.
 */
using System;
using System.Runtime.InteropServices;

namespace SIPActiveXLib
{
    internal sealed partial class _ISIPClientCtlEvents_EventProvider
    {
        /// <summary>
        /// Unadvises every listed sink and releases the connection point, as the last remove_ does.
        /// Dispose runs it through reflection; the collector runs it otherwise. It lets no
        /// exception out, and both fields end null whatever fails.
        /// </summary>
        ~_ISIPClientCtlEvents_EventProvider()
        {
            // Teardown holds the lock on this instance throughout. Other code that locks the same
            // object therefore cannot run between the unadvise loop and the clearing of the
            // fields.
            lock (this)
            {
                // The catch drops every failure so the body never throws. An exception that
                // escapes a finalizer ends the process in .NET.
                try
                {
                    // If this is null, there is nothing to detach from, and only the finally block
                    // runs.
                    if (m_ConnectionPoint != null)
                    {
                        // Each sink is unadvised with the cookie Advise returned for it, in list
                        // order. An exception from any Unadvise ends the loop and skips the
                        // release below.
                        foreach (_ISIPClientCtlEvents_SinkHelper tmpSinkHelper in m_aEventSinkHelpers)
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                        // This comes after the loop because Unadvise needs the live connection
                        // point. Releasing it first would leave the sinks advised with nothing to
                        // call Unadvise on.
                        Marshal.ReleaseComObject(m_ConnectionPoint);
                    }
                }
                catch (Exception)
                {
                }
                finally
                {
                    // Because these are cleared in finally, a later run of this body, through
                    // Dispose or the collector, finds m_ConnectionPoint null. It then skips the
                    // loop and the release.
                    m_ConnectionPoint = null;
                    m_aEventSinkHelpers = null;
                }
            }
        }

        // C# implements an interface event only through an event declaration, so each event of
        // _ISIPClientCtlEvents_Event forwards to its add_ and remove_ method.

        event _ISIPClientCtlEvents_OnStunSuccessEventHandler _ISIPClientCtlEvents_Event.OnStunSuccess
        {
            // These events are explicit implementations, so they can be reached only through an
            // _ISIPClientCtlEvents_Event reference, not through a variable typed as the provider
            // class. Each accessor passes the handler on unchanged and keeps no state of its own.
            add { add_OnStunSuccess(value); }
            remove { remove_OnStunSuccess(value); }
        }

        event _ISIPClientCtlEvents_OnStunFailureEventHandler _ISIPClientCtlEvents_Event.OnStunFailure
        {
            add { add_OnStunFailure(value); }
            remove { remove_OnStunFailure(value); }
        }

        event _ISIPClientCtlEvents_OnRegistrationSuccessEventHandler _ISIPClientCtlEvents_Event.OnRegistrationSuccess
        {
            add { add_OnRegistrationSuccess(value); }
            remove { remove_OnRegistrationSuccess(value); }
        }

        event _ISIPClientCtlEvents_OnRegistrationFailureEventHandler _ISIPClientCtlEvents_Event.OnRegistrationFailure
        {
            add { add_OnRegistrationFailure(value); }
            remove { remove_OnRegistrationFailure(value); }
        }

        event _ISIPClientCtlEvents_OnUnregistrationEventHandler _ISIPClientCtlEvents_Event.OnUnregistration
        {
            add { add_OnUnregistration(value); }
            remove { remove_OnUnregistration(value); }
        }

        event _ISIPClientCtlEvents_OnReregistrationEventHandler _ISIPClientCtlEvents_Event.OnReregistration
        {
            add { add_OnReregistration(value); }
            remove { remove_OnReregistration(value); }
        }

        /// <summary>
        /// The wrapper subscribes here, and through OnConnected and OnTerminatedLine below. It
        /// reaches these accessors by holding the provider as _ISIPClientCtlEvents_Event.
        /// </summary>
        event _ISIPClientCtlEvents_OnAlertingEventHandler _ISIPClientCtlEvents_Event.OnAlerting
        {
            add { add_OnAlerting(value); }
            remove { remove_OnAlerting(value); }
        }

        event _ISIPClientCtlEvents_OnConnectedEventHandler _ISIPClientCtlEvents_Event.OnConnected
        {
            add { add_OnConnected(value); }
            remove { remove_OnConnected(value); }
        }

        event _ISIPClientCtlEvents_OnRedirectSuccessEventHandler _ISIPClientCtlEvents_Event.OnRedirectSuccess
        {
            add { add_OnRedirectSuccess(value); }
            remove { remove_OnRedirectSuccess(value); }
        }

        event _ISIPClientCtlEvents_OnRedirectFailureEventHandler _ISIPClientCtlEvents_Event.OnRedirectFailure
        {
            add { add_OnRedirectFailure(value); }
            remove { remove_OnRedirectFailure(value); }
        }

        event _ISIPClientCtlEvents_OnDTMFEventHandler _ISIPClientCtlEvents_Event.OnDTMF
        {
            add { add_OnDTMF(value); }
            remove { remove_OnDTMF(value); }
        }

        event _ISIPClientCtlEvents_OnTerminatedLineEventHandler _ISIPClientCtlEvents_Event.OnTerminatedLine
        {
            add { add_OnTerminatedLine(value); }
            remove { remove_OnTerminatedLine(value); }
        }

        event _ISIPClientCtlEvents_OnConnectingLineEventHandler _ISIPClientCtlEvents_Event.OnConnectingLine
        {
            add { add_OnConnectingLine(value); }
            remove { remove_OnConnectingLine(value); }
        }

        event _ISIPClientCtlEvents_OnPlayfileStopEventHandler _ISIPClientCtlEvents_Event.OnPlayfileStop
        {
            add { add_OnPlayfileStop(value); }
            remove { remove_OnPlayfileStop(value); }
        }

        event _ISIPClientCtlEvents_OnHoldEventHandler _ISIPClientCtlEvents_Event.OnHold
        {
            add { add_OnHold(value); }
            remove { remove_OnHold(value); }
        }

        event _ISIPClientCtlEvents_OnRemoteHoldEventHandler _ISIPClientCtlEvents_Event.OnRemoteHold
        {
            add { add_OnRemoteHold(value); }
            remove { remove_OnRemoteHold(value); }
        }

        event _ISIPClientCtlEvents_OnPIMIncomingMessageEventHandler _ISIPClientCtlEvents_Event.OnPIMIncomingMessage
        {
            add { add_OnPIMIncomingMessage(value); }
            remove { remove_OnPIMIncomingMessage(value); }
        }

        event _ISIPClientCtlEvents_OnLocalMediaStartedEventHandler _ISIPClientCtlEvents_Event.OnLocalMediaStarted
        {
            add { add_OnLocalMediaStarted(value); }
            remove { remove_OnLocalMediaStarted(value); }
        }

        event _ISIPClientCtlEvents_OnLocalMediaStopedEventHandler _ISIPClientCtlEvents_Event.OnLocalMediaStoped
        {
            add { add_OnLocalMediaStoped(value); }
            remove { remove_OnLocalMediaStoped(value); }
        }

        event _ISIPClientCtlEvents_OnRemoteMediaStartedEventHandler _ISIPClientCtlEvents_Event.OnRemoteMediaStarted
        {
            add { add_OnRemoteMediaStarted(value); }
            remove { remove_OnRemoteMediaStarted(value); }
        }

        event _ISIPClientCtlEvents_OnRemoteMediaStopedEventHandler _ISIPClientCtlEvents_Event.OnRemoteMediaStoped
        {
            add { add_OnRemoteMediaStoped(value); }
            remove { remove_OnRemoteMediaStoped(value); }
        }

        event _ISIPClientCtlEvents_OnOutgoingSipRequestEventHandler _ISIPClientCtlEvents_Event.OnOutgoingSipRequest
        {
            add { add_OnOutgoingSipRequest(value); }
            remove { remove_OnOutgoingSipRequest(value); }
        }

        event _ISIPClientCtlEvents_OnOutgoingSipResponseEventHandler _ISIPClientCtlEvents_Event.OnOutgoingSipResponse
        {
            add { add_OnOutgoingSipResponse(value); }
            remove { remove_OnOutgoingSipResponse(value); }
        }

        event _ISIPClientCtlEvents_OnIncomingSipRequestEventHandler _ISIPClientCtlEvents_Event.OnIncomingSipRequest
        {
            add { add_OnIncomingSipRequest(value); }
            remove { remove_OnIncomingSipRequest(value); }
        }

        /// <summary>
        /// The last pair works like every pair above: one call to the matching add_ or remove_, and
        /// nothing else.
        /// </summary>
        event _ISIPClientCtlEvents_OnIncomingSipResponseEventHandler _ISIPClientCtlEvents_Event.OnIncomingSipResponse
        {
            add { add_OnIncomingSipResponse(value); }
            remove { remove_OnIncomingSipResponse(value); }
        }
    }
}
