Public Module modThreadControl
    ' modThreadControl contains functions needed to start and stop threads in DataGraBat.  subStartThreads will start most threads.  Other Threads that are started/stoped by other modules do not need to be listed here.

#Region " Classes in Seperate Threads "
    ''' <summary>
    ''' These module fields hold the instances whose methods run on the threads below, so a later
    ''' call to subStartThreads replaces them.
    ''' </summary>
    Private WithEvents classNewBackground As classBackground
    Private WithEvents classNewRccClient As classRccClient
    Private WithEvents classNewAddImageToQueue As classAddImageToQueue
#End Region

#Region " Start Threads "
    Public Sub subStartThreads()
        ' subStartThreads should be called when the Program is started, or after the program returns from Standy
        ' subStartThreads is used to start (or restart) threads used by the DataGraBat software
        ' most (current exceptions are modRobot) threads listed below should be started, or restarted if comming back from Standby
        ' frmMain_Load.  Call subStartThreads after subInitializeVariables in frmMain_Load.
        '                Call subStartThreads afer frmMain_Shown.
        ' Most threads do not need to be stopped at shut-down and stand-by because they check boolShutDown and/or boolStandby and terminate when True
        '    boolVectorSelected should be set to true by tracking threads that need up to the minute vectors.

        Try
            ' Start Background Monitor
            classNewBackground = New classBackground
            ' IsBackground = True lets the process exit without these threads finishing. None of
            ' them is joined or kept anywhere.
            Dim theadNewBackground As New Threading.Thread(AddressOf classNewBackground.subBackgroundMonitor) With {.IsBackground = True}
            theadNewBackground.Start()

            ' start API #1 Server
            Dim thdAPI1Server As New Threading.Thread(AddressOf classAPI1Server.subMain) With {.IsBackground = True}
            thdAPI1Server.Start()

            ' start API #2 Server
            Dim thdAPI2Server As New Threading.Thread(AddressOf classAPI2Server.subMain) With {.IsBackground = True}
            thdAPI2Server.Start()

            ' start RCC Client Process in a Background Thread
            classNewRccClient = New classRccClient
            Dim threadRccClient As New Threading.Thread(AddressOf classNewRccClient.subMain) With {.IsBackground = True}
            threadRccClient.Start()

            ' subAddImageToQueue Process in a Background Thread
            ' subAddImageToQueue will add face images from the ImageQueue to the Cognitive Services image Data Base or 
            ' will do face recognition when there are Faces in the Queue
            classNewAddImageToQueue = New classAddImageToQueue
            Dim ThreadAddFaceImagesToCognitiveServices As New Threading.Thread(AddressOf classNewAddImageToQueue.subGetMoreRecognizedImages) With {.IsBackground = True}
            ThreadAddFaceImagesToCognitiveServices.Start()

            ' start Scan Vector Processes
            If boolVectorSelected = False Then   ' If Vectors NOT selected then start Thread to pass scan vectors to Monitor - other tracking functions will determine if Monitors actually request scan vector infomation
                Dim threadGetURGScanVectors As New Threading.Thread(AddressOf classGetScanVectors.subGetURGScanVectors) With {.IsBackground = True}
                threadGetURGScanVectors.Start()
                Dim threadGetKinectScanVectors As New Threading.Thread(AddressOf classGetScanVectors.subGetKinectScanVectors) With {.IsBackground = True}
                threadGetKinectScanVectors.Start()
            End If

        Catch exError As Exception
            ' An exception ends the remaining starts. Threads started before the exception keep
            ' running.
            frmDebug.subWriteLogs(ftnElapsedTimeS() & " EXCEPTION in subStartThreads :  " & exError.ToString)
        End Try
    End Sub
#End Region

End Module
