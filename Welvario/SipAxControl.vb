' Wraps the AxSIPClientCtl ActiveX SIP control for a single-line VoIP link. fnVoipSipStart
' registers the license and initializes the control on the given IP and port. sbConnect and
' sbDisconnect place and end calls. The other members pass audio device, codec and
' audio-processing settings straight through to the control. Call state lives in m_blnConnect
' through ptyIsConnect and is updated by the control's OnConnected and OnTerminatedLine events. A
' stop requested during a call is recorded in ptyIsShutDownReq and carried out when the line
' terminates.
Imports System.Collections.Generic


Public Class SipAxControl

#Region " CONST "

    ''' <summary>
    ''' Licensee name and key are handed to SetLicenseKey at the start of fnVoipSipStart, before any
    ''' other control setting.
    ''' </summary>
    Private M_STR_LICENSE_COPORATION_NAME As String = "YOUR_LICENSEE_NAME"
    Private M_STR_LICENSE_CODE As String = "YOUR_LICENSE_KEY"
    ''' <summary>
    ''' Used as the SIP UserID in fnVoipSipStart.
    ''' </summary>
    Private M_STR_RADIO_MODEL As String = "TS-990"
    ''' <summary>
    ''' Becomes the single entry of the device and codec lists when the control reports zero
    ''' entries. fnSetCodec(String) also returns it when no codecs exist.
    ''' </summary>
    Private M_STR_NOT_INITIALIZED As String = "Not initialized"

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub


#End Region

#Region " Method "

    ''' <summary>
    ''' Sipライセンスキー登録及び初期化
    ''' </summary>
    ''' <param name="strIpAddress"></param>
    ''' <param name="intRxPortNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnVoipSipStart(ByVal strIpAddress As String, ByVal intRxPortNumber As Integer) As Boolean
        ' The initial True is always replaced, either by IsInitialized or by False in the Catch.
        Dim blnReturn As Boolean = True

        Try
            'VoIP SIP 初期化
            'Sip Clientライセンス登録
            AxSIPClientCtl.SetLicenseKey(M_STR_LICENSE_COPORATION_NAME, M_STR_LICENSE_CODE)

            ' Only one phone line is configured, which is why OnAlerting refuses a second call
            ' while one is connected.
            AxSIPClientCtl.MaxPhoneLines = 1
            '要求仕様 RadioModel 006
            Dim strSipContact As String = strIpAddress
            ' The proxy is the IP joined to the port with a colon, so port 5060 yields "IP:5060".
            strSipContact = strSipContact & ":" & intRxPortNumber.ToString
            AxSIPClientCtl.UserID = M_STR_RADIO_MODEL
            AxSIPClientCtl.RegistrationProxy = strSipContact
            ' TCP listens on the same port given as the receive port, and the UDP port is set to
            ' -1.
            AxSIPClientCtl.TCPPort = intRxPortNumber
            AxSIPClientCtl.UDPPort = -1

            AxSIPClientCtl.Initialize(strIpAddress)
            ' The result reflects the control's own initialized state, so Initialize can fail
            ' without throwing and still return False.
            blnReturn = AxSIPClientCtl.IsInitialized

            ' All codecs are enabled after every start, even when initialization reported False.
            AxSIPClientCtl.SelectAllVoiceCodecs()
        Catch ex As Exception
            ' Any exception from licensing, configuration or Initialize yields False rather than
            ' propagating.
            blnReturn = False
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Sip Client 停止
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub sbVoipSipStop()
        ' While a call is up the shutdown is only flagged, and AxSIPClientCtl_OnTerminatedLine
        ' performs it when that line ends.
        If ptyIsConnect Then
            ptyIsShutDownReq = True
        Else
            ''VoIP SIPサーバー設定シャットダウン
            ptyIsShutDownReq = False
            AxSIPClientCtl.Shutdown()
            ' Already False on this branch, so the setter exits without raising IsConnectChange.
            ptyIsConnect = False
        End If


    End Sub

    ''' <summary>
    ''' 相手先接続
    ''' </summary>
    ''' <param name="strSipUri"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function sbConnect(ByVal strSipUri As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            ' A Nothing URI returns False without touching the control, but an empty string is
            ' still passed to Connect.
            If Not IsNothing(strSipUri) Then
                AxSIPClientCtl.Connect(strSipUri)
                ' True only means Connect was issued without throwing; the connection itself is
                ' reported later through OnConnected.
                blnReturn = True
            End If
            Return blnReturn
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Sip切断
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function sbDisconnect() As Boolean
        Try
            AxSIPClientCtl.Disconnect()
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Raised by the ptyIsConnect setter, only when the stored value actually changes.
    ''' </summary>
    Public Event IsConnectChange()
    Private Sub AxSIPClientCtl_OnAlerting(ByVal sender As Object, ByVal e As AxSIPActiveXLib._ISIPClientCtlEvents_OnAlertingEvent) Handles AxSIPClientCtl.OnAlerting
        ' With one line, an incoming call is accepted only while idle; otherwise Disconnect is
        ' called instead of AcceptCall.
        If Not ptyIsConnect Then
            AxSIPClientCtl.AcceptCall()
        Else
            AxSIPClientCtl.Disconnect()
        End If

    End Sub

    Private Sub AxSIPClientCtl_OnConnected(ByVal sender As Object, ByVal e As AxSIPActiveXLib._ISIPClientCtlEvents_OnConnectedEvent) Handles AxSIPClientCtl.OnConnected
        ptyIsConnect = True
    End Sub

    ''' <summary>
    ''' Raised from OnTerminatedLine only when ptyIsConnect is already False, for example a line
    ''' that ended without OnConnected ever firing.
    ''' </summary>
    Public Event OnDisconnect()
    Private Sub AxSIPClientCtl_OnTerminatedLine(sender As Object, e As AxSIPActiveXLib._ISIPClientCtlEvents_OnTerminatedLineEvent) Handles AxSIPClientCtl.OnTerminatedLine
        ' Completes a shutdown deferred by sbVoipSipStop, then clears the request so a later
        ' termination does not shut down again.
        If ptyIsShutDownReq Then
            'VoIP SIPサーバー設定シャットダウン
            AxSIPClientCtl.Shutdown()
            ptyIsShutDownReq = False
        End If
        ' A line that was connected only has its flag cleared, raising IsConnectChange but not
        ' OnDisconnect.
        If Not ptyIsConnect Then
            RaiseEvent OnDisconnect()
        Else
            ptyIsConnect = False
        End If

    End Sub

    ''' <summary>
    ''' ローカルIPアドレスのリストを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetIpAddress() As String()
        Dim lst As New List(Of String)
        Dim intCount As Integer
        Dim intIpCount As Integer
        Try
            intIpCount = AxSIPClientCtl.LocalIPsCount
            ' Zero addresses or an exception both give a one-element array holding an empty
            ' string, so callers never get an empty array.
            If 0 < intIpCount Then
                For intCount = 0 To intIpCount - 1
                    lst.Add(AxSIPClientCtl.LocalIP(intCount))
                Next
            Else
                lst.Add(String.Empty)
            End If
        Catch ex As Exception
            lst.Add(String.Empty)
        End Try
        Return lst.ToArray()

    End Function

    ''' <summary>
    ''' Sipでサポートしているサウンドデバイスリストを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetOutSoundDeviceList() As String()
        ' Unlike fnGetIpAddress there is no Try, so an exception from the control reaches the
        ' caller.
        Dim intOutDeviceNumber As Integer = AxSIPClientCtl.OutDevNum
        Dim lst As New List(Of String)
        If 0 < intOutDeviceNumber Then
            For intCount As Integer = 0 To intOutDeviceNumber - 1
                lst.Add(AxSIPClientCtl.GetOutDevName(intCount))
            Next
        Else
            lst.Add(M_STR_NOT_INITIALIZED)
        End If
        Return lst.ToArray()

    End Function
    Public Property ptyOutDeviceName() As String
        Get
            Return AxSIPClientCtl.OutputDeviceName
        End Get
        Set(ByVal value As String)
            ' The list is re-queried on each use. An exact match is applied as given. Otherwise
            ' the second entry is applied when there is more than one, so {"A","B","C"} with "X"
            ' selects "B". With one entry or fewer the device is left unchanged.
            Dim strValue As String = fnGetOutSoundDeviceList.FirstOrDefault(Function(strText As String) strText = value)
            If IsNothing(strValue) Then
                If fnGetOutSoundDeviceList.Length > 1 Then
                    AxSIPClientCtl.OutputDeviceName = fnGetOutSoundDeviceList(1)
                End If
            Else
                AxSIPClientCtl.OutputDeviceName = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sipでサポートしているサウンドデバイスリストを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetInSoundDeviceList() As String()
        Dim intInDeviceNumber As Integer = AxSIPClientCtl.InDevNum
        Dim lst As New List(Of String)

        If 0 < intInDeviceNumber Then
            For intCount As Integer = 0 To intInDeviceNumber - 1
                lst.Add(AxSIPClientCtl.GetInDevName(intCount))
            Next
        Else
            lst.Add(M_STR_NOT_INITIALIZED)
        End If

        Return lst.ToArray()

    End Function
    Public Property ptyInDeviceName() As String
        Get
            Return AxSIPClientCtl.InputDeviceName
        End Get
        Set(ByVal value As String)

            ' The same matching and fallback to the second listed device as the output setter,
            ' applied to input devices.
            Dim strValue As String = fnGetInSoundDeviceList.FirstOrDefault(Function(strText As String) strText = value)
            If IsNothing(strValue) Then
                If fnGetInSoundDeviceList.Length > 1 Then
                    AxSIPClientCtl.InputDeviceName = fnGetInSoundDeviceList(1)
                End If
            Else
                AxSIPClientCtl.InputDeviceName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sipでサポートしているコーデックリストを返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetCodec() As String()
        Dim intCodecNumber As Integer = AxSIPClientCtl.VoiceCodecCount
        Dim lst As New List(Of String)

        If 0 < intCodecNumber Then
            For intCount As Integer = 0 To intCodecNumber - 1
                lst.Add(AxSIPClientCtl.GetVoiceCodecName(intCount))
            Next
        Else
            lst.Add(M_STR_NOT_INITIALIZED)
        End If

        Return lst.ToArray()

    End Function

    ''' <summary>
    ''' Codecの選択
    ''' </summary>
    ''' <param name="intIndex"></param>
    ''' <remarks></remarks>
    Public Sub fnSetCodec(ByVal intIndex As Integer)
        ' The index is not range-checked here, and deselecting all first leaves only the chosen
        ' codec enabled.
        If 0 < AxSIPClientCtl.VoiceCodecCount Then

            AxSIPClientCtl.DeselectAllVoiceCodecs()
            AxSIPClientCtl.SelectVoiceCodec(intIndex)

        End If
    End Sub

    ''' <summary>
    ''' すべてのCodecを選択可能にする
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub sbSetAllCodecs()
        ' Restores the same all-codec selection that fnVoipSipStart applies.
        AxSIPClientCtl.SelectAllVoiceCodecs()
    End Sub
    ''' <summary>
    ''' 指定されたCodec名から、CodecのIndexを返す。
    ''' </summary>
    ''' <param name="strCodecName"></param>
    ''' <returns></returns>
    ''' <exception cref="System.ArgumentNullException">引数がNothingの場合</exception>
    ''' <remarks></remarks>
    Public Function fnSetCodec(ByVal strCodecName As String) As String

        ' Throws before touching the control, so a Nothing name leaves the current codec selection
        ' intact.
        If strCodecName Is Nothing Then
            Throw New ArgumentNullException
        End If

        ' Codecs are deselected before the count check, so even the "Not initialized" return
        ' leaves none selected.
        AxSIPClientCtl.DeselectAllVoiceCodecs()
        If 0 >= AxSIPClientCtl.VoiceCodecCount Then
            Return M_STR_NOT_INITIALIZED
        End If

        Dim intIndex As Integer
        Dim strCodecs As String() = fnGetCodec()

        ' An unknown name falls back to index 0, and the name actually selected is returned: with
        ' {"A","B"}, "B" returns "B" and "Z" returns "A".
        intIndex = Array.IndexOf(Of String)(strCodecs, strCodecName)
        If 0 > intIndex Then
            intIndex = 0
        End If
        AxSIPClientCtl.SelectVoiceCodec(intIndex)

        Return AxSIPClientCtl.GetVoiceCodecName(intIndex)
    End Function

    ''' <summary>
    ''' プロパティスピーカーデバイスミュート
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyOutSoundDeviceMute() As Boolean
        Get
            Return AxSIPClientCtl.SpeakerMuted
        End Get
        Set(ByVal blnValue As Boolean)
            AxSIPClientCtl.SpeakerMuted = blnValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティマイクデバイスミュート
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyInSoundDeviceMute() As Boolean
        Get
            Return AxSIPClientCtl.MicrophoneMuted
        End Get
        Set(ByVal blnValue As Boolean)
            AxSIPClientCtl.MicrophoneMuted = blnValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティ自動ゲイン調整
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyAGC() As Boolean
        Get
            Return AxSIPClientCtl.AGC
        End Get
        Set(ByVal blnValue As Boolean)
            AxSIPClientCtl.AGC = blnValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティ音響的エコーキャンセラー
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyAEC() As Boolean
        Get
            Return AxSIPClientCtl.AEC
        End Get
        Set(ByVal blnValue As Boolean)
            AxSIPClientCtl.AEC = blnValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティノイズリダクション
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyNR() As Boolean
        Get
            Return AxSIPClientCtl.NoiseReduction
        End Get
        Set(ByVal blnValue As Boolean)
            AxSIPClientCtl.NoiseReduction = blnValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティ再生に必要なデータ量
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyMinPerfetch() As Integer
        Get
            ' The control's count is exposed multiplied by 10.
            Return AxSIPClientCtl.MinPrefetchCount * 10
        End Get
        Set(ByVal intValue As Integer)
            ' CInt rounds half to even, so setting 25 stores 2 and reads back 20, while 35 stores
            ' 4 and reads back 40.
            AxSIPClientCtl.MinPrefetchCount = CInt(intValue / 10)
        End Set
    End Property

    ''' <summary>
    ''' 再生に必要な最大データ量
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyMaxPerfetch() As Integer
        Get
            Return AxSIPClientCtl.MaxPrefetchCount * 10
        End Get
        Set(ByVal intValue As Integer)
            ' Same scaling and rounding as ptyMinPerfetch.
            AxSIPClientCtl.MaxPrefetchCount = CInt(intValue / 10)
        End Set
    End Property

    ''' <summary>
    ''' プロパティマイクボリューム
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyMicVol() As Integer
        Get
            Return AxSIPClientCtl.MicrophoneVolume
        End Get
        Set(ByVal intValue As Integer)
            AxSIPClientCtl.MicrophoneVolume = intValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティスピーカーボリューム
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptySpVol() As Integer
        Get
            Return AxSIPClientCtl.SpeakerVolume
        End Get
        Set(ByVal intValue As Integer)
            AxSIPClientCtl.SpeakerVolume = intValue
        End Set
    End Property

    ''' <summary>
    ''' プロパティマイクへの入力レベル
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptyMicLevel() As Double
        Get
            ' The setter is empty, so assignments are ignored and the value always comes from the
            ' control.
            Return AxSIPClientCtl.MicrophoneEnergy
        End Get
        Set(ByVal dblValue As Double)

        End Set
    End Property


    ''' <summary>
    ''' プロパティスピーカーへの入力レベル
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ptySpLevel() As Double
        Get
            ' Read-through only; as with ptyMicLevel, any value assigned is discarded.
            Return AxSIPClientCtl.SpeakerEnergy
        End Get
        Set(ByVal dblValue As Double)

        End Set
    End Property
#End Region


#Region " Properties (Internal) "

    ReadOnly Property ptyIsInitialized() As Boolean
        Get
            ' Reports the control's own state, the same value fnVoipSipStart returns on success.
            Return AxSIPClientCtl.IsInitialized
        End Get
    End Property

    Public Property ptyConnectionOk() As Boolean
        Get
            Return m_blnConnectOk
        End Get
        Set(ByVal value As Boolean)
            ' Stores the value without raising any event, unlike ptyIsConnect.
            If m_blnConnectOk = value Then
                Exit Property
            End If
            m_blnConnectOk = value
        End Set
    End Property

    Public Property ptyIsConnect() As Boolean
        Get
            Return m_blnConnect
        End Get
        Set(ByVal value As Boolean)
            ' The early exit keeps IsConnectChange from firing on repeated sets of the same value,
            ' as in sbVoipSipStop's idle branch.
            If m_blnConnect = value Then
                Exit Property
            End If
            m_blnConnect = value
            RaiseEvent IsConnectChange()
        End Set
    End Property

    Public Property ptyIsShutDownReq() As Boolean
        Get
            Return m_blnIsShutDownReq
        End Get
        Set(ByVal value As Boolean)
            ' The equality check changes nothing observable, since no event is raised here.
            If m_blnIsShutDownReq = value Then
                Exit Property
            End If
            m_blnIsShutDownReq = value
        End Set
    End Property

#End Region

#Region " Private Member Variables "
    Private m_blnConnectOk As Boolean = False
    ''' <summary>
    ''' Backing field of ptyIsConnect. It is set True by OnConnected and cleared by OnTerminatedLine
    ''' or sbVoipSipStop.
    ''' </summary>
    Private m_blnConnect As Boolean = False
    ''' <summary>
    ''' Backing field of ptyIsShutDownReq. It defaults to False and is only True between a stop
    ''' requested during a call and that line's termination.
    ''' </summary>
    Private m_blnIsShutDownReq As Boolean
#End Region

End Class
