''' <summary>
''' Command-line client that either lists the gateway's groups or sends one message, both through a
''' NotifyObj built by Connect. Main checks the command and the argument count, then tells Connect
''' where OPERATOR would start: index 4 for groups, 7 for send. Connect picks constructor or
''' property setup by whether arguments go beyond that index.
''' </summary>
Module Program
    Private Const Usage As String = "Usage: NotifyExample groups ADDRESS PORT KEY [OPERATOR PASSWORD]" & vbLf &
        "       NotifyExample send ADDRESS PORT KEY GROUP CAPTION MESSAGE [OPERATOR PASSWORD]   (GROUP -1 is every group)"

    ''' <summary>
    ''' Without an operator the gateway is given to the constructor (version 1); with one, the agent
    ''' is probed first and the gateway is set through the properties.
    ''' </summary>
    Private Function Connect(ByVal Args() As String, ByVal OperatorAt As Integer) As NotifyObj
        ' Args.Length equals OperatorAt exactly when no operator and password were given; the
        ' constructor takes the key before the port.
        If Args.Length = OperatorAt Then Return New NotifyObj(Args(1), Args(3), CInt(Args(2)))
        Dim Notify As New NotifyObj()
        Notify.GatewayAddress = Args(1)
        Notify.GatewayPort = CInt(Args(2))
        Notify.GatewayKey = Args(3)
        ' Main has already checked that the length is OperatorAt + 2, so both indexes exist.
        Notify.OperatorName = Args(OperatorAt)
        Notify.OperatorPassword = Args(OperatorAt + 1)
        Return Notify
    End Function

    Sub Main(ByVal Args() As String)
        Dim Command As String = If(Args.Length > 0, Args(0), "")
        ' A count of 4 or 6 is the groups form without or with OPERATOR PASSWORD; any other count
        ' prints the usage.
        If Command = "groups" AndAlso (Args.Length = 4 OrElse Args.Length = 6) Then
            Dim Groups As DeptCollection = Connect(Args, 4).Groups
            If Groups.Count = 0 Then Console.WriteLine("No group could be read from the gateway.")
            For Each Group As Dept In Groups
                Console.WriteLine(Group.DisplayName)
            Next
        ElseIf Command = "send" AndAlso (Args.Length = 7 OrElse Args.Length = 9) Then
            Dim Notify As NotifyObj = Connect(Args, 7)
            ' SendMessage takes caption, message and group, so arguments 5, 6 and 4 reorder GROUP
            ' CAPTION MESSAGE.
            Dim Sent As Boolean = Notify.SendMessage(Args(5), Args(6), Args(4))
            Console.WriteLine("SendMessage returned {0}, SendResult {1}", Sent, Notify.SendResult)
        Else
            Console.WriteLine(Usage)
        End If
    End Sub
End Module
