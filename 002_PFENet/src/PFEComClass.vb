''' <summary>
''' Plays sequences of WAV files through DirectSound for COM clients on two independent channels:
''' SaySentence plays its list once on the first channel, and PlayRadioNoise loops its list on the
''' second. Each channel creates its own Device on first use. It picks the output whose description
''' matches the name stored by SetDevice (names come from GetDevices), or the default device if
''' there is no match. Each call joins its files into one new secondary buffer, which StopAll or
''' StopAll2 later stop and release. Multi_Playing reports only the first channel. The string
''' methods return an error message, or an empty string on success.
''' </summary>
<ComClass("9a94e145-b7dc-46e8-8f22-5ce6d8afa348", "dd8d9324-6c69-4c11-b669-048e7350b7da", "3ea9b11f-111a-4ee7-a632-542f05e0b7a7")> _
Public Class PFEComClass

    Private multi_ds As Microsoft.DirectX.DirectSound.Device
    Private multi_mainBuffer As Microsoft.DirectX.DirectSound.SecondaryBuffer

    Private multi_ds2 As Microsoft.DirectX.DirectSound.Device
    Private multi_mainBuffer2 As Microsoft.DirectX.DirectSound.SecondaryBuffer
    ''' <summary>
    ''' Output device description stored by SetDevice. It is only read while a channel's device is
    ''' still Nothing, so changing it affects only channels not yet created.
    ''' </summary>
    Private PFE_device As String = ""

#Region "ClassId"
	' These GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
	Public Const ClassId As String = "9a94e145-b7dc-46e8-8f22-5ce6d8afa348"
	Public Const InterfaceId As String = "dd8d9324-6c69-4c11-b669-048e7350b7da"
	Public Const EventsId As String = "3ea9b11f-111a-4ee7-a632-542f05e0b7a7"
#End Region


    ''' <summary>
    ''' Stops and releases the one-shot buffer. Clearing the field makes Multi_Playing return False
    ''' afterwards, and calling this with nothing playing returns "".
    ''' </summary>
    Function StopAll() As String
        Try
            If Not multi_mainBuffer Is Nothing Then
                If multi_mainBuffer.Status.Playing Then multi_mainBuffer.Stop()
                multi_mainBuffer = Nothing
            End If
        Catch ex As Exception
            Return ("Error in NET StopAll: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Same as StopAll, but for the looping second channel, which otherwise never stops by itself.
    ''' </summary>
    Function StopAll2() As String
        Try
            If Not multi_mainBuffer2 Is Nothing Then
                If multi_mainBuffer2.Status.Playing Then multi_mainBuffer2.Stop()
                multi_mainBuffer2 = Nothing
            End If
        Catch ex As Exception
            Return ("Error in NET StopAll2: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' True only while the first channel's buffer exists and DirectSound reports it playing. A
    ''' sentence that finished on its own still reports False here.
    ''' </summary>
    Function Multi_Playing() As Boolean

        If Not multi_mainBuffer Is Nothing Then
            If multi_mainBuffer.Status.Playing Then Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' csFilenames is a comma-separated list of base names. Each is trimmed and turned into
    ''' WorkPath &amp; name &amp; ".wav", so WorkPath must end with its separator: "C:\snd\" with
    ''' "one, two" loads C:\snd\one.wav and C:\snd\two.wav. The files are played back to back, once.
    ''' </summary>
    Function SaySentence(ByVal csFilenames As String, ByVal WorkPath As String, _
  ByVal ReqVolume As Short, ByVal FSHwnd As Integer) As String

        Try

            Dim bufferSize As Integer
            Dim SoundBuffer() As Microsoft.DirectX.DirectSound.SecondaryBuffer
            Dim TotalBuffers() As String
            Dim buf As Byte()
            Dim bufferDescription As Microsoft.DirectX.DirectSound.BufferDescription
            Dim tmpFormat As Microsoft.DirectX.DirectSound.WaveFormat
            ' An empty csFilenames still gives one element, so it tries to load WorkPath & ".wav".
            TotalBuffers = csFilenames.Split(","c)
            ReDim SoundBuffer(TotalBuffers.Length)

            ' The device is created once and reused by later calls. FSHwnd is only used here, on
            ' that first call.
            If multi_ds Is Nothing = True Then

                Dim found_device As Integer = -1
                Dim devs As New Microsoft.DirectX.DirectSound.DevicesCollection()
                ' Matching is by exact description text. An unset or unknown name leaves
                ' found_device at -1 and falls back to the default device.
                If PFE_device <> "" Then
                    For i As Integer = 0 To devs.Count - 1
                        If devs(i).Description = PFE_device Then
                            found_device = i
                            Exit For
                        End If
                    Next

                End If
                If found_device = -1 Then
                    multi_ds = New Microsoft.DirectX.DirectSound.Device
                Else
                    multi_ds = New Microsoft.DirectX.DirectSound.Device(devs(found_device).DriverGuid)
                End If
                ' DirectSound needs a cooperative level tied to a window before buffers on this
                ' device can play.
                multi_ds.SetCooperativeLevel(New IntPtr(FSHwnd), Microsoft.DirectX.DirectSound.CooperativeLevel.Normal)

            End If

            bufferSize = 0
            ' The first pass loads every file only to learn its byte size, so the combined buffer
            ' can be sized exactly. For example, sizes of 1000 and 2500 give 3500.
            For i As Integer = 0 To TotalBuffers.Length - 1
                SoundBuffer(i) = New Microsoft.DirectX.DirectSound.SecondaryBuffer((WorkPath & Trim(TotalBuffers(i)) & ".wav"), multi_ds)
                bufferSize += SoundBuffer(i).Caps.BufferBytes
            Next

            bufferDescription = New Microsoft.DirectX.DirectSound.BufferDescription
            bufferDescription.ControlVolume = True
            ' Not required, but set to true so the sample will work on Vista
            bufferDescription.ControlPan = True

            ' The combined format is copied from the first file only. Later files are copied byte
            ' for byte without conversion, so they must share its channels, bit depth and rate or
            ' they play distorted.
            tmpFormat.Channels = SoundBuffer(0).Format.Channels
            tmpFormat.BitsPerSample = SoundBuffer(0).Format.BitsPerSample
            tmpFormat.FormatTag = Microsoft.DirectX.DirectSound.WaveFormatTag.Pcm
            tmpFormat.SamplesPerSecond = SoundBuffer(0).Format.SamplesPerSecond
            tmpFormat.BlockAlign = CType(tmpFormat.BitsPerSample / 8 * tmpFormat.Channels, Short)
            tmpFormat.AverageBytesPerSecond = tmpFormat.SamplesPerSecond * tmpFormat.BlockAlign
            bufferDescription.BufferBytes = bufferSize
            bufferDescription.Format = tmpFormat
            ' GlobalFocus and StickyFocus keep the buffer audible while the FSHwnd window is not
            ' in the foreground.
            bufferDescription.StickyFocus = True
            bufferDescription.GlobalFocus = True
            multi_mainBuffer = New Microsoft.DirectX.DirectSound.SecondaryBuffer(bufferDescription, multi_ds)

            ' bufferSize is reused as the write offset. Each file lands right after the previous
            ' one, at 0 and then 1000 in the example above.
            bufferSize = 0
            For i As Integer = 0 To TotalBuffers.Length - 1
                buf = CType(SoundBuffer(i).Read(0, GetType(Byte), Microsoft.DirectX.DirectSound.LockFlag.EntireBuffer, New Integer() {SoundBuffer(i).Caps.BufferBytes}), Byte())
                ' Each file's full contents are read and written at its offset in the combined
                ' buffer. The source buffer is disposed right after, so only the combined buffer
                ' stays alive.
                multi_mainBuffer.Write(bufferSize, buf, Microsoft.DirectX.DirectSound.LockFlag.EntireBuffer)

                bufferSize += SoundBuffer(i).Caps.BufferBytes
                SoundBuffer(i).Dispose()
            Next


            ' DirectSound volume is in hundredths of a decibel: 0 is full level and negative
            ' values attenuate.
            multi_mainBuffer.Volume = ReqVolume
            multi_mainBuffer.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)

            csFilenames = ""
            buf = Nothing
            TotalBuffers = Nothing
            SoundBuffer = Nothing
            bufferDescription = Nothing
            tmpFormat = New Microsoft.DirectX.DirectSound.WaveFormat
        Catch ex As Exception
            Return ("Error in NET SaySentence: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Same loading and joining as SaySentence, but it uses the separate multi_ds2 device and
    ''' multi_mainBuffer2. It plays with Looping, so the sound repeats until StopAll2 is called.
    ''' </summary>
    Function PlayRadioNoise(ByVal csFilenames As String, ByVal WorkPath As String, _
   ByVal ReqVolume As Short, ByVal FSHwnd As Integer) As String

        Try

            Dim bufferSize As Integer
            Dim SoundBuffer() As Microsoft.DirectX.DirectSound.SecondaryBuffer
            Dim TotalBuffers() As String
            Dim buf As Byte()
            Dim bufferDescription As Microsoft.DirectX.DirectSound.BufferDescription
            Dim tmpFormat As Microsoft.DirectX.DirectSound.WaveFormat

            TotalBuffers = csFilenames.Split(","c)
            ReDim SoundBuffer(TotalBuffers.Length)


            If multi_ds2 Is Nothing = True Then

                Dim found_device As Integer = -1
                Dim devs As New Microsoft.DirectX.DirectSound.DevicesCollection()
                If PFE_device <> "" Then
                    For i As Integer = 0 To devs.Count - 1
                        If devs(i).Description = PFE_device Then
                            found_device = i
                            Exit For
                        End If
                    Next
                End If
                If found_device = -1 Then
                    multi_ds2 = New Microsoft.DirectX.DirectSound.Device
                Else
                    multi_ds2 = New Microsoft.DirectX.DirectSound.Device(devs(found_device).DriverGuid)
                End If
                multi_ds2.SetCooperativeLevel(New IntPtr(FSHwnd), Microsoft.DirectX.DirectSound.CooperativeLevel.Normal)

            End If

            bufferSize = 0
            For i As Integer = 0 To TotalBuffers.Length - 1
                SoundBuffer(i) = New Microsoft.DirectX.DirectSound.SecondaryBuffer((WorkPath & Trim(TotalBuffers(i)) & ".wav"), multi_ds2)
                bufferSize += SoundBuffer(i).Caps.BufferBytes
            Next

            bufferDescription = New Microsoft.DirectX.DirectSound.BufferDescription
            bufferDescription.ControlVolume = True
            ' Not required, but set to true so the sample will work on Vista
            bufferDescription.ControlPan = True

            tmpFormat.Channels = SoundBuffer(0).Format.Channels
            tmpFormat.BitsPerSample = SoundBuffer(0).Format.BitsPerSample
            tmpFormat.FormatTag = Microsoft.DirectX.DirectSound.WaveFormatTag.Pcm
            tmpFormat.SamplesPerSecond = SoundBuffer(0).Format.SamplesPerSecond
            tmpFormat.BlockAlign = CType(tmpFormat.BitsPerSample / 8 * tmpFormat.Channels, Short)
            tmpFormat.AverageBytesPerSecond = tmpFormat.SamplesPerSecond * tmpFormat.BlockAlign
            bufferDescription.BufferBytes = bufferSize
            bufferDescription.Format = tmpFormat
            bufferDescription.StickyFocus = True
            bufferDescription.GlobalFocus = True
            multi_mainBuffer2 = New Microsoft.DirectX.DirectSound.SecondaryBuffer(bufferDescription, multi_ds2)

            bufferSize = 0
            For i As Integer = 0 To TotalBuffers.Length - 1
                buf = CType(SoundBuffer(i).Read(0, GetType(Byte), Microsoft.DirectX.DirectSound.LockFlag.EntireBuffer, New Integer() {SoundBuffer(i).Caps.BufferBytes}), Byte())
                multi_mainBuffer2.Write(bufferSize, buf, Microsoft.DirectX.DirectSound.LockFlag.EntireBuffer)

                bufferSize += SoundBuffer(i).Caps.BufferBytes
                SoundBuffer(i).Dispose()
            Next


            multi_mainBuffer2.Volume = ReqVolume
            ' Looping wraps back to the start of the combined buffer, so the whole file list
            ' repeats as one cycle.
            multi_mainBuffer2.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Looping)

            csFilenames = Nothing
            buf = Nothing
            TotalBuffers = Nothing
            SoundBuffer = Nothing
            tmpFormat = New Microsoft.DirectX.DirectSound.WaveFormat
            bufferDescription = Nothing
        Catch ex As Exception
            Return ("Error in NET SaySentence: " & ex.Message)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns the description of every DirectSound output device, in enumeration order. These are
    ''' the exact strings SetDevice matches. With no devices, the bounds 0 To -1 give an empty
    ''' array.
    ''' </summary>
    Function GetDevices() As String()
        Dim devs As New Microsoft.DirectX.DirectSound.DevicesCollection()
        Dim retv(0 To devs.Count - 1) As String
        For i As Integer = 0 To devs.Count - 1
            retv(i) = devs(i).Description
        Next
        Return retv
    End Function
    ''' <summary>
    ''' Only stores the name. Devices already created by earlier calls keep their output until the
    ''' object is recreated.
    ''' </summary>
    Function SetDevice(ByVal DS_device As String) As String
        PFE_device = DS_device
        Return ""
    End Function

End Class
