/*
 * Declares the members through which the wrapper drives the control object it creates by type
 * name. AxSIPClientCtl has a same-named pass-through for every method and property here, so a
 * change to this interface needs the matching change there. The interface itself checks nothing:
 * indexes, names and values reach the control as the caller gave them.
 */
namespace SIPActiveXLib
{
    /// <summary>
    /// The SIP control's own interface: licence, start and stop, calls, local addresses, sound
    /// devices, voice codecs and audio settings. Lines are numbered from 1; list indexes from 0.
    /// </summary>
    public interface ISIPClientCtl
    {
        void SetLicenseKey(string LicenseeName, string LicenseKey);
        void Initialize(string LocalIP);
        void Shutdown();
        void Connect(string SipUri);
        void Disconnect();
        void AcceptCall();
        string LocalIP(int Index);
        string GetOutDevName(int Index);
        string GetInDevName(int Index);
        string GetVoiceCodecName(int Index);
        void SelectAllVoiceCodecs();
        void DeselectAllVoiceCodecs();
        void SelectVoiceCodec(int Index);

        /// <summary>
        /// Both accessors of each settable property are forwarded, so a value set on the wrapper
        /// reaches the control unchanged. The interface sets no range and no order, for instance
        /// between MinPrefetchCount and MaxPrefetchCount.
        /// </summary>
        int MaxPhoneLines { get; set; }
        string UserID { get; set; }
        string RegistrationProxy { get; set; }
        int TCPPort { get; set; }
        int UDPPort { get; set; }
        string OutputDeviceName { get; set; }
        string InputDeviceName { get; set; }
        bool SpeakerMuted { get; set; }
        bool MicrophoneMuted { get; set; }
        bool AGC { get; set; }
        bool AEC { get; set; }
        bool NoiseReduction { get; set; }
        int MinPrefetchCount { get; set; }
        int MaxPrefetchCount { get; set; }
        int MicrophoneVolume { get; set; }
        int SpeakerVolume { get; set; }

        /// <summary>
        /// The wrapper forwards only the getter of each of these, so it offers no way to change
        /// them.
        /// </summary>
        bool IsInitialized { get; }
        int LocalIPsCount { get; }
        int OutDevNum { get; }
        int InDevNum { get; }
        int VoiceCodecCount { get; }
        double MicrophoneEnergy { get; }
        double SpeakerEnergy { get; }
    }
}
