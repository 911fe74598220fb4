Imports System.Net.Sockets

Namespace Global.Velvero.TCPTools

    ''' <summary>
    ''' A TCP connection that the caller reads with WaitData and Receive.
    ''' </summary>
    Public Class TCPClient
        Private oClient As System.Net.Sockets.TcpClient
        Private oStream As NetworkStream

        ''' <summary>Tells of connect and send failures, and in DebugMode of the bytes sent and received.</summary>
        Public Event Message(ByVal oSender As TCPClient, ByVal sMessage As String)

        ''' <summary>True tells of the bytes sent and received too.</summary>
        Public Property DebugMode() As Boolean
        ''' <summary>False: no worker reads for the caller. This class has no worker, so the caller always reads with WaitData and Receive.</summary>
        Public Property WorkerEnabled() As Boolean

        ''' <summary>Connects to the address and port; False when that fails.</summary>
        Public Function Connect(ByVal sAddress As String, ByVal iPort As Integer) As Boolean
            Try
                oClient = New System.Net.Sockets.TcpClient()
                oClient.Connect(sAddress, iPort)
                oStream = oClient.GetStream()
                Return True
            Catch ex As Exception
                RaiseEvent Message(Me, "Connect " & sAddress & ":" & iPort & " failed: " & ex.Message)
                Quit()
                Return False
            End Try
        End Function

        ''' <summary>Sends the bytes; False when not connected, bData is Nothing or the send fails.</summary>
        Public Function Send(ByVal bData As Byte()) As Boolean
            Try
                If oStream Is Nothing OrElse bData Is Nothing Then Throw New InvalidOperationException("Not connected or no data")
                oStream.Write(bData, 0, bData.Length)
                If DebugMode Then RaiseEvent Message(Me, "Sent " & Convert.ToHexString(bData))
                Return True
            Catch ex As Exception
                RaiseEvent Message(Me, "Send failed: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>True once bytes can be read; False at the timeout or when the peer has closed.</summary>
        Public Function WaitData(ByVal iTimeoutMs As Integer) As Boolean
            Try
                If oClient.Available > 0 Then Return True
                ' A closed peer also makes the socket readable, with nothing to read.
                Return oClient.Client.Poll(iTimeoutMs * 1000, SelectMode.SelectRead) AndAlso oClient.Available > 0
            Catch
                Return False
            End Try
        End Function

        ''' <summary>The bytes received so far and not yet read.</summary>
        Public Function Receive() As Byte()
            Try
                Dim bData(oClient.Available - 1) As Byte
                If bData.Length = 0 Then Return bData
                ReDim Preserve bData(oStream.Read(bData, 0, bData.Length) - 1)
                If DebugMode Then RaiseEvent Message(Me, "Received " & Convert.ToHexString(bData))
                Return bData
            Catch
                Return New Byte() {}
            End Try
        End Function

        ''' <summary>Closes the connection.</summary>
        Public Sub Quit()
            If oClient IsNot Nothing Then oClient.Close()
            oClient = Nothing
            oStream = Nothing
        End Sub
    End Class

End Namespace
