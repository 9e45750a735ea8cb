Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.Serialization.Formatters.Binary

Public Class CTSerialization

    ''' <summary>
    ''' Writes obj to the stream with the binary formatter; False with ex set when it fails.
    ''' </summary>
    Public Shared Function SerializeObject(stream As Stream, obj As Object, ByRef ex As Exception) As Boolean
        Try
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(stream, obj)
            Return True
        Catch e As Exception
            ex = e
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads an object written by SerializeObject; Nothing with ex set when it fails.
    ''' </summary>
    Public Shared Function DeserializeObject(stream As Stream, ByRef ex As Exception) As Object
        Try
            Dim formatter As New BinaryFormatter()
            Return formatter.Deserialize(stream)
        Catch e As Exception
            ex = e
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A Stream over a COM IStream. Close does not release the COM object: the caller does.
    ''' </summary>
    Public Class CTComStream
        Inherits Stream

        Private ReadOnly _stream As IStream
        Private ReadOnly _canWrite As Boolean
        Private ReadOnly _canRead As Boolean

        Public Sub New(stream As IStream, canWrite As Boolean, canRead As Boolean)
            _stream = stream
            _canWrite = canWrite
            _canRead = canRead
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return _canRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return _canWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Dim stat As ComTypes.STATSTG = Nothing
                _stream.Stat(stat, 1)
                Return stat.cbSize
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Seek(0, SeekOrigin.Current)
            End Get
            Set(value As Long)
                Seek(value, SeekOrigin.Begin)
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Dim chunk(count - 1) As Byte
            Dim readCount As Integer
            Dim countPointer As IntPtr = Marshal.AllocHGlobal(4)
            Try
                _stream.Read(chunk, count, countPointer)
                readCount = Marshal.ReadInt32(countPointer)
            Finally
                Marshal.FreeHGlobal(countPointer)
            End Try
            Array.Copy(chunk, 0, buffer, offset, readCount)
            Return readCount
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Dim chunk(count - 1) As Byte
            Array.Copy(buffer, offset, chunk, 0, count)
            _stream.Write(chunk, count, IntPtr.Zero)
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Dim positionPointer As IntPtr = Marshal.AllocHGlobal(8)
            Try
                _stream.Seek(offset, CInt(origin), positionPointer)
                Return Marshal.ReadInt64(positionPointer)
            Finally
                Marshal.FreeHGlobal(positionPointer)
            End Try
        End Function

        Public Overrides Sub SetLength(value As Long)
            _stream.SetSize(value)
        End Sub

        Public Overrides Sub Flush()
            _stream.Commit(0)
        End Sub

    End Class

End Class
