' Stand-in for Dart PowerTCP Sockets (Server, Tcp, its stream and ConnectionEventArgs),
' built on System.Net.Sockets. Text goes over the wire as single bytes (Latin-1).
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Dart.PowerTCP.Sockets

    Public Class ConnectionEventArgs
        Inherits EventArgs

        Private mTcp As Tcp

        Public Sub New(ByVal tcp As Tcp)
            mTcp = tcp
        End Sub

        Public ReadOnly Property Tcp() As Tcp
            Get
                Return mTcp
            End Get
        End Property
    End Class

    ' Listens on a port; each accepted connection raises Connection on a thread of its own
    ' and is closed when the handler returns.
    Public Class Server
        Inherits Component

        Public Event Connection(ByVal sender As Object, ByVal e As ConnectionEventArgs)

        Private mListener As TcpListener
        Private mEditor As Object

        Public Sub New(ByVal container As IContainer)
            MyBase.New()
            container.Add(Me)
        End Sub

        Public Property Editor() As Object
            Get
                Return mEditor
            End Get
            Set(ByVal value As Object)
                mEditor = value
            End Set
        End Property

        ' Accepts connections on every local address (loopback included).
        Public Sub Listen(ByVal port As Integer)
            Close()
            Dim listener As New TcpListener(IPAddress.Any, port)
            listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            listener.Start()
            SyncLock Me
                mListener = listener
            End SyncLock
            Dim t As New Thread(AddressOf AcceptLoop)
            t.IsBackground = True
            t.Start(listener)
        End Sub

        ' Stops listening; connections already made stay.
        Public Sub Close()
            SyncLock Me
                If Not mListener Is Nothing Then
                    mListener.Stop()
                    mListener = Nothing
                End If
            End SyncLock
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Private Sub AcceptLoop(ByVal state As Object)
            Dim listener As TcpListener = CType(state, TcpListener)
            Do
                Dim s As Socket
                Try
                    s = listener.AcceptSocket()
                Catch ex As Exception
                    ' Close() stopped the listener.
                    Exit Do
                End Try
                Dim t As New Thread(AddressOf Serve)
                t.IsBackground = True
                t.Start(New Tcp(s))
            Loop
        End Sub

        Private Sub Serve(ByVal state As Object)
            Dim tcp As Tcp = CType(state, Tcp)
            Try
                RaiseEvent Connection(Me, New ConnectionEventArgs(tcp))
            Catch ex As Exception
                ' A background thread must not bring the process down.
                System.Diagnostics.Debug.WriteLine("Connection handler failed: " & ex.ToString())
            Finally
                tcp.Close()
            End Try
        End Sub
    End Class

    ' One TCP connection.
    Public Class Tcp
        Inherits Component

        Friend Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Private mSocket As Socket
        Private mConnected As Boolean
        Private mLocalEndPoint As IPEndPoint
        Private mRemoteEndPoint As IPEndPoint
        Private mStream As TcpStream
        Private mSendLock As New Object

        ' The designer's unconnected Tcp.
        Public Sub New(ByVal container As IContainer)
            MyBase.New()
            container.Add(Me)
            mStream = New TcpStream(Me)
        End Sub

        ' An accepted connection.
        Friend Sub New(ByVal s As Socket)
            MyBase.New()
            mSocket = s
            mConnected = True
            ' Kept so that they can still be read after the socket is closed.
            mLocalEndPoint = CType(s.LocalEndPoint, IPEndPoint)
            mRemoteEndPoint = CType(s.RemoteEndPoint, IPEndPoint)
            mStream = New TcpStream(Me)
        End Sub

        Public ReadOnly Property Connected() As Boolean
            Get
                Return mConnected
            End Get
        End Property

        Public ReadOnly Property LocalEndPoint() As IPEndPoint
            Get
                Return mLocalEndPoint
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint() As IPEndPoint
            Get
                Return mRemoteEndPoint
            End Get
        End Property

        Public ReadOnly Property Socket() As Socket
            Get
                Return mSocket
            End Get
        End Property

        ' Milliseconds a Send may block.
        Public Property SendTimeout() As Integer
            Get
                If mSocket Is Nothing Then Return 0
                Return mSocket.SendTimeout
            End Get
            Set(ByVal value As Integer)
                If Not mSocket Is Nothing Then mSocket.SendTimeout = value
            End Set
        End Property

        Public ReadOnly Property Stream() As TcpStream
            Get
                Return mStream
            End Get
        End Property

        Public Sub Send(ByVal text As String)
            If Not mConnected Then Throw New InvalidOperationException("Not connected")
            Dim bytes() As Byte = Latin1.GetBytes(text)
            Try
                SyncLock mSendLock
                    Dim sent As Integer = 0
                    While sent < bytes.Length
                        sent = sent + mSocket.Send(bytes, sent, bytes.Length - sent, SocketFlags.None)
                    End While
                End SyncLock
            Catch ex As Exception
                mConnected = False
                Throw
            End Try
        End Sub

        ' Safe from any thread: a Read blocked in another thread returns, and Connected turns False.
        Public Sub Close()
            mConnected = False
            If mSocket Is Nothing Then Exit Sub
            Try
                mSocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            mSocket.Close()
        End Sub

        ' Waits up to timeout ms for data; returns the bytes received as text, or Nothing if none
        ' came in time. When the peer has gone (or Close was called), Connected turns False.
        Friend Function Receive(ByVal timeout As Integer) As String
            If Not mConnected Then Return Nothing
            Dim buffer(8191) As Byte
            Dim n As Integer
            Try
                Dim microseconds As Integer = CInt(Math.Min(CLng(timeout) * 1000, Integer.MaxValue))
                If Not mSocket.Poll(microseconds, SelectMode.SelectRead) Then Return Nothing
                n = mSocket.Receive(buffer)
            Catch ex As Exception
                n = 0
            End Try
            If n = 0 Then
                mConnected = False
                Return Nothing
            End If
            Return Latin1.GetString(buffer, 0, n)
        End Function
    End Class

    ' The text stream of a Tcp (e.Tcp.Stream).
    Public Class TcpStream
        Private mTcp As Tcp
        Private mPending As String = ""

        Friend Sub New(ByVal tcp As Tcp)
            mTcp = tcp
        End Sub

        Public ReadOnly Property CanWrite() As Boolean
            Get
                Return mTcp.Connected
            End Get
        End Property

        Public Sub Write(ByVal text As String)
            mTcp.Send(text)
        End Sub

        ' Returns the text up to and including the delimiter, with found True; what came after it
        ' is kept for the next Read. If nothing more arrives for timeout ms, or the connection
        ' ends, returns what came so far (maybe "") with found False.
        Public Function Read(ByVal delimiter As String, ByVal timeout As Integer, ByRef found As Boolean) As String
            Dim text As String
            Do
                Dim i As Integer = mPending.IndexOf(delimiter, StringComparison.Ordinal)
                If i >= 0 Then
                    text = mPending.Substring(0, i + delimiter.Length)
                    mPending = mPending.Substring(i + delimiter.Length)
                    found = True
                    Return text
                End If
                Dim more As String = mTcp.Receive(timeout)
                If more Is Nothing Then Exit Do
                mPending = mPending & more
            Loop
            text = mPending
            mPending = ""
            found = False
            Return text
        End Function
    End Class

End Namespace
