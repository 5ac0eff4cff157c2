' Part of the stand-in for the maker's libraries: one TCP connection to a device, one text line a message.
Imports System.Net.Sockets
Imports System.Text

Friend Class LineConnection
    Private ReadOnly mClient As New TcpClient
    Private ReadOnly mReceived As New StringBuilder

    ''' <summary>
    ''' Connects to Address ("host" or "host:port", DefaultPort when no port is given).
    ''' </summary>
    Public Sub New(Address As String, DefaultPort As Integer)
        Dim Parts = Address.Split(":"c)
        mClient.Connect(Parts(0), If(Parts.Length > 1, CInt(Parts(1)), DefaultPort))
    End Sub

    Public Sub SendLine(Line As String)
        Dim Bytes = Encoding.ASCII.GetBytes(Line & vbLf)
        mClient.GetStream().Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>
    ''' The next whole line, waiting up to Wait_ms for it; "" when none came. Throws once the device closed.
    ''' </summary>
    Public Function ReadLine(Wait_ms As Integer) As String
        Dim Buffer(1023) As Byte
        While mReceived.ToString().IndexOf(vbLf) < 0
            If Not mClient.Client.Poll(Wait_ms * 1000, SelectMode.SelectRead) Then Return ""
            Dim Count = mClient.Client.Receive(Buffer)
            If Count = 0 Then Throw New SocketException(CInt(SocketError.ConnectionReset))
            mReceived.Append(Encoding.ASCII.GetString(Buffer, 0, Count))
        End While
        Dim Text = mReceived.ToString()
        Dim EndOfLine = Text.IndexOf(vbLf)
        mReceived.Remove(0, EndOfLine + 1)
        Return Text.Substring(0, EndOfLine).Trim()
    End Function

    Public Sub Close()
        mClient.Close()
    End Sub
End Class
