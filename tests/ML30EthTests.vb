Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports Velvero.MTMS.Application
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools
Imports Xunit

''' <summary>
''' Drives ML30Eth as the message server would: settings, start, commands, and the GUI's and ECR's answers to its
''' redirects. A TcpListener on 127.0.0.x is the terminal.
''' </summary>
Public Class ML30EthTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, and the folder ends with a
    ''' separator so that file names can be appended straight to it. xUnit creates a new instance
    ''' for each test, and Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' The GUI and ECR doubles are fields so that Redirect can reach them by ApplicationID and
    ''' tests can queue their replies and inspect what they received.
    ''' </summary>
    Private ReadOnly oGui As New OtherApplication With {.ApplicationID = 20001}
    Private ReadOnly oEcr As New OtherApplication With {.ApplicationID = 23555}

#Region "Start, settings and commands"

    <Fact>
    Public Sub StartLoadsLanguageAndInstallationAndStopRefusesCommands()
        ' The first start runs in an empty folder, and the asserts show that it leaves
        ' Language.xml there and counts no failed message load.
        Dim oApplication As ML30Eth = NewApplication(False)
        Assert.True(IO.File.Exists(sFolder & "Language.xml"))
        Assert.Contains("LoadMessagesFailed=0", oApplication.Stats.StatString(""))
        ' Install.dat holds two IP2Long values appended in order. The next instance reads the
        ' first back as Address and the second as BackupAddress.
        Dim oInstall As New ByteArray
        oInstall.Append(GeneralConvert.IP2Long("127.0.0.5"))
        oInstall.Append(GeneralConvert.IP2Long("127.0.0.6"))
        IO.File.WriteAllBytes(sFolder & "Install.dat", oInstall.ArrayGet())

        oApplication = NewApplication(False)
        Assert.Equal("127.0.0.5", CStr(oApplication.Settings.Read("Address")))
        Assert.Equal("127.0.0.6", CStr(oApplication.Settings.Read("BackupAddress")))
        ' After ServerStop, Command answers Status_NotAvailable instead of routing the frame.
        Assert.True(oApplication.ServerStop())
        Assert.Equal(MTMSStatus.Status_NotAvailable, oApplication.Command(1, Route()).Status)
    End Sub

    <Fact>
    Public Sub SettingsAreReadAndWrittenByName()
        Dim oApplication As New ML30Eth
        Dim oSettings As ISettings = oApplication.Settings
        Dim oXml As New XmlDocument
        ' The element names are lower case while Read asks for "Port", so settings are matched by
        ' name regardless of case.
        oXml.LoadXml("<ML30Eth><port>7000</port><applicationid>20903</applicationid><debugmode>true</debugmode></ML30Eth>")
        Assert.True(oSettings.ReadXML(oXml.DocumentElement))
        Assert.Equal(7000, oSettings.Read("Port"))
        Assert.Equal(20903, oSettings.Read("applicationid"))
        ' The short name comes from the application ID: 20903 gives "AppML30Eth.20903".
        Assert.Equal("AppML30Eth.20903", CStr(oSettings.Read("shortname")))
        Assert.EndsWith("(DebugMode)", oApplication.Name)
        Assert.False(oSettings.Read("running"))
        Assert.Contains("ResponseTimeout", oSettings.List())

        ' Write returns False for a value that does not fit the setting's type, for an unknown
        ' name, and for a gui value that is a string rather than an IApplication.
        Assert.False(oSettings.Write("Port", "x"))
        Assert.False(oSettings.Write("NoSuchSetting", "1"))
        Assert.False(oSettings.Write("gui", "x"))
        Assert.True(oSettings.Write("gui", oGui))
        ' GuiAppId and EcrAppId are both taken from the written application's ApplicationID, so
        ' writing one double to both shows the same ID twice.
        Assert.True(oSettings.Write("ecr", oGui))
        Assert.Equal(oGui.ApplicationID, oSettings.Read("GuiAppId"))
        Assert.Equal(oGui.ApplicationID, oSettings.Read("EcrAppId"))

        Dim oLog As New IO.StringWriter
        ' The log is any TextWriter, and the start line written to it begins with the short name.
        Assert.True(oSettings.Write("log", oLog))
        Assert.True(oSettings.Write("applicationfolder", sFolder))
        Assert.True(oApplication.ServerStart())
        Assert.Contains("AppML30Eth.20903 Start", oLog.ToString())
        ' With no address set, the stats list the primary terminal with an empty address marked In
        ' Use.
        Assert.Contains("Primary Terminal= :In Use", CStr(oSettings.Read("stats")))
    End Sub

    <Fact>
    Public Sub RouteAnswersWithTheTerminalsFrameOrFailsAtTheTimeout()
        Dim oTerminal As TcpListener = Listen("127.0.0.1")
        ' ResponseTimeout is lowered so that the second route, which gets no answer frame, fails
        ' quickly.
        Dim oApplication As ML30Eth = NewApplication(False, "Address", "127.0.0.1", "Port", Port(oTerminal), "ResponseTimeout", "500")
        ' The answer is an empty type-10 frame followed by a type-9 frame. The response data is
        ' only the type-9 frame, and the type-10 frame is counted as RouteLinkControl.
        Dim bIncoming As Byte() = Frame(9, "0102")
        Dim oRequest As Task(Of Byte()) = Terminal(oTerminal, Frame(10, "").Concat(bIncoming).ToArray())
        Dim oResponse As IMTMSResponse = oApplication.Command(1, Route())
        Assert.Equal(MTMSStatus.Status_OK, oResponse.Status)
        Assert.Equal(bIncoming, oResponse.Data)
        ' The terminal receives exactly the routed command's data, the type-8 frame from Route.
        Assert.Equal(Route().Data, oRequest.Result)
        Assert.Contains("RouteLinkControl=1", oApplication.Stats.StatString(""))

        ' This time only a type-10 frame comes back, so no answer frame arrives before the timeout
        ' and RouteTimeout is counted.
        oRequest = Terminal(oTerminal, Frame(10, ""))
        Assert.Equal(MTMSStatus.Status_FAILED, oApplication.Command(1, Route()).Status)
        Assert.Contains("RouteTimeout=1", oApplication.Stats.StatString(""))
    End Sub

    <Fact>
    Public Sub RoutePassesOverBytesBeforeTheHeader()
        Dim oTerminal As TcpListener = Listen("127.0.0.1")
        Dim oApplication As ML30Eth = NewApplication(False, "Address", "127.0.0.1", "Port", Port(oTerminal))
        Dim bIncoming As Byte() = Frame(9, "01")
        ' Three stray bytes precede the header. The response still holds only the frame, and
        ' RouteRemoveByteBeforeHeader is counted once.
        Terminal(oTerminal, New Byte() {1, 2, 3}.Concat(bIncoming).ToArray())
        ' The command runs on a task with a bounded wait, so a hang fails the test instead of
        ' blocking it.
        Dim oRoute As Task(Of IMTMSResponse) = Task.Run(Function() oApplication.Command(1, Route()))
        Assert.True(oRoute.Wait(10000))
        Assert.Equal(MTMSStatus.Status_OK, oRoute.Result.Status)
        Assert.Equal(bIncoming, oRoute.Result.Data)
        Assert.Contains("RouteRemoveByteBeforeHeader=1", oApplication.Stats.StatString(""))
    End Sub

    <Fact>
    Public Sub CreateAccountSendsTheFixedFramesAndTellsTheEcr()
        Dim oTerminal As TcpListener = Listen("127.0.0.1")
        Dim oApplication As ML30Eth = NewApplication(False, "Address", "127.0.0.1", "Port", Port(oTerminal))
        Dim oRequest As Task(Of Byte()) = Terminal(oTerminal, Frame(9, ""))
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, New MTMSCommand(5006)).Status)
        ' Commands 5006 and 5007 carry no data, and each one makes the application send a fixed
        ' frame. The two frames differ in a single byte.
        Assert.Equal("F1F1F10800000010000001C200000000000000FA00000000", Convert.ToHexString(oRequest.Result))
        ' The 5009 with empty data reached the ECR double through the CommandRedirect handler.
        Assert.Equal({"5009 "}, oEcr.Received)

        oRequest = Terminal(oTerminal, Frame(9, ""))
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, New MTMSCommand(5007)).Status)
        Assert.Equal("F1F1F10800000010000001C200000000000000FF00000000", Convert.ToHexString(oRequest.Result))
    End Sub

    <Fact>
    Public Sub FailoverAsksTheUserAndAsksAgainAfterADecline()
        Dim oBackup As TcpListener = Listen("127.0.0.2")
        Dim oApplication As ML30Eth = NewApplication(True, "Address", "127.0.0.3", "BackupAddress", "127.0.0.2", "Port", Port(oBackup))
        ' Selection 2 declines the switch, so the route fails without touching the backup.
        oGui.Replies.Enqueue(Reply(2))
        Assert.Equal(MTMSStatus.Status_FAILED, oApplication.Command(1, Route()).Status)

        ' Selection 1 accepts, and the backup listener then receives the routed frame.
        oGui.Replies.Enqueue(Reply(1))
        Dim oRequest As Task(Of Byte()) = Terminal(oBackup, Frame(9, ""))
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, Route()).Status)
        Assert.Equal(Route().Data, oRequest.Result)
        ' Each failed primary attempt sent its own 1002 dialog, so a decline does not stop the
        ' next command from asking again.
        Assert.Equal(2, oGui.Received.Where(Function(sCommand) sCommand.StartsWith("1002 ")).Count())
        Assert.Contains("Secondary Terminal=127.0.0.2 :In Use", CStr(oApplication.Settings.Read("stats")))
    End Sub

    <Fact>
    Public Sub FailoverWithNoGuiSwitchesWithoutAsking()
        Dim oBackup As TcpListener = Listen("127.0.0.2")
        ' No GUI is registered, so no dialog can be shown, and the route goes to the backup
        ' directly.
        Dim oApplication As ML30Eth = NewApplication(False, "Address", "127.0.0.3", "BackupAddress", "127.0.0.2", "Port", Port(oBackup))
        Dim oRequest As Task(Of Byte()) = Terminal(oBackup, Frame(9, ""))
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, Route()).Status)
        Assert.Equal(Route().Data, oRequest.Result)
    End Sub

    <Fact>
    Public Sub AddressesAreAskedForSavedAndShown()
        Dim oTerminal As TcpListener = Listen("127.0.0.1")
        Dim oApplication As ML30Eth = NewApplication(True, "Port", Port(oTerminal))
        ' Before any address is set, 6000 answers Status_NotOK.
        Assert.Equal(MTMSStatus.Status_NotOK, oApplication.Command(1, New MTMSCommand(6000)).Status)
        For Each sReply As String In {Reply(1, "127.0.0.300"), Reply(1), Reply(1, "127.0.0.1"), Reply(1, "127.0.0.2")}
            oGui.Replies.Enqueue(sReply)
        Next
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, New MTMSCommand(6001)).Status)
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, New MTMSCommand(6000)).Status)

        ' A fresh instance in the same folder reads the backup address back, so the addresses set
        ' by 6001 were saved.
        oApplication = NewApplication(True, "Port", Port(oTerminal))
        Assert.Equal("127.0.0.2", CStr(oApplication.Settings.Read("BackupAddress")))
        ' 6002 sends the GUI a 1004 whose text gives each terminal's address and connection state.
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, New MTMSCommand(6002)).Status)
        Assert.StartsWith("1004 ", oGui.Received.Last())
        Assert.Contains("Primary terminal 127.0.0.1 State Connected", oGui.Received.Last())
        Assert.Contains("Backup terminal 127.0.0.2 State Not connected", oGui.Received.Last())
    End Sub

    <Fact>
    Public Sub ChangeLanguageShowsSwedishAndUnknownCommandsAreRefused()
        Dim oApplication As ML30Eth = NewApplication(True)
        ' The language code is carried as the command's data.
        Dim oCommand As IMTMSCommand = New MTMSCommand(5008) With {.Data = GeneralConvert.String2Bytes("sv")}
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, oCommand).Status)
        Assert.Equal(MTMSStatus.Status_OK, oApplication.Command(1, New MTMSCommand(6002)).Status)
        ' After the switch to "sv", the 6002 text comes out in Swedish.
        Assert.Contains("Primär terminal", oGui.Received.Last())
        ' A command number that the application does not handle gets Status_UnknownCommand.
        Assert.Equal(MTMSStatus.Status_UnknownCommand, oApplication.Command(1, New MTMSCommand(4711)).Status)
    End Sub

