' Stand-in for the message server's other applications: the GUI application that shows dialogs, and the ECR
' application. It is neither: it prints each command it gets and answers Status_OK. The dialogs 1001 (input) and
' 1002 (select list) are shown on the console and answered with the next line of standard input: <id> [<input>].
Imports Velvero.MTMSInterface
Imports Velvero.MTMSTools

''' <summary>
''' An application of the server that prints the commands it gets and lets the user answer dialogs on the console.
''' </summary>
Public Class ServerApplication
    Implements IApplication

    ''' <summary>Not raised.</summary>
    Public Event CommandRedirect As IApplication.CommandRedirectEventHandler Implements IApplication.CommandRedirect
    ''' <summary>Not raised.</summary>
    Public Event CommandConnection As IApplication.CommandConnectionEventHandler Implements IApplication.CommandConnection
    ''' <summary>Not raised.</summary>
    Public Event CommandConnectionNoResponse As IApplication.CommandConnectionNoResponseEventHandler Implements IApplication.CommandConnectionNoResponse

    ''' <summary>An application named sName with the ID iApplicationID.</summary>
    Public Sub New(ByVal sName As String, ByVal iApplicationID As Integer)
        Name = sName
        ApplicationID = iApplicationID
    End Sub

    ''' <summary>The ID that commands are redirected by.</summary>
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
    ''' <summary>The name that its lines start with.</summary>
    Public ReadOnly Property Name() As String Implements IApplication.Name
    ''' <summary>No counters: Nothing.</summary>
    Public ReadOnly Property Stats() As IStatBag Implements IApplication.Stats

    ''' <summary>Prints the command and its dialog; a dialog 1001 or 1002 waits for the user's answer.</summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try
            Dim sData As String = GeneralConvert.Bytes2String(oCommand.Data)
            Dim bDialog As Boolean = sData.StartsWith("<Dialog")
            Console.WriteLine(Name & " got command " & oCommand.Command & If(bDialog, "", " " & sData))
            If bDialog Then
                Dim oDialog As XElement = XElement.Parse(sData)
                Console.WriteLine(oDialog.<Text>.Value)
                For Each oItem As XElement In oDialog.<Item>
                    Console.WriteLine("  " & oItem.@Id & ": " & oItem.Value)
                Next
            End If
            If oCommand.Command <> 1001 AndAlso oCommand.Command <> 1002 Then Return MTMSResponse.Status_OK

            Console.WriteLine(Name & " answer, <id> [<input>]:")
            Dim arrAnswer As String() = (Console.ReadLine() & "").Trim().Split(" "c, 2)
            Dim oReply As XElement = <Reply SelectionId=<%= arrAnswer(0) %> Input=<%= If(arrAnswer.Length > 1, arrAnswer(1), "") %>/>
            Return New MTMSResponse(MTMSStatus.Status_OK, GeneralConvert.String2Bytes(oReply.ToString()))
        Catch
            Return MTMSResponse.Status_FAILED
        End Try
    End Function
End Class
