/*
 * Connects .NET event handlers to a COM object's outgoing event interface. The constructor keeps
 * the source object as a connection-point container, and the first add_ call runs Init to find the
 * connection point for one fixed interface ID and to create the helper list. Every add_ method
 * makes its own sink helper, advises it on the connection point and records the returned cookie
 * and the handler in it. Every remove_ method finds the first helper holding that handler,
 * unadvises it by cookie and, if it was the last helper of any event kind, releases the connection
 * point so the next add_ starts over with Init. All add_ and remove_ methods lock the provider
 * instance, so registration changes run one at a time.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;

namespace SIPActiveXLib
{
    internal sealed partial class _ISIPClientCtlEvents_EventProvider
    : SIPActiveXLib._ISIPClientCtlEvents_Event, IDisposable
    {
        /// <summary>
        /// Set once by the constructor and never cleared. It is read only by Init, so it must stay
        /// alive after the connection point is released, because a later add_ call looks the
        /// connection point up again through it.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// One entry per successful add_ call, whatever the event kind, so the count covers all
        /// events together. It is null before the first add_ and again after the last remove_, and
        /// every remove_ method treats null as "nothing subscribed".
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null before the first add_ and after the last helper is removed. Every add_ method uses
        /// null here as its signal to run Init, so this field and m_aEventSinkHelpers are set and
        /// cleared together.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Looks up the connection point for the fixed event interface ID on the stored container
        /// and starts an empty helper list. It runs only from add_ methods, under their lock, when
        /// m_ConnectionPoint is null.
        /// </summary>
        private void Init()
        {
            // Receives the out value of FindConnectionPoint; m_ConnectionPoint is assigned only
            // after the lookup returns.
            IConnectionPoint tmpConnectionPoint = null;
            // Fixed interface ID of the event interface whose connection point is wanted; it must
            // match the interface the sink helpers implement for Advise to accept them.
            Guid tmpIID = new Guid(0xB55B9385, 0x2A97, 0x4761, 0xBD, 0xA1,
                0x18, 0xEA, 0x7, 0x9, 0xAC, 0xA4);
            // The ComTypes interface reports a failing result as an exception, so if the container
            // has no such connection point, Init stops here, m_ConnectionPoint stays null and no
            // list is created.
            m_ConnectionPointContainer.FindConnectionPoint(ref tmpIID,
                out tmpConnectionPoint);
            m_ConnectionPoint = tmpConnectionPoint;

            // A fresh list is right here because Init runs only when m_ConnectionPoint is null,
            // which happens at the start and after the last remove_, and that removal also nulls
            // the list.
            m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Subscribes handler to the STUN-success callback. A new helper is advised on the
        /// connection point, then given its cookie and the handler, then appended to the shared
        /// list. Each call adds one helper, so adding the same handler twice advises two sinks.
        /// </summary>
        public void add_OnStunSuccess(_ISIPClientCtlEvents_OnStunSuccessEventHandler
            handler)
        {
            // Every add_ and remove_ method locks this same instance, so the null checks, Init and
            // the list changes of one call cannot interleave with another call's.
            lock (this)
            {
                // Lazy setup: the connection point is looked up only when the first handler of any
                // kind arrives, or again after the last one was removed.
                if (m_ConnectionPoint == null)
                    Init();

                // One helper per subscription; only this event's delegate field is set on it, and
                // the other delegate fields stay null.
                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                // Initial value only; Advise overwrites it through the out parameter.
                int tmpCookie = 0;

                // Registers the helper with the COM source. If Advise throws, the helper is never
                // added to the list and the provider's state is unchanged.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                // The cookie is the only handle Unadvise accepts, so it is kept with the helper it
                // belongs to.
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // This field is what remove_OnStunSuccess compares against to find the helper
                // again.
                tmpSinkHelper.m_OnStunSuccessDelegate = handler;
                // Appended last, after the COM registration has succeeded, so the list holds only
                // advised helpers.
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes handler from the STUN-success callback by searching the shared list for the
        /// first helper whose STUN-success delegate equals it. That helper is unadvised and
        /// dropped; if it was the only helper left, the connection point is released too. An
        /// unknown handler, or a call with nothing subscribed, changes nothing.
        /// </summary>
        public void remove_OnStunSuccess(_ISIPClientCtlEvents_OnStunSuccessEventHandler
         handler)
        {
            // Same lock as the add_ methods, so the list cannot change during the search below.
            lock (this)
            {
                // Null means no handler of any kind is subscribed, so the call returns without
                // doing anything.
                if (m_aEventSinkHelpers != null)
                {
                    // Count is read before the loop; the loop leaves by break right after
                    // RemoveAt, so the count is never used after the list shrinks.
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        // The list holds only sink helpers, added by the add_ methods, so this
                        // cast matches every entry.
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Helpers made for other events have a null field here and are skipped.
                        // Delegate equality compares the target and the method, so a new delegate
                        // built from the same method and object still matches.
                        if ((tmpSinkHelper.m_OnStunSuccessDelegate != null)
                            && (tmpSinkHelper.m_OnStunSuccessDelegate.Equals(handler)))
                        {
                            // Removed by index before unadvising; the loop breaks right after, so
                            // the shifted indices are never read.
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects just this helper's sink by the cookie Advise returned;
                            // other helpers keep their registrations.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // iCount is the size before removal, so 1 means the list is now empty.
                            // Example: with OnHold and OnDTMF subscribed, removing OnHold sees 2
                            // and keeps the connection point; removing OnDTMF then sees 1 and
                            // releases it.
                            if (iCount == 1)
                            {
                                // Drops the runtime wrapper's reference to the connection point,
                                // since no sink is advised on it any more.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                // Null makes the next add_ of any event run Init again.
                                m_ConnectionPoint = null;
                                // Cleared with the connection point so that later remove_ calls
                                // return at their null check.
                                m_aEventSinkHelpers = null;
                            }
                            // Only the first match is removed; a handler added twice needs two
                            // remove_ calls.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the STUN-failure callback, storing it in m_OnStunFailureDelegate
        /// of a helper of its own. It shares the connection point and the list with every other
        /// event, so the first add_ of any kind runs Init.
        /// </summary>
        public void add_OnStunFailure(_ISIPClientCtlEvents_OnStunFailureEventHandler
            handler)
        {
            // Serializes this add_ with all other add_ and remove_ calls on the same provider.
            lock (this)
            {
                // True at the first subscription and after the last removal; Init fills in both
                // m_ConnectionPoint and the list.
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                // Placeholder before the out parameter of Advise fills it.
                int tmpCookie = 0;

                // Advise must succeed before the helper is recorded; a failure propagates and
                // leaves the list as it was.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Only this field is set, which is how remove_OnStunFailure later tells this
                // helper apart from helpers for other events.
                tmpSinkHelper.m_OnStunFailureDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose STUN-failure delegate equals handler. It unadvises
        /// that helper by its cookie and releases the connection point when that helper was the
        /// last entry in the list.
        /// </summary>
        public void remove_OnStunFailure(_ISIPClientCtlEvents_OnStunFailureEventHandler
         handler)
        {
            lock (this)
            {
                // Nothing subscribed, or everything already removed, leaves the list null and
                // makes this call do nothing.
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Helpers for other events keep this field null and fail the first test;
                        // Equals then matches on the delegate's target and method.
                        if ((tmpSinkHelper.m_OnStunFailureDelegate != null)
                            && (tmpSinkHelper.m_OnStunFailureDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // The cookie stored at add time picks out which advised sink to
                            // disconnect.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // The check is on the total of all helpers, not just STUN-failure
                            // ones, so the connection point stays while any other event is
                            // subscribed.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the registration-success callback through its own advised helper.
        /// The helper's cookie and delegate are filled in after Advise returns and before the
        /// helper joins the list.
        /// </summary>
        public void add_OnRegistrationSuccess(_ISIPClientCtlEvents_OnRegistrationSuccessEventHandler
            handler)
        {
            lock (this)
            {
                // Any earlier add_ of another event already set m_ConnectionPoint, so in that case
                // Init is skipped and the same connection point is reused.
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Each helper gets its own Advise and its own cookie, even when the same handler
                // is added again.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored so remove_OnRegistrationSuccess can find this helper by delegate
                // equality.
                tmpSinkHelper.m_OnRegistrationSuccessDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose registration-success delegate equals handler; other
        /// helpers holding the same handler stay registered.
        /// </summary>
        public void remove_OnRegistrationSuccess(_ISIPClientCtlEvents_OnRegistrationSuccessEventHandler
         handler)
        {
            lock (this)
            {
                // Guards against a call before any add_ or after the last remove_, when the list
                // is null.
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // A null field means the helper was made for another event and is passed
                        // over.
                        if ((tmpSinkHelper.m_OnRegistrationSuccessDelegate != null)
                            && (tmpSinkHelper.m_OnRegistrationSuccessDelegate.Equals(handler)))
                        {
                            // The helper leaves the list first; the cookie read on the next line
                            // comes from the local copy.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Example: with one registration-success helper and nothing else
                            // subscribed, iCount is 1, so the connection point is released and the
                            // provider returns to its starting state.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the registration-failure callback, with the same order of steps as
        /// the other add_ methods: lazy Init, Advise, cookie, delegate, append.
        /// </summary>
        public void add_OnRegistrationFailure(_ISIPClientCtlEvents_OnRegistrationFailureEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Registers the new sink and returns a cookie; if this throws, the helper is
                // simply dropped.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // The only delegate field set on this helper, so it answers to
                // remove_OnRegistrationFailure alone.
                tmpSinkHelper.m_OnRegistrationFailureDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose registration-failure delegate equals handler,
        /// unadvises it and, if the list held only that helper, releases the connection point.
        /// </summary>
        public void remove_OnRegistrationFailure(_ISIPClientCtlEvents_OnRegistrationFailureEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Skips helpers for other events by the null test before comparing
                        // delegates.
                        if ((tmpSinkHelper.m_OnRegistrationFailureDelegate != null)
                            && (tmpSinkHelper.m_OnRegistrationFailureDelegate.Equals(handler)))
                        {
                            // Index removal is valid because the loop breaks right after and never
                            // reads past the shrunk list.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // A list size of 1 before removal means no sink of any event remains
                            // after this one goes.
                            if (iCount == 1)
                            {
                                // Released only once no helper remains advised on it.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the unregistration callback, giving it a separately advised sink
        /// helper and appending it to the shared list.
        /// </summary>
        public void add_OnUnregistration(_ISIPClientCtlEvents_OnUnregistrationEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // The helper is advised before its delegate is stored, and the cookie is copied in
                // just after.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored here so remove_OnUnregistration can match it later by delegate equality.
                tmpSinkHelper.m_OnUnregistrationDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose unregistration delegate equals handler; a handler
        /// never added leaves everything as it was.
        /// </summary>
        public void remove_OnUnregistration(_ISIPClientCtlEvents_OnUnregistrationEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Only helpers created by add_OnUnregistration have this field set.
                        if ((tmpSinkHelper.m_OnUnregistrationDelegate != null)
                            && (tmpSinkHelper.m_OnUnregistrationDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvise uses this helper's own cookie, so other sinks on the same
                            // connection point stay connected.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Example: three helpers for mixed events give iCount 3, so removing
                            // one keeps the connection point and leaves two in the list.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Nulling the list makes the next add_ rely on Init to build a new
                                // one.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the re-registration callback; the first subscription of any event
        /// triggers Init before Advise is called.
        /// </summary>
        public void add_OnReregistration(_ISIPClientCtlEvents_OnReregistrationEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Connects the new sink; the out cookie is the key for its later removal.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // This is the field remove_OnReregistration tests, so the handler must be stored
                // exactly here.
                tmpSinkHelper.m_OnReregistrationDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper holding an equal re-registration delegate, unadvising it
        /// by cookie and tearing down the connection point if it was the last helper of all.
        /// </summary>
        public void remove_OnReregistration(_ISIPClientCtlEvents_OnReregistrationEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Comparison is by delegate equality, not by reference, so passing an
                        // equivalent delegate also removes the subscription.
                        if ((tmpSinkHelper.m_OnReregistrationDelegate != null)
                            && (tmpSinkHelper.m_OnReregistrationDelegate.Equals(handler)))
                        {
                            // Removal from the list happens while the lock is held, so no add_ can
                            // append between this and the Unadvise.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // When other helpers remain, the connection point and list are kept
                            // for them.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Stops after the first match; the loop never continues over the
                            // shortened list.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the alerting callback through a new helper that is advised,
        /// stamped with its cookie and handler, then listed.
        /// </summary>
        public void add_OnAlerting(_ISIPClientCtlEvents_OnAlertingEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // If the connection point rejects the sink, the exception leaves this method
                // before the helper is recorded.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Marks the helper as an alerting subscription; every other delegate field on it
                // stays null.
                tmpSinkHelper.m_OnAlertingDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose alerting delegate equals handler, removing one
        /// registration per call.
        /// </summary>
        public void remove_OnAlerting(_ISIPClientCtlEvents_OnAlertingEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Null field means the helper serves another event; it is passed over.
                        if ((tmpSinkHelper.m_OnAlertingDelegate != null)
                            && (tmpSinkHelper.m_OnAlertingDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects this one sink; the cookie came from the Advise call in
                            // add_OnAlerting.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Only when this was the single helper in the list does teardown
                            // happen.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // With the list null, remove_ calls return early until an add_
                                // runs Init again.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the connected callback with its own sink helper, sharing the one
        /// connection point found by Init.
        /// </summary>
        public void add_OnConnected(_ISIPClientCtlEvents_OnConnectedEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Each subscription advises separately, so the COM source holds one sink per added
                // handler.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Recorded for remove_OnConnected, which finds the helper by this field.
                tmpSinkHelper.m_OnConnectedDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose connected delegate equals handler and, when it was
        /// the last helper, releases the connection point.
        /// </summary>
        public void remove_OnConnected(_ISIPClientCtlEvents_OnConnectedEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // The null test comes first so Equals is never called on a missing
                        // delegate.
                        if ((tmpSinkHelper.m_OnConnectedDelegate != null)
                            && (tmpSinkHelper.m_OnConnectedDelegate.Equals(handler)))
                        {
                            // The entry is taken out of the list before its sink is unadvised.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Counts every helper, so a remaining subscription to any event keeps
                            // the connection point alive.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Cleared so a later add_ sees a null connection point and runs
                                // Init.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the redirect-success callback, advising a new helper and keeping
        /// it in the shared list until removed.
        /// </summary>
        public void add_OnRedirectSuccess(_ISIPClientCtlEvents_OnRedirectSuccessEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // The out cookie is copied into the helper on the next line for Unadvise later.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Sets only the redirect-success slot of the helper.
                tmpSinkHelper.m_OnRedirectSuccessDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose redirect-success delegate equals handler; duplicates
        /// stay until removed one at a time.
        /// </summary>
        public void remove_OnRedirectSuccess(_ISIPClientCtlEvents_OnRedirectSuccessEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Matches by target and method, so the same method bound to a different
                        // object does not match.
                        if ((tmpSinkHelper.m_OnRedirectSuccessDelegate != null)
                            && (tmpSinkHelper.m_OnRedirectSuccessDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // The stored cookie identifies this sink to the connection point.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Example: one redirect-success helper plus one DTMF helper gives
                            // iCount 2, so the connection point is kept.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Leaves after the first removal, so at most one helper goes per call.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the redirect-failure callback; Init runs first if no connection
        /// point is held.
        /// </summary>
        public void add_OnRedirectFailure(_ISIPClientCtlEvents_OnRedirectFailureEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // A failing Advise throws out of the lock block and leaves no helper behind.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Kept in the redirect-failure slot for remove_OnRedirectFailure to compare
                // against.
                tmpSinkHelper.m_OnRedirectFailureDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose redirect-failure delegate equals handler, unadvising
        /// it and releasing the connection point if no other helper is left.
        /// </summary>
        public void remove_OnRedirectFailure(_ISIPClientCtlEvents_OnRedirectFailureEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Helpers for other events fail the null test and are skipped.
                        if ((tmpSinkHelper.m_OnRedirectFailureDelegate != null)
                            && (tmpSinkHelper.m_OnRedirectFailureDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvise targets only this sink; any other helper with the same
                            // handler stays advised.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Teardown happens only when the list had exactly this one helper.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // The list and connection point go back to null together, as
                                // before the first add_.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the DTMF callback with its own advised helper, following the
        /// shared add_ sequence.
        /// </summary>
        public void add_OnDTMF(_ISIPClientCtlEvents_OnDTMFEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Each call makes a new COM registration, even for a handler already subscribed.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored so remove_OnDTMF can find this helper again.
                tmpSinkHelper.m_OnDTMFDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose DTMF delegate equals handler; with no subscriptions
        /// at all the call returns at the null check.
        /// </summary>
        public void remove_OnDTMF(_ISIPClientCtlEvents_OnDTMFEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Only helpers made by add_OnDTMF carry a value here.
                        if ((tmpSinkHelper.m_OnDTMFDelegate != null)
                            && (tmpSinkHelper.m_OnDTMFDelegate.Equals(handler)))
                        {
                            // Removed by index under the lock, then the loop ends.
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // iCount 1 means this helper was the last subscription of any event.
                            if (iCount == 1)
                            {
                                // Releases the wrapper reference once nothing is advised on this
                                // connection point.
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the terminated-line callback through a new helper, advised and
        /// then appended to the shared list.
        /// </summary>
        public void add_OnTerminatedLine(_ISIPClientCtlEvents_OnTerminatedLineEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Advise comes after the lazy Init above, which guarantees m_ConnectionPoint is
                // set here unless Init threw.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Sets the terminated-line slot; this is what the matching remove_ looks at.
                tmpSinkHelper.m_OnTerminatedLineDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose terminated-line delegate equals handler and releases
        /// the connection point when it was the only helper.
        /// </summary>
        public void remove_OnTerminatedLine(_ISIPClientCtlEvents_OnTerminatedLineEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // A helper with a null field here belongs to another event and is ignored.
                        if ((tmpSinkHelper.m_OnTerminatedLineDelegate != null)
                            && (tmpSinkHelper.m_OnTerminatedLineDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects the sink registered under this helper's cookie.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Any helper left for another event keeps the connection point held.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // One removal per call; a handler added twice needs a second call.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the connecting-line callback, advising a dedicated helper and
        /// recording it in the list.
        /// </summary>
        public void add_OnConnectingLine(_ISIPClientCtlEvents_OnConnectingLineEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // The connection point returns a cookie unique to this registration.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Only the connecting-line slot is filled on this helper.
                tmpSinkHelper.m_OnConnectingLineDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose connecting-line delegate equals handler, leaving
        /// other helpers in place.
        /// </summary>
        public void remove_OnConnectingLine(_ISIPClientCtlEvents_OnConnectingLineEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Null test first, then delegate equality on target and method.
                        if ((tmpSinkHelper.m_OnConnectingLineDelegate != null)
                            && (tmpSinkHelper.m_OnConnectingLineDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Removes this sink's registration from the COM source by its own
                            // cookie.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Example: if this is the only subscription, iCount is 1 and the
                            // provider releases the connection point and list.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Exits at the first match, so the stale iCount never drives another
                            // pass.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the play-file-stop callback using a new advised helper in the
        /// shared list.
        /// </summary>
        public void add_OnPlayfileStop(_ISIPClientCtlEvents_OnPlayfileStopEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Registration happens before the helper is recorded, so a failure leaves the list
                // untouched.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored where remove_OnPlayfileStop will look for it.
                tmpSinkHelper.m_OnPlayfileStopDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose play-file-stop delegate equals handler, releasing
        /// the connection point if no other helper remains.
        /// </summary>
        public void remove_OnPlayfileStop(_ISIPClientCtlEvents_OnPlayfileStopEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Skips helpers for other events, whose play-file-stop field is null.
                        if ((tmpSinkHelper.m_OnPlayfileStopDelegate != null)
                            && (tmpSinkHelper.m_OnPlayfileStopDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Uses the cookie saved in add_OnPlayfileStop.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // The size before removal decides teardown; 1 means nothing is left.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Null list makes remove_ calls no-ops until the next add_.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the hold callback; the helper gets its cookie from Advise and its
        /// delegate in the hold slot.
        /// </summary>
        public void add_OnHold(_ISIPClientCtlEvents_OnHoldEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Each hold subscription has its own sink registration on the shared connection
                // point.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // The remove_OnHold search compares against this field.
                tmpSinkHelper.m_OnHoldDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose hold delegate equals handler; other events' helpers
        /// are untouched.
        /// </summary>
        public void remove_OnHold(_ISIPClientCtlEvents_OnHoldEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Only hold helpers pass the null test.
                        if ((tmpSinkHelper.m_OnHoldDelegate != null)
                            && (tmpSinkHelper.m_OnHoldDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects just this sink; the connection point itself is released
                            // only below.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // If other helpers remain, iCount is above 1 and the connection point
                            // is kept.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // A single removal per call.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the remote-hold callback through a separate advised helper.
        /// </summary>
        public void add_OnRemoteHold(_ISIPClientCtlEvents_OnRemoteHoldEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Advise may throw; in that case the helper is not listed and nothing needs
                // undoing.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Sets the remote-hold slot, distinct from the hold slot used by add_OnHold.
                tmpSinkHelper.m_OnRemoteHoldDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose remote-hold delegate equals handler, with teardown
        /// when it was the last helper.
        /// </summary>
        public void remove_OnRemoteHold(_ISIPClientCtlEvents_OnRemoteHoldEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // A hold helper has a null remote-hold field and is skipped here.
                        if ((tmpSinkHelper.m_OnRemoteHoldDelegate != null)
                            && (tmpSinkHelper.m_OnRemoteHoldDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Ends this sink's registration via its stored cookie.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // iCount 1 before removal means the list is now empty.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Reset to null so later add_ calls go through Init.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the incoming PIM message callback with a dedicated helper, advised
        /// before it is listed.
        /// </summary>
        public void add_OnPIMIncomingMessage(_ISIPClientCtlEvents_OnPIMIncomingMessageEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // The new sink is registered and identified by the returned cookie.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored in the PIM-message slot that the matching remove_ tests.
                tmpSinkHelper.m_OnPIMIncomingMessageDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose PIM-message delegate equals handler and releases the
        /// connection point if it was the only one left.
        /// </summary>
        public void remove_OnPIMIncomingMessage(_ISIPClientCtlEvents_OnPIMIncomingMessageEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Helpers for every other event have null here and are passed over.
                        if ((tmpSinkHelper.m_OnPIMIncomingMessageDelegate != null)
                            && (tmpSinkHelper.m_OnPIMIncomingMessageDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvise by this helper's cookie leaves other registrations intact.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Example: with two PIM-message helpers for the same handler, the
                            // first remove sees iCount 2 and keeps everything else.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Only the first of any duplicate helpers is removed by this call.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the local-media-started callback through its own advised helper.
        /// </summary>
        public void add_OnLocalMediaStarted(_ISIPClientCtlEvents_OnLocalMediaStartedEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Advise follows Init, so the connection point is in place.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // The local-media-started slot is the one remove_OnLocalMediaStarted matches.
                tmpSinkHelper.m_OnLocalMediaStartedDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose local-media-started delegate equals handler.
        /// </summary>
        public void remove_OnLocalMediaStarted(_ISIPClientCtlEvents_OnLocalMediaStartedEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // The null test keeps helpers of other events out of the comparison.
                        if ((tmpSinkHelper.m_OnLocalMediaStartedDelegate != null)
                            && (tmpSinkHelper.m_OnLocalMediaStartedDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects this helper's sink using its stored cookie.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Teardown only when this helper was the whole list.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // List set to null along with the connection point.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the local-media-stopped callback by advising a new helper and
        /// listing it.
        /// </summary>
        public void add_OnLocalMediaStoped(_ISIPClientCtlEvents_OnLocalMediaStopedEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Each call creates a separate registration with its own cookie.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored for the matching remove_ to find by equality.
                tmpSinkHelper.m_OnLocalMediaStopedDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose local-media-stopped delegate equals handler,
        /// releasing the connection point when none remain.
        /// </summary>
        public void remove_OnLocalMediaStoped(_ISIPClientCtlEvents_OnLocalMediaStopedEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Only helpers from add_OnLocalMediaStoped have a value here.
                        if ((tmpSinkHelper.m_OnLocalMediaStopedDelegate != null)
                            && (tmpSinkHelper.m_OnLocalMediaStopedDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // The cookie from add time ends exactly this registration.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // A count above 1 means other subscriptions still need the connection
                            // point.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Stops after the first match.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the remote-media-started callback through a dedicated advised
        /// helper.
        /// </summary>
        public void add_OnRemoteMediaStarted(_ISIPClientCtlEvents_OnRemoteMediaStartedEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // If Advise fails, the exception leaves the provider as it was.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Sets only the remote-media-started slot.
                tmpSinkHelper.m_OnRemoteMediaStartedDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose remote-media-started delegate equals handler.
        /// </summary>
        public void remove_OnRemoteMediaStarted(_ISIPClientCtlEvents_OnRemoteMediaStartedEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Helpers for other events are skipped by the null test.
                        if ((tmpSinkHelper.m_OnRemoteMediaStartedDelegate != null)
                            && (tmpSinkHelper.m_OnRemoteMediaStartedDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Ends this sink's registration by cookie.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // With iCount 1 the list is empty after removal, so the connection
                            // point is released.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Nulled with the connection point to restore the starting state.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the remote-media-stopped callback with its own advised helper.
        /// </summary>
        public void add_OnRemoteMediaStoped(_ISIPClientCtlEvents_OnRemoteMediaStopedEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Registers the sink and returns a cookie for later Unadvise.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored in the remote-media-stopped slot.
                tmpSinkHelper.m_OnRemoteMediaStopedDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose remote-media-stopped delegate equals handler.
        /// </summary>
        public void remove_OnRemoteMediaStoped(_ISIPClientCtlEvents_OnRemoteMediaStopedEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Null for helpers made by other add_ methods.
                        if ((tmpSinkHelper.m_OnRemoteMediaStopedDelegate != null)
                            && (tmpSinkHelper.m_OnRemoteMediaStopedDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects just this helper's registration.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Teardown only if this was the last helper of any event.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // One removal per call.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the outgoing SIP request callback through its own advised helper
        /// in the shared list.
        /// </summary>
        public void add_OnOutgoingSipRequest(_ISIPClientCtlEvents_OnOutgoingSipRequestEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // The registration gets its own cookie even if this handler is already subscribed.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored where remove_OnOutgoingSipRequest compares.
                tmpSinkHelper.m_OnOutgoingSipRequestDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose outgoing-request delegate equals handler.
        /// </summary>
        public void remove_OnOutgoingSipRequest(_ISIPClientCtlEvents_OnOutgoingSipRequestEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Skips helpers whose outgoing-request slot is null.
                        if ((tmpSinkHelper.m_OnOutgoingSipRequestDelegate != null)
                            && (tmpSinkHelper.m_OnOutgoingSipRequestDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvise by the cookie stored when this helper was added.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Example: an outgoing-request helper and an outgoing-response helper
                            // give iCount 2; removing either keeps the connection point.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Null list marks that nothing is subscribed.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the outgoing SIP response callback with its own advised helper.
        /// </summary>
        public void add_OnOutgoingSipResponse(_ISIPClientCtlEvents_OnOutgoingSipResponseEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Advise first; the helper is recorded only if it succeeds.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // The outgoing-response slot, separate from the outgoing-request slot.
                tmpSinkHelper.m_OnOutgoingSipResponseDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose outgoing-response delegate equals handler.
        /// </summary>
        public void remove_OnOutgoingSipResponse(_ISIPClientCtlEvents_OnOutgoingSipResponseEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Request helpers have a null response field and do not match here.
                        if ((tmpSinkHelper.m_OnOutgoingSipResponseDelegate != null)
                            && (tmpSinkHelper.m_OnOutgoingSipResponseDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Disconnects this helper's sink by its cookie.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // The list held only this helper, so the connection point has no sinks
                            // left.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Leaves after the first removal.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the incoming SIP request callback, advising a new helper and
        /// listing it.
        /// </summary>
        public void add_OnIncomingSipRequest(_ISIPClientCtlEvents_OnIncomingSipRequestEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Separate registration and cookie for each call.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored for remove_OnIncomingSipRequest to match.
                tmpSinkHelper.m_OnIncomingSipRequestDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose incoming-request delegate equals handler.
        /// </summary>
        public void remove_OnIncomingSipRequest(_ISIPClientCtlEvents_OnIncomingSipRequestEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Only incoming-request helpers carry a value here.
                        if ((tmpSinkHelper.m_OnIncomingSipRequestDelegate != null)
                            && (tmpSinkHelper.m_OnIncomingSipRequestDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Ends this one registration on the shared connection point.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // Teardown happens when iCount was 1.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                // Nulled together with the connection point.
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Subscribes handler to the incoming SIP response callback through a dedicated advised
        /// helper.
        /// </summary>
        public void add_OnIncomingSipResponse(_ISIPClientCtlEvents_OnIncomingSipResponseEventHandler
            handler)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                    Init();

                _ISIPClientCtlEvents_SinkHelper tmpSinkHelper = new
                    _ISIPClientCtlEvents_SinkHelper();
                int tmpCookie = 0;

                // Init has run by now unless it threw, so the connection point is available.
                m_ConnectionPoint.Advise(tmpSinkHelper, out tmpCookie);
                tmpSinkHelper.m_dwCookie = tmpCookie;
                // Stored in the incoming-response slot.
                tmpSinkHelper.m_OnIncomingSipResponseDelegate = handler;
                m_aEventSinkHelpers.Add(tmpSinkHelper);
            }
        }

        /// <summary>
        /// Unsubscribes the first helper whose incoming-response delegate equals handler, releasing
        /// the connection point if it was the last helper.
        /// </summary>
        public void remove_OnIncomingSipResponse(_ISIPClientCtlEvents_OnIncomingSipResponseEventHandler
         handler)
        {
            lock (this)
            {
                if (m_aEventSinkHelpers != null)
                {
                    int iCount = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < iCount; i++)
                    {
                        _ISIPClientCtlEvents_SinkHelper tmpSinkHelper =
                            (_ISIPClientCtlEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Skips helpers for every other event.
                        if ((tmpSinkHelper.m_OnIncomingSipResponseDelegate != null)
                            && (tmpSinkHelper.m_OnIncomingSipResponseDelegate.Equals(handler)))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            // Uses this helper's cookie to unadvise only its sink.
                            m_ConnectionPoint.Unadvise(tmpSinkHelper.m_dwCookie);
                            // A count of 1 before removal means no subscription of any kind
                            // remains.
                            if (iCount == 1)
                            {
                                Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Only the first matching helper is removed.
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Keeps the event source for later lookups; no connection point is found and nothing is
        /// advised until the first add_ call. A COM object without the container interface makes
        /// the cast throw InvalidCastException.
        /// </summary>
        public _ISIPClientCtlEvents_EventProvider(Object objIn)
        {
            // Query for IConnectionPointContainer.
            m_ConnectionPointContainer = (IConnectionPointContainer)objIn;
        }

        #region IDisposable Members

        /// <summary>
        /// Runs the instance's Finalize method through reflection, then tells the garbage collector
        /// not to run the finalizer again.
        /// </summary>
        public void Dispose()
        {
            // Finalize is non-public, so it is found with Instance and NonPublic binding flags and
            // called with no arguments.
            GetType().GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
            // Without this, the finalizer would run a second time when the object is collected.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
