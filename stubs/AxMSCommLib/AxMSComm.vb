' Stand-in for the MSComm ActiveX control (AxMSCommLib.AxMSComm and MSCommLib.HandshakeConstants).
' There is no COM here, so the serial port is carried over TCP: opening COM<n> connects to the
' "host:port" held in the environment variable COM<n>, e.g. COM1=127.0.0.1:4001. With no such
' setting, or nothing listening there, the port stays closed, as for a missing port.
Imports System.Net.Sockets

Namespace MSCommLib
    Public Enum HandshakeConstants
        comNone = 0
    End Enum
End Namespace

Namespace AxMSCommLib
    Public Class AxMSComm
        Inherits System.ComponentModel.Component

        Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
        Private client As TcpClient

        Public Property CommPort As Short = 1
        Public Property Settings As String = "9600,n,8,1"
        Public Property Handshaking As MSCommLib.HandshakeConstants

        Public Property PortOpen As Boolean
            Get
                Return client IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If client IsNot Nothing Then client.Close()
                client = Nothing
                If Not value Then Return
                Dim target As String = Environment.GetEnvironmentVariable("COM" & CommPort)
                If String.IsNullOrEmpty(target) OrElse target.LastIndexOf(":"c) < 0 Then Return
                Dim colon As Integer = target.LastIndexOf(":"c)
                Try
                    client = New TcpClient(target.Substring(0, colon), Integer.Parse(target.Substring(colon + 1)))
                    client.NoDelay = True
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is FormatException
                    client = Nothing
                End Try
            End Set
        End Property

        ''' <summary>Sends the text; on a line with nothing behind it the bytes are lost, as on a serial cable.</summary>
        Public WriteOnly Property Output As String
            Set(ByVal value As String)
                If client Is Nothing Then Throw New InvalidOperationException("Port is closed.")
                Try
                    Dim bytes As Byte() = Latin1.GetBytes(value)
                    client.GetStream().Write(bytes, 0, bytes.Length)
                Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is InvalidOperationException
                End Try
            End Set
        End Property

        ''' <summary>All text received since the last read, "" when none.</summary>
        Public ReadOnly Property Input As String
            Get
                If client Is Nothing Then Throw New InvalidOperationException("Port is closed.")
                Try
                    Dim count As Integer = client.Available
                    If count = 0 Then Return ""
                    Dim bytes(count - 1) As Byte
                    count = client.GetStream().Read(bytes, 0, count)
                    Return Latin1.GetString(bytes, 0, count)
                Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                    Return ""
                End Try
            End Get
        End Property

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then PortOpen = False
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
