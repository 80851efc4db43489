''' <summary>
''' Exercises NotifyObj against a Gateway run in-process on a free loopback port with key "secret",
''' groups Sales=3 and HR=2, and one ungrouped agent. Version1 builds a client through the
''' constructor, and Version2 builds one through properties with an operator. Each test then reads
''' Groups or sends, and checks what the gateway recorded in Received. xUnit creates a new class
''' instance for each test, so each test gets its own gateway and an empty Received list.
''' </summary>
Public Class NotifyObjTests
    ' A field, so the gateway stays referenced through NotifyObj's GC.Collect calls.
    Private ReadOnly Gateway As New Gateway(0, "secret", "Sales=3", "HR=2", "=1")

    Private Function Version1() As NotifyObj
        Return New NotifyObj("127.0.0.1", "secret", Gateway.Port)
    End Function

    Private Function Version2() As NotifyObj
        Dim Notify As New NotifyObj()
        Notify.GatewayAddress = "127.0.0.1"
        Notify.GatewayPort = Gateway.Port
        Notify.GatewayKey = "secret"
        ' The test below expects a client set up with an operator this way to report Version 2.
        Notify.OperatorName = "admin"
        Notify.OperatorPassword = "Pass"
        Return Notify
    End Function

    Private Shared Function Names(ByVal Groups As DeptCollection) As String()
        Return Groups.Cast(Of Dept).Select(Function(D) D.DisplayName).ToArray()
    End Function

    <Fact>
    Public Sub ReadsTheGroupsWithTheirCountsAndTheTotalLast()
        ' Groups keep the gateway's order, and the nameless group shows as Ungrouped. An All entry
        ' with the sum 3+2+1=6 comes last.
        Assert.Equal({"Sales (3)", "HR (2)", "Ungrouped (1)", "All (6)"}, Names(Version1().Groups))
    End Sub

    <Fact>
    Public Sub SendsToOneGroup()
        Dim Notify As NotifyObj = Version1()
        Assert.True(Notify.SendMessage("Lunch", "Lunch is ready", "Sales"))
        Assert.Equal(-1, Notify.SendResult)
        Dim Sent = Gateway.Received.Single()
        ' Flags 64 is the Message type alone because no option is set; Reached 3 is the Sales
        ' count.
        Assert.Equal({"Lunch", "Lunch is ready", "Sales", "64", "3"},
                     {Sent("Caption"), Sent("Text"), Sent("Dept"), Sent("Flags"), Sent("Reached")})
        ' Without an operator no Operator member is set, so the gateway never receives one.
        Assert.False(Sent.ContainsKey("Operator"))
        Notify.SendMessage("Lunch", "Lunch is ready", "Nobody")
        ' An unknown group reaches 0 agents, so the gateway's Broadcast answers -4.
        Assert.Equal(-4, Notify.SendResult)
    End Sub

    <Fact>
    Public Sub ProbesTheAgentAndSendsAsAnOperatorToEveryGroup()
        Dim Notify As NotifyObj = Version2()
        Assert.Equal(2, Notify.Version)
        ' Group "-1" sends no Dept, so the gateway reaches all 6 agents.
        Assert.True(Notify.SendMessage("Fire drill", "Leave the building", "-1"))
        Assert.True(Notify.SendMessage("Fire drill", "Leave the building", "-1"))
        Assert.Equal(-1, Notify.SendResult)
        For Each Sent In Gateway.Received
            Assert.False(Sent.ContainsKey("Dept"))
            ' The password arrives upper-cased, and BroadcastFlags is 1 for these operator sends.
            Assert.Equal({"admin", "PASS", "1", "6"}, {Sent("Operator"), Sent("Password"), Sent("BroadcastFlags"), Sent("Reached")})
        Next
        ' Two sends with identical text still carry different UniqueID values.
        Assert.NotEqual(Gateway.Received(0)("UniqueID"), Gateway.Received(1)("UniqueID"))
    End Sub

    <Fact>
    Public Sub AddsTheFlagsOfEachOption()
        Dim Senders = {Version1(), Version2(), Version2(), Version2()}
        For Each Notify In Senders
            Notify.SoundBeep = True
            Notify.AlwaysVisible = True
            Notify.UseTimeout = True
            Notify.Timeout = 30
        Next
        Senders(0).NoDismiss = True
        Senders(2).NoDismiss = True
        Senders(3).NoDismiss = True
        Senders(3).NoDismissDuringTimeout = True
        ' Sends run in order, so Received lines up with Senders. Version 1 ignores NoDismiss:
        ' 256+8+4+64=332. Version 2 adds 4096 for 4428. NoDismiss swaps timeout 4 for 512, giving
        ' 4936; with NoDismissDuringTimeout it swaps in 128, giving 4552.
        For Each Notify In Senders
            Notify.SendMessage("Flags", "Flags", "HR")
        Next
        ' Beep &H100, always visible &H8, timeout &H4 (or version 2's no-dismiss &H200 or &H80),
        ' version 2 &H1000, and the Message type 64.
        Assert.Equal({"332", "4428", "4936", "4552"}, Gateway.Received.Select(Function(S) S("Flags")).ToArray())
        ' The Timeout value 30 reaches the gateway unchanged.
        Assert.Equal("30", Gateway.Received(0)("Timeout"))
    End Sub

    <Fact>
    Public Sub CutsTheCaptionAt40AndTheMessageAt240()
        Dim Notify As NotifyObj = Version1()
        ' Over-long texts are cut rather than refused: 41 and 241 characters arrive as 40 and 240.
        Notify.SendMessage(New String("c"c, 41), New String("m"c, 241), "Sales")
        Notify.Caption = New String("C"c, 41)
        Notify.Message = New String("M"c, 241)
        ' The parameterless overload sends the Caption and Message properties and cuts them the
        ' same way.
        Notify.SendMessage()
        Assert.Equal({New String("c"c, 40), New String("m"c, 240), New String("C"c, 40), New String("M"c, 240)},
                     Gateway.Received.SelectMany(Function(S) {S("Caption"), S("Text")}).ToArray())
    End Sub

    <Fact>
    Public Sub SendsTheShortOverloadsToGroupEmpty()
        Dim Notify As NotifyObj = Version1()
        Notify.Caption = "Note"
        Notify.Message = "Kept message"
        Notify.SendMessage()
        Notify.SendMessage("Given message")
        Assert.Equal({"Kept message", "Given message"}, Gateway.Received.Select(Function(S) S("Text")).ToArray())
        ' Both short overloads send to group "", which the gateway maps to its single ungrouped
        ' agent.
        Assert.All(Gateway.Received, Sub(S) Assert.Equal({"Note", "", "1"}, {S("Caption"), S("Dept"), S("Reached")}))
    End Sub

    <Fact>
    Public Sub LeavesOutEmptyGroupsAndKeepsTheTotalLast()
        Dim Groups As New DeptCollection()
        Groups.Add(New Dept("A", 2))
        ' The zero-count group is dropped, and All sums only 2+3=5.
        Groups.Add(New Dept("Empty", 0))
        Groups.Add(New Dept("B", 3))
        Assert.Equal({"A (2)", "B (3)", "All (5)"}, Names(Groups))
    End Sub

    <Fact>
    Public Sub ReadsAndSendsNothingWithoutAnAddressOrAKey()
        ' An empty address or an empty key gives empty Groups and a false send, and nothing
        ' reaches the gateway.
        For Each Notify In {New NotifyObj("", "secret", Gateway.Port), New NotifyObj("127.0.0.1", "", Gateway.Port)}
            Assert.Equal(0, Notify.Groups.Count)
            Assert.False(Notify.SendMessage("Caption", "Text", "Sales"))
        Next
        Assert.Empty(Gateway.Received)
    End Sub

    <Fact>
    Public Sub ReadsTheGroupsOnTheNextAccessOnceTheGatewayListens()
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        ' Stopping the listener leaves a port where nothing listens, so the first read finds no
        ' gateway.
        Free.Stop()
        Dim Notify As New NotifyObj("127.0.0.1", "secret", Port)
        ' The empty result is not kept: the next Groups access reads again and finds the new
        ' gateway.
        Assert.Equal(0, Notify.Groups.Count)
        Dim Late As New Gateway(Port, "secret", "Sales=3")
        Assert.Equal({"Sales (3)", "All (3)"}, Names(Notify.Groups))
        GC.KeepAlive(Late)
    End Sub

    <Fact>
    Public Sub AWrongKeyReadsNoGroupAndFailsTheSend()
        ' The gateway answers a wrong key with code 0. The test expects no groups, a false send
        ' and SendResult 0.
        Dim Notify As New NotifyObj("127.0.0.1", "wrong", Gateway.Port)
        Assert.Equal(0, Notify.Groups.Count)
        Assert.False(Notify.SendMessage("Caption", "Text", "Sales"))
        Assert.Equal(0, Notify.SendResult)
        Assert.Empty(Gateway.Received)
    End Sub
End Class
