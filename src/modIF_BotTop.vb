''' <summary>
''' Routes a command string to the bot interface whose selection flag is set and returns its reply,
''' or an empty string when simulating or when no interface is selected.
''' </summary>
Module modIF_BotTop
    '*************************************************************************************************************
    '*  This FUNCTION sends a command to the selected bot interface and returns the response
    Public Function ftnSendCommand(ByRef strCommand As String) As String

        Dim strResponse As String

        strResponse = ""

        If boolSimulatedMovement = False Then
            ' Flags are checked in order, so ER1 wins if ER1 and Hero are both set.
            If boolER1Selected Then
                strResponse = ftnER1_Command(strCommand)
            ElseIf boolGBotSelected Then
                strResponse = ftnGBot_Command(strCommand)
            ElseIf boolHeroSelected Then
                strResponse = ftnHeroCommand(strCommand)
            ElseIf boolVectorSelected Then
                strResponse = ftnVectorCommand(strCommand)
            End If

        End If

        ' In simulated mode, subWait_ms(1000) runs before the empty response is returned.
        If boolSimulatedMovement Then subWait_ms(1000)

        Return strResponse

    End Function


End Module
