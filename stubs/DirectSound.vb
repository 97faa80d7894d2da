' A stand-in for Managed DirectX DirectSound (the sound card); not the real component.
' It offers a few virtual audio lines instead of devices. What any process on this machine plays
' on a line, every process capturing that line hears, at the real-time rate, with silence when
' nothing plays. A line is a shared folder: <temp>/virtual-audio-lines/lineN/ (the environment
' variable VIRTUAL_AUDIO_LINES_DIR replaces <temp>/virtual-audio-lines). Each Play writes one
' immutable file of 16-bit samples named "<start>_<count>_<rate>_<pid>_<seq>.pcm", where start is
' the absolute sample index (samples since 2024-01-01 UTC at that rate) of its first sample.
' Only 16-bit mono PCM is supported.

Imports System.IO
Imports System.Threading

Namespace Microsoft.DirectX.DirectSound

    Public Enum WaveFormatTag As Short
        Pcm = 1
    End Enum

    Public Enum CooperativeLevel
        Normal = 1
        Priority = 2
    End Enum

    <Flags>
    Public Enum LockFlag
        None = 0
        FromWriteCursor = 1
        EntireBuffer = 2
    End Enum

    <Flags>
    Public Enum BufferPlayFlags
        [Default] = 0
        Looping = 1
    End Enum

    Public Structure WaveFormat
        Public Property FormatTag As WaveFormatTag
        Public Property SamplesPerSecond As Integer
        Public Property BitsPerSample As Short
        Public Property Channels As Short
        Public Property BlockAlign As Short
        Public Property AverageBytesPerSecond As Integer
    End Structure

    Public Structure BufferStatus
        Public Property Playing As Boolean
    End Structure

    Public Class DeviceInformation
        Public Sub New()
        End Sub
        Public Property Description As String = ""
        Public Property DriverGuid As Guid
    End Class

    ''' <summary>The playback devices: one per virtual line.</summary>
    Public Class DevicesCollection
        Implements IEnumerable(Of DeviceInformation)
        Public ReadOnly Property Count As Integer
            Get
                Return VirtualLines.All.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As DeviceInformation
            Get
                Return VirtualLines.All(index).Info()
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of DeviceInformation) Implements IEnumerable(Of DeviceInformation).GetEnumerator
            Dim list As New List(Of DeviceInformation)
            For Each l In VirtualLines.All
                list.Add(l.Info())
            Next
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>The capture devices: the same virtual lines.</summary>
    Public Class CaptureDevicesCollection
        Inherits DevicesCollection
    End Class

    Public Class Device
        Implements IDisposable
        Friend ReadOnly Line As VirtualLine
        Public Sub New(ByVal driverGuid As Guid)
            Line = VirtualLines.Find(driverGuid)
        End Sub
        Public Sub SetCooperativeLevel(ByVal owner As System.Windows.Forms.Control, ByVal level As CooperativeLevel)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BufferDescription
        Public Sub New()
        End Sub
        Public Sub New(ByVal format As WaveFormat)
            Me.Format = format
        End Sub
        Public Property Format As WaveFormat
        Public Property BufferBytes As Integer
        Public Property GlobalFocus As Boolean
        Public Property ControlVolume As Boolean
    End Class

    ''' <summary>
    ''' A playback buffer. Play (once, from byte 0 to the end of what was written) puts the bytes on
    ''' the line starting ~50 ms from now, or at the end of this buffer's previous play if later;
    ''' Status.Playing is True until the wall clock passes their end. Stop cuts the sound at now.
    ''' </summary>
    Public Class SecondaryBuffer
        Implements IDisposable
        Private ReadOnly _line As VirtualLine
        Private ReadOnly _rate As Integer
        Private ReadOnly _data() As Byte
        Private ReadOnly _lock As New Object
        Private _extent As Integer       ' bytes from 0 that have been written
        Private _writeCursor As Integer
        Private _file As String          ' file of the current/last play
        Private _start, _end As Long     ' its sample span
        Private Shared _seq As Integer

        Public Sub New(ByVal desc As BufferDescription, ByVal dev As Device)
            _rate = VirtualLines.CheckFormat(desc.Format)
            If desc.BufferBytes <= 0 OrElse desc.BufferBytes Mod 2 <> 0 Then Throw New ArgumentException("BufferBytes must be a positive even number")
            _line = dev.Line
            ReDim _data(desc.BufferBytes - 1)
        End Sub

        ''' <summary>Copies data in at offset (0 with EntireBuffer, the end of the last write with FromWriteCursor), wrapping.</summary>
        Public Sub Write(ByVal offset As Integer, ByVal data() As Byte, ByVal flags As LockFlag)
            SyncLock _lock
                If (flags And LockFlag.EntireBuffer) <> 0 Then offset = 0
                If (flags And LockFlag.FromWriteCursor) <> 0 Then offset = _writeCursor
                If offset < 0 OrElse offset >= _data.Length Then Throw New ArgumentOutOfRangeException(NameOf(offset))
                Dim n As Integer = Math.Min(data.Length, _data.Length)
                Dim first As Integer = Math.Min(n, _data.Length - offset)
                Array.Copy(data, 0, _data, offset, first)
                If n > first Then
                    Array.Copy(data, first, _data, 0, n - first)
                    _extent = _data.Length
                Else
                    _extent = Math.Max(_extent, offset + first)
                End If
                _writeCursor = (offset + n) Mod _data.Length
            End SyncLock
        End Sub

        Public Sub Play(ByVal priority As Integer, ByVal flags As BufferPlayFlags)
            If (flags And BufferPlayFlags.Looping) <> 0 Then Throw New NotSupportedException("Looping playback is not supported by the virtual lines")
            SyncLock _lock
                Dim now As Long = VirtualClock.SampleIndex(_rate)
                If now < _end OrElse _extent < 2 Then Return ' already playing, or nothing written
                Dim count As Integer = _extent \ 2
                _start = Math.Max(now + _rate * VirtualLines.PlayLeadMs \ 1000, _end)
                _end = _start + count
                Dim bytes(count * 2 - 1) As Byte
                Array.Copy(_data, bytes, bytes.Length)
                Dim seq As Integer = Interlocked.Increment(_seq)
                _file = _line.Publish(bytes, _start, count, _rate, Diagnostics.Process.GetCurrentProcess().Id & "_" & seq)
            End SyncLock
        End Sub

        ''' <summary>Cuts a play in progress at the current sample (a play not yet started is removed).</summary>
        Public Sub [Stop]()
            SyncLock _lock
                Dim now As Long = VirtualClock.SampleIndex(_rate)
                If _file Is Nothing OrElse now >= _end Then Return
                Dim cut As Long = Math.Max(now, _start)
                _file = _line.Truncate(_file, CInt(cut - _start))
                _end = cut
            End SyncLock
        End Sub

        Public ReadOnly Property Status As BufferStatus
            Get
                SyncLock _lock
                    Return New BufferStatus With {.Playing = VirtualClock.SampleIndex(_rate) < _end}
                End SyncLock
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

    Public Class Capture
        Implements IDisposable
        Friend ReadOnly Line As VirtualLine
        Public Sub New(ByVal driverGuid As Guid)
            Line = VirtualLines.Find(driverGuid)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CaptureBufferDescription
        Public Property Format As WaveFormat
        Public Property BufferBytes As Integer
    End Class

    ''' <summary>
    ''' A circular capture buffer of BufferBytes. While capturing, the capture position advances by
    ''' exactly the samples elapsed in real time (2 bytes each) and wraps to 0 at BufferBytes; it
    ''' trails the wall clock by ~50 ms so a play's file is on disk before its samples are due. The
    ''' buffer is filled lazily when GetCurrentPosition (or Capturing or Stop) is called.
    ''' </summary>
    Public Class CaptureBuffer
        Implements IDisposable
        Private ReadOnly _line As VirtualLine
        Private ReadOnly _rate As Integer
        Private ReadOnly _buf() As Short
        Private ReadOnly _lock As New Object
        Private ReadOnly _cache As New Dictionary(Of String, Short())
        Private _capturing, _looping As Boolean
        Private _filled As Long          ' absolute sample index captured up to (exclusive)
        Private _pos As Integer          ' next sample slot in _buf
        Private _total As Long           ' samples captured since Start (for non-looping)

        Public Sub New(ByVal desc As CaptureBufferDescription, ByVal cap As Capture)
            _rate = VirtualLines.CheckFormat(desc.Format)
            If desc.BufferBytes <= 0 OrElse desc.BufferBytes Mod 2 <> 0 Then Throw New ArgumentException("BufferBytes must be a positive even number")
            _line = cap.Line
            ReDim _buf(desc.BufferBytes \ 2 - 1)
        End Sub

        Public Sub Start(ByVal looping As Boolean)
            SyncLock _lock
                If _capturing Then Return
                _capturing = True
                _looping = looping
                _total = 0
                _filled = Target()
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock _lock
                Fill()
                _capturing = False
            End SyncLock
        End Sub

        Public ReadOnly Property Capturing As Boolean
            Get
                SyncLock _lock
                    Fill()
                    Return _capturing
                End SyncLock
            End Get
        End Property

        ''' <summary>Both positions are the byte offset up to which the buffer holds captured sound.</summary>
        Public Sub GetCurrentPosition(<System.Runtime.InteropServices.Out> ByRef capturePosition As Integer, <System.Runtime.InteropServices.Out> ByRef readPosition As Integer)
            SyncLock _lock
                Fill()
                capturePosition = _pos * 2
                readPosition = _pos * 2
            End SyncLock
        End Sub

        ''' <summary>
        ''' count elements of returnedDataType (Byte or Short) from byte offset, wrapping at the end;
        ''' EntireBuffer reads the whole buffer from 0.
        ''' </summary>
        Public Function Read(ByVal offset As Integer, ByVal returnedDataType As Type, ByVal flags As LockFlag, ByVal count As Integer) As Array
            Dim size As Integer = _buf.Length * 2
            Dim elem As Integer
            If returnedDataType Is GetType(Byte) Then
                elem = 1
            ElseIf returnedDataType Is GetType(Short) Then
                elem = 2
            Else
                Throw New NotSupportedException("Read returns Byte or Short arrays only")
            End If
            If (flags And LockFlag.EntireBuffer) <> 0 Then offset = 0 : count = size \ elem
            If offset < 0 OrElse offset >= size Then Throw New ArgumentOutOfRangeException(NameOf(offset))
            If count < 0 OrElse count * elem > size Then Throw New ArgumentOutOfRangeException(NameOf(count))
            Dim bytes(count * elem - 1) As Byte
            SyncLock _lock
                Dim first As Integer = Math.Min(bytes.Length, size - offset)
                Buffer.BlockCopy(_buf, offset, bytes, 0, first)
                Buffer.BlockCopy(_buf, 0, bytes, first, bytes.Length - first)
            End SyncLock
            If elem = 1 Then Return bytes
            Dim shorts(count - 1) As Short
            Buffer.BlockCopy(bytes, 0, shorts, 0, bytes.Length)
            Return shorts
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _lock
                _capturing = False
                _cache.Clear()
            End SyncLock
        End Sub

        Private ReadOnly _noise As New Random

        Private Function Target() As Long
            Return VirtualClock.SampleIndex(_rate) - _rate * VirtualLines.CaptureLagMs \ 1000
        End Function

        ''' <summary>Mixes the line into the buffer from _filled up to the target index.</summary>
        Private Sub Fill()
            If Not _capturing Then Return
            Dim upTo As Long = Target()
            If upTo <= _filled Then Return
            Dim total As Long = upTo - _filled
            If Not _looping Then total = Math.Min(total, _buf.Length - _total)
            ' Samples older than one buffer length would be overwritten anyway: skip them.
            Dim skip As Long = Math.Max(0, total - _buf.Length)
            Dim n As Integer = CInt(total - skip)
            Dim mix(n - 1) As Integer
            _line.MixInto(mix, _filled + skip, _rate, _cache)
            Dim p As Integer = CInt((_pos + skip) Mod _buf.Length)
            For i As Integer = 0 To n - 1
                ' A converter's noise floor of one step: no real capture is ever digital zero
                _buf(p) = CShort(Math.Max(Short.MinValue, Math.Min(Short.MaxValue, mix(i) + _noise.Next(-1, 2))))
                p += 1
                If p = _buf.Length Then p = 0
            Next
            _pos = CInt((_pos + total) Mod _buf.Length)
            _filled += total
            _total += total
            If Not _looping AndAlso _total >= _buf.Length Then _capturing = False
        End Sub
    End Class

    ' ---- the virtual lines ----

    ''' <summary>The shared timeline: wall-clock samples since 2024-01-01 UTC, never going backwards in this process.</summary>
    Friend Module VirtualClock
        Private ReadOnly EpochTicks As Long = New DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks
        Private _last As Long
        Private ReadOnly _lock As New Object

        Public Function NowTicks() As Long
            SyncLock _lock
                _last = Math.Max(_last, DateTime.UtcNow.Ticks - EpochTicks)
                Return _last
            End SyncLock
        End Function

        Public Function SampleIndex(ByVal rate As Integer) As Long
            Return TicksToSamples(NowTicks(), rate)
        End Function

        Public Function TicksToSamples(ByVal ticks As Long, ByVal rate As Integer) As Long
            Const PerSecond As Long = TimeSpan.TicksPerSecond
            Return (ticks \ PerSecond) * rate + ((ticks Mod PerSecond) * rate) \ PerSecond
        End Function
    End Module

    Friend Module VirtualLines
        Public Const PlayLeadMs As Integer = 50
        Public Const CaptureLagMs As Integer = 50
        Public Const KeepSeconds As Integer = 30
        Public ReadOnly All As New List(Of VirtualLine) From {
            New VirtualLine("Virtual Line 1", "line1"), New VirtualLine("Virtual Line 2", "line2"),
            New VirtualLine("Virtual Line 3", "line3"), New VirtualLine("Virtual Line 4", "line4")}

        Public Function Find(ByVal driverGuid As Guid) As VirtualLine
            For Each l In All
                If l.DriverGuid = driverGuid Then Return l
            Next
            Throw New ArgumentException("No virtual audio line has driver GUID " & driverGuid.ToString)
        End Function

        ''' <summary>Returns the sample rate of a 16-bit mono PCM format, or throws.</summary>
        Public Function CheckFormat(ByVal f As WaveFormat) As Integer
            If f.FormatTag <> WaveFormatTag.Pcm OrElse f.BitsPerSample <> 16 OrElse f.Channels <> 1 OrElse f.SamplesPerSecond <= 0 Then
                Throw New NotSupportedException("Virtual lines carry 16-bit mono PCM only")
            End If
            Return f.SamplesPerSecond
        End Function
    End Module

    Friend Class VirtualLine
        Public ReadOnly Name As String
        Public ReadOnly DriverGuid As Guid
        Private ReadOnly _folder As String

        Public Sub New(ByVal name As String, ByVal folder As String)
            Me.Name = name
            Using md5 = Security.Cryptography.MD5.Create()
                DriverGuid = New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(name)))
            End Using
            Dim root As String = Environment.GetEnvironmentVariable("VIRTUAL_AUDIO_LINES_DIR")
            If String.IsNullOrEmpty(root) Then root = Path.Combine(Path.GetTempPath(), "virtual-audio-lines")
            _folder = Path.Combine(root, folder)
        End Sub

        Public Function Info() As DeviceInformation
            Return New DeviceInformation With {.Description = Name, .DriverGuid = DriverGuid}
        End Function

        ''' <summary>Writes a play's samples under a temporary name, then renames it into place.</summary>
        Public Function Publish(ByVal bytes() As Byte, ByVal start As Long, ByVal count As Integer, ByVal rate As Integer, ByVal tag As String) As String
            Directory.CreateDirectory(_folder)
            Dim final As String = Path.Combine(_folder, String.Format("{0}_{1}_{2}_{3}.pcm", start, count, rate, tag))
            Dim temp As String = Path.Combine(_folder, Guid.NewGuid().ToString("N") & ".tmp")
            File.WriteAllBytes(temp, bytes)
            File.Move(temp, final)
            Scan() ' removes expired files
            Return final
        End Function

        ''' <summary>Shortens a play to count samples by renaming its file (count 0 deletes it).</summary>
        Public Function Truncate(ByVal file As String, ByVal count As Integer) As String
            Dim p() As String = Path.GetFileNameWithoutExtension(file).Split("_"c)
            Try
                If count <= 0 Then
                    IO.File.Delete(file)
                    Return file
                End If
                Dim renamed As String = Path.Combine(_folder, String.Format("{0}_{1}_{2}_{3}_{4}.pcm", p(0), count, p(2), p(3), p(4)))
                IO.File.Move(file, renamed)
                Return renamed
            Catch ex As IOException
                Return file ' already gone
            End Try
        End Function

        Private Structure PlayFile
            Public Path, Key As String
            Public Start As Long
            Public Count, Rate As Integer
        End Structure

        ''' <summary>Lists the plays on the line, deleting those that ended over KeepSeconds ago and stale temp files.</summary>
        Private Function Scan() As List(Of PlayFile)
            Dim result As New List(Of PlayFile)
            If Not Directory.Exists(_folder) Then Return result
            Dim nowTicks As Long = VirtualClock.NowTicks()
            For Each f In Directory.GetFiles(_folder)
                Try
                    If f.EndsWith(".tmp", StringComparison.Ordinal) Then
                        If DateTime.UtcNow - IO.File.GetLastWriteTimeUtc(f) > TimeSpan.FromSeconds(KeepSeconds) Then IO.File.Delete(f)
                        Continue For
                    End If
                    Dim p() As String = Path.GetFileNameWithoutExtension(f).Split("_"c)
                    If Not f.EndsWith(".pcm", StringComparison.Ordinal) OrElse p.Length <> 5 Then Continue For
                    Dim pf As New PlayFile With {.Path = f, .Start = Long.Parse(p(0)), .Count = Integer.Parse(p(1)),
                                                 .Rate = Integer.Parse(p(2)), .Key = p(0) & "_" & p(2) & "_" & p(3) & "_" & p(4)}
                    If VirtualClock.TicksToSamples(nowTicks - KeepSeconds * TimeSpan.TicksPerSecond, pf.Rate) > pf.Start + pf.Count Then
                        IO.File.Delete(f)
                    Else
                        result.Add(pf)
                    End If
                Catch ex As Exception When TypeOf ex Is IOException Or TypeOf ex Is FormatException Or TypeOf ex Is UnauthorizedAccessException
                    ' a file another process renamed or deleted meanwhile, or a foreign name
                End Try
            Next
            Return result
        End Function

        ''' <summary>
        ''' Adds every play overlapping [first, first + mix.Length) (sample indexes at rate) into mix;
        ''' plays at another rate are taken nearest-sample. cache keeps file contents by play.
        ''' </summary>
        Public Sub MixInto(ByVal mix() As Integer, ByVal first As Long, ByVal rate As Integer, ByVal cache As Dictionary(Of String, Short()))
            Dim last As Long = first + mix.Length
            Dim seen As New HashSet(Of String)
            For Each pf In Scan()
                ' The play covers capture indexes [ceil(Start*rate/pf.Rate), ceil((Start+Count)*rate/pf.Rate)).
                Dim kFrom As Long = Math.Max(first, CeilDiv(pf.Start * rate, pf.Rate))
                Dim kTo As Long = Math.Min(last, CeilDiv((pf.Start + pf.Count) * rate, pf.Rate))
                If CeilDiv((pf.Start + pf.Count) * rate, pf.Rate) > first Then seen.Add(pf.Key)
                If kTo <= kFrom Then Continue For
                Dim samples() As Short = Nothing
                If Not cache.TryGetValue(pf.Key, samples) Then
                    Try
                        Dim bytes() As Byte = File.ReadAllBytes(pf.Path)
                        ReDim samples(bytes.Length \ 2 - 1)
                        Buffer.BlockCopy(bytes, 0, samples, 0, samples.Length * 2)
                    Catch ex As IOException
                        Continue For ' truncated or removed meanwhile: the next fill sees its new name
                    End Try
                    cache(pf.Key) = samples
                End If
                Dim len As Integer = Math.Min(pf.Count, samples.Length)
                For k As Long = kFrom To kTo - 1
                    Dim j As Long = If(pf.Rate = rate, k - pf.Start, (k * pf.Rate) \ rate - pf.Start)
                    If j >= 0 AndAlso j < len Then mix(CInt(k - first)) += samples(CInt(j))
                Next
            Next
            ' Forget plays that are over for this capture.
            For Each key In New List(Of String)(cache.Keys)
                If Not seen.Contains(key) Then cache.Remove(key)
            Next
        End Sub

        Private Shared Function CeilDiv(ByVal a As Long, ByVal b As Long) As Long
            Return (a + b - 1) \ b ' a >= 0 here
        End Function
    End Class

End Namespace
