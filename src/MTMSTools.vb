Imports System.Reflection
Imports System.Xml
Imports Velvero.MTMSInterface

Namespace Global.Velvero.MTMSTools

    ''' <summary>
    ''' A command to an application.
    ''' </summary>
    Public Class MTMSCommand
        Implements IMTMSCommand

        ''' <summary>A command with no data.</summary>
        Public Sub New(ByVal iCommand As Integer)
            Command = iCommand
        End Sub

        ''' <summary>The command number.</summary>
        Public ReadOnly Property Command() As Integer Implements IMTMSCommand.Command
        ''' <summary>The data sent with the command.</summary>
        Public Property Data() As Byte() Implements IMTMSCommand.Data
    End Class

    ''' <summary>
    ''' The answer to a command.
    ''' </summary>
    Public Class MTMSResponse
        Implements IMTMSResponse

        ''' <summary>A response with a status and data.</summary>
        Public Sub New(ByVal eStatus As MTMSStatus, ByVal bData As Byte())
            Status = eStatus
            Data = bData
        End Sub

        ''' <summary>The status of the command.</summary>
        Public ReadOnly Property Status() As MTMSStatus Implements IMTMSResponse.Status
        ''' <summary>The data returned.</summary>
        Public ReadOnly Property Data() As Byte() Implements IMTMSResponse.Data