#End Region

#Region "Frames and addresses"

    <Fact>
    Public Sub ReadFrameWaitsForWholeFramesAndPassesOverBytesBeforeAHeader()
        Dim eType As ManCommand.ePacketType
        Dim bData As Byte() = Nothing
        ' Nine bytes are the 8-byte header plus one of its two payload bytes. ReadFrame returns 0,
        ' consuming nothing until the whole frame is present.
        Assert.Equal(0, ManCommand.ReadFrame(eType, bData, Frame(9, "0102").Take(9).ToArray()))
        ' The header starts at index 3, so the three bytes before it, including a lone F1, are
        ' reported as consumed and no data is set.
        Assert.Equal(3, ManCommand.ReadFrame(eType, bData, New Byte() {0, &HF1, 5, &HF1, &HF1, &HF1}))
        Assert.Null(bData)
        Dim bTwo As Byte() = Frame(10, "").Concat(Frame(9, "0102")).ToArray()
        ' Only the first frame is consumed: an 8-byte empty link-control frame, whose type is
        ' returned. The caller must skip those bytes and call again.
        Assert.Equal(8, ManCommand.ReadFrame(eType, bData, bTwo))
        Assert.Equal(ManCommand.ePacketType.PACKET_TYPE_LINKCONTROL, eType)
        ' The second frame is 8 header bytes plus 2 payload bytes, 10 in all, and bData receives
        ' only the payload.
        Assert.Equal(10, ManCommand.ReadFrame(eType, bData, bTwo.Skip(8).ToArray()))
        Assert.Equal(New Byte() {1, 2}, bData)
    End Sub

    <Fact>
    Public Sub AddressConversionRefusesBadInput()
        ' Null, empty, three or five parts, a part over 255, a negative part and non-digits all
        ' convert to 0.
        For Each sAddress As String In {Nothing, "", "1.2.3", "1.2.3.4.5", "1.2.3.256", "1.2.-3.4", "a.b.c.d"}
            Assert.Equal(0L, GeneralConvert.IP2Long(sAddress))
        Next
        Assert.Equal("", GeneralConvert.Long2IP(0))
        Assert.Equal("", GeneralConvert.Long2IP(&H100000000L))
        Assert.Equal("255.255.255.255", GeneralConvert.Long2IP(GeneralConvert.IP2Long("255.255.255.255")))
    End Sub

