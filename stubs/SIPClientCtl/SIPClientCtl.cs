// Stand-in for the native SIP ActiveX control that SIPActiveXLib describes, which needs COM and
// cannot be had here. AxSIPClientCtl creates it by its type name. It is a small working SIP user
// agent over TCP (one connection per call; no registration, no UDP, no RTP), with its events on
// a connection point. The sound devices are a plain stand-in: fixed names, no audio path. The
// licence is never granted: SetLicenseKey refuses every name and key.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using SIPActiveXLib;

namespace SIPClientCtlStub
{
    /// <summary>
    /// Control runs on three kinds of background thread: one started by the constructor that runs
    /// queued events in order, one started by each Initialize that accepts incoming connections,
    /// and one per call that reads its messages. Read parses each message into a Message, and
    /// Handle applies it to the call's state under the shared sync lock, replying with text built
    /// by Request or Respond through Build and written by Send. Connect, AcceptCall and Disconnect
    /// work on the same calls list under that lock. Raise hands events to the single event thread,
    /// so sinks get them in cookie order and outside the lock. Initialize must come before Connect,
    /// and Sdp lists only the codecs selected beforehand.
    /// </summary>
    public class SIPClientCtl : ISIPClientCtl, IConnectionPointContainer, IConnectionPoint
    {
        private const int E_FAIL = unchecked((int)0x80004005);
        private const int CONNECT_E_NOCONNECTION = unchecked((int)0x80040200);
        private const int CONNECT_E_CANNOTCONNECT = unchecked((int)0x80040202);
        private static readonly string[] OutDevices = { "Stand-in Speaker 1", "Stand-in Speaker 2" };
        private static readonly string[] InDevices = { "Stand-in Microphone 1", "Stand-in Microphone 2" };
        private static readonly string[] CodecNames = { "PCMU", "PCMA", "GSM", "G722" };
        private static readonly int[] CodecPayloads = { 0, 8, 3, 9 };

        private readonly object sync = new object();
        private readonly SortedDictionary<int, _ISIPClientCtlEvents> sinks = new SortedDictionary<int, _ISIPClientCtlEvents>();
        private int lastCookie;
        private readonly BlockingCollection<Action> raised = new BlockingCollection<Action>();
        private readonly bool[] selectedCodecs = new bool[CodecNames.Length];
        private readonly List<Call> calls = new List<Call>();
        private TcpListener listener;
        private string localAddress;

        /// <summary>
        /// One call: its TCP connection, its dialog and its state ("calling", "cancelling",
        /// "ringing", "answered", "connected", or "ended" once the line is free again).
        /// </summary>
        private sealed class Call
        {
            public TcpClient Tcp;
            public int Line;
            public string State;
            public string RequestUri, Target, CallId, Branch, Local, Remote;
            public int CSeq = 1;
            public Message Invite;
        }

        private sealed class Message
        {
            public string First;
            public List<string> Headers = new List<string>();

            public int Status
            {
                get { return First.StartsWith("SIP/2.0 ") ? int.Parse(First.Substring(8, 3)) : 0; }
            }

            public string Method
            {
                get { return Status == 0 ? First.Split(' ')[0] : Get("CSeq").Split(' ').Last(); }
            }

            public string Get(string name)
            {
                string header = Headers.FirstOrDefault(h => Name(h) == name);
                return header == null ? "" : header.Substring(header.IndexOf(':') + 1).Trim();
            }
        }

        public SIPClientCtl()
        {
            MaxPhoneLines = 1;
            StartThread(() =>
            {
                foreach (Action action in raised.GetConsumingEnumerable())
                    action();
            });
        }

