Imports Velvero.MTMSTools

Namespace Global.Velvero.MTMSClientTools

    ''' <summary>
    ''' The dialogs that an application sends to the server's GUI application as XML text, and the GUI's replies.
    ''' </summary>
    Public NotInheritable Class DialogMessage

        ''' <summary>A dialog that shows sText.</summary>
        Public Shared Function DialogText(ByVal sText As String, ByVal iMTMSID As Integer) As String
            Return <Dialog Type="Text" MTMSID=<%= iMTMSID %>><Text><%= sText %></Text></Dialog>.ToString()
        End Function

        ''' <summary>A dialog that shows sText and lets the user select one of two items.</summary>
        Public Shared Function DialogSelectList_YesNo(ByVal sText As String, ByVal iMTMSID As Integer, ByVal iId1 As Integer, ByVal sText1 As String, ByVal iId2 As Integer, ByVal sText2 As String) As String
            Return <Dialog Type="SelectList" MTMSID=<%= iMTMSID %>><Text><%= sText %></Text>
                       <Item Id=<%= iId1 %>><%= sText1 %></Item><Item Id=<%= iId2 %>><%= sText2 %></Item></Dialog>.ToString()
        End Function

        ''' <summary>A dialog that shows sText, takes an input of at most iMaxLength characters, and lets the user select one of two items.</summary>
        Public Shared Function DialogInput_YesNo(ByVal sText As String, ByVal iMaxLength As Integer, ByVal iMTMSID As Integer, ByVal iId1 As Integer, ByVal sText1 As String, ByVal iId2 As Integer, ByVal sText2 As String) As String
            Return <Dialog Type="Input" MaxLength=<%= iMaxLength %> MTMSID=<%= iMTMSID %>><Text><%= sText %></Text>
                       <Item Id=<%= iId1 %>><%= sText1 %></Item><Item Id=<%= iId2 %>><%= sText2 %></Item></Dialog>.ToString()
        End Function

        ''' <summary>The SelectionId of the GUI's reply; 0 when the reply can't be read.</summary>
        Public Shared Function ReadSelectionId(ByVal bData As Byte()) As Integer
            Return ReadInput(bData, "")
        End Function

        ''' <summary>The SelectionId of the GUI's reply, and its Input in sInput; 0 when the reply can't be read.</summary>
        Public Shared Function ReadInput(ByVal bData As Byte(), ByRef sInput As String) As Integer
            Try
                Dim oReply As XElement = XElement.Parse(GeneralConvert.Bytes2String(bData))
                sInput = oReply.@Input
                Return CInt(oReply.@SelectionId)
            Catch
                Return 0
            End Try
        End Function
    End Class

End Namespace
