' Stand-in for the FSUIPC client and the flight simulator behind it. The simulator is the text
' file named by the environment variable FSUIPC_SIM: a line per offset, "offset value", both in
' hex (for example "3130 2345" for COM2 on 123.45). An offset that the file lacks reads 0.
Namespace FSUIPC

    Public Enum FSUIPCError
        FSUIPC_ERR_NOFS = 2
        FSUIPC_ERR_NOTOPEN = 9
        FSUIPC_ERR_SENDMSG = 12
    End Enum

    Public Class FSUIPCException
        Inherits Exception

        Public ReadOnly Property FSUIPCErrorCode As FSUIPCError

        Public Sub New(ByVal code As FSUIPCError, ByVal message As String)
            MyBase.New(message)
            FSUIPCErrorCode = code
        End Sub
    End Class

    Public MustInherit Class Offset
        Friend ReadOnly Address As Integer

        Protected Sub New(ByVal address As Integer)
            Me.Address = address
            SyncLock FSUIPCConnection.Offsets
                FSUIPCConnection.Offsets.Add(Me)
            End SyncLock
        End Sub

        ' Takes the value as the simulator's memory holds it, low byte first.
        Friend MustOverride Sub Load(ByVal bytes As Byte())
    End Class

    Public Class Offset(Of T)
        Inherits Offset

        Public Property Value As T

        Public Sub New(ByVal address As Integer)
            MyBase.New(address)
        End Sub

        ''' <summary>
        ''' Only Byte is read as one byte here, and any other T as a 16-bit value, whereas the
        ''' FSUIPC client library reads the size that T has.
        ''' </summary>
        Friend Overrides Sub Load(ByVal bytes As Byte())
            If GetType(T) Is GetType(Byte) Then
                Value = CObj(bytes(0))
            Else
                Value = CObj(BitConverter.ToInt16(bytes, 0))
            End If
        End Sub
    End Class

    Public NotInheritable Class FSUIPCConnection
        Friend Shared ReadOnly Offsets As New List(Of Offset)
        Private Shared simFile As String

        Public Shared Sub Open()
            Dim path As String = Environment.GetEnvironmentVariable("FSUIPC_SIM")
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
                Throw New FSUIPCException(FSUIPCError.FSUIPC_ERR_NOFS, "The simulator is not running.")
            End If
            simFile = path
        End Sub

        Public Shared Sub Close()
            simFile = Nothing
        End Sub

        Public Shared Sub Process()
            Dim path As String = simFile
            If path Is Nothing Then
                Throw New FSUIPCException(FSUIPCError.FSUIPC_ERR_NOTOPEN, "The connection is not open.")
            End If
            If Not File.Exists(path) Then
                Throw New FSUIPCException(FSUIPCError.FSUIPC_ERR_SENDMSG, "The simulator has closed.")
            End If
            Dim values As New Dictionary(Of Integer, Long)
            For Each line As String In File.ReadAllLines(path)
                Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 2 Then values(Convert.ToInt32(parts(0), 16)) = Convert.ToInt64(parts(1), 16)
            Next
            SyncLock Offsets
                For Each item As Offset In Offsets
                    Dim raw As Long = 0
                    values.TryGetValue(item.Address, raw)
                    item.Load(BitConverter.GetBytes(raw))
                Next
            End SyncLock
        End Sub
    End Class
End Namespace
