' Stand-in for clrzmq 2 (namespace ZMQ): a context and PUB sockets over Debian's libzmq
' (libzmq.so.5), with only the members the backend calls.
Imports System.Runtime.InteropServices

Namespace ZMQ
    ''' <summary>
    ''' Context owns one libzmq context and wraps each new socket handle. Creating, binding and
    ''' sending pass through Check, which throws on a failed result. Setting linger, closing and
    ''' terminating hand no result back to the caller.
    ''' </summary>
    Public Enum SocketType
        PUB = 1
    End Enum

    Friend Module Native
        Declare Function zmq_ctx_new Lib "libzmq.so.5" () As IntPtr
        Declare Function zmq_ctx_term Lib "libzmq.so.5" (context As IntPtr) As Integer
        Declare Function zmq_socket Lib "libzmq.so.5" (context As IntPtr, type As Integer) As IntPtr
        Declare Function zmq_setsockopt Lib "libzmq.so.5" (socket As IntPtr, name As Integer, ByRef value As Integer, size As IntPtr) As Integer
        Declare Function zmq_bind Lib "libzmq.so.5" (socket As IntPtr, endpoint As String) As Integer
        Declare Function zmq_send Lib "libzmq.so.5" (socket As IntPtr, buf As Byte(), len As IntPtr, flags As Integer) As Integer
        Declare Function zmq_close Lib "libzmq.so.5" (socket As IntPtr) As Integer
        Declare Function zmq_errno Lib "libzmq.so.5" () As Integer
        Declare Function zmq_strerror Lib "libzmq.so.5" (errnum As Integer) As IntPtr

        ' A failed call returns -1 or a null handle; it throws with libzmq's message.
        Function Check(Of T)(result As T) As T
            If result.Equals(-1) OrElse result.Equals(IntPtr.Zero) Then
                Throw New Exception(Marshal.PtrToStringAnsi(zmq_strerror(zmq_errno())))
            End If
            Return result
        End Function
    End Module

    Public Class Context
        Implements IDisposable
        Private ReadOnly _handle As IntPtr = Check(zmq_ctx_new())

        Public Function Socket(type As SocketType) As Socket
            Return New Socket(Check(zmq_socket(_handle, type)))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            zmq_ctx_term(_handle)
        End Sub
    End Class

    Public Class Socket
        Implements IDisposable
        Private ReadOnly _handle As IntPtr

        Friend Sub New(handle As IntPtr)
            _handle = handle
            ' ZMQ_LINGER 0: closing drops unsent messages, so the context ends at once.
            zmq_setsockopt(_handle, 17, 0, New IntPtr(4))
        End Sub

        Public Sub Bind(address As String)
            Check(zmq_bind(_handle, address))
        End Sub

        Public Sub SendMore(message As String, encoding As Text.Encoding)
            Send(message, encoding, 2)
        End Sub

        Public Sub Send(message As String, encoding As Text.Encoding)
            Send(message, encoding, 0)
        End Sub

        Private Sub Send(message As String, encoding As Text.Encoding, flags As Integer)
            Dim bytes = encoding.GetBytes(message)
            Check(zmq_send(_handle, bytes, New IntPtr(bytes.Length), flags))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            zmq_close(_handle)
        End Sub
    End Class
End Namespace
