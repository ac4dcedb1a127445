''' <summary>
''' A ZeroMQ subscriber over libzmq, for the tests to read what the service publishes.
''' </summary>
Public Class Subscriber
    Implements IDisposable

    Declare Function zmq_ctx_new Lib "libzmq.so.5" () As IntPtr
    Declare Function zmq_ctx_term Lib "libzmq.so.5" (ctx As IntPtr) As Integer
    Declare Function zmq_socket Lib "libzmq.so.5" (ctx As IntPtr, type As Integer) As IntPtr
    Declare Function zmq_connect Lib "libzmq.so.5" (socket As IntPtr, endpoint As String) As Integer
    Declare Function zmq_setsockopt Lib "libzmq.so.5" (socket As IntPtr, name As Integer, value As Byte(), size As IntPtr) As Integer
    Declare Function zmq_recv Lib "libzmq.so.5" (socket As IntPtr, buf As Byte(), len As IntPtr, flags As Integer) As Integer
    Declare Function zmq_close Lib "libzmq.so.5" (socket As IntPtr) As Integer

    Private ReadOnly _ctx As IntPtr = zmq_ctx_new()
    Private ReadOnly _socket As IntPtr

    Public Sub New(endpoint As String)
        _socket = zmq_socket(_ctx, 2) ' SUB
        zmq_setsockopt(_socket, 6, {}, IntPtr.Zero) ' every topic
        zmq_setsockopt(_socket, 27, BitConverter.GetBytes(500), New IntPtr(4)) ' receive time-out, ms
        zmq_setsockopt(_socket, 17, BitConverter.GetBytes(0), New IntPtr(4)) ' no linger
        zmq_connect(_socket, endpoint)
        Threading.Thread.Sleep(300)
    End Sub

    ''' <summary>
    ''' The frames received, as UTF-16 text, until one contains the text or the seconds pass.
    ''' </summary>
    Public Function Until(text As String, seconds As Integer) As List(Of String)
        Dim frames As New List(Of String)
        Dim buf(65535) As Byte
        Dim ends = Date.Now.AddSeconds(seconds)
        While Date.Now < ends
            Dim n = zmq_recv(_socket, buf, New IntPtr(buf.Length), 0)
            If n >= 0 Then frames.Add(System.Text.Encoding.Unicode.GetString(buf, 0, n))
            If frames.Count > 0 AndAlso frames.Last().Contains(text) Then Exit While
        End While
        Return frames
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        zmq_close(_socket)
        zmq_ctx_term(_ctx)
    End Sub
End Class
