' Stand-in for the maker's NorthernApex.MicroIO library, which cannot be had.
Imports System.Threading
Imports System.Xml.Linq
Imports NorthernApex.Utility

Namespace MicroIO

    ''' <summary>
    ''' Keeps a TCP connection to the I/O board, made again when lost. Each packet goes out as one
    ''' line; packets sent before the board answers wait and go out in order.
    ''' </summary>
    Public Class IOControl
        Inherits Threading.ThreadManager
        Private ReadOnly mIPAddress As String
        Private ReadOnly mPort As Integer
        Private ReadOnly mPackets As New BlockingQueue(Of String)(Timeout.Infinite)

        Public Sub New(IPAddress As String, Port As Integer)
            mIPAddress = IPAddress
            mPort = Port
        End Sub

        Public Sub SendPacket(PacketType As String, Address As Integer, Payload As String)
            mPackets.TryEnqueue(PacketType & " " & Address & " " & Payload)
        End Sub

        ''' <summary>
        ''' On shutdown, what is still queued is sent before the connection closes.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            Dim Board As LineConnection = Nothing
            Dim Pending As String = Nothing
            Dim Stopping As Boolean = False
            While Not Stopping
                Stopping = ShutdownEvent.WaitOne(0)
                Try
                    If Board Is Nothing Then Board = New LineConnection(mIPAddress, mPort)
                    Board.ReadLine(0)
                    Do
                        If Pending Is Nothing AndAlso Not mPackets.IsEmpty Then Pending = mPackets.Dequeue()
                        If Pending Is Nothing Then Exit Do
                        Board.SendLine(Pending)
                        Pending = Nothing
                    Loop
                Catch ex As Exception
                    If Board IsNot Nothing Then Board.Close()
                    Board = Nothing
                End Try
                If Board Is Nothing Then
                    ShutdownEvent.WaitOne(1000)
                Else
                    WaitHandle.WaitAny({ShutdownEvent, mPackets.WaitDequeue}, 500)
                End If
            End While
            If Board IsNot Nothing Then Board.Close()
        End Sub
    End Class

    Public Class OutputChange
        Public Enum LEDStates
            Off
            [On]
            FlashOn
            FlashOff
        End Enum

        Private ReadOnly mOutput As Byte
        Private ReadOnly mState As LEDStates
        Private ReadOnly mOnTime As Integer
        Private ReadOnly mOffTime As Integer
        Private ReadOnly mCount As Integer

        Public Sub New(Output As Byte, State As Boolean)
            Me.New(Output, If(State, LEDStates.On, LEDStates.Off), 0, 0, 0)
        End Sub

        ''' <summary>
        ''' State 0 is off, any other value on.
        ''' </summary>
        Public Sub New(Output As Byte, State As Byte)
            Me.New(Output, State <> 0)
        End Sub

        ''' <summary>
        ''' A flash: OnTime and OffTime in ms, Count flashes (-1 without end).
        ''' </summary>
        Public Sub New(Output As Byte, State As LEDStates, OnTime As Integer, OffTime As Integer, Count As Integer)
            mOutput = Output
            mState = State
            mOnTime = OnTime
            mOffTime = OffTime
            mCount = Count
        End Sub

        Public Function XmlSerialize() As String
            Return New XElement("OutputChange", New XAttribute("Output", mOutput), New XAttribute("State", mState),
                                New XAttribute("OnTime", mOnTime), New XAttribute("OffTime", mOffTime),
                                New XAttribute("Count", mCount)).ToString(SaveOptions.DisableFormatting)
        End Function
    End Class

End Namespace