        public int MaxPhoneLines { get; set; }
        public string UserID { get; set; }
        public string RegistrationProxy { get; set; }
        public int TCPPort { get; set; }
        public int UDPPort { get; set; }
        public string OutputDeviceName { get; set; }
        public string InputDeviceName { get; set; }
        public bool SpeakerMuted { get; set; }
        public bool MicrophoneMuted { get; set; }
        public bool AGC { get; set; }
        public bool AEC { get; set; }
        public bool NoiseReduction { get; set; }
        public int MinPrefetchCount { get; set; }
        public int MaxPrefetchCount { get; set; }
        public int MicrophoneVolume { get; set; }
        public int SpeakerVolume { get; set; }
        public double MicrophoneEnergy { get { return 0; } }
        public double SpeakerEnergy { get { return 0; } }

        public void SetLicenseKey(string LicenseeName, string LicenseKey)
        {
            throw new COMException("The licence is not valid.", E_FAIL);
        }

        public bool IsInitialized
        {
            get { lock (sync) return listener != null; }
        }

        public void Initialize(string LocalIP)
        {
            lock (sync)
            {
                if (listener != null)
                    throw new COMException("Already initialized.", E_FAIL);
                TcpListener tcpListener;
                try
                {
                    tcpListener = new TcpListener(IPAddress.Parse(LocalIP), TCPPort);
                    tcpListener.Start();
                }
                catch (Exception e)
                {
                    throw new COMException(e.Message, E_FAIL);
                }
                listener = tcpListener;
                localAddress = LocalIP + ":" + ((IPEndPoint)tcpListener.LocalEndpoint).Port;
                OutputDeviceName = OutDevices[0];
                InputDeviceName = InDevices[0];
                StartThread(() =>
                {
                    while (true)
                        Serve(new Call { Tcp = tcpListener.AcceptTcpClient() });
                });
            }
        }

        public void Shutdown()
        {
            lock (sync)
            {
                if (listener != null)
                    listener.Stop();
                listener = null;
                foreach (Call call in calls)
                {
                    if (call.State == "connected" || call.State == "answered")
                        SendBye(call);
                    Close(call);
                }
            }
        }

        public int LocalIPsCount
        {
            get { return LocalIPs().Length; }
        }

        public string LocalIP(int Index)
        {
            return LocalIPs()[Index];
        }

        private static string[] LocalIPs()
        {
            return NetworkInterface.GetAllNetworkInterfaces()
                .SelectMany(n => n.GetIPProperties().UnicastAddresses)
                .Where(a => a.Address.AddressFamily == AddressFamily.InterNetwork)
                .Select(a => a.Address.ToString()).ToArray();
        }

        public int OutDevNum
        {
            get { return IsInitialized ? OutDevices.Length : 0; }
        }

        public int InDevNum
        {
            get { return IsInitialized ? InDevices.Length : 0; }
        }

        public string GetOutDevName(int Index)
        {
            return OutDevices[Index];
        }

        public string GetInDevName(int Index)
        {
            return InDevices[Index];
        }

        public int VoiceCodecCount
        {
            get { return IsInitialized ? CodecNames.Length : 0; }
        }

        public string GetVoiceCodecName(int Index)
        {
            return CodecNames[Index];
        }

        public void SelectAllVoiceCodecs()
        {
            lock (sync)
                for (int i = 0; i < selectedCodecs.Length; i++)
                    selectedCodecs[i] = true;
        }

        public void DeselectAllVoiceCodecs()
        {
            lock (sync)
                Array.Clear(selectedCodecs, 0, selectedCodecs.Length);
        }

        public void SelectVoiceCodec(int Index)
        {
            lock (sync)
                selectedCodecs[Index] = true;
        }

