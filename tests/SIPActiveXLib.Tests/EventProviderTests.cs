using System;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SIPActiveXLib;
using SIPClientCtlStub;
using Xunit;

namespace SIPActiveXLib.Tests
{
    /// <summary>
    /// Subscriptions through the event provider over the stand-in control. A call from a second
    /// stand-in makes the first one ring, which raises OnAlerting. Events reach the sinks in
    /// subscription order on one thread, so once the sink advised last has an event, every
    /// earlier sink has had it too.
    /// </summary>
    public class EventProviderTests : IDisposable
    {
        private readonly SIPClientCtl callee, caller;
        private readonly int calleePort, callerPort;
        /// <summary>
        /// Counts the OnAlerting events Keeper sees; written with Interlocked on the control's
        /// event thread and polled by Ring on the test thread.
        /// </summary>
        private int keeperCount;

        public EventProviderTests()
        {
            callee = Start(out calleePort);
            caller = Start(out callerPort);
        }

        public void Dispose()
        {
            caller.Shutdown();
            callee.Shutdown();
        }

        private static SIPClientCtl Start(out int port)
        {
            // Binding port 0 lets the system pick a free port, which is read and released so
            // Initialize can bind that number. Ten lines let one test leave several unanswered
            // calls ringing: with the default single line, the second ring would get 486 Busy Here
            // and raise no OnAlerting.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            SIPClientCtl control = new SIPClientCtl { MaxPhoneLines = 10, UserID = "test", TCPPort = port };
            control.Initialize("127.0.0.1");
            return control;
        }

        /// <summary>
        /// Polls every 20 ms for up to 10 seconds, then asserts once more so that a timeout fails
        /// the test.
        /// </summary>
        private static void WaitFor(Func<bool> condition)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (!condition() && watch.ElapsedMilliseconds < 10000)
                Thread.Sleep(20);
            Assert.True(condition());
        }

        /// <summary>
        /// Rings the callee once and waits until the keeper sink, advised last, has the event.
        /// </summary>
        private void Ring()
        {
            // Taken before Connect, so an event that arrives before the wait starts still matches.
            int expected = keeperCount + 1;
            caller.Connect("sip:radio@127.0.0.1:" + calleePort);
            WaitFor(() => keeperCount == expected);
        }

        private void Keeper(int Line, string RemoteUri)
        {
            Interlocked.Increment(ref keeperCount);
        }

        [Fact]
        public void HandlerReceivesTheControlsEvent()
        {
            _ISIPClientCtlEvents_Event events = new _ISIPClientCtlEvents_EventProvider(callee);
            int line = 0;
            string remoteUri = null;
            events.OnAlerting += (Line, RemoteUri) => { remoteUri = RemoteUri; line = Line; };

            caller.Connect("sip:radio@127.0.0.1:" + calleePort);

            WaitFor(() => line == 1);
            Assert.Equal("sip:test@127.0.0.1:" + callerPort, remoteUri);
        }

        [Fact]
        public void EachAddNeedsItsOwnRemoveAndUnknownHandlersAreIgnored()
        {
            _ISIPClientCtlEvents_Event events = new _ISIPClientCtlEvents_EventProvider(callee);
            int count = 0;
            _ISIPClientCtlEvents_OnAlertingEventHandler handler = (Line, RemoteUri) => Interlocked.Increment(ref count);
            events.OnAlerting += handler;
            events.OnAlerting += handler;
            events.OnAlerting += Keeper;

            Ring();
            // The same handler added twice runs twice per ring, so one ring gives 2.
            Assert.Equal(2, count);

            // These lambdas are new delegates that were never added, so removing them changes
            // nothing and the next ring adds 2 more, giving 4.
            events.OnAlerting -= (Line, RemoteUri) => { };
            events.OnConnected -= Line => { };
            Ring();
            Assert.Equal(4, count);

            // One removal drops only one of the two subscriptions: 4 + 1 = 5.
            events.OnAlerting -= handler;
            Ring();
            Assert.Equal(5, count);

            // Removing the handler again, when it is no longer subscribed, is ignored, and the
            // ring adds nothing.
            events.OnAlerting -= handler;
            Ring();
            Assert.Equal(5, count);
        }

        [Fact]
        public void DisposeUnadvisesEverySink()
        {
            _ISIPClientCtlEvents_EventProvider provider = new _ISIPClientCtlEvents_EventProvider(callee);
            _ISIPClientCtlEvents_Event events = provider;
            int count = 0;
            events.OnAlerting += (Line, RemoteUri) => Interlocked.Increment(ref count);
            events.OnAlerting += (Line, RemoteUri) => Interlocked.Increment(ref count);
            ((_ISIPClientCtlEvents_Event)new _ISIPClientCtlEvents_EventProvider(callee)).OnAlerting += Keeper;

            // Keeper sits on a second provider, so it survives this Dispose and lets Ring finish;
            // a count of 0 then shows that both handlers of the first provider were unadvised.
            provider.Dispose();
            Ring();

            Assert.Equal(0, count);
        }
    }
}
