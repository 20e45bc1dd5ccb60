using System;
using System.ComponentModel;
using System.Windows.Forms;
using SIPActiveXLib;

namespace AxSIPActiveXLib
{
    /// <summary>
    /// Windows Forms wrapper of the SIP control. It creates the control from its registered type
    /// name, forwards every member of ISIPClientCtl to it, and raises the control's call events
    /// as its own, with itself as sender, on its own thread once it has a window.
    /// </summary>
    public class AxSIPClientCtl : Control, ISupportInitialize
    {
        /// <summary>
        /// The type that answers for the control, as a CLSID would under COM. It is looked up at
        /// run time only; this assembly does not reference it.
        /// </summary>
        private const string ControlTypeName = "SIPClientCtlStub.SIPClientCtl, SIPClientCtlStub";

        private ISIPClientCtl ocx;
        private _ISIPClientCtlEvents_EventProvider eventProvider;

        public event _ISIPClientCtlEvents_OnAlertingEventHandler OnAlerting;
        public event _ISIPClientCtlEvents_OnConnectedEventHandler OnConnected;
        public event _ISIPClientCtlEvents_OnTerminatedLineEventHandler OnTerminatedLine;

        public AxSIPClientCtl()
        {
            ocx = (ISIPClientCtl)Activator.CreateInstance(Type.GetType(ControlTypeName, true));
            eventProvider = new _ISIPClientCtlEvents_EventProvider(ocx);
            _ISIPClientCtlEvents_Event events = eventProvider;
            events.OnAlerting += (Line, RemoteUri) => Raise(() =>
            {
                if (OnAlerting != null)
                    OnAlerting(this, new _ISIPClientCtlEvents_OnAlertingEvent(Line, RemoteUri));
            });
            events.OnConnected += Line => Raise(() =>
            {
                if (OnConnected != null)
                    OnConnected(this, new _ISIPClientCtlEvents_OnConnectedEvent(Line));
            });
            events.OnTerminatedLine += Line => Raise(() =>
            {
                if (OnTerminatedLine != null)
                    OnTerminatedLine(this, new _ISIPClientCtlEvents_OnTerminatedLineEvent(Line));
            });
        }

        /// <summary>
        /// Raises an event of the control on the thread that owns this window, as the native
        /// control does, so that its handlers and the calls made on that thread take turns.
        /// Without a window there is no such thread, and the event is raised where it arrives.
        /// </summary>
        private void Raise(MethodInvoker raise)
        {
            if (IsHandleCreated)
                BeginInvoke(raise);
            else
                raise();
        }

        /// <summary>
        /// Persisted state of the control, kept as it is set. There is none to load here.
        /// </summary>
        public AxHost.State OcxState { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && eventProvider != null)
            {
                eventProvider.Dispose();
                eventProvider = null;
            }
            base.Dispose(disposing);
        }

        public void SetLicenseKey(string LicenseeName, string LicenseKey) { ocx.SetLicenseKey(LicenseeName, LicenseKey); }
        public void Initialize(string LocalIP) { ocx.Initialize(LocalIP); }
        public void Shutdown() { ocx.Shutdown(); }
        public void Connect(string SipUri) { ocx.Connect(SipUri); }
        public void Disconnect() { ocx.Disconnect(); }
        public void AcceptCall() { ocx.AcceptCall(); }
        public string LocalIP(int Index) { return ocx.LocalIP(Index); }
        public string GetOutDevName(int Index) { return ocx.GetOutDevName(Index); }
        public string GetInDevName(int Index) { return ocx.GetInDevName(Index); }
        public string GetVoiceCodecName(int Index) { return ocx.GetVoiceCodecName(Index); }
        public void SelectAllVoiceCodecs() { ocx.SelectAllVoiceCodecs(); }
        public void DeselectAllVoiceCodecs() { ocx.DeselectAllVoiceCodecs(); }
        public void SelectVoiceCodec(int Index) { ocx.SelectVoiceCodec(Index); }

        public int MaxPhoneLines { get { return ocx.MaxPhoneLines; } set { ocx.MaxPhoneLines = value; } }
        public string UserID { get { return ocx.UserID; } set { ocx.UserID = value; } }
        public string RegistrationProxy { get { return ocx.RegistrationProxy; } set { ocx.RegistrationProxy = value; } }
        public int TCPPort { get { return ocx.TCPPort; } set { ocx.TCPPort = value; } }
        public int UDPPort { get { return ocx.UDPPort; } set { ocx.UDPPort = value; } }
        public string OutputDeviceName { get { return ocx.OutputDeviceName; } set { ocx.OutputDeviceName = value; } }
        public string InputDeviceName { get { return ocx.InputDeviceName; } set { ocx.InputDeviceName = value; } }
        public bool SpeakerMuted { get { return ocx.SpeakerMuted; } set { ocx.SpeakerMuted = value; } }
        public bool MicrophoneMuted { get { return ocx.MicrophoneMuted; } set { ocx.MicrophoneMuted = value; } }
        public bool AGC { get { return ocx.AGC; } set { ocx.AGC = value; } }
        public bool AEC { get { return ocx.AEC; } set { ocx.AEC = value; } }
        public bool NoiseReduction { get { return ocx.NoiseReduction; } set { ocx.NoiseReduction = value; } }
        public int MinPrefetchCount { get { return ocx.MinPrefetchCount; } set { ocx.MinPrefetchCount = value; } }
        public int MaxPrefetchCount { get { return ocx.MaxPrefetchCount; } set { ocx.MaxPrefetchCount = value; } }
        public int MicrophoneVolume { get { return ocx.MicrophoneVolume; } set { ocx.MicrophoneVolume = value; } }
        public int SpeakerVolume { get { return ocx.SpeakerVolume; } set { ocx.SpeakerVolume = value; } }

        public bool IsInitialized { get { return ocx.IsInitialized; } }
        public int LocalIPsCount { get { return ocx.LocalIPsCount; } }
        public int OutDevNum { get { return ocx.OutDevNum; } }
        public int InDevNum { get { return ocx.InDevNum; } }
        public int VoiceCodecCount { get { return ocx.VoiceCodecCount; } }
        public double MicrophoneEnergy { get { return ocx.MicrophoneEnergy; } }
        public double SpeakerEnergy { get { return ocx.SpeakerEnergy; } }
    }

    public delegate void _ISIPClientCtlEvents_OnAlertingEventHandler(object sender, _ISIPClientCtlEvents_OnAlertingEvent e);

    public delegate void _ISIPClientCtlEvents_OnConnectedEventHandler(object sender, _ISIPClientCtlEvents_OnConnectedEvent e);

    public delegate void _ISIPClientCtlEvents_OnTerminatedLineEventHandler(object sender, _ISIPClientCtlEvents_OnTerminatedLineEvent e);

    public class _ISIPClientCtlEvents_OnAlertingEvent
    {
        public int line;
        public string remoteUri;

        public _ISIPClientCtlEvents_OnAlertingEvent(int line, string remoteUri)
        {
            this.line = line;
            this.remoteUri = remoteUri;
        }
    }

    public class _ISIPClientCtlEvents_OnConnectedEvent
    {
        public int line;

        public _ISIPClientCtlEvents_OnConnectedEvent(int line)
        {
            this.line = line;
        }
    }

    public class _ISIPClientCtlEvents_OnTerminatedLineEvent
    {
        public int line;

        public _ISIPClientCtlEvents_OnTerminatedLineEvent(int line)
        {
            this.line = line;
        }
    }
}
