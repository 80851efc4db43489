' Stand-in for the notification gateway, on 127.0.0.1. Started with its port, its key and each
' group as name=count ("=1" is one ungrouped agent), it answers the agent objects' requests:
'   mono NSGatewayAgent.exe 5405 secret Sales=3 HR=2 =1

Public Class Gateway
    ''' <summary>The broadcasts delivered so far, each member as it arrived, and "Reached".</summary>
    Public ReadOnly Received As New List(Of Dictionary(Of String, String))
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Key As String
    Private ReadOnly Agents As New Dictionary(Of String, Integer)

    ''' <summary>Port 0 takes a free port; Port then tells which.</summary>
    Public Sub New(ByVal Port As Integer, ByVal Key As String, ByVal ParamArray Groups() As String)
        Me.Key = Key
        For Each Group In Groups
            Dim i As Integer = Group.LastIndexOf("="c)
            Agents(Group.Substring(0, i)) = CInt(Group.Substring(i + 1))
        Next
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Server As New Thread(AddressOf Serve)
        Server.IsBackground = True
        Server.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                Try
                    Dim Reader As New BinaryReader(Stream)
                    Dim Kind As String = Reader.ReadString()
                    Dim Fields As New Dictionary(Of String, String)
                    For n As Integer = 1 To Reader.ReadInt32()
                        Dim Name As String = Reader.ReadString()
                        Fields(Name) = Reader.ReadString()
                    Next
                    Dim Writer As New BinaryWriter(Stream)
                    Dim Given As String = Nothing
                    If Not Fields.TryGetValue("GatewayKey", Given) OrElse Given <> Key Then
                        Writer.Write(0)
                        Writer.Write("The gateway key is wrong")
                    ElseIf Kind = "FindClientsQuery" Then
                        Writer.Write(-1)
                        Writer.Write(String.Join(vbLf, Agents.Where(Function(A) A.Value > 0).Select(Function(A) A.Key & "|" & A.Value)))
                    Else
                        Writer.Write(Broadcast(Fields))
                        Writer.Write("")
                    End If
                Catch Ex As IOException
                    ' A bare connect, as the library's reachability check makes, sends no request.
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' With no Dept every agent is reached, else the agents of that group (also ""). Answers -1 when
    ''' any agent was reached and -4 when none.
    ''' </summary>
    Private Function Broadcast(ByVal Fields As Dictionary(Of String, String)) As Integer
        Dim Dept As String = Nothing
        Dim Reached As Integer = Agents.Values.Sum()
        If Fields.TryGetValue("Dept", Dept) Then Agents.TryGetValue(Dept, Reached)
        If Reached <= 0 Then Return -4
        Fields("Reached") = Reached.ToString()
        Received.Add(Fields)
        Console.WriteLine("Delivered to {0} agent(s) of {1}: caption ""{2}"", text ""{3}"", flags {4}, timeout {5}, operator {6}, unique ID {7}",
                          Reached, If(Dept Is Nothing, "every group", "group """ & Dept & """"), Fields("Caption"), Fields("Text"),
                          Fields("Flags"), Fields("Timeout"), If(Fields.ContainsKey("Operator"), Fields("Operator"), "none"),
                          If(Fields.ContainsKey("UniqueID"), Fields("UniqueID"), "none"))
        Return -1
    End Function
End Class

Module Program
    Sub Main(ByVal Args() As String)
        Dim Started As New Gateway(CInt(Args(0)), Args(1), Args.Skip(2).ToArray())
        Console.WriteLine("Gateway listening on 127.0.0.1:{0}", Started.Port)
        Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
