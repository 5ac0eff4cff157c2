' Turns machine states and stack-light commands into output changes for a remote I/O unit, using
' the connection inherited from IOControl. Each method builds OutputChange objects, serializes
' each to XML and sends it as its own "MSG" packet with the value 1. A method that sets three
' outputs therefore sends three packets in order. The LED_ methods share outputs 0, 1 and 2 and
' set all three, so the result does not depend on the previous pattern.
Imports NA = NorthernApex.MicroIO
Imports NorthernApex.MicroIO
Imports NorthernApex.GalaxyTrack.Customer.Core

Public Class G400_IO

    Inherits IOControl

    ''' <summary>
    ''' Only forwards the address and port to IOControl; any connecting happens there.
    ''' </summary>
    Public Sub New(ByVal IPAddress As String, Port As Integer)
        MyBase.New(IPAddress, Port)
    End Sub

    ''' <summary>
    ''' Writes output 3, the same index SetSL1Green writes, so either call changes that one output.
    ''' </summary>
    Public Sub SetAudibleState(ByVal state As Boolean)
        Dim OC As OutputChange = New OutputChange(3, state)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    ''' <summary>
    ''' Writes output 4, the same index SetSL1Amber writes.
    ''' </summary>
    Public Sub SetSystemReadyState(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(4, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    ''' <summary>
    ''' Sends three separate packets, so the outputs go off one at a time rather than at once.
    ''' </summary>
    Sub LED_Off()
        'Off
        Dim OC As NA.OutputChange = New NA.OutputChange(1, False)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)

        Dim OC2 As NA.OutputChange = New NA.OutputChange(2, False)
        Me.SendPacket("MSG", 1, OC2.XmlSerialize)

        Dim OC3 As NA.OutputChange = New NA.OutputChange(0, False)
        Me.SendPacket("MSG", 1, OC3.XmlSerialize)

    End Sub

    Sub LED_Startup()
        ' Output 2 flashes with 500 on, 500 off and a count of 5, then outputs 1 and 0 are set
        ' off.
        Dim OC As NA.OutputChange = New NA.OutputChange(2, NA.OutputChange.LEDStates.FlashOn, 500, 500, 5)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)

        Dim OC2 As NA.OutputChange = New NA.OutputChange(1, False)
        Me.SendPacket("MSG", 1, OC2.XmlSerialize)

        Dim OC3 As NA.OutputChange = New NA.OutputChange(0, False)
        Me.SendPacket("MSG", 1, OC3.XmlSerialize)

    End Sub

    Sub LED_Idle()
        Dim OC As NA.OutputChange = New OutputChange(2, False)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)

        'Red 1/2 duty cycle
        Dim OC2 As NA.OutputChange = New NA.OutputChange(1, NA.OutputChange.LEDStates.FlashOn, 500, 500, 5)
        Me.SendPacket("MSG", 1, OC2.XmlSerialize)

        Dim OC3 As NA.OutputChange = New NA.OutputChange(0, False)
        Me.SendPacket("MSG", 1, OC3.XmlSerialize)

    End Sub

    ''' <summary>
    ''' Outputs 2 and 1 are cleared before output 0 is set, so none of the three is on between those
    ''' packets.
    ''' </summary>
    Sub LED_Running()
        Dim OC As NA.OutputChange = New OutputChange(2, False)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)

        Dim OC2 As NA.OutputChange = New NA.OutputChange(1, False)
        Me.SendPacket("MSG", 1, OC2.XmlSerialize)

        Dim OC3 As NA.OutputChange = New NA.OutputChange(0, True)
        Me.SendPacket("MSG", 1, OC3.XmlSerialize)

    End Sub

    ''' <summary>
    ''' In this pattern only output 2 is on, and it is steady rather than flashing.
    ''' </summary>
    Sub LED_Faulted()
        Dim OC As NA.OutputChange = New NA.OutputChange(2, True)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)

        Dim OC2 As NA.OutputChange = New NA.OutputChange(1, False)
        Me.SendPacket("MSG", 1, OC2.XmlSerialize)

        Dim OC3 As NA.OutputChange = New NA.OutputChange(0, False)
        Me.SendPacket("MSG", 1, OC3.XmlSerialize)

    End Sub

    Sub Blink(ByVal Idx As Integer, ByVal OnTime As Integer, ByVal OffTime As Integer, Optional ByVal Count As Integer = -1)
        ' CByte throws OverflowException when Idx is outside 0 to 255. Count is passed through as
        ' given, or -1 when omitted.
        Dim OC As NA.OutputChange = New NA.OutputChange(CByte(Idx), NA.OutputChange.LEDStates.FlashOn, OnTime, OffTime, Count)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    Sub LED_OnOff(ByVal LED As Integer, ByVal State As String)
        Dim OC As NA.OutputChange = New NA.OutputChange(CByte(LED), CByte(0))
        ' The match ignores case, so "on" also turns the output on and any other text turns it
        ' off. A State of Nothing throws before anything is sent.
        If State.ToUpper = "ON" Then
            OC = New NA.OutputChange(CByte(LED), CByte(1))

        Else
            OC = New NA.OutputChange(CByte(LED), CByte(0))
        End If
        Me.SendPacket("MSG", 1, OC.XmlSerialize)

    End Sub

    Sub Flash_Off(ByVal LED As Integer, ByVal OnTime As Integer, ByVal OffTime As Integer, Optional ByVal Count As Integer = -1)
        ' Takes the same arguments as Blink but uses the FlashOff state.
        Dim OC As NA.OutputChange = New NA.OutputChange(CByte(LED), NA.OutputChange.LEDStates.FlashOff, OnTime, OffTime, Count)
        Me.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    ''' <summary>
    ''' Stack light 1 uses outputs 3 to 5 and stack light 2 uses outputs 6 to 8, in green, amber,
    ''' red order.
    ''' </summary>
    Sub SetSL1Green(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(3, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    Sub SetSL1Amber(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(4, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    Sub SetSL1Red(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(5, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    Sub SetSL2Green(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(6, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    Sub SetSL2Amber(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(7, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub

    Sub SetSL2Red(ByVal State As Boolean)
        Dim OC As OutputChange = New OutputChange(8, State)
        MyBase.SendPacket("MSG", 1, OC.XmlSerialize)
    End Sub


End Class
