' Stand-in for Lextm.SharpSnmpLib.Messaging: Messenger.Get and the broadcast Discoverer.
Namespace Messaging

    ''' <summary>No answer came within the timeout.</summary>
    Public Class TimeoutException
        Inherits SnmpException
        Public Sub New(address As IPEndPoint, timeout As Integer)
            MyBase.New("Request to " & address.ToString() & " timed out after " & timeout & " ms: System.TimeoutException")
        End Sub
    End Class

    ''' <summary>
    ''' Only Agent is carried here; the library's AgentFoundEventArgs also carries the Variable that
    ''' the agent returned.
    ''' </summary>
    Public Class AgentFoundEventArgs
        Inherits EventArgs
        Public ReadOnly Property Agent As IPEndPoint

        Public Sub New(agent As IPEndPoint)
            Me.Agent = agent
        End Sub
    End Class

    Public NotInheritable Class Messenger
        ''' <summary>Sends one GetRequest and returns the variables of its answer.</summary>
        Public Shared Function [Get](version As VersionCode, endpoint As IPEndPoint, community As OctetString, variables As IList(Of Variable), timeout As Integer) As IList(Of Variable)
            Dim requestId As Integer
            Dim request = Ber.GetRequest(version, community, variables, requestId)
            Dim deadline = DateTime.UtcNow.AddMilliseconds(timeout)
            Using udp As New UdpClient(endpoint.AddressFamily)
                udp.Send(request, request.Length, endpoint)
                Do
                    Dim left = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
                    If left <= 0 Then Throw New TimeoutException(endpoint, timeout)
                    udp.Client.ReceiveTimeout = left
                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                    Dim answer As Byte()
                    Try
                        answer = udp.Receive(from)
                    Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
                        Throw New TimeoutException(endpoint, timeout)
                    End Try
                    ' A nonzero error status makes ParseResponse throw a plain SnmpException here,
                    ' where the library throws its ErrorException, a subclass of SnmpException.
                    Dim result = Ber.ParseResponse(answer, requestId)
                    If result IsNot Nothing Then Return result
                Loop
            End Using
        End Function
    End Class

    Public Class Discoverer
        Public Event AgentFound As EventHandler(Of AgentFoundEventArgs)

        ''' <summary>
        ''' Sends one GetRequest for sysDescr to endpoint (a broadcast address) and raises AgentFound
        ''' for every agent that answers until the timeout.
        ''' </summary>
        Public Sub Discover(version As VersionCode, endpoint As IPEndPoint, community As OctetString, timeout As Integer)
            Dim requestId As Integer
            ' Version 3 throws an SnmpException from GetRequest here, unlike the library's
            ' Discoverer, which runs a v3 discovery.
            Dim request = Ber.GetRequest(version, community, {New Variable(New ObjectIdentifier("1.3.6.1.2.1.1.1.0"))}, requestId)
            Dim deadline = DateTime.UtcNow.AddMilliseconds(timeout)
            Using udp As New UdpClient(endpoint.AddressFamily)
                udp.EnableBroadcast = True
                udp.Send(request, request.Length, endpoint)
                Do
                    Dim left = CInt((deadline - DateTime.UtcNow).TotalMilliseconds)
                    If left <= 0 Then Exit Do
                    udp.Client.ReceiveTimeout = left
                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                    Try
                        If Ber.ParseResponse(udp.Receive(from), requestId) IsNot Nothing Then RaiseEvent AgentFound(Me, New AgentFoundEventArgs(from))
                    Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
                        Exit Do
                    Catch ex As SnmpException
                        ' An agent that answers with an error status is still an agent.
                        RaiseEvent AgentFound(Me, New AgentFoundEventArgs(from))
                    End Try
                Loop
            End Using
        End Sub
    End Class
End Namespace
