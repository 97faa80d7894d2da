' A stand-in for the IPWorks Ipdaemon TCP server component, built on System.Net.Sockets;
' not the real component. Only the members the TNC uses are here.

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace nsoftware.IPWorks

    Public Class IpdaemonConnectedEventArgs
        Inherits EventArgs
        Public Property ConnectionId As String
    End Class

    Public Class IpdaemonConnectionRequestEventArgs
        Inherits EventArgs
        Public Property Accept As Boolean = True
        Public Property RemoteHost As String
        Public Property RemotePort As Integer
    End Class

    Public Class IpdaemonDataInEventArgs
        Inherits EventArgs
        Public Property ConnectionId As String
        Public Property Text As String
        Public Property TextB As Byte()
    End Class

    Public Class IpdaemonDisconnectedEventArgs
        Inherits EventArgs
        Public Property ConnectionId As String
        Public Property StatusCode As Integer
        Public Property Description As String
    End Class

    Public Class IpdaemonErrorEventArgs
        Inherits EventArgs
        Public Property ConnectionId As String
        Public Property ErrorCode As Integer
        Public Property Description As String
    End Class

    ''' <summary>
    ''' A TCP server. Each accepted client gets a connection id ("1", "2", ...) and a reader thread.
    ''' Events go through the SynchronizationContext current at construction (Post, so they keep
    ''' their order; OnConnectionRequest by Send, since Accept is read after it), or are raised on
    ''' the worker threads when there was none. No event is raised after Dispose.
    ''' </summary>
    Public Class Ipdaemon
        Implements IDisposable

        Public Event OnConnected As EventHandler(Of IpdaemonConnectedEventArgs)
        Public Event OnConnectionRequest As EventHandler(Of IpdaemonConnectionRequestEventArgs)
        Public Event OnDataIn As EventHandler(Of IpdaemonDataInEventArgs)
        Public Event OnDisconnected As EventHandler(Of IpdaemonDisconnectedEventArgs)
        Public Event OnError As EventHandler(Of IpdaemonErrorEventArgs)

        Public Property LocalPort As Integer
        Public Property LocalHost As String = ""
        Public Property DefaultEOL As String = ""
        Public Property Linger As Boolean = True

        Private Class Connection
            Public Id As String
            Public Client As TcpClient
            Public Stream As NetworkStream
            Public Closed As Boolean
            Public ReadOnly WriteLock As New Object
            Public ReadOnly Pending As New List(Of Byte)
        End Class

        Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Private ReadOnly _ctx As SynchronizationContext
        Private ReadOnly _lock As New Object
        Private ReadOnly _conns As New Dictionary(Of String, Connection)
        Private ReadOnly _config As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _listener As TcpListener
        Private _nextId As Integer
        Private _keepAlive As Boolean
        Private _noDelay As Boolean
        Private _disposed As Boolean

        Public Sub New()
            _ctx = SynchronizationContext.Current
        End Sub

        Public Property KeepAlive As Boolean
            Get
                Return _keepAlive
            End Get
            Set(value As Boolean)
                _keepAlive = value
                For Each c In Snapshot()
                    ApplyOptions(c.Client)
                Next
            End Set
        End Property

        ''' <summary>True starts listening (if not already); False stops accepting, connections stay.</summary>
        Public Property Listening As Boolean
            Get
                SyncLock _lock
                    Return _listener IsNot Nothing
                End SyncLock
            End Get
            Set(value As Boolean)
                If value Then StartListening() Else StopListening()
            End Set
        End Property

        ''' <summary>"Name=Value" stores a setting (TcpNoDelay is applied) and returns ""; "Name" returns its value.</summary>
        Public Function Config(ByVal setting As String) As String
            Dim eq As Integer = setting.IndexOf("="c)
            If eq < 0 Then
                Dim v As String = Nothing
                SyncLock _lock
                    If _config.TryGetValue(setting.Trim, v) Then Return v
                End SyncLock
                Return ""
            End If
            Dim name As String = setting.Substring(0, eq).Trim
            Dim val As String = setting.Substring(eq + 1).Trim
            SyncLock _lock
                _config(name) = val
            End SyncLock
            ' TcpNoDelay is the only setting that changes socket behavior here. Any other name is
            ' only stored and returned by a later Config call, while IPWorks acts on many of its
            ' named configuration settings.
            If String.Equals(name, "TcpNoDelay", StringComparison.OrdinalIgnoreCase) Then
                _noDelay = (val.Equals("True", StringComparison.OrdinalIgnoreCase) Or val = "1")
                For Each c In Snapshot()
                    ApplyOptions(c.Client)
                Next
            End If
            Return ""
        End Function

        ''' <summary>Stops listening and closes every connection (each gets OnDisconnected).</summary>
        Public Sub Shutdown()
            StopListening()
            For Each c In Snapshot()
                CloseConnection(c, 0, "Shutdown")
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Shutdown()
            _disposed = True
        End Sub

        ''' <summary>Closes one connection and raises OnDisconnected; an unknown id is ignored.</summary>
        Public Sub Disconnect(ByVal connectionId As String)
            Dim c As Connection = Find(connectionId)
            If c IsNot Nothing Then CloseConnection(c, 0, "Disconnected")
        End Sub

        ''' <summary>
        ''' Listening and sends complete synchronously here, so there is nothing queued to process;
        ''' this only yields so the worker threads can run.
        ''' </summary>
        Public Sub DoEvents()
            ' DoEvents only sleeps for one millisecond here. In IPWorks, DoEvents processes the
            ' component's pending events and messages.
            Thread.Sleep(1)
        End Sub

        Public Sub SendLine(ByVal connectionId As String, ByVal text As String)
            Send(connectionId, Latin1.GetBytes(text & DefaultEOL))
        End Sub

        ''' <summary>
        ''' Sends synchronously. Throws InvalidOperationException for an unknown or closed id; a
        ''' socket failure raises OnError, closes the connection and rethrows.
        ''' </summary>
        Public Sub Send(ByVal connectionId As String, ByVal data() As Byte)
            Dim c As Connection = Find(connectionId)
            If c Is Nothing OrElse c.Closed Then
                ' An unknown or closed id throws the framework's InvalidOperationException here,
                ' whereas IPWorks reports such failures with its own exception type.
                Throw New InvalidOperationException("No connection with id " & connectionId)
            End If
            Try
                SyncLock c.WriteLock
                    c.Stream.Write(data, 0, data.Length)
                End SyncLock
            Catch ex As Exception When TypeOf ex Is IO.IOException Or TypeOf ex Is SocketException Or TypeOf ex Is ObjectDisposedException
                RaiseError(c.Id, ex)
                CloseConnection(c, ErrorCodeOf(ex), ex.Message)
                Throw
            End Try
        End Sub

        ' ---- listening ----

        Private Sub StartListening()
            SyncLock _lock
                If _listener IsNot Nothing Then Return
                Dim l As New TcpListener(ResolveLocalAddress(), LocalPort)
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    ' Lets a re-listen bind while closed connections on the port sit in TIME_WAIT.
                    l.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                End If
                l.Start()
                _listener = l
                Dim t As New Thread(Sub() AcceptLoop(l))
                t.IsBackground = True
                t.Name = "Ipdaemon accept " & LocalPort
                t.Start()
            End SyncLock
        End Sub

        Private Sub StopListening()
            Dim l As TcpListener
            SyncLock _lock
                l = _listener
                _listener = Nothing
            End SyncLock
            If l IsNot Nothing Then
                Try
                    l.Stop()
                Catch
                End Try
            End If
        End Sub

        Private Function ResolveLocalAddress() As IPAddress
            Dim host As String = If(LocalHost, "").Trim
            If host = "" Then Return IPAddress.Any
            Dim ip As IPAddress = Nothing
            If IPAddress.TryParse(host, ip) Then Return ip
            Dim all() As IPAddress = Dns.GetHostAddresses(host)
            For Each a In all
                If a.AddressFamily = AddressFamily.InterNetwork Then Return a
            Next
            If all.Length = 0 Then Throw New ArgumentException("Cannot resolve LocalHost " & host)
            Return all(0)
        End Function

        Private Sub AcceptLoop(ByVal l As TcpListener)
            Do
                Dim client As TcpClient
                Try
                    client = l.AcceptTcpClient()
                Catch
                    Return ' listener stopped
                End Try
                Try
                    ApplyOptions(client)
                    Dim ep As IPEndPoint = CType(client.Client.RemoteEndPoint, IPEndPoint)
                    Dim req As New IpdaemonConnectionRequestEventArgs With {
                        .RemoteHost = ep.Address.ToString, .RemotePort = ep.Port}
                    Raise(Sub() RaiseEvent OnConnectionRequest(Me, req), True)
                    Dim c As Connection = Nothing
                    SyncLock _lock
                        ' Refused, or the listener was stopped meanwhile: drop the socket.
                        If req.Accept AndAlso _listener Is l Then
                            _nextId += 1
                            c = New Connection With {.Id = _nextId.ToString, .Client = client, .Stream = client.GetStream}
                            _conns.Add(c.Id, c)
                        End If
                    End SyncLock
                    If c Is Nothing Then
                        client.Close()
                        Continue Do
                    End If
                    Dim args As New IpdaemonConnectedEventArgs With {.ConnectionId = c.Id}
                    Raise(Sub() RaiseEvent OnConnected(Me, args), False)
                    Dim t As New Thread(Sub() ReadLoop(c))
                    t.IsBackground = True
                    t.Name = "Ipdaemon conn " & c.Id
                    t.Start()
                Catch ex As Exception
                    Try
                        client.Close()
                    Catch
                    End Try
                    RaiseError("", ex)
                End Try
            Loop
        End Sub

        ' ---- connections ----

        Private Sub ReadLoop(ByVal c As Connection)
            Dim buf(8191) As Byte
            Do
                Dim n As Integer
                Try
                    n = c.Stream.Read(buf, 0, buf.Length)
                Catch ex As Exception
                    If Not c.Closed Then
                        RaiseError(c.Id, ex)
                        CloseConnection(c, ErrorCodeOf(ex), ex.Message)
                    End If
                    Return
                End Try
                If n <= 0 Then
                    CloseConnection(c, 0, "Connection closed by peer")
                    Return
                End If
                DeliverData(c, buf, n)
            Loop
        End Sub

        ''' <summary>With an EOL set: one event per complete line (EOL removed), else one per read.</summary>
        Private Sub DeliverData(ByVal c As Connection, ByVal buf() As Byte, ByVal n As Integer)
            Dim eol As String = If(DefaultEOL, "")
            If eol = "" Then
                Dim chunk(n - 1) As Byte
                Array.Copy(buf, chunk, n)
                RaiseData(c.Id, chunk)
                Return
            End If
            Dim eolB() As Byte = Latin1.GetBytes(eol)
            For i As Integer = 0 To n - 1
                c.Pending.Add(buf(i))
                Dim len As Integer = c.Pending.Count - eolB.Length
                If len >= 0 AndAlso EndsWith(c.Pending, eolB) Then
                    Dim line(len - 1) As Byte
                    c.Pending.CopyTo(0, line, 0, len)
                    c.Pending.Clear()
                    RaiseData(c.Id, line)
                End If
            Next
        End Sub

        Private Shared Function EndsWith(ByVal data As List(Of Byte), ByVal tail() As Byte) As Boolean
            Dim start As Integer = data.Count - tail.Length
            For i As Integer = 0 To tail.Length - 1
                If data(start + i) <> tail(i) Then Return False
            Next
            Return True
        End Function

        Private Sub RaiseData(ByVal id As String, ByVal bytes() As Byte)
            Dim args As New IpdaemonDataInEventArgs With {.ConnectionId = id, .TextB = bytes, .Text = Latin1.GetString(bytes)}
            Raise(Sub() RaiseEvent OnDataIn(Me, args), False)
        End Sub

        ''' <summary>Closes the socket once and raises OnDisconnected once.</summary>
        Private Sub CloseConnection(ByVal c As Connection, ByVal status As Integer, ByVal description As String)
            SyncLock _lock
                If c.Closed Then Return
                c.Closed = True
                _conns.Remove(c.Id)
            End SyncLock
            Try
                ' Linger off: an abortive close that drops unsent data instead of flushing it.
                If Not Linger Then c.Client.LingerState = New LingerOption(True, 0)
                c.Client.Close()
            Catch
            End Try
            Dim args As New IpdaemonDisconnectedEventArgs With {.ConnectionId = c.Id, .StatusCode = status, .Description = description}
            Raise(Sub() RaiseEvent OnDisconnected(Me, args), False)
        End Sub

        Private Sub ApplyOptions(ByVal client As TcpClient)
            Try
                client.NoDelay = _noDelay
                client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, _keepAlive)
            Catch ex As Exception When TypeOf ex Is SocketException Or TypeOf ex Is ObjectDisposedException
            End Try
        End Sub

        Private Function Find(ByVal id As String) As Connection
            Dim c As Connection = Nothing
            SyncLock _lock
                If id IsNot Nothing Then _conns.TryGetValue(id, c)
            End SyncLock
            Return c
        End Function

        Private Function Snapshot() As List(Of Connection)
            SyncLock _lock
                Return New List(Of Connection)(_conns.Values)
            End SyncLock
        End Function

        Private Shared Function ErrorCodeOf(ByVal ex As Exception) As Integer
            Dim se As SocketException = TryCast(If(TypeOf ex Is SocketException, ex, ex.InnerException), SocketException)
            Return If(se Is Nothing, -1, se.ErrorCode)
        End Function

        Private Sub RaiseError(ByVal id As String, ByVal ex As Exception)
            Dim args As New IpdaemonErrorEventArgs With {.ConnectionId = id, .ErrorCode = ErrorCodeOf(ex), .Description = ex.Message}
            Raise(Sub() RaiseEvent OnError(Me, args), False)
        End Sub

        ''' <summary>Raises through the captured context, or directly when there was none.</summary>
        Private Sub Raise(ByVal action As Action, ByVal synchronous As Boolean)
            Dim guarded As SendOrPostCallback =
                Sub(state)
                    If _disposed Then Return
                    If _ctx IsNot Nothing Then
                        action()
                    Else
                        ' On a worker thread an escaping exception would end the process.
                        Try
                            action()
                        Catch ex As Exception
                            Diagnostics.Trace.WriteLine("Ipdaemon event handler failed: " & ex.ToString)
                        End Try
                    End If
                End Sub
            If _ctx Is Nothing Then
                guarded(Nothing)
            ElseIf synchronous Then
                _ctx.Send(guarded, Nothing)
            Else
                _ctx.Post(guarded, Nothing)
            End If
        End Sub

    End Class

End Namespace
