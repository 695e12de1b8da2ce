' Stand-in for Managed DirectX's Microsoft.DirectX.DirectSound assembly, which no package
' registry serves: only the members that PFE_Net.PFEComClass calls. There is no sound device
' here, so it makes no sound, but it reads .wav files and fills, copies and times its buffers
' for real.
Namespace Microsoft.DirectX.DirectSound

    Public Enum CooperativeLevel
        Normal = 1
    End Enum

    Public Enum LockFlag
        EntireBuffer = 2
    End Enum

    Public Enum BufferPlayFlags
        [Default] = 0
        Looping = 1
    End Enum

    Public Enum WaveFormatTag As Short
        Pcm = 1
    End Enum

    Public Structure WaveFormat
        Public FormatTag As WaveFormatTag
        Public Channels As Short
        Public SamplesPerSecond As Integer
        Public AverageBytesPerSecond As Integer
        Public BlockAlign As Short
        Public BitsPerSample As Short
    End Structure

    Public Structure DeviceInformation
        Public Description As String
        Public DriverGuid As Guid
    End Structure

    ' The default device alone
    Public Class DevicesCollection
        ''' <summary>
        ''' This holds one fixed entry, whereas the real collection enumerates the machine's
        ''' DirectSound devices.
        ''' </summary>
        Private ReadOnly devices As New List(Of DeviceInformation) From {
            New DeviceInformation With {.Description = "Primary Sound Driver", .DriverGuid = Guid.Empty}}

        Public ReadOnly Property Count As Integer
            Get
                Return devices.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DeviceInformation
            Get
                Return devices(index)
            End Get
        End Property
    End Class

    Public Class Device
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The GUID is ignored and nothing is opened, unlike the real Device, which creates a
        ''' DirectSound object on that driver.
        ''' </summary>
        Public Sub New(driverGuid As Guid)
        End Sub

        Public Sub SetCooperativeLevel(owner As IntPtr, level As CooperativeLevel)
        End Sub
    End Class

    Public Class BufferDescription
        Public Property ControlVolume As Boolean
        Public Property ControlPan As Boolean
        Public Property BufferBytes As Integer
        Public Property Format As WaveFormat
        Public Property StickyFocus As Boolean
        Public Property GlobalFocus As Boolean
    End Class

    Public Structure BufferCaps
        Public BufferBytes As Integer
    End Structure

    Public Structure BufferStatus
        Public Playing As Boolean
    End Structure

    Public Class SecondaryBuffer
        Implements IDisposable

        Private ReadOnly data As Byte()
        Private played As Stopwatch             ' Nothing while stopped
        Private looping As Boolean

        Public ReadOnly Property Format As WaveFormat
        Public Property Volume As Integer

        ' Reads a PCM .wav file: the format from its "fmt " chunk, the samples from its "data" chunk
        Public Sub New(fileName As String, parent As Device)
            Using reader As New IO.BinaryReader(IO.File.OpenRead(fileName))
                If ChunkId(reader) <> "RIFF" OrElse reader.ReadInt32() < 4 OrElse ChunkId(reader) <> "WAVE" Then
                    Throw New IO.InvalidDataException(fileName & " is not a .wav file")
                End If
                Do While data Is Nothing
                    Dim id As String = ChunkId(reader)
                    Dim size As Integer = reader.ReadInt32()
                    If id = "fmt " Then
                        _Format.FormatTag = CType(reader.ReadInt16(), WaveFormatTag)
                        _Format.Channels = reader.ReadInt16()
                        _Format.SamplesPerSecond = reader.ReadInt32()
                        _Format.AverageBytesPerSecond = reader.ReadInt32()
                        _Format.BlockAlign = reader.ReadInt16()
                        _Format.BitsPerSample = reader.ReadInt16()
                        reader.ReadBytes(size - 16 + (size And 1))
                    ElseIf id = "data" AndAlso Format.FormatTag = WaveFormatTag.Pcm Then
                        data = reader.ReadBytes(size)
                    ElseIf id = "data" Then
                        Throw New IO.InvalidDataException(fileName & " holds no PCM format")
                    Else
                        reader.ReadBytes(size + (size And 1))
                    End If
                Loop
            End Using
        End Sub

        ' A silent buffer of the described size and format
        Public Sub New(description As BufferDescription, parent As Device)
            _Format = description.Format
            Dim silence As Byte = If(Format.BitsPerSample = 8, CByte(128), CByte(0))     ' 8-bit PCM is unsigned
            data = Enumerable.Repeat(silence, description.BufferBytes).ToArray()
        End Sub

        Private Shared Function ChunkId(reader As IO.BinaryReader) As String
            Return Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
        End Function

        Public ReadOnly Property Caps As BufferCaps
            Get
                Return New BufferCaps With {.BufferBytes = data.Length}
            End Get
        End Property

        ' Once played, the buffer plays on until its length in time has passed, or until Stop if looping
        Public ReadOnly Property Status As BufferStatus
            Get
                Dim length As Double = data.Length / Format.AverageBytesPerSecond
                ' Playing is judged by wall-clock time against the data length, not by a hardware
                ' play cursor: 16000 bytes at 8000 bytes a second reads as playing for two
                ' seconds.
                Return New BufferStatus With {.Playing = played IsNot Nothing AndAlso (looping OrElse played.Elapsed.TotalSeconds < length)}
            End Get
        End Property

        ''' <summary>
        ''' The returnedDataType and flag arguments are ignored, and this always returns a Byte
        ''' array of ranks(0) bytes taken from start.
        ''' </summary>
        Public Function Read(start As Integer, returnedDataType As Type, flag As LockFlag, ParamArray ranks As Integer()) As Array
            Dim bytes(ranks(0) - 1) As Byte
            Array.Copy(data, start, bytes, 0, bytes.Length)
            Return bytes
        End Function

        Public Sub Write(start As Integer, bytes As Array, flag As LockFlag)
            Array.Copy(bytes, 0, data, start, bytes.Length)
        End Sub

        Public Sub Play(priority As Integer, flags As BufferPlayFlags)
            looping = (flags And BufferPlayFlags.Looping) <> 0
            played = Stopwatch.StartNew()
        End Sub

        Public Sub [Stop]()
            played = Nothing
        End Sub

        ' Holds no native memory here: a disposed buffer is stopped
        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

End Namespace
