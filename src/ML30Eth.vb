' Routes MTMS commands to an ML30 terminal over TCP and runs installation dialogs through a
' separate GUI application. Command is the entry point. Route commands 10, 5006 and 5007 open a
' connection with OpenConnection and pass it to ExecuteCommand, which sends the data and reads
' frames until a response arrives or the wait times out. Commands 6000 to 6002 and 5008 manage
' terminal addresses, connection status and the message language. The bPrimary flag, shared across
' calls, picks the primary or backup address and flips when a switch to the backup is accepted.
' Dialog text comes from arrMessages, loaded from Language.xml at ServerStart and on a language
' change, with enum names as fallback.
Option Strict Off
Option Explicit On
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools
Imports Velvero.MTMSClientTools.DialogMessage
Imports Velvero.TCPTools
Imports Velvero.MTMSTools.GeneralConvert
Imports Velvero.MTMSTools.FileMisc
Imports System.Xml

''' <summary>
''' This class handles Application ML30Eth
''' Handles the ML30 that are connected to MTMS Server.
''' </summary>
''' 
Public Class ML30Eth
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings

    ''' <summary>
    ''' Fires event when connection is closed.
    ''' </summary>
    Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse
    ''' <summary>
    ''' Sends command to other applications.
    ''' </summary>
    Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect
    ''' <summary>
    ''' Sends notifications.
    ''' </summary>
    Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection

    Private Const iDefaultApplicationID As Integer = 20902
    Private Const sDefaultShortName As String = "AppML30Eth"
    Private Shared sLongName As String = "Application ML30 Ethernet v" & Mid(System.Reflection.Assembly.GetExecutingAssembly().FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly().FullName, "Version=") + 8, 3)
    Private ReadOnly Log As LogWriter = New LogWriter("AppML30Eth.Application", sDefaultShortName)
    Private ReadOnly Setting As SettingPrivate = New SettingPrivate
    Private oStats As StatsPrivate = New StatsPrivate
    Private bApplicationRunning As Boolean
    ''' <summary>
    ''' Chooses the terminal used by OpenConnection and reported by Stats2String and command 6002.
    ''' It starts True and turns False after an accepted switch to the backup. It then stays False
    ''' for later calls, and goes back to True only when the backup connection also fails.
    ''' </summary>
    Private bPrimary As Boolean = True
    Private WithEvents oTCPClientEventSink As TCPClient
    ''' <summary>
    ''' Messages for the current Setting.Language. This stays Nothing until a load succeeds, and
    ''' while it is Nothing GetTextByEnum returns enum names.
    ''' </summary>
    Private arrMessages As MTMSTools.SafeCollection

    ''' <summary>
    ''' Set at ServerStart when Setting.BroadCast begins with "INST_"; only then is Install.dat
    ''' read.
    ''' </summary>
    Private bInstallSupport As Boolean ' True if installation support

#Region "Interface ISettingsProvider"

    Protected Function SettingList() As String() Implements ISettings.List
        Return Setting.List
    End Function

    ''' <summary>
    ''' The keys shortname, running, applicationid and stats are matched without case and answered
    ''' from live state. Any other key goes to Setting.Read. An exception is logged and yields
    ''' Nothing.
    ''' </summary>
    Protected Function SettingRead(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            Select Case LCase(sSetting)
                Case "shortname"
                    SettingRead = Log.ShortName
                    Exit Function
                Case "running"
                    SettingRead = bApplicationRunning
                    Exit Function
                Case "applicationid"
                    SettingRead = ApplicationID
                    Exit Function
                Case "stats"
                    SettingRead = Stats2String()
                    Exit Function
            End Select

            SettingRead = Setting.Read(sSetting)

        Catch
            Log.AppError("SettingRead")
            SettingRead = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The keys debugmode, log, applicationid, gui/inst_gui and ecr are applied here and return
    ''' True; others go to Setting.Write and return its result. For gui, inst_gui and ecr the value
    ''' must be an IApplication, whose ApplicationID is stored. Any other value throws in
    ''' DirectCast, and the method returns False.
    ''' </summary>
    Private Function SettingWrite(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    Setting.DebugMode = oValue
                    Log.DebugMode = oValue
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ApplicationID = oValue
                    ' TargetApplicationID follows the new ID only while it is negative; with its
                    ' default of 20902 it keeps that value.
                    If Setting.TargetApplicationID < 0 Then
                        Setting.TargetApplicationID = oValue
                    End If
                Case "gui", "inst_gui"
                    Setting.GuiAppId = DirectCast(oValue, IApplication).ApplicationID
                Case "ecr"
                    Setting.EcrAppId = DirectCast(oValue, IApplication).ApplicationID
                Case Else
                    SettingWrite = Setting.Write(sSetting, oValue)
                    Exit Function
            End Select
            SettingWrite = True
        Catch
            Log.AppError("SettingWrite")
            SettingWrite = False
        End Try
    End Function

    Private Function SettingReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
        SettingReadXML = SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

	Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
		Get
			Settings = Me
		End Get
	End Property

#End Region

#Region "Interface IStatProvider"

    ''' <summary>
    ''' Marks exactly one of the two addresses as In Use according to bPrimary, then appends log
    ''' statistics prefixed with "Log.". With bPrimary False, the primary line ends " :Not In Use"
    ''' and the secondary line ends " :In Use".
    ''' </summary>
    Private Function Stats2String() As String
        Try
            Stats2String = "Primary Terminal=" & Setting.Address
            If bPrimary Then
                Stats2String = Stats2String & " :In Use" & vbCrLf
            Else
                Stats2String = Stats2String & " :Not In Use" & vbCrLf
            End If
            Stats2String = Stats2String & "Secondary Terminal=" & Setting.BackupAddress
            If Not bPrimary Then
                Stats2String = Stats2String & " :In Use" & vbCrLf
            Else
                Stats2String = Stats2String & " :Not In Use" & vbCrLf
            End If
            Stats2String = Stats2String & Log.Stats.StatString("Log.")
        Catch
            Log.AppError("Stats2String")
            Stats2String = ""
        End Try
    End Function

    Public ReadOnly Property Stats() As IStatBag Implements IApplication.Stats, IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property

#End Region

#Region "Interface IApplication"

    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            ApplicationID = Setting.ApplicationID
        End Get
        Set(ByVal Value As Integer)
            ' The default ID 20902 keeps the short log name "AppML30Eth"; any other ID, such as
            ' 20910, gives "AppML30Eth.20910".
            Setting.ApplicationID = Value
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppML30Eth." & CStr(Setting.ApplicationID)
            End If
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            End If
            Return sLongName
        End Get
    End Property

    ''' <summary>
    ''' Opens a TCP connection to the ML30 device.
    ''' </summary>
    ''' <returns>A TCPClient.</returns>
    Private Function OpenConnection() As TCPClient
        Dim oClient As TCPClient
        ' Builds a fresh client on each call. It connects to Setting.Address when bPrimary is True
        ' and to Setting.BackupAddress otherwise, both on Setting.Port. On a failed connect or an
        ' exception the client is quit and Nothing is returned, so callers test for Nothing
        ' instead of catching.
        Try
            oClient = New TCPClient
            oClient.DebugMode = Setting.DebugMode
            oClient.WorkerEnabled = False
            ' Status messages from each client opened here go to the log through
            ' oTCPClientEventSink_Message.
            AddHandler oClient.Message, AddressOf oTCPClientEventSink_Message

            If bPrimary Then
                If oClient.Connect(Setting.Address, Setting.Port) = True Then
                    Return oClient
                Else
                    Log.Write("Failed to connect " & Setting.Address & ":" & Setting.Port)
                End If
            Else
                If oClient.Connect(Setting.BackupAddress, Setting.Port) = True Then
                    Return oClient
                Else
                    Log.Write("Failed to connect " & Setting.BackupAddress & ":" & Setting.Port)
                End If

            End If

            oClient.Quit()
            OpenConnection = Nothing
        Catch
            If Not oClient Is Nothing Then
                oClient.Quit()
            End If
            Log.AppError("OpenConnection")
            OpenConnection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Entry point for all command sent to this application.
    ''' </summary>
    ''' <param name="lConnectionID">This connection.</param>
    ''' <param name="oCommand">Command to process. Byref to protect speed.</param>
    ''' <returns>The response.</returns>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Dim oClient As TCPClient
        Dim oResponseTemp As IMTMSResponse
        Dim oRegister As IMTMSResponse
        Dim strAddress As String ' installation
        Dim strStatus As String  ' installation
        Dim bConfirm As Boolean

        ' Every path returns from inside the Try. The Finally quits any client opened here,
        ' including on early returns, so the socket is closed after each command whether it
        ' succeeded or not.
        Try
            If oCommand Is Nothing Then Return MTMSResponse.Status_FAILED

            If Not bApplicationRunning Then
                Return MTMSResponse.Status_NotAvailable
            End If

            ' Counted only for non-null commands while the application is running.
            oStats.Command += 1

            Select Case oCommand.Command
                Case 10, 5006, 5007
                    Log.Write("Route " & oCommand.Command, lConnectionID)
                    oStats.Route += 1
                    ' Routing requires a primary address even while the backup is in use.
                    If Setting.Address = "" Then Return MTMSResponse.Status_FAILED
                    oClient = OpenConnection()
                    ' The failover block runs only when a backup address exists; without one, a
                    ' failed primary falls through to the check below.
                    If oClient Is Nothing AndAlso Setting.BackupAddress <> "" Then
                        ' TERMINAL FAIL
                        Log.Write("Failed to open connection")
                        oStats.RouteOpenConnectionFailed += 1

                        ' When the backup is already in use, its failure ends the route and the
                        ' primary is not retried here.
                        If Not bPrimary Then Return MTMSResponse.Status_FAILED
                        ' An Integer compared with Nothing means GuiAppId is not 0. With no GUI
                        ' registered, the switch to the backup happens without asking.
                        If Not Setting.GuiAppId = Nothing Then
                            '--- show dialog GUI
                            RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(1), oRegister)
                            ' Command 1 is sent to the GUI before the question, and command 2 only
                            ' afterwards when CloseGui is set. A non-OK reply to command 1 stops
                            ' the route while still on the primary.
                            If Not oRegister.Status = MTMSStatus.Status_OK Then
                                Log.Write("Failed to show user interface")
                                Return MTMSResponse.Status_FAILED
                            End If
                            bConfirm = GetConfirm(GetTextByEnum(eMessages.SwitchToBackup))
                            If Setting.CloseGui = True Then
                                RaiseEvent CommandRedirect(Setting.GuiAppId, ApplicationID, 0, New MTMSCommand(2), oRegister)
                            End If

                            If bConfirm = False Then
                                Return MTMSResponse.Status_FAILED
                            End If
						End If
						' The flag is switched before OpenConnection because that method reads
						' bPrimary to pick the address. On failure it is set back, so the next
						' route tries the primary again.
						bPrimary = False
                        oClient = OpenConnection()
                        If oClient Is Nothing Then
                            bPrimary = True
                            Log.Write("Failed to open backup connection")
                            oStats.RouteOpenConnectionFailed += 1
                            Return MTMSResponse.Status_FAILED
                        End If
                    End If
                    ' Reached when the primary failed and no backup address is set.
                    If oClient Is Nothing Then
                        Log.Write("Failed to open connection. Backup address not inserted in first use installation.")
                        oStats.RouteOpenConnectionFailed += 1
                        Return MTMSResponse.Status_FAILED
                    End If
                    ' For 5006 the ECR application is first sent command 5009, and its reply is
                    ' not checked. Both 5006 and 5007 then replace the command data with fixed
                    ' frames, while command 10 sends its data unchanged.
                    Select Case oCommand.Command
                        Case 5006 'CreateAccount 0006
                            ' redirect to ecr app
                            RaiseEvent CommandRedirect(Setting.EcrAppId, ApplicationID, 0, New MTMSCommand(5009), oResponseTemp)

                            'F1F1F10800000010 MTMS Command 08 Longhead
                            '00000010 connection id
                            '000001C2 MTMS cmd = 5006 - Create account
                            '00000000000000FA Amount = 250 SEK
                            '0000 EcrID=1 - Primary
                            oCommand.Data = MTMSTools.GeneralConvert.Hex2Bytes("F1F1F10800000010000001C200000000000000FA00000000")
                        Case 5007 'CreateAccount check 0007
                            oCommand.Data = MTMSTools.GeneralConvert.Hex2Bytes("F1F1F10800000010000001C200000000000000FF00000000")
                    End Select

                    ' Write data to socket(s)
                    Return ExecuteCommand(oClient, oCommand)

                ' Returns OK only when a primary address is set and IP2Long gives a positive
                ' value; the backup address is not checked.
                Case 6000 'Show primary ip
                    If Setting.Address <> "" Then
                        If IP2Long(Setting.Address) > 0 Then Return MTMSResponse.Status_OK
                    End If
                    Log.Write("No valid ip address")
                    Return MTMSResponse.Status_NotOK

                Case 6001 'Set primary ip
                    ' Both address prompts need the GUI application to be registered.
                    If Setting.GuiAppId = 0 Then
                        Log.Write("No user interface registrered")
                        Return MTMSResponse.Status_FAILED
                    End If
                    ' The primary prompt repeats until a valid address is entered. Declining a
                    ' retry ends the command with FAILED and leaves Install.dat untouched.
                    Do
                        If GetIP(GetTextByEnum(eMessages.GetPrimaryIP), strAddress) Then
                            Setting.Address = strAddress
                            Exit Do
                        Else
                            If Not GetConfirm(GetTextByEnum(eMessages.ParameterRetry)) Then Return MTMSResponse.Status_FAILED
                        End If
                    Loop
                    ' The backup prompt is optional: declining a retry leaves BackupAddress as it
                    ' was and goes on to save.
                    Do
                        If GetIP(GetTextByEnum(eMessages.GetBackupIP), strAddress) Then
                            Setting.BackupAddress = strAddress
                            Exit Do
                        Else
                            If Not GetConfirm(GetTextByEnum(eMessages.ParameterRetry)) Then Exit Do
                        End If
                    Loop
                    ' Install.dat receives IP2Long of the primary address and, when a backup is
                    ' set, IP2Long of the backup, appended in that order.
                    ' LoadInstallationParameters reads them back at start.
                    Dim oByteArrayInst As New ByteArray
                    oByteArrayInst.Append(IP2Long(Setting.Address))
                    If Not Setting.BackupAddress = "" Then
                        oByteArrayInst.Append(IP2Long(Setting.BackupAddress))
                    End If
                    FileWrite(Setting.ApplicationFolder & "Install.dat", oByteArrayInst.ArrayGet())


                    Return MTMSResponse.Status_OK

                Case 6002 'Connection status
                    ' Only the terminal chosen by bPrimary is tried, so at most one line can show
                    ' the Connected text. For example, with bPrimary True and a successful
                    ' connect, the primary shows Connected and the secondary shows NotConnected
                    ' whatever its real state.
                    oClient = OpenConnection()
                    Dim strOnlinePrimary As String ' installation
                    Dim strOnlineSecondary As String ' installation

                    If Not oClient Is Nothing AndAlso Setting.Address <> "" AndAlso bPrimary Then
                        strOnlinePrimary = GetTextByEnum(eMessages.Connected)
                    Else
                        strOnlinePrimary = GetTextByEnum(eMessages.NotConnected)
                    End If
                    If Not oClient Is Nothing AndAlso Setting.BackupAddress <> "" AndAlso bPrimary = False Then
                        strOnlineSecondary = GetTextByEnum(eMessages.Connected)
                    Else
                        strOnlineSecondary = GetTextByEnum(eMessages.NotConnected)
                    End If

                    strStatus = GetTextByEnum(eMessages.PrimaryTerminal) & " " & Setting.Address & " " & _
                                GetTextByEnum(eMessages.State) & " " & strOnlinePrimary & vbCrLf & GetTextByEnum(eMessages.SecondaryTerminal) & " " & Setting.BackupAddress & " " & _
                                GetTextByEnum(eMessages.State) & " " & strOnlineSecondary
                    ' The reply is OK whether or not the display succeeded, because SetDisplayText
                    ' only logs failures.
                    SetDisplayText(strStatus)
                    Return MTMSResponse.Status_OK

                Case 5008 'Change Language

                    ' The language code comes from the command data and is kept even if the reload
                    ' below fails.
                    Setting.Language = GeneralConvert.Bytes2String(oCommand.Data)

                    If System.IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
                        ' Load messages file
                        arrMessages = LoadMessages(FileRead(Setting.ApplicationFolder & "Language.xml"))
                        If arrMessages Is Nothing Then
                            oStats.LoadMessagesFailed += 1
                            Return MTMSResponse.Status_FAILED

                        End If
                        Return MTMSResponse.Status_OK

                    Else
                        Return MTMSResponse.Status_FAILED
                    End If


                Case Else
                    oStats.UnknownCommand += 1
                    Log.Write("UnknownCommand", lConnectionID)
                    Return MTMSResponse.Status_UnknownCommand

            End Select

            ' DONT WRITE AFTER THIS POINT OUTSIDE SELECT CASE
            ' YOU DONT WANT TO SEND A RESPONSE TWICE IN SAME CONNECTION. CREATES PROBLEM.

        Catch
            oStats.RouteFailed += 1
            Log.AppError("Command", lConnectionID)
            Return MTMSResponse.Status_FAILED
        Finally
            If Not oClient Is Nothing Then Call oClient.Quit()
        End Try
    End Function


    Private Sub SetDisplayText(ByVal sDisplayText As String)
        Try
            Dim oCommand As MTMSCommand
            Dim oRegister As IMTMSResponse

            ' Sends command 1004 with the DialogText payload to the GUI application. Failures are
            ' only logged, so callers cannot see them.
            oCommand = New MTMSCommand(1004)
            oCommand.Data = MTMSTools.GeneralConvert.String2Bytes(DialogText(sDisplayText, Setting.MTMSID))

            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oRegister)
            If Not oRegister.Status = MTMSStatus.Status_OK Then
                Log.Write("SetDisplayText: User request failed")
            End If
        Catch
            Log.AppError("SetDisplayText")
        End Try
    End Sub

    Private Function GetConfirm(ByVal sDisplayText As String) As Boolean
        Try
            Dim oResponse As IMTMSResponse
            Dim oCommand As MTMSCommand
            Dim iSelection As Integer

            ' Command 1002 offers a yes/no list with selection id 1 for Yes and 2 for No. Only id
            ' 1 gives True; a failed request, id 0 or any other id gives False.
            oCommand = New MTMSCommand(1002)
            oCommand.Data = GeneralConvert.String2Bytes(DialogSelectList_YesNo(sDisplayText, Setting.MTMSID, 1, GetTextByEnum(eMessages.Yes), _
                                                                               2, GetTextByEnum(eMessages.No)))

            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oResponse)
            If Not oResponse.Status = MTMSStatus.Status_OK Then
                Log.Write("GetConfirm: User request failed")
                Return False
            End If

            iSelection = ReadSelectionId(oResponse.Data)
            If iSelection = 0 Then
                Log.Write("GetConfirm: Not valid selection id")
                Return False
            End If

            If iSelection <> 1 Then
                Log.Write("GetConfirm: User declined")
                Return False
            End If

            Return True
        Catch
            Log.AppError("GetConfirm")
            Return False
        End Try
    End Function

    Private Function GetIP(ByVal sDisplayText As String, ByRef sInput As String) As Boolean
        Try
            Dim oResponse As IMTMSResponse
            Dim oCommand As MTMSCommand
            Dim iSelectionId As Integer

            ' Command 1001 asks the GUI for text input, with Continue as selection id 1 and Cancel
            ' as id 2.
            oCommand = New MTMSCommand(1001)
            oCommand.Data = GeneralConvert.String2Bytes(DialogInput_YesNo(sDisplayText, 15, Setting.MTMSID, 1, GetTextByEnum(eMessages.[Continue]), _
                                                                          2, GetTextByEnum(eMessages.Cancel)))

            RaiseEvent CommandRedirect(Setting.GuiAppId, Setting.ApplicationID, 0, oCommand, oResponse)
            If Not oResponse.Status = MTMSStatus.Status_OK Then
                Log.Write("GetIP: User request failed")
                Return False
            End If

            ' True requires selection id 1 and a positive IP2Long value for the entered text;
            ' anything else returns False.
            iSelectionId = ReadInput(oResponse.Data, sInput)
            If iSelectionId = 0 Then
                Log.Write("GetIP: Not valid selection id")
                Return False
            End If

            If iSelectionId <> 1 Then
                Log.Write("GetIP: User declined")
                Return False
            End If

            If IP2Long(sInput) > 0 Then
                Return True
            Else
                Log.Write("GetIP: Not a valid IP address: " & sInput)
            End If

            Return False

        Catch
            Log.AppError("GetIP")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the message
    ''' </summary>
    ''' <param name="eMsg">Message request.</param>
    ''' <returns>A string.</returns>
    Private Function GetTextByEnum(ByVal eMsg As eMessages) As String
        ' Falls back to the enum name when no message is loaded for the id, so
        ' eMessages.SwitchToBackup shows as "SwitchToBackup". Only an exception gives an empty
        ' string.
        Try
            Dim oMessage As Message = GetMessageByID(eMsg)
            If oMessage Is Nothing Then
				Return eMsg.ToString
			Else
			Return oMessage.Value
			End If
		Catch
			Log.AppError("GetTextByEnum")
			Return ""
		End Try
	End Function

	''' <summary>
	''' Finds the message for the ID
	''' </summary>
	''' <param name="ID">Message request.</param>
	''' <returns>Message or nothing if not found.</returns>
	Private Function GetMessageByID(ByVal ID As Integer) As Message
		' Linear scan of arrMessages; with duplicate ids, the first one loaded wins. A missing id
		' is logged on every lookup, while an unloaded list returns Nothing without logging.
		Try
			If arrMessages Is Nothing Then
				Return Nothing
			End If

			For Each oMessage As Message In arrMessages
				If ID = oMessage.ID Then
					Return oMessage
				End If
			Next
			Log.Write("Message ID " & ID & " not found.")
			Return Nothing
		Catch
			Log.AppError("GetMessageByID")
			Return Nothing
		End Try

	End Function

    ''' <summary>
    ''' Execute the command.
    ''' </summary>
    ''' <param name="oClient">The client to send to.</param>
    ''' <param name="oCommand">The command to execute.</param>
    ''' <returns>Status.</returns>
    Private Function ExecuteCommand(ByVal oClient As TCPClient, ByVal oCommand As IMTMSCommand) As IMTMSResponse
        ' Sends the command data once, then collects replies into a buffer until a frame of the
        ' incoming type arrives. Each WaitData call waits up to Setting.ResponseTimeout, and when
        ' it returns False the route counts as a timeout. Frames of other types do not end the
        ' wait, so each link control frame that arrives is followed by another full wait.
        Try
            If oClient.Send(oCommand.Data) = False Then
                oStats.RouteSendFailed += 1
                oStats.RouteFailed += 1
                Return MTMSResponse.Status_FAILED
            End If

            Dim oBufferRead As BufferAllocated = New BufferAllocated(256)
            Dim iRead As Integer
            Dim eType As ManCommand.ePacketType
            Dim bFrameData As Byte() = Nothing

            'Loop until we got an Ok or Error response.
            While oClient.WaitData(Setting.ResponseTimeout)
                oBufferRead.Write(oClient.Receive())

                ' Takes every complete frame now in the buffer. A ReadFrame result of 0 or less
                ' means no frame can be taken yet, so the outer loop waits for more data.
                Do
                    iRead = ManCommand.ReadFrame(eType, bFrameData, oBufferRead.Peek())
                    If iRead <= 0 Then Exit Do
                    If bFrameData Is Nothing Then
                        ' The bytes before the header are dropped, so the next ReadFrame reads the frame after them.
                        oBufferRead.Read(iRead)
                        oStats.RouteRemoveByteBeforeHeader += 1
                    Else
                        Dim oManCommand As New ManCommand
                        ' The frame bytes are removed from the buffer before parsing, so the next
                        ' ReadFrame starts after them.
                        oManCommand.PacketSet(oBufferRead.Read(iRead))

                        ' Response from ML30
                        If oManCommand.PacketType = ManCommand.ePacketType.PACKET_TYPE_INCOMMING Then
                            'MTMS_STATUS_OK = 9
                            Log.Debug("Route OK")
                            oStats.RouteOK += 1
                            ' The whole incoming packet becomes the response data that Command
                            ' returns to its caller.
                            Return New MTMSResponse(MTMSStatus.Status_OK, oManCommand.PacketGet())
                            'MTMS_STATUS_LINKCONTROL = 10
                        ElseIf oManCommand.PacketType = ManCommand.ePacketType.PACKET_TYPE_LINKCONTROL Then
                            oStats.RouteLinkControl += 1
                            Log.Debug("Route LinkControl")
                        Else
                            oStats.RouteUnknownPacket += 1
                            Log.Write("Route Unknown Packet")
                        End If
                    End If

                Loop While True

            End While

            ' Reached only when WaitData returns False before any incoming frame has arrived.
            oStats.RouteTimeout += 1
            Return MTMSResponse.Status_FAILED
        Catch
            oStats.RouteFailed += 1
            Log.AppError("ExecuteCommand")
            Return MTMSResponse.Status_FAILED
        End Try

    End Function

#End Region

#Region "Interface IApplicationEvent"

    Public Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    End Sub

    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean

    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long)
    End Sub

#End Region

#Region "Interface IServer"

    ''' <summary>
    ''' Marks the application running first, so Command accepts work even if a later step throws.
    ''' The default language file is copied only when the application folder is being created, so an
    ''' existing folder without Language.xml stays without it. A failed message load is counted, but
    ''' start still returns True.
    ''' </summary>
    Public Function ServerStart() As Boolean
        bApplicationRunning = True

        ' Create application folder
        If Not System.IO.Directory.Exists(Setting.ApplicationFolder) Then
            System.IO.Directory.CreateDirectory(Setting.ApplicationFolder)
            ' Copy default language file to the folder.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "20902_Language.xml") Then
                System.IO.File.Copy(System.AppDomain.CurrentDomain.BaseDirectory & "20902_Language.xml", _
                                    Setting.ApplicationFolder & "Language.xml")
            End If
        End If

        ' Load messages file
        If System.IO.File.Exists(Setting.ApplicationFolder & "Language.xml") Then
            arrMessages = LoadMessages(FileRead(Setting.ApplicationFolder & "Language.xml"))
        End If

        If arrMessages Is Nothing Then
            oStats.LoadMessagesFailed += 1
        End If

        ' With the default BroadCast value "INST_TerminalConnection" installation support is on,
        ' and addresses saved by command 6001 replace those from settings.
        bInstallSupport = (Mid(Setting.BroadCast, 1, 5) = "INST_")
        If bInstallSupport Then
            Call LoadInstallationParameters()
        End If

        Log.Write("Start " & Name)

        Return True
    End Function


    Public Function ServerStop() As Boolean
        ' After this, Command returns NotAvailable. Connections are opened per command, so none
        ' remains to close.
        bApplicationRunning = False
        Log.Write("Stop " & Name)
        Return True
    End Function


#End Region

#Region "Sub/Function: Private"

    ''' <summary>
    ''' A file longer than 7 bytes supplies the primary address, and a file of exactly 16 bytes also
    ''' supplies the backup. Both are read through ValueLong at iOffset and turned back into text by
    ''' Long2IP. An empty conversion result returns False and keeps the earlier setting; a missing
    ''' or unreadable file is logged and returns False.
    ''' </summary>
    Private Function LoadInstallationParameters() As Boolean
        Try
            Log.Debug("LoadInstallationParameters")
            Dim bFileContent As Byte()
            Dim iOffset As Integer


            If System.IO.File.Exists(Setting.ApplicationFolder & "Install.dat") AndAlso _
               FileRead(Setting.ApplicationFolder & "Install.dat", bFileContent) Then
                Dim oArray As ByteArray = New ByteArray(bFileContent)
                Dim IP As Long
                Dim StrIP As String

                If oArray.Len > 7 Then
                    IP = oArray.ValueLong(iOffset, True)
                    StrIP = Long2IP(IP)
                    If StrIP = "" Then
                        Return False
                    Else
                        Setting.Address = StrIP
                    End If
                End If

                If oArray.Len = 16 Then
                    IP = oArray.ValueLong(iOffset, True)
                    StrIP = Long2IP(IP)
                    If StrIP = "" Then
                        Return False
                    Else
                        Setting.BackupAddress = StrIP
                    End If
                End If
                Return True
            End If


            Log.Write("Installation parameters not available")
            Return False
        Catch
            Log.AppError("LoadInstallationParameters")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' From xml to list of messages.
    ''' </summary>
    ''' <param name="sXML">The xml to load from.</param>
    ''' <returns>List of messages or nothing at fail.</returns>
    ''' <remarks>Easy to control version.</remarks>
    Private Function LoadMessages(ByRef sXML As String) As SafeCollection
        ' Requires a root Messages element and keeps only message elements whose Language
        ' attribute equals Setting.Language, taking their Id and Value. A missing attribute or a
        ' non-numeric Id throws, and the whole load returns Nothing, as does a result with no
        ' matching messages. Comment nodes are skipped and other nodes are only logged.
        Try
            Dim oXml As XmlDocument
            Try
                oXml = New XmlDocument
                ' With no resolver, external DTDs or entities referenced by the file are not
                ' fetched.
                oXml.XmlResolver = Nothing
                oXml.LoadXml(sXML)

            Catch
                Log.Write("Failed to load messages")
                Return Nothing

            End Try

            Dim arrReturn As New SafeCollection
            Dim oNode As XmlNode
            oNode = oXml.Item("Messages")
            If oNode Is Nothing Then
                Log.Write("LoadMessages: Messages not found")
                Return Nothing
            End If

            If Not (oNode.Attributes.ItemOf("ApplicationVersion").Value = GetAssemplyVersion()) Then
                Log.Write("Differerence in parameter and assembly version.")
            End If


            For Each oNode In oNode.ChildNodes
                Dim oMessage As Message
                Select Case LCase(oNode.Name)
                    Case "#comment"
                    Case "message"
                        oMessage = New Message
                        If oNode.Attributes.ItemOf("Language").Value = Setting.Language Then
                            oMessage.ID = CInt(oNode.Attributes.ItemOf("Id").Value)
                            oMessage.Value = oNode.Attributes.ItemOf("Value").Value
                            arrReturn.Add(oMessage)

                        End If

                    Case Else
                        Log.Write("LoadScript: Unknown node " & oNode.Name)
                End Select
            Next
            If arrReturn.Count > 0 Then
                Log.Write("Language file loaded OK")
                Return arrReturn
            End If

            Log.Write("No messages in language xml")
            Return Nothing


        Catch
            Log.AppError("LoadMessages")
            Return Nothing
        End Try
    End Function

    Private Function GetAssemplyVersion() As String
        Try
            Return Replace(Mid(System.Reflection.Assembly.GetExecutingAssembly().FullName, InStr(System.Reflection.Assembly.GetExecutingAssembly().FullName, "Version=") + 8, 3), ".", "")
        Catch
            Log.AppError("GetAssemplyVersion")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each client built by OpenConnection is attached here with AddHandler, so its messages reach
    ''' the log.
    ''' </summary>
    Private Sub oTCPClientEventSink_Message(ByVal oSender As TCPClient, ByVal sMessage As String) Handles oTCPClientEventSink.Message
        Log.Write(sMessage)
    End Sub

#End Region

#Region "Private classes"

    ''' <summary>
    ''' Per-instance configuration, filled through SettingWrite and Setting.Write. Command also
    ''' changes Address and BackupAddress for 6001 and Language for 5008 at run time.
    ''' </summary>
    Private Class SettingPrivate
        Inherits SettingBase

        Protected Friend DebugMode As Boolean
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        Protected Friend TargetApplicationID As Integer = iDefaultApplicationID
        ''' <summary>
        ''' Holds Language.xml and Install.dat; the path ends with a separator because file names
        ''' are appended to it directly.
        ''' </summary>
        Protected Friend ApplicationFolder As String = System.AppDomain.CurrentDomain.BaseDirectory & "ApplicationData_20902\"
        Protected Friend Address As String
        Protected Friend BackupAddress As String
        ''' <summary>
        ''' Used for both the primary and the backup address.
        ''' </summary>
        Protected Friend Port As Integer = 7777
        ''' <summary>
        ''' Passed to each WaitData call in ExecuteCommand; a new wait starts after every received
        ''' chunk.
        ''' </summary>
        Protected Friend ResponseTimeout As Integer = 12000
        Protected Friend MTMSID As Integer
        Protected Friend GuiAppId As Integer
        ''' <summary>
        ''' Receives command 5009 before a 5006 route is sent.
        ''' </summary>
        Protected Friend EcrAppId As Integer = 23555
        ''' <summary>
        ''' A prefix of "INST_" turns on installation support at ServerStart.
        ''' </summary>
        Protected Friend BroadCast As String = "INST_TerminalConnection"
        ''' <summary>
        ''' When True, command 2 is sent to the GUI after the backup-switch question.
        ''' </summary>
        Protected Friend CloseGui As Boolean = False
        ''' <summary>
        ''' Compared with the Language attribute of each message in Language.xml; changed by command
        ''' 5008.
        ''' </summary>
        Protected Friend Language As String = "en"

    End Class

    ''' <summary>
    ''' Counters exposed through Stats. Route counts every route command, while the other Route
    ''' counters record outcomes, and one route can add to several of them; a failed send, for
    ''' example, adds to both RouteSendFailed and RouteFailed.
    ''' </summary>
    Private Class StatsPrivate
        Inherits StatBagBase

        Protected Friend Route As Long
        Protected Friend RouteOK As Long
        Protected Friend RouteOpenConnectionFailed As Long
        Protected Friend RouteSendFailed As Long
        Protected Friend RouteSendTimeout As Long
        Protected Friend RouteRemoveByteBeforeHeader As Long
        Protected Friend RouteLinkControl As Long
        Protected Friend RouteUnknownPacket As Long
        Protected Friend RouteTimeout As Long
        Protected Friend RouteFailed As Long
        Protected Friend UnknownCommand As Long
        Protected Friend Command As Long
        Protected Friend LoadMessagesFailed As Long

    End Class

    ''' <summary>
    ''' The values are the Id numbers used in Language.xml, counting up from Unknown = 0, so
    ''' SwitchToBackup is 1, Connected is 12 and NotConnected is 13.
    ''' </summary>
    Private Enum eMessages As Integer
        ' Application texts code values
        Unknown = 0
        SwitchToBackup
        Yes
        No
        [Continue]
        Cancel
        GetPrimaryIP
        GetBackupIP
        ParameterRetry
        PrimaryTerminal
        SecondaryTerminal
        State
        Connected
        NotConnected
    End Enum

    ''' <summary>
    ''' Represents a message inside the list of messages.
    ''' </summary>
    Private Class Message
        ''' <summary>
        ''' ID matches an eMessages value, and Value is the text shown for it.
        ''' </summary>
        Public ID As Integer
        Public Value As String
    End Class

#End Region

End Class
