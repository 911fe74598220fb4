' Stand-in for the ML30 payment terminal, a device on TCP. It is no terminal: it listens on the address and port
' given, prints each frame it gets, and answers each with a link-control frame, then an incoming frame (type 9)
' that carries the payload it got.
Imports System.Net
Imports System.Net.Sockets
Imports Velvero.MTMSTools

''' <summary>
''' Listens as an ML30 terminal would and answers each frame.
''' </summary>
Module Program

    ''' <summary>Serves the connections to arrArgs(0):arrArgs(1), one after the other, until stopped.</summary>
    Sub Main(ByVal arrArgs As String())
        If arrArgs.Length < 2 Then
            Console.Error.WriteLine("Usage: dotnet run --project stubs/ML30Terminal -- <address> <port>")
            Environment.Exit(2)
        End If
        Dim oListener As New TcpListener(IPAddress.Parse(arrArgs(0)), CInt(arrArgs(1)))
        oListener.Start()
        Console.WriteLine("ML30 terminal stand-in listening on " & oListener.LocalEndpoint.ToString())
        Do
            Using oClient As TcpClient = oListener.AcceptTcpClient()
                Serve(oClient.GetStream())
            End Using
        Loop
    End Sub

    ''' <summary>Answers each frame that comes on the stream until the other side closes it.</summary>
    Private Sub Serve(ByVal oStream As NetworkStream)
        Try
            Dim oBuffer As New BufferAllocated(256)
            Dim bChunk(1023) As Byte
            Dim eType As ManCommand.ePacketType
            Dim bPayload As Byte() = Nothing
            Dim iRead As Integer = oStream.Read(bChunk, 0, bChunk.Length)
            Do While iRead > 0
                oBuffer.Write(bChunk.Take(iRead).ToArray())
                Dim iFrame As Integer = ManCommand.ReadFrame(eType, bPayload, oBuffer.Peek())
                Do While iFrame > 0
                    Dim bFrame As Byte() = oBuffer.Read(iFrame)
                    If bPayload Is Nothing Then
                        Console.WriteLine("Passed over " & Convert.ToHexString(bFrame))
                    Else
                        Console.WriteLine("Got frame " & Convert.ToHexString(bFrame))
                        Dim bAnswer As Byte() = Frame(10, New Byte() {}).Concat(Frame(9, bPayload)).ToArray()
                        oStream.Write(bAnswer, 0, bAnswer.Length)
                    End If
                    iFrame = ManCommand.ReadFrame(eType, bPayload, oBuffer.Peek())
                Loop
                iRead = oStream.Read(bChunk, 0, bChunk.Length)
            Loop
        Catch ex As Exception
            Console.WriteLine("Connection ended: " & ex.Message)
        End Try
    End Sub

    ''' <summary>A frame of the type with the payload.</summary>
    Private Function Frame(ByVal bType As Byte, ByVal bPayload As Byte()) As Byte()
        Dim bLength As Byte() = BitConverter.GetBytes(bPayload.Length)
        If BitConverter.IsLittleEndian Then Array.Reverse(bLength)
        Return New Byte() {&HF1, &HF1, &HF1, bType}.Concat(bLength).Concat(bPayload).ToArray()
    End Function

End Module