        /// <summary>
        /// Calls sip:user@host[:port] over TCP with an INVITE. The answer arrives as OnConnected,
        /// a refusal as OnTerminatedLine.
        /// </summary>
        public void Connect(string SipUri)
        {
            Match uri = Regex.Match(SipUri ?? "", @"^sip:(?:[^@]+@)?([^:;>]+)(?::(\d+))?");
            if (!IsInitialized || !uri.Success)
                throw new COMException("Not initialized, or not a SIP URI.", E_FAIL);
            TcpClient tcp = new TcpClient();
            try
            {
                tcp.Connect(uri.Groups[1].Value, uri.Groups[2].Success ? int.Parse(uri.Groups[2].Value) : 5060);
            }
            catch (SocketException e)
            {
                tcp.Close();
                throw new COMException(e.Message, E_FAIL);
            }
            lock (sync)
            {
                int line = FreeLine();
                if (line == 0)
                {
                    tcp.Close();
                    throw new COMException("All lines are in use.", E_FAIL);
                }
                Call call = new Call
                {
                    Tcp = tcp, Line = line, State = "calling", RequestUri = SipUri, Target = SipUri,
                    CallId = NewTag() + "@" + localAddress, Branch = "z9hG4bK" + NewTag(),
                    Local = "<sip:" + UserID + "@" + localAddress + ">;tag=" + NewTag(), Remote = "<" + SipUri + ">"
                };
                calls.Add(call);
                Send(call, Request(call, "INVITE", SipUri, call.Branch, call.CSeq, call.Remote, Sdp()));
                Serve(call);
            }
        }

        /// <summary>
        /// Answers the ringing incoming call with 200 OK; its ACK raises OnConnected.
        /// </summary>
        public void AcceptCall()
        {
            lock (sync)
            {
                Call call = calls.FirstOrDefault(c => c.State == "ringing");
                if (call == null)
                    return;
                call.State = "answered";
                Respond(call, call.Invite, "200 OK", Sdp());
            }
        }

        /// <summary>
        /// Ends the newest call: BYE when it is up, 603 when it rings here, CANCEL while it rings
        /// at the far end.
        /// </summary>
        public void Disconnect()
        {
            lock (sync)
            {
                Call call = calls.LastOrDefault();
                if (call == null)
                    return;
                if (call.State == "calling")
                {
                    call.State = "cancelling";
                    Send(call, Request(call, "CANCEL", call.RequestUri, call.Branch, 1, call.Remote, ""));
                    return;
                }
                if (call.State == "ringing")
                    Respond(call, call.Invite, "603 Decline", "");
                else if (call.State != "cancelling")
                    SendBye(call);
                End(call);
            }
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            throw new NotImplementedException();
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (riid != typeof(_ISIPClientCtlEvents).GUID)
                throw new COMException("No such connection point.", CONNECT_E_NOCONNECTION);
            ppCP = this;
        }

        public void GetConnectionInterface(out Guid pIID)
        {
            pIID = typeof(_ISIPClientCtlEvents).GUID;
        }

        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
        {
            ppCPC = this;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            _ISIPClientCtlEvents sink = pUnkSink as _ISIPClientCtlEvents;
            if (sink == null)
                throw new COMException("The sink does not implement _ISIPClientCtlEvents.", CONNECT_E_CANNOTCONNECT);
            lock (sync)
            {
                pdwCookie = ++lastCookie;
                sinks.Add(pdwCookie, sink);
            }
        }

        public void Unadvise(int dwCookie)
        {
            lock (sync)
                if (!sinks.Remove(dwCookie))
                    throw new COMException("No such connection.", CONNECT_E_NOCONNECTION);
        }

        public void EnumConnections(out IEnumConnections ppEnum)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Queues an event for the event thread, which calls it on a copy of the sinks with no
        /// lock held. A sink's failure does not keep the event from the others.
        /// </summary>
        private void Raise(Action<_ISIPClientCtlEvents> raise)
        {
            raised.Add(() =>
            {
                List<_ISIPClientCtlEvents> copy;
                lock (sync)
                    copy = sinks.Values.ToList();
                foreach (_ISIPClientCtlEvents sink in copy)
                {
                    try
                    {
                        raise(sink);
                    }
                    catch (Exception)
                    {
                    }
                }
            });
        }

        private static void StartThread(ThreadStart body)
        {
            Thread thread = new Thread(() =>
            {
                try
                {
                    body();
                }
                catch (Exception)
                {
                }
            });
            thread.IsBackground = true;
            thread.Start();
        }

