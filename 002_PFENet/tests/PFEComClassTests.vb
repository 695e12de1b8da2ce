' Calls PFE_Net.PFEComClass as its host PFE does, on the DirectSound stand-in, with clips that
' the tests write themselves.
Public Class PFEComClassTests
    Implements IDisposable

    ''' <summary>
    ''' A new temporary folder for each test instance, so tests never share clips; the trailing
    ''' separator lets WriteClip append file names directly.
    ''' </summary>
    Private ReadOnly clips As String = Path.Combine(Path.GetTempPath(), "pfenet-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly pfe As New PFE_Net.PFEComClass()

    Public Sub New()
        Directory.CreateDirectory(clips)
        WriteClip("one", 2)
        WriteClip("two", 2)
        WriteClip("noise", 0.5)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the folder and every clip in it; xUnit calls Dispose after each test.
        Directory.Delete(clips, True)
    End Sub

    ' Writes a clip of 8-bit mono PCM at 8000 Hz, so 8000 bytes a second
    Private Sub WriteClip(name As String, seconds As Double)
        ' One byte per sample, so 2 seconds gives 16000 samples and 16000 bytes.
        Dim samples As Integer = CInt(8000 * seconds)
        Using w As New BinaryWriter(File.Create(clips & name & ".wav"))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size counts what follows this field: 4 for WAVE, 24 for the fmt chunk with
            ' its header, and 8 for the data header, plus the samples.
            w.Write(36 + samples)
            w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16)
            ' The fields are PCM, one channel, 8000 Hz, 8000 bytes a second, block align 1 and 8
            ' bits, with the S suffix writing 16-bit values.
            w.Write(1S) : w.Write(1S) : w.Write(8000) : w.Write(8000) : w.Write(1S) : w.Write(8S)
            w.Write(Text.Encoding.ASCII.GetBytes("data"))
            w.Write(samples)
            ' A sine centred on 128, which is silence for unsigned 8-bit samples, so values stay
            ' between 68 and 188.
            w.Write(Enumerable.Range(0, samples).Select(Function(i) CByte(128 + 60 * Math.Sin(i / 10))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub N1_SaySentencePlaysTheJoinedClipsOnce()
        Assert.Equal("", pfe.SaySentence("one, two", clips, 0, 0))
        Assert.True(pfe.Multi_Playing())
        Thread.Sleep(2500)                  ' past the first clip, within the joined four seconds
        Assert.True(pfe.Multi_Playing())
        ' 2.5 plus 4 seconds is past the four joined seconds, so playback must have ended.
        Thread.Sleep(4000)
        Assert.False(pfe.Multi_Playing())

        Assert.Equal("", pfe.SaySentence("one", clips, 0, 0))
        Assert.Equal("", pfe.StopAll())
        Assert.False(pfe.Multi_Playing())
    End Sub

    <Fact>
    Public Sub N2_RadioNoiseLoopsUntilStopAll2()
        ' The looping noise buffer is read through its private field, since Multi_Playing must
        ' stay false while it plays.
        Dim noise As FieldInfo = GetType(PFE_Net.PFEComClass).GetField("multi_mainBuffer2", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.Equal("", pfe.PlayRadioNoise("noise", clips, 0, 0))
        Thread.Sleep(1500)                  ' three times the clip's length
        Assert.True(noise.GetValue(pfe).Status.Playing)
        Assert.False(pfe.Multi_Playing())
        Assert.Equal("", pfe.StopAll2())
        ' StopAll2 must also release the buffer, which leaves the field Nothing.
        Assert.Null(noise.GetValue(pfe))
    End Sub

    <Fact>
    Public Sub N3_DevicesAreListedAndAnUnknownNameGetsTheDefault()
        Dim listed As New Microsoft.DirectX.DirectSound.DevicesCollection()
        Dim devices As String() = pfe.GetDevices()
        ' Assert.Single also requires exactly one name, which matches the single entry that the
        ' stub collection lists.
        Assert.Equal(listed(0).Description, Assert.Single(devices))

        ' An unknown name still returns the empty string, and playback afterwards still starts.
        Assert.Equal("", pfe.SetDevice("No such device"))
        Assert.Equal("", pfe.SaySentence("one", clips, 0, 0))
        Assert.True(pfe.Multi_Playing())
        Assert.Equal("", pfe.SetDevice(devices(0)))
        Assert.Equal("", pfe.PlayRadioNoise("noise", clips, 0, 0))
        Assert.Equal("", pfe.StopAll2())
    End Sub

    <Fact>
    Public Sub MissingClipReturnsTheErrorString()
        ' The second clip does not exist, so the sentence fails and nothing may be left playing.
        Assert.StartsWith("Error in NET SaySentence: ", pfe.SaySentence("one, missing", clips, 0, 0))
        Assert.False(pfe.Multi_Playing())
    End Sub

End Class