#End Region

#Region "The server's part"

    ''' <summary>A started ML30Eth in this test's folder, registered with the ECR and, where bGui, the GUI; then the name, value pairs of arrSettings.</summary>
    Private Function NewApplication(ByVal bGui As Boolean, ByVal ParamArray arrSettings As String()) As ML30Eth
        ' The handler is attached before start so that the commands the application sends to the
        ' GUI and ECR are answered by Redirect.
        Dim oApplication As New ML30Eth
        AddHandler oApplication.CommandRedirect, AddressOf Redirect
        Assert.True(oApplication.Settings.Write("ApplicationFolder", sFolder))
        Assert.True(oApplication.Settings.Write("ecr", oEcr))
        If bGui Then Assert.True(oApplication.Settings.Write("gui", oGui))
        ' Each name, value pair must be accepted by Write, so a misspelt name fails the test here
        ' rather than later.
        For iSetting As Integer = 0 To arrSettings.Length - 1 Step 2
            Assert.True(oApplication.Settings.Write(arrSettings(iSetting), arrSettings(iSetting + 1)))
        Next
        ' ServerStart comes after every setting, and the tests rely on that order.
        Assert.True(oApplication.ServerStart())
        Return oApplication
    End Function

    ''' <summary>
    ''' Acts as the server's redirect: the command goes to whichever double has the target ID, and
    ''' any other ID gets Status_NotAvailable.
    ''' </summary>
    Private Sub Redirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        For Each oTarget As IApplication In {oGui, oEcr}
            If oTarget.ApplicationID = iTargetApplicationID Then
                oResponse = oTarget.Command(lConnectionID, oCommand)
                Exit Sub
            End If
        Next
        oResponse = MTMSResponse.Status_NotAvailable
    End Sub

    ''' <summary>The GUI or ECR application: keeps each command and answers the dialogs 1001 and 1002 with the next reply.</summary>
    Private Class OtherApplication
        Implements IApplication

        Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect
        Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection
        Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse
        ''' <summary>
        ''' Replies are dequeued in order, one for each 1001 or 1002 dialog. If the queue is empty,
        ''' Dequeue throws.
        ''' </summary>
        Public ReadOnly Replies As New Queue(Of String)
        ''' <summary>
        ''' Each entry is the command number, a space and the data as text, which tests match with
        ''' prefixes such as "1002 " and "1004 ".
        ''' </summary>
        Public ReadOnly Received As New List(Of String)
        Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Public ReadOnly Property Name() As String = "Other" Implements IApplication.Name
        ''' <summary>
        ''' Stats is never assigned, so it stays Nothing.
        ''' </summary>
        Public ReadOnly Property Stats() As IStatBag Implements IApplication.Stats

        Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
            Received.Add(oCommand.Command & " " & GeneralConvert.Bytes2String(oCommand.Data))
            If oCommand.Command <> 1001 AndAlso oCommand.Command <> 1002 Then Return MTMSResponse.Status_OK
            Return New MTMSResponse(MTMSStatus.Status_OK, GeneralConvert.String2Bytes(Replies.Dequeue()))
        End Function
    End Class

    ''' <summary>
    ''' Builds the XML answer a dialog returns, with the chosen selection and an input that defaults
    ''' to empty.
    ''' </summary>
    Private Shared Function Reply(ByVal iSelectionId As Integer, Optional ByVal sInput As String = "") As String
        Return "<Reply SelectionId=""" & iSelectionId & """ Input=""" & sInput & """/>"
    End Function

    ''' <summary>Command 10 with a frame to route.</summary>
    Private Shared Function Route() As IMTMSCommand
        ' The data is a type-8 frame with payload AABB, and tests compare the terminal's received
        ' bytes against it.
        Return New MTMSCommand(10) With {.Data = Frame(8, "AABB")}
    End Function

    Private Shared Function Frame(ByVal bType As Byte, ByVal sPayloadHex As String) As Byte()
        ' A frame is F1F1F1, a one-byte type, then the payload length as eight hex digits (four
        ' bytes, most significant first), then the payload. For example, Frame(9, "0102") is 8 + 2
        ' = 10 bytes.
        Return GeneralConvert.Hex2Bytes("F1F1F1" & bType.ToString("X2") & (sPayloadHex.Length \ 2).ToString("X8") & sPayloadHex)
    End Function

    Private Shared Function Listen(ByVal sAddress As String) As TcpListener
        ' Port 0 lets the system pick a free port, and Port reads it back for the Port setting.
        Dim oListener As New TcpListener(IPAddress.Parse(sAddress), 0)
        oListener.Start()
        Return oListener
    End Function

    Private Shared Function Port(ByVal oListener As TcpListener) As String
        Return CStr(CType(oListener.LocalEndpoint, IPEndPoint).Port)
    End Function

    ''' <summary>The terminal: takes one connection, reads the request, answers with bAnswer and waits until it is closed.</summary>
    Private Shared Function Terminal(ByVal oListener As TcpListener, ByVal bAnswer As Byte()) As Task(Of Byte())
        Return Task.Run(Function()
                            Using oClient As TcpClient = oListener.AcceptTcpClient(), oStream As NetworkStream = oClient.GetStream()
                                Dim bRequest(1023) As Byte
                                ' A single Read is taken as the whole request, and the array is
                                ' shrunk to the number of bytes read.
                                ReDim Preserve bRequest(oStream.Read(bRequest, 0, bRequest.Length) - 1)
                                oStream.Write(bAnswer, 0, bAnswer.Length)
                                ' This read blocks until the application closes the connection or
                                ' sends more, so the socket stays open while the answer is read.
                                oStream.Read(New Byte(0) {}, 0, 1)
                                Return bRequest
                            End Using
                        End Function)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the folder along with every file the application wrote into it.
        If IO.Directory.Exists(sFolder) Then IO.Directory.Delete(sFolder, True)
    End Sub

#End Region

End Class
