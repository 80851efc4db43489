' Stand-in for the gateway agent's COM objects NSGatewayAgent.FindClientsQuery.1 and
' NSGatewayAgent.BroadcastMessage: under Mono, CreateObject finds these classes by their ProgId.
' Execute sends every member that was set to the gateway at GatewayAddress ("host:port") and
' returns what the gateway answered.

Public MustInherit Class AgentRequest
    Public Property GatewayAddress As String
    Public Property GatewayKey As String
    Public Property AppType As Integer
    Public Property [Operator] As String
    Public Property Password As String

    ''' <summary>
    ''' Writes the class name and each member that is not Nothing as name/value strings, then reads
    ''' the gateway's answer: a code (-1 OK, 0 refused or failed, -4 skipped) and a body.
    ''' </summary>
    Protected Function Send(ByRef Body As String) As Integer
        Dim i As Integer = GatewayAddress.LastIndexOf(":"c)
        Using Client As New TcpClient(GatewayAddress.Substring(0, i), CInt(GatewayAddress.Substring(i + 1))),
              Stream As NetworkStream = Client.GetStream()
            Dim Writer As New BinaryWriter(Stream)
            Dim Fields = Me.GetType().GetProperties().Where(Function(P) P.GetValue(Me) IsNot Nothing).ToList()
            Writer.Write(Me.GetType().Name)
            Writer.Write(Fields.Count)
            For Each P In Fields
                Writer.Write(P.Name)
                Writer.Write(P.GetValue(Me).ToString())
            Next
            Dim Reader As New BinaryReader(Stream)
            Send = Reader.ReadInt32()
            Body = Reader.ReadString()
        End Using
    End Function
End Class

<System.Runtime.InteropServices.ProgId("NSGatewayAgent.FindClientsQuery.1")>
Public Class FindClientsQuery
    Inherits AgentRequest
    Public Property RequestFlags As Integer

    ''' <summary>
    ''' Returns one "group|count" line per group, line feed between lines. Throws, as a failed COM
    ''' call does, when the gateway refuses the key.
    ''' </summary>
    Public Function Execute() As String
        Dim Body As String = ""
        If Send(Body) = 0 Then Throw New System.Runtime.InteropServices.COMException(Body)
        Return Body
    End Function
End Class

<System.Runtime.InteropServices.ProgId("NSGatewayAgent.BroadcastMessage")>
Public Class BroadcastMessage
    Inherits AgentRequest
    Public Property Text As String
    Public Property Caption As String
    Public Property Dept As String
    Public Property Flags As Integer
    Public Property Timeout As Integer
    Public Property UniqueID As String
    Public Property BroadcastFlags As Integer

    Public Function Execute() As Integer
        Return Send("")
    End Function
End Class
