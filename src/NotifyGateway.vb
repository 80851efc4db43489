' Sends pop-up messages through a late-bound COM gateway component and lists the agent groups that
' can receive them. NotifyObj holds the gateway address, port, key, operator credentials and
' display options. SendMessage trims the text, and doSend fills a broadcast object using flags
' from GetFlags, then reads its result code through getresult. The Groups property runs GetGroups
' on first use: it probes the TCP port, runs a client query and parses "name|count" lines into a
' DeptCollection. That collection keeps a running-total entry named "-1" at its end.
Imports System.Net.Sockets

Public Class DeptCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Groups with zero or negative agents are dropped before anything is stored. After each
    ''' accepted add, the "-1" total entry is rebuilt and moved to the end. Example: adding A(3)
    ''' gives [A, All(3)]; adding B(5) gives [A, All(3), B], then the old total is removed and
    ''' All(8) is appended, giving [A, B, All(8)].
    ''' </summary>
    Public Sub Add(ByVal AG As Dept)
        If AG.Agents <= 0 Then
            Exit Sub
        End If
        Dim D As Dept
        Dim i As Integer
        Dim agentcount As Integer
        List.Add(AG)
        'Add the All-Group (totals)
        agentcount = 0
        ' The new group is already in the list here, so getallInx only finds a previous total
        ' entry, unless AG itself is named "-1".
        i = getallInx()
        If i > -1 Then
            D = Me(i)
            agentcount = D.Agents
            agentcount = agentcount + AG.Agents
            ' Removing and re-appending the total, rather than updating it in place, keeps it as
            ' the last item.
            List.RemoveAt(i)
            List.Add(New Dept("-1", agentcount))
        Else
            List.Add(New Dept("-1", AG.Agents))
        End If
    End Sub
    ''' <summary>
    ''' Scans the whole list and returns the index of the last entry named "-1", or -1 when there is
    ''' none.
    ''' </summary>
    Private Function getallInx() As Integer
        Dim i As Integer = 0
        Dim inx As Integer = -1
        Dim D As Dept
        For i = 0 To List.Count - 1
            D = CType(List(i), Dept)
            If D.Name = "-1" Then
                inx = i
            End If
        Next
        getallInx = inx
    End Function

    ''' <summary>
    ''' Casts the stored item back to Dept; an out-of-range index throws from the underlying list.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Dept
        Get
            Return CType(list(index), Dept)
        End Get
    End Property
End Class

Public Class Dept
    Private pName As String = ""
    Private pAgents As Integer = 0
    Private pDisplayName As String = ""
    ''' <summary>
    ''' Equality compares only Name, so two entries with the same name but different agent counts
    ''' are equal.
    ''' </summary>
    Public Shared Operator =(ByVal a As Dept, ByVal b As Dept) As Boolean
        If a.Name = b.Name Then
            Return True
        Else
            Return False
        End If
    End Operator
    Public Shared Operator <>(ByVal a As Dept, ByVal b As Dept) As Boolean
        If a.Name = b.Name Then
            Return False
        Else
            Return True
        End If
    End Operator
    Public ReadOnly Property DisplayName() As String
        Get
            Return pDisplayName
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get

            Return pName
        End Get
    End Property
    Public ReadOnly Property Agents() As Integer
        Get

            Return pagents
        End Get
    End Property
    ''' <summary>
    ''' Builds the display name in steps: a blank name becomes "Ungrouped", "-1" becomes "All", then
    ''' the count is appended. Examples: ("Sales", 4) gives "Sales (4)", ("", 2) gives "Ungrouped
    ''' (2)", and ("-1", 8) gives "All (8)".
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Agents As Integer)
        pName = Name
        If Trim(Name) = "" Then
            pDisplayName = "Ungrouped"
        Else
            pDisplayName = Name
        End If
        If pDisplayName = "-1" Then pDisplayName = "All"
        pAgents = Agents
        pDisplayName = pDisplayName & " (" & Agents.ToString & ")"
    End Sub