        private int FreeLine()
        {
            for (int line = 1; line <= MaxPhoneLines; line++)
                if (!calls.Any(c => c.Line == line))
                    return line;
            return 0;
        }

        /// <summary>
        /// Frees the call's line and raises OnTerminatedLine, once.
        /// </summary>
        private void End(Call call)
        {
            lock (sync)
            {
                if (!calls.Remove(call))
                    return;
                call.State = "ended";
                Raise(s => s.OnTerminatedLine(call.Line));
            }
        }

        private static void Close(Call call)
        {
            try
            {
                call.Tcp.Client.Shutdown(SocketShutdown.Both);
            }
            catch (Exception)
            {
            }
            call.Tcp.Close();
        }

        /// <summary>
        /// Reads the call's connection on a thread of its own until it closes, which ends the call.
        /// Once the call is over, the connection is kept a while for the peer's last messages, as
        /// RFC 3261 recommends, and then closed.
        /// </summary>
        private void Serve(Call call)
        {
            StartThread(() =>
            {
                try
                {
                    StreamReader reader = new StreamReader(call.Tcp.GetStream(), Encoding.UTF8);
                    Message message;
                    while ((message = Read(reader)) != null)
                        if (!Handle(call, message))
                            call.Tcp.ReceiveTimeout = 10000;
                }
                catch (Exception)
                {
                }
                End(call);
                Close(call);
            });
        }

        /// <summary>
        /// Handles one message of the call. False when the connection has no more use.
        /// </summary>
        private bool Handle(Call call, Message message)
        {
            lock (sync)
            {
                string method = message.Method;
                int status = message.Status;
                if (status == 0 && method == "INVITE" && call.State == null)
                {
                    call.Invite = message;
                    call.CallId = message.Get("Call-ID");
                    call.Remote = message.Get("From");
                    call.Local = message.Get("To") + ";tag=" + NewTag();
                    call.Target = Uri(message.Get("Contact"));
                    call.Line = listener == null ? 0 : FreeLine();
                    if (call.Line == 0)
                    {
                        call.State = "ended";
                        Respond(call, message, "486 Busy Here", "");
                        return true;
                    }
                    call.State = "ringing";
                    calls.Add(call);
                    Respond(call, message, "180 Ringing", "");
                    string from = Uri(call.Remote);
                    Raise(s => s.OnAlerting(call.Line, from));
                }
                else if (status == 0 && method == "ACK")
                {
                    if (call.State != "answered")
                        return call.State != "ended";
                    call.State = "connected";
                    Raise(s => s.OnConnected(call.Line));
                }
                else if (status == 0 && method == "BYE")
                {
                    Respond(call, message, "200 OK", "");
                    End(call);
                    return false;
                }
                else if (status == 0 && method == "CANCEL")
                {
                    Respond(call, message, "200 OK", "");
                    if (call.State == "ringing")
                    {
                        Respond(call, call.Invite, "487 Request Terminated", "");
                        End(call);
                    }
                }
                else if (method == "INVITE" && status >= 200)
                {
                    call.Remote = message.Get("To");
                    if (status >= 300)
                    {
                        Send(call, Request(call, "ACK", call.RequestUri, call.Branch, 1, call.Remote, ""));
                        End(call);
                        return false;
                    }
                    if (message.Get("Contact") != "")
                        call.Target = Uri(message.Get("Contact"));
                    Send(call, Request(call, "ACK", call.Target, "z9hG4bK" + NewTag(), 1, call.Remote, ""));
                    if (call.State == "calling")
                    {
                        call.State = "connected";
                        Raise(s => s.OnConnected(call.Line));
                    }
                    else if (call.State == "cancelling")
                    {
                        SendBye(call);
                        End(call);
                    }
                }
                else if (method == "BYE" && status >= 200)
                {
                    return false;
                }
                return true;
            }
        }

