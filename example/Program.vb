Imports System.Xml
Imports Velvero.MTMS.Application
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

''' <summary>
''' The server's part of a message server, and no more: creates ML30Eth, hands it its settings and the GUI and ECR
''' applications, carries its redirects, starts it, and passes it the lines of standard input.
''' </summary>
Module Program
    Private ReadOnly arrApplications As New Dictionary(Of Integer, IApplication)

    ''' <summary>Runs ML30Eth with the settings file arrArgs(0) until standard input ends.</summary>
    Function Main(ByVal arrArgs As String()) As Integer
        If arrArgs.Length < 1 Then
            Console.Error.WriteLine("Usage: dotnet run --project example -- <settings.xml>")
            Return 2
        End If
        Dim oApplication As New ML30Eth
        Dim oXml As New XmlDocument
        oXml.Load(arrArgs(0))
        If Not oApplication.Settings.ReadXML(oXml.DocumentElement) Then Console.WriteLine("Some settings were not taken")

        Dim oGui As IApplication = New ServerApplication("GUI", 20001)
        Dim oEcr As IApplication = New ServerApplication("ECR", 23555)
        For Each oRegistered As IApplication In {oApplication, oGui, oEcr}
            arrApplications(oRegistered.ApplicationID) = oRegistered
            AddHandler oRegistered.CommandRedirect, AddressOf Redirect
        Next
        oApplication.Settings.Write("gui", oGui)
        oApplication.Settings.Write("ecr", oEcr)
        oApplication.ServerStart()
        Console.WriteLine(oApplication.Name)

        Dim sLine As String = Console.ReadLine()
        Do While sLine IsNot Nothing
            If sLine.Trim() <> "" Then Console.WriteLine(Execute(oApplication, sLine.Trim()))
            sLine = Console.ReadLine()
        Loop
        Return 0
    End Function

    ''' <summary>Hands the command to the application with the target ID; Status_NotAvailable when there is none.</summary>
    Private Sub Redirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse)
        Dim oTarget As IApplication = Nothing
        If arrApplications.TryGetValue(iTargetApplicationID, oTarget) Then
            oResponse = oTarget.Command(lConnectionID, oCommand)
        Else
            oResponse = MTMSResponse.Status_NotAvailable
        End If
    End Sub

    ''' <summary>Carries out one line: get, set, list, stats, stop, start, or a command with its data.</summary>
    Private Function Execute(ByVal oApplication As ML30Eth, ByVal sLine As String) As String
        Try
            Dim arrWords As String() = sLine.Split(" "c, 2)
            Dim sRest As String = If(arrWords.Length > 1, arrWords(1), "")
            Select Case LCase(arrWords(0))
                Case "get"
                    Return CStr(oApplication.Settings.Read(sRest))
                Case "set"
                    Dim arrPair As String() = sRest.Split(" "c, 2)
                    Return CStr(oApplication.Settings.Write(arrPair(0), If(arrPair.Length > 1, arrPair(1), "")))
                Case "list"
                    Return String.Join(" ", oApplication.Settings.List())
                Case "stats"
                    Return oApplication.Stats.StatString("")
                Case "stop"
                    Return CStr(oApplication.ServerStop())
                Case "start"
                    Return CStr(oApplication.ServerStart())
            End Select

            Dim oCommand As IMTMSCommand = New MTMSCommand(CInt(arrWords(0)))
            If sRest.StartsWith("0x") Then
                oCommand.Data = GeneralConvert.Hex2Bytes(sRest.Substring(2))
            ElseIf sRest <> "" Then
                oCommand.Data = GeneralConvert.String2Bytes(sRest)
            End If
            Dim oResponse As IMTMSResponse = oApplication.Command(1, oCommand)
            Return oResponse.Status.ToString() & " " & Convert.ToHexString(If(oResponse.Data, New Byte() {}))
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

End Module