End Class
Public Class NotifyObj

    Public Enum MsgType
        Critical = 16
        Alert = 32
        Message = 64
        Technical = 1024
        News = 2048
    End Enum
    Private pMessage As String = ""
    Private pCaption As String = ""
    Private pAddress As String = ""
    Private pPort As Integer = 443
    Private pKey As String = ""
    Private pGroups As New Collection
    ''' <summary>
    ''' Holds the raw code from the last Execute call; it stays -1 until a send reaches Execute.
    ''' </summary>
    Private presult As Integer = -1
    Private pMsgType As MsgType = MsgType.Message
    Private pAlwaysVisible As Boolean = False
    Private pSoundBeep As Boolean = False
    Private pUsetimeout As Boolean = False
    Private pTimeout As Integer = 0
    Private pAgentGroup As New DeptCollection
    ''' <summary>
    ''' Set only after a successful GetGroups, so a failed read is retried on the next Groups
    ''' access.
    ''' </summary>
    Private pGroupsRead As Boolean = False
    Private pOperator As String
    Private pPassword As String
    ''' <summary>
    ''' Stays 1 unless the parameterless constructor's probe succeeds. Values above 1 enable the
    ''' operator, password, unique-ID and extra flag handling.
    ''' </summary>
    Private NotifyVer As Integer = 1
    Private pNoDismiss As Boolean = False
    Private pNoDismissDuringTimeout As Boolean = False
    Public Property NoDismissDuringTimeout() As Boolean
        Get
            Return pNoDismissDuringTimeout
        End Get
        Set(ByVal Value As Boolean)
            pNoDismissDuringTimeout = Value
        End Set
    End Property
    Public Property NoDismiss() As Boolean
        Get
            Return pNoDismiss
        End Get
        Set(ByVal Value As Boolean)
            pNoDismiss = Value
        End Set
    End Property
    Private Function GenerateGUID() As String
        GenerateGUID = System.Guid.NewGuid.ToString
    End Function
    Public Property OperatorName() As String
        Get
            Return pOperator
        End Get
        Set(ByVal Value As String)
            pOperator = Value
        End Set
    End Property
    Public Property OperatorPassword() As String
        Get
            Return pPassword
        End Get
        Set(ByVal Value As String)
            pPassword = Value
        End Set
    End Property
    Public ReadOnly Property Version() As Integer
        Get
            Return NotifyVer
        End Get
    End Property
    Public Property GatewayAddress() As String
        Get
            Return pAddress
        End Get
        Set(ByVal Value As String)
            pAddress = Value
        End Set
    End Property
    Public Property GatewayPort() As Integer
        Get
            Return pPort
        End Get
        Set(ByVal Value As Integer)
            pPort = Value
        End Set
    End Property
    Public Property GatewayKey() As String
        Get
            Return pKey
        End Get
        Set(ByVal Value As String)
            pKey = Value
        End Set
    End Property
    Public ReadOnly Property SendResult() As Integer
        Get
            Return presult
        End Get
    End Property
    Public Sub New(ByVal Address As String, ByVal key As String)
        MyBase.New()
        pAddress = Address
        pKey = key
    End Sub
    Public Sub New(ByVal Address As String, ByVal key As String, ByVal Port As Integer)
        MyBase.New()
        pAddress = Address
        pKey = key
        pPort = Port
    End Sub

    ''' <summary>
    ''' Creates a broadcast object only to test whether it accepts an Operator property. If that
    ''' assignment throws, the version stays 1. This constructor leaves the address and key empty,
    ''' so they must be set before sending.
    ''' </summary>
    Public Sub New()
        Dim obj As Object
        obj = CreateObject("NSGatewayAgent.BroadcastMessage")
        NotifyVer = 1
        Try
            obj.Operator = ""
            NotifyVer = 2
        Catch ex As Exception

        End Try
        ' Drops the reference, forces a collection and waits for finalizers, so the probe object
        ' is finalized before the constructor returns.
        GC.ReRegisterForFinalize(obj)
        obj = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
    Public ReadOnly Property Groups() As DeptCollection
        Get
            ' Runs the gateway query only on the first access or after a failed one; later calls
            ' return the cached collection.
            If pGroupsRead = False Then
                pGroupsRead = GetGroups(pAddress, pPort, pKey)
            End If
            Return pAgentGroup
        End Get
    End Property
    ''' <summary>
    ''' Opens and closes a plain TCP connection to the gateway. Any exception, such as an
    ''' unreachable host, yields False.
    ''' </summary>
    Private Function CheckGW() As Boolean
        Dim tc As System.Net.Sockets.TcpClient
        Dim ret As Boolean = False
        Try
            tc = New System.Net.Sockets.TcpClient()
            tc.Connect(pAddress, pPort)

            ret = tc.Connected
            tc.Close()
        Catch Ex As Exception
            Return False
        End Try
        Return ret
    End Function
    Private Function GetGroups(ByVal GWAddress As String, ByVal GWPort As Integer, ByVal GWKey As String) As Boolean
        Dim obj As Object
        Dim ret As Boolean = True
        Dim retstr As String
        Dim tmpstr() As String
        Dim arrstr() As String
        ' Returns False without touching the network when the address or key is missing.
        If pAddress = "" Then Return False
        If pKey = "" Then
            Return False
        End If
        Try
            If CheckGW() Then

                obj = CreateObject("NSGatewayAgent.FindClientsQuery.1")

                ' The component takes the address and port as a single "host:port" string.
                obj.GatewayAddress = pAddress & ":" & pPort
                obj.GatewayKey = pKey
                obj.AppType = 256
                obj.RequestFlags = 256
                If NotifyVer > 1 Then
                    obj.Operator = pOperator
                    ' The password is sent upper-cased, both here and in doSend.
                    obj.Password = UCase(pPassword)
                End If

                retstr = obj.Execute()
                GC.ReRegisterForFinalize(obj)
                obj = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                ' The reply is split on line feeds. Each line with at least two "|" fields becomes
                ' a Dept from the first two fields; lines with fewer fields are skipped. Example:
                ' "Sales|4" adds Sales with 4 agents, while "Support|0" is ignored by
                ' DeptCollection.Add.
                tmpstr = retstr.Split(New [Char]() {ControlChars.Lf})
                For Each retstr In tmpstr
                    arrstr = retstr.Split(New [Char]() {"|"c})
                    If arrstr.Length > 1 Then
                        pAgentGroup.Add(New Dept(arrstr(0), CInt(arrstr(1))))
                    End If
                Next
            Else
                Return False
            End If
        Catch ex As Exception
            ' A non-numeric count makes CInt throw, so groups already added are cleared and the
            ' read reports failure.
            pAgentGroup.Clear()
            Return False
        Finally
            obj = Nothing
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Adds up option bits, then the message-type value. Example at version 1 with beep and
    ''' always-visible on, no timeout and type Message: 256 + 8 + 64 = 328.
    ''' </summary>
    Private Function GetFlags() As Long
        Dim FlagTot As Integer
        FlagTot = 0
        If pSoundBeep Then FlagTot = FlagTot + &H100
        If pAlwaysVisible Then FlagTot = FlagTot + &H8
        ' At version 1, any timeout adds &H4. At version 2, NoDismiss selects &H80 or &H200
        ' depending on NoDismissDuringTimeout, and otherwise &H4 is used. Without UseTimeout, the
        ' NoDismiss settings add nothing.
        If pUsetimeout Then
            If NotifyVer > 1 Then
                If pNoDismiss = True Then
                    If pNoDismissDuringTimeout = True Then
                        FlagTot += &H80
                    Else
                        FlagTot += &H200
                    End If
                Else
                    FlagTot += &H4
                End If
            Else
                FlagTot = FlagTot + &H4
            End If
        End If
        If NotifyVer > 1 Then FlagTot = FlagTot + &H1000
        FlagTot = FlagTot + pMsgType
        Return FlagTot
    End Function
    Private Function doSend(ByVal Caption As String, ByVal Message As String, ByVal Group As String) As Boolean
        Dim Flags As Long
        Dim obj As Object
        Dim ret As Boolean = True
        If pAddress = "" Then Return False
        If pKey = "" Then Return False
        Flags = GetFlags()

        Try
            obj = CreateObject("NSGatewayAgent.BroadcastMessage")
            obj.apptype = &H100
            obj.GatewayAddress = pAddress & ":" & pPort
            obj.GatewayKey = pKey
            obj.Text = Message
            obj.Caption = Caption
            ' A group of "-1" (the total entry) leaves Dept unset. Any other value, including an
            ' empty string, is assigned.
            If Group <> "-1" Then obj.Dept = Group
            obj.Flags = Flags
            obj.Timeout = pTimeout

            If NotifyVer > 1 Then
                obj.Operator = pOperator
                obj.Password = UCase(pPassword)
                obj.UniqueID = GenerateGUID()
                obj.BroadcastFlags = 1
            End If
            ' The raw code is stored before it is interpreted, so SendResult shows the exact code
            ' even when the send counts as failed. If an exception occurs first, presult keeps its
            ' previous value.
            presult = obj.Execute()
            ret = getresult(presult)
            GC.ReRegisterForFinalize(obj)
            obj = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()

        Catch ex As Exception
            ret = False
        Finally
            obj = Nothing
            GC.Collect()
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Only -1 and -4 count as success.
    ''' </summary>
    Private Function getresult(ByVal result As Integer) As Boolean
        ' Send Results:

        ' -4 (-&H4) = Skipped
        ' -1 (-&H1) = OK
        ' 0 (&H0) = Failed

        ' Any other result: Error

        Return result = -1 Or result = -4
    End Function
    Public Function SendMessage(ByVal Caption As String, ByVal Message As String, ByVal Group As String) As Boolean
        ' Caption and Message must not be Nothing, since their lengths are read. They are cut to
        ' 40 and 240 characters, the same limits the property setters apply.
        If Caption.Length > 40 Then Caption = Microsoft.VisualBasic.Left(Caption, 40)
        If Message.Length > 240 Then Message = Microsoft.VisualBasic.Left(Message, 240)
        Return doSend(Caption, Message, Group)

    End Function
    Public Function SendMessage(ByVal Message As String) As Boolean
        ' Uses the stored caption and an empty group, so Dept is set to an empty string.
        Return SendMessage(pCaption, Message, "")
    End Function
    Public Function SendMessage() As Boolean
        Return SendMessage(pCaption, pMessage, "")
    End Function
    Public Property MessageType() As MsgType
        Get
            Return pMsgType
        End Get
        Set(ByVal Value As MsgType)
            ' At version 1, News and Technical are silently stored as Message, so the getter may
            ' return a different value from the one set.
            If NotifyVer < 2 Then
                If Value = MsgType.News Or Value = MsgType.Technical Then
                    pMsgType = MsgType.Message
                Else
                    pMsgType = Value
                End If
            Else
                pMsgType = Value
            End If
        End Set
    End Property
    Public Property AlwaysVisible() As Boolean
        Get
            Return pAlwaysVisible
        End Get
        Set(ByVal Value As Boolean)
            pAlwaysVisible = Value
        End Set
    End Property
    Public Property SoundBeep() As Boolean
        Get
            Return pSoundBeep
        End Get
        Set(ByVal Value As Boolean)
            pSoundBeep = Value
        End Set
    End Property
    Public Property UseTimeout() As Boolean
        Get
            Return pUsetimeout
        End Get
        Set(ByVal Value As Boolean)
            pUsetimeout = Value
        End Set
    End Property
    Public Property Timeout() As Integer
        Get
            Return pTimeout
        End Get
        Set(ByVal Value As Integer)
            pTimeout = Value
        End Set
    End Property
    Public Property Caption() As String
        Get
            Caption = pCaption
        End Get
        Set(ByVal Value As String)
            If Value.Length > 40 Then Value = Microsoft.VisualBasic.Left(Value, 40)
            pCaption = Value
        End Set
    End Property
    Public Property Message() As String
        Get
            Message = pMessage
        End Get
        Set(ByVal Value As String)
            If Value.Length > 240 Then Value = Microsoft.VisualBasic.Left(Value, 240)
            pMessage = Value
        End Set
    End Property
End Class
