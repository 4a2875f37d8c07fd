Imports System.Net.Sockets
Imports System.Net
''' <summary>
''' Subclasses UdpClient so that Receive returns Nothing instead of blocking when no datagram is
''' waiting on the socket.
''' </summary>
Public Class UDPClient2 : Inherits UdpClient

    Public Sub New(ByVal port As Integer)
        MyBase.New(port)
    End Sub

    Public Overloads Function Receive(ByRef remoteEP As _
        System.Net.IPEndPoint) As Byte()
        If Me.Client.Available Then
            Return MyBase.Receive(remoteEP)
        Else
            Return Nothing '受信するデータがない時はNothingを返す
        End If
    End Function
End Class