        private static Message Read(StreamReader reader)
        {
            string line;
            do
            {
                line = reader.ReadLine();
                if (line == null)
                    return null;
            } while (line == "");
            Message message = new Message { First = line };
            while (!string.IsNullOrEmpty(line = reader.ReadLine()))
                message.Headers.Add(line);
            int length;
            int.TryParse(message.Get("Content-Length"), out length);
            char[] body = new char[length];
            for (int read = 0, n; read < length; read += n)
                if ((n = reader.Read(body, read, length - read)) <= 0)
                    return null;
            return message;
        }

        private static string Name(string header)
        {
            string name = header.Substring(0, Math.Max(header.IndexOf(':'), 0)).Trim();
            switch (name.ToLowerInvariant())
            {
                case "v": case "via": return "Via";
                case "f": case "from": return "From";
                case "t": case "to": return "To";
                case "i": case "call-id": return "Call-ID";
                case "m": case "contact": return "Contact";
                case "l": case "content-length": return "Content-Length";
                case "cseq": return "CSeq";
                default: return name;
            }
        }

        private static string Uri(string address)
        {
            Match match = Regex.Match(address, "<([^>]*)>");
            return match.Success ? match.Groups[1].Value : address.Split(';')[0].Trim();
        }

        private static string NewTag()
        {
            return Guid.NewGuid().ToString("N").Substring(0, 12);
        }

        private string Sdp()
        {
            int[] codecs = Enumerable.Range(0, CodecNames.Length).Where(i => selectedCodecs[i]).ToArray();
            string ip = localAddress.Split(':')[0];
            StringBuilder sdp = new StringBuilder();
            sdp.Append("v=0\r\no=" + UserID + " 1 1 IN IP4 " + ip + "\r\ns=-\r\nc=IN IP4 " + ip + "\r\nt=0 0\r\n");
            sdp.Append("m=audio 4000 RTP/AVP" + string.Concat(codecs.Select(i => " " + CodecPayloads[i])) + "\r\n");
            foreach (int i in codecs)
                sdp.Append("a=rtpmap:" + CodecPayloads[i] + " " + CodecNames[i] + "/8000\r\n");
            return sdp.ToString();
        }

        /// <summary>
        /// Sends the BYE of the call's dialog, with the next CSeq.
        /// </summary>
        private void SendBye(Call call)
        {
            Send(call, Request(call, "BYE", call.Target, "z9hG4bK" + NewTag(), ++call.CSeq, call.Remote, ""));
        }

        private string Request(Call call, string method, string uri, string branch, int cseq, string to, string sdp)
        {
            return Build(method + " " + uri + " SIP/2.0", new[]
            {
                "Via: SIP/2.0/TCP " + localAddress + ";branch=" + branch, "Max-Forwards: 70",
                "From: " + call.Local, "To: " + to, "Call-ID: " + call.CallId, "CSeq: " + cseq + " " + method
            }, sdp);
        }

        private void Respond(Call call, Message request, string status, string sdp)
        {
            List<string> headers = request.Headers.Where(h => Name(h) == "Via").ToList();
            headers.Add("From: " + request.Get("From"));
            headers.Add("To: " + (request.Get("To").Contains(";tag=") ? request.Get("To") : call.Local));
            headers.Add("Call-ID: " + request.Get("Call-ID"));
            headers.Add("CSeq: " + request.Get("CSeq"));
            Send(call, Build("SIP/2.0 " + status, headers, sdp));
        }

        private string Build(string first, IEnumerable<string> headers, string sdp)
        {
            StringBuilder text = new StringBuilder(first + "\r\n");
            foreach (string header in headers)
                text.Append(header + "\r\n");
            text.Append("Contact: <sip:" + UserID + "@" + localAddress + ";transport=tcp>\r\n");
            if (sdp != "")
                text.Append("Content-Type: application/sdp\r\n");
            text.Append("Content-Length: " + Encoding.UTF8.GetByteCount(sdp) + "\r\n\r\n" + sdp);
            return text.ToString();
        }

        private static void Send(Call call, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            try
            {
                lock (call)
                    call.Tcp.GetStream().Write(bytes, 0, bytes.Length);
            }
            catch (Exception)
            {
            }
        }
    }
}