#Region "Responses with no data"

        ''' <summary>A new response: OK.</summary>
        Public Shared ReadOnly Property Status_OK() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_OK, Nothing)
            End Get
        End Property

        ''' <summary>A new response: not OK.</summary>
        Public Shared ReadOnly Property Status_NotOK() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_NotOK, Nothing)
            End Get
        End Property

        ''' <summary>A new response: failed.</summary>
        Public Shared ReadOnly Property Status_FAILED() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_FAILED, Nothing)
            End Get
        End Property

        ''' <summary>A new response: the application is not available.</summary>
        Public Shared ReadOnly Property Status_NotAvailable() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_NotAvailable, Nothing)
            End Get
        End Property

        ''' <summary>A new response: the command is unknown.</summary>
        Public Shared ReadOnly Property Status_UnknownCommand() As MTMSResponse
            Get
                Return New MTMSResponse(MTMSStatus.Status_UnknownCommand, Nothing)
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Writes an application's log lines to the server's log, or to the console's error stream until the server hands one in.
    ''' </summary>
    Public Class LogWriter
        Private ReadOnly oStats As New StatsPrivate
        Private ReadOnly oLock As New Object

        ''' <summary>A log; sShortName starts each line.</summary>
        ''' <param name="sName">The log's full name.</param>
        ''' <param name="sShortName">The name that starts each line.</param>
        Public Sub New(ByVal sName As String, ByVal sShortName As String)
            ShortName = sShortName
        End Sub

        ''' <summary>The name that starts each line.</summary>
        Public Property ShortName() As String
        ''' <summary>True writes the debug lines too.</summary>
        Public Property DebugMode() As Boolean
        ''' <summary>Where the lines go; Nothing for the console's error stream.</summary>
        Public Property TargetLog() As IO.TextWriter

        ''' <summary>Counts the lines, debug lines and errors written.</summary>
        Public ReadOnly Property Stats() As IStatBag
            Get
                Return oStats
            End Get
        End Property

        ''' <summary>Writes one line: the time, ShortName, the connection where one is given, and sText.</summary>
        Public Sub Write(ByVal sText As String, Optional ByVal lConnectionID As Long = -1)
            Try
                Dim sLine As String = Format(Now, "yyyy-MM-dd HH:mm:ss.fff") & " " & ShortName & " "
                If lConnectionID >= 0 Then sLine &= "[" & lConnectionID & "] "
                SyncLock oLock
                    Dim oTarget As IO.TextWriter = If(TargetLog, Console.Error)
                    oTarget.WriteLine(sLine & sText)
                    oTarget.Flush()
                    oStats.Lines += 1
                End SyncLock
            Catch
                ' A log that can't be written loses the line.
            End Try
        End Sub

        ''' <summary>Writes the line in DebugMode only.</summary>
        Public Sub Debug(ByVal sText As String)
            If Not DebugMode Then Exit Sub
            oStats.DebugLines += 1
            Write(sText)
        End Sub

        ''' <summary>Writes the function's name and the message of the error being handled.</summary>
        Public Sub AppError(ByVal sFunction As String, Optional ByVal lConnectionID As Long = -1)
            oStats.Errors += 1
            Write("Error in " & sFunction & ": " & Err.Description, lConnectionID)
        End Sub

        Private Class StatsPrivate
            Inherits StatBagBase

            Protected Friend Lines As Long
            Protected Friend DebugLines As Long
            Protected Friend Errors As Long
        End Class
    End Class

    ''' <summary>
    ''' Counters: each field of the derived class is one.
    ''' </summary>
    Public MustInherit Class StatBagBase
        Implements IStatBag

        ''' <summary>One line, prefix and name=value, for each counter.</summary>
        Public Function StatString(ByVal sPrefix As String) As String Implements IStatBag.StatString
            Try
                Dim sReturn As String = ""
                For Each oField As FieldInfo In Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                    sReturn &= sPrefix & oField.Name & "=" & CStr(oField.GetValue(Me)) & vbCrLf
                Next
                Return sReturn
            Catch
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Settings: each field of the derived class is one, found by its name with case ignored.
    ''' </summary>
    Public MustInherit Class SettingBase
        Private Const eFields As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase

        ''' <summary>The names of the settings.</summary>
        Public Function List() As String()
            Return Array.ConvertAll(Me.GetType().GetFields(eFields), Function(oField) oField.Name)
        End Function

        ''' <summary>The value of a setting, Nothing when there is none.</summary>
        Public Function Read(ByVal sName As String) As Object
            Try
                Return Me.GetType().GetField(sName, eFields)?.GetValue(Me)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>Sets a setting, converting the value to its type; False when there is none or the value does not convert.</summary>
        Public Function Write(ByVal sName As String, ByRef oValue As Object) As Boolean
            Try
                Dim oField As FieldInfo = Me.GetType().GetField(sName, eFields)
                If oField Is Nothing Then Return False
                oField.SetValue(Me, CTypeDynamic(oValue, oField.FieldType))
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Writes each child element of oNode, by its name and text, to oSettings; False when a write fails.</summary>
        Public Shared Function ReadXMLTo(ByRef oNode As XmlNode, ByVal oSettings As ISettings) As Boolean
            Try
                Dim bReturn As Boolean = True
                For Each oChild As XmlNode In oNode.ChildNodes
                    If oChild.NodeType = XmlNodeType.Element AndAlso Not oSettings.Write(oChild.Name, oChild.InnerText) Then bReturn = False
                Next
                Return bReturn
            Catch
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A list that several threads may use at once.
    ''' </summary>
    Public Class SafeCollection
        Implements IEnumerable

        Private ReadOnly arrItems As New List(Of Object)

        ''' <summary>Adds an item at the end.</summary>
        Public Sub Add(ByVal oItem As Object)
            SyncLock arrItems
                arrItems.Add(oItem)
            End SyncLock
        End Sub

        ''' <summary>The number of items.</summary>
        Public ReadOnly Property Count() As Integer
            Get
                SyncLock arrItems
                    Return arrItems.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Goes through a copy of the items.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            SyncLock arrItems
                Return arrItems.ToArray().GetEnumerator()
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Conversions between text, bytes and addresses.
    ''' </summary>
    Public NotInheritable Class GeneralConvert

        ''' <summary>Two hex digits a byte; Nothing when the text is no hex.</summary>
        Public Shared Function Hex2Bytes(ByVal sHex As String) As Byte()
            Try
                Return Convert.FromHexString(sHex)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The text as UTF-8.</summary>
        Public Shared Function String2Bytes(ByVal sText As String) As Byte()
            Return Text.Encoding.UTF8.GetBytes(If(sText, ""))
        End Function

        ''' <summary>UTF-8 bytes as text; "" for Nothing.</summary>
        Public Shared Function Bytes2String(ByVal bData As Byte()) As String
            If bData Is Nothing Then Return ""
            Return Text.Encoding.UTF8.GetString(bData)
        End Function

        ''' <summary>"a.b.c.d" as a*2^24+b*2^16+c*2^8+d; 0 when the text is no dotted IPv4 address.</summary>
        Public Shared Function IP2Long(ByVal sIP As String) As Long
            Try
                Dim arrParts As String() = sIP.Split("."c)
                If arrParts.Length <> 4 Then Return 0
                Dim lReturn As Long
                For Each sPart As String In arrParts
                    Dim iPart As Integer
                    If Not Integer.TryParse(sPart, Globalization.NumberStyles.None, Nothing, iPart) OrElse iPart > 255 Then Return 0
                    lReturn = lReturn * 256 + iPart
                Next
                Return lReturn
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>The inverse of IP2Long; "" outside 1 to &amp;HFFFFFFFF.</summary>
        Public Shared Function Long2IP(ByVal lIP As Long) As String
            If lIP < 1 OrElse lIP > &HFFFFFFFFL Then Return ""
            Return (lIP >> 24) & "." & ((lIP >> 16) And 255) & "." & ((lIP >> 8) And 255) & "." & (lIP And 255)
        End Function
    End Class

    ''' <summary>
    ''' Reads and writes whole files.
    ''' </summary>
    Public NotInheritable Class FileMisc

        ''' <summary>The file's text; "" when it can't be read.</summary>
        Public Shared Function FileRead(ByVal sPath As String) As String
            Try
                Return IO.File.ReadAllText(sPath)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>Reads the file's bytes into bData; False when it can't be read.</summary>
        Public Shared Function FileRead(ByVal sPath As String, ByRef bData As Byte()) As Boolean
            Try
                bData = IO.File.ReadAllBytes(sPath)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Writes the bytes as the whole file; False when it can't be written.</summary>
        Public Shared Function FileWrite(ByVal sPath As String, ByVal bData As Byte()) As Boolean
            Try
                IO.File.WriteAllBytes(sPath, bData)
                Return True
            Catch
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Bytes that 8-byte values are appended to and read from.
    ''' </summary>
    Public Class ByteArray
        Private ReadOnly arrBytes As New List(Of Byte)

        ''' <summary>No bytes.</summary>
        Public Sub New()
        End Sub

        ''' <summary>A copy of bData.</summary>
        Public Sub New(ByVal bData As Byte())
            arrBytes.AddRange(bData)
        End Sub

        ''' <summary>The number of bytes.</summary>
        Public ReadOnly Property Len() As Integer
            Get
                Return arrBytes.Count
            End Get
        End Property

        ''' <summary>Adds the value as 8 bytes, big-endian.</summary>
        Public Sub Append(ByVal lValue As Long)
            Dim bValue As Byte() = BitConverter.GetBytes(lValue)
            If BitConverter.IsLittleEndian Then Array.Reverse(bValue)
            arrBytes.AddRange(bValue)
        End Sub

        ''' <summary>Reads 8 bytes at iOffset and moves iOffset past them.</summary>
        Public Function ValueLong(ByRef iOffset As Integer, ByVal bBigEndian As Boolean) As Long
            Dim bValue As Byte() = arrBytes.GetRange(iOffset, 8).ToArray()
            If bBigEndian = BitConverter.IsLittleEndian Then Array.Reverse(bValue)
            iOffset += 8
            Return BitConverter.ToInt64(bValue, 0)
        End Function

        ''' <summary>A copy of the bytes.</summary>
        Public Function ArrayGet() As Byte()
            Return arrBytes.ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Bytes received and not yet read, first in, first out.
    ''' </summary>
    Public Class BufferAllocated
        Private ReadOnly arrBytes As List(Of Byte)

        ''' <summary>An empty buffer with room for iSize bytes to start with.</summary>
        Public Sub New(ByVal iSize As Integer)
            arrBytes = New List(Of Byte)(iSize)
        End Sub

        ''' <summary>Adds the bytes at the end.</summary>
        Public Sub Write(ByVal bData As Byte())
            If bData IsNot Nothing Then arrBytes.AddRange(bData)
        End Sub

        ''' <summary>A copy of all that is buffered.</summary>
        Public Function Peek() As Byte()
            Return arrBytes.ToArray()
        End Function

        ''' <summary>Removes and returns the first iCount bytes.</summary>
        Public Function Read(ByVal iCount As Integer) As Byte()
            Dim bData As Byte() = arrBytes.GetRange(0, iCount).ToArray()
            arrBytes.RemoveRange(0, iCount)
            Return bData
        End Function
    End Class

    ''' <summary>
    ''' An ML30 frame: F1 F1 F1, the packet type, the payload's length (4 bytes, big-endian), the payload.
    ''' </summary>
    Public Class ManCommand
        Private Const iHeaderLength As Integer = 8
        Private bFrame As Byte()

        ''' <summary>The packet types that the terminal sends.</summary>
        Public Enum ePacketType As Byte
            PACKET_TYPE_INCOMMING = 9
            PACKET_TYPE_LINKCONTROL = 10
        End Enum

        ''' <summary>
        ''' Reads the frame at the start of bBuffer: gives its type, its payload and its length in bytes. Bytes before
        ''' the first place a header could start give bData Nothing and their count; an incomplete frame gives 0.
        ''' </summary>
        Public Shared Function ReadFrame(ByRef eType As ePacketType, ByRef bData As Byte(), ByVal bBuffer As Byte()) As Integer
            Try
                bData = Nothing
                ' A header may start where F1 F1 F1 stands, or where the end of the buffer cuts it short.
                Dim iStart As Integer
                For iStart = 0 To bBuffer.Length - 1
                    Dim iMatch As Integer = 0
                    While iMatch < 3 AndAlso iStart + iMatch < bBuffer.Length AndAlso bBuffer(iStart + iMatch) = &HF1
                        iMatch += 1
                    End While
                    If iMatch = 3 OrElse iStart + iMatch = bBuffer.Length Then Exit For
                Next
                If iStart > 0 Then Return iStart
                If bBuffer.Length < iHeaderLength Then Return 0

                Dim lLength As Long = (CLng(bBuffer(4)) << 24) Or (CLng(bBuffer(5)) << 16) Or (CLng(bBuffer(6)) << 8) Or bBuffer(7)
                If bBuffer.Length < iHeaderLength + lLength Then Return 0
                eType = CType(bBuffer(3), ePacketType)
                bData = New Byte(CInt(lLength) - 1) {}
                Array.Copy(bBuffer, iHeaderLength, bData, 0, bData.Length)
                Return iHeaderLength + CInt(lLength)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>Takes one whole frame.</summary>
        Public Sub PacketSet(ByVal bData As Byte())
            bFrame = bData
        End Sub

        ''' <summary>The frame's packet type.</summary>
        Public ReadOnly Property PacketType() As ePacketType
            Get
                Return CType(bFrame(3), ePacketType)
            End Get
        End Property

        ''' <summary>The whole frame.</summary>
        Public Function PacketGet() As Byte()
            Return bFrame
        End Function
    End Class

End Namespace
