Imports System.Xml

Namespace Global.Velvero.MTMSInterface

    ''' <summary>
    ''' The status of a response.
    ''' </summary>
    Public Enum MTMSStatus As Integer
        Status_OK
        Status_NotOK
        Status_FAILED
        Status_NotAvailable
        Status_UnknownCommand
    End Enum

    ''' <summary>
    ''' A command to an application.
    ''' </summary>
    Public Interface IMTMSCommand
        ''' <summary>The command number.</summary>
        ReadOnly Property Command() As Integer
        ''' <summary>The data sent with the command.</summary>
        Property Data() As Byte()
    End Interface

    ''' <summary>
    ''' The answer to a command.
    ''' </summary>
    Public Interface IMTMSResponse
        ''' <summary>The status of the command.</summary>
        ReadOnly Property Status() As MTMSStatus
        ''' <summary>The data returned.</summary>
        ReadOnly Property Data() As Byte()
    End Interface

    ''' <summary>
    ''' A set of counters.
    ''' </summary>
    Public Interface IStatBag
        ''' <summary>One line for each counter, each starting with sPrefix.</summary>
        Function StatString(ByVal sPrefix As String) As String
    End Interface

    ''' <summary>
    ''' Something that keeps counters.
    ''' </summary>
    Public Interface IStatProvider
        ''' <summary>The counters.</summary>
        ReadOnly Property Stats() As IStatBag
    End Interface

    ''' <summary>
    ''' Named settings.
    ''' </summary>
    Public Interface ISettings
        ''' <summary>The names of the settings.</summary>
        Function List() As String()
        ''' <summary>The value of a setting, Nothing when there is none.</summary>
        Function Read(ByVal sSetting As String) As Object
        ''' <summary>Sets a setting; False when it can't be set.</summary>
        Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean
        ''' <summary>Sets the settings that stand as child elements of the node.</summary>
        Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean
    End Interface

    ''' <summary>
    ''' Something that has settings.
    ''' </summary>
    Public Interface ISettingsProvider
        ''' <summary>The settings.</summary>
        ReadOnly Property Settings() As ISettings
    End Interface

    ''' <summary>
    ''' An application that the message server runs.
    ''' </summary>
    Public Interface IApplication
        ''' <summary>Sends oCommand to the target application; the server puts its answer into oResponse.</summary>
        Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        ''' <summary>Sends a command to a connection.</summary>
        Event CommandConnection(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand)
        ''' <summary>Sends a command to a connection that expects no response.</summary>
        Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand)
        ''' <summary>The application's counters.</summary>
        ReadOnly Property Stats() As IStatBag
        ''' <summary>The ID that commands are redirected by.</summary>
        Property ApplicationID() As Integer
        ''' <summary>The application's name.</summary>
        ReadOnly Property Name() As String
        ''' <summary>Handles a command from a connection.</summary>
        Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse
    End Interface

End Namespace
