''' <summary>
''' Gathers object-recognition lines from an external recognizer into a shared queue and hands them
''' out one at a time. subStartImageRecognition sends setup commands, empties the queue, seeds it
''' with an empty entry and sets the shared flag that lets subGetMoreRecognizedImages poll every 200
''' ms and enqueue valid lines. subEndImageRecognition clears that flag and the queue.
''' ftnGetNextObject consumes entries, discarding any without "object", so nothing arrives until
''' start has set the flag.
''' </summary>
Module modImageRecognition

    ''' <summary>
    ''' Synchronized so the polling loop and the consumer can share it; 24 is only the initial
    ''' capacity, and the queue grows past it.
    ''' </summary>
    Public RecognizedImagesQueue As Queue = Queue.Synchronized(New Queue(24))
 
    Sub subStartImageRecognition()

        Try

            If boolEnableRcc And Not boolShutDown Then
                frmDebug.subWriteLogs(" subStartImageRecognition :  START ")

                If boolEnableRcc Then ftnRcc_Communicate("sense objects ", "OK", 500)
                If boolEnableRcc Then ftnRcc_Communicate("clear", "OK", 1000)
                RecognizedImagesQueue.Clear()
                If RecognizedImagesQueue.Count <> 0 Then RecognizedImagesQueue.Dequeue()

                If boolEnableRcc Then ftnRcc_Communicate("events", "OK", 1000)

                ' This empty seed entry lacks "object", so ftnGetNextObject discards it.
                RecognizedImagesQueue.Enqueue("")

                classAddImageToQueue.boolGetMoreRecognizedImages = True

            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in subStartImageRecognition :  " & ex.ToString())
        End Try

    End Sub
    Sub subEndImageRecognition()

        Try

            If boolEnableRcc And booRccConnected Then

                classAddImageToQueue.boolGetMoreRecognizedImages = False
                If boolEnableRcc Then ftnRcc_Communicate("clear", "OK", 1000)
                classAddImageToQueue.boolGetMoreRecognizedImages = False
                RecognizedImagesQueue.Clear()


            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in subEndImageRecognition :  " & ex.ToString())
        End Try

    End Sub

    Function ftnGetNextObject() As String

        Dim strNextObject As String = ""
        Try

            ' Entries without "object" are dequeued and dropped until one matches; with ["",
            ' "object cup ..."] the empty entry goes first and the object line is returned.
            Do While RecognizedImagesQueue.Count > 0 And Not InStr(strNextObject, "object") <> 0 And Not boolStop And Not boolShutDown
                strNextObject = Convert.ToString(RecognizedImagesQueue.Dequeue)
            Loop

            ' If the queue ran out or a stop flag ended the loop, the last non-object entry
            ' dequeued is replaced by "".
            If InStr(strNextObject, "object") = 0 Then strNextObject = ""

        Catch ex As Exception
            frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in ftnGetNextObject :  " & ex.ToString())
        End Try
        Return strNextObject
    End Function
    Public Class classAddImageToQueue
        Public Shared boolGetMoreRecognizedImages As Boolean = False
        ''' <summary>
        ''' Runs until shutdown; while the flag is False it only sleeps, so ending recognition
        ''' pauses polling rather than leaving the loop.
        ''' </summary>
        Public Sub subGetMoreRecognizedImages()

            Try
                Do While Not boolShutDown

                    If boolGetMoreRecognizedImages Then
                        If boolEnableRcc Then subGetMoreRecognitions()
                    End If

                    Threading.Thread.Sleep(200)
                Loop
            Catch ex As Exception
                frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in subGetMoreRecognizedImages :  " & ex.ToString())
            End Try
        End Sub
        Sub subGetMoreRecognitions()

            Try

                Dim I As Integer = 0
                Dim J As Integer = 0
                ' LF is removed and the text split on CR, so CRLF-separated lines become separate
                ' entries.
                Dim Str() As String = (ftnGetTextFromRecognizer() + " EndOfText").Replace(vbLf, "").Split(vbCr)

                Do While I <= UBound(Str) And Not boolShutDown

                    If InStr(Str(I), "object") Then
                        Dim intStart As Integer = Str(I).IndexOf("object")
                        ' "beep object cup 1 2 3 4 5" becomes "object cup 1 2 3 4 5".
                        Str(I) = Str(I).Substring(intStart, Str(I).Length - intStart)  ' trim off any sounds

                        Dim strArray() As String = Str(I).Split(" ")
                        ' Needs at least seven space-separated tokens, so "object cup 1 2 3 4" is
                        ' dropped.
                        If UBound(strArray) >= 6 Then  ' probably enough info for valid object recognition
                            RecognizedImagesQueue.Enqueue(Str(I))
                            J += 1

                        End If
                    End If
                    I += 1
                Loop

            Catch ex As Exception
                frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in subGetMoreRecognitions :  " & ex.ToString())
            End Try

        End Sub

        Private Function ftnGetTextFromRecognizer() As String
            Dim strDialog As String = ""

            Try
                If boolEnableRcc Then
                    ' On an exception the log gets the error and "" is returned, leaving only "
                    ' EndOfText" to split.
                    strDialog &= ftnGetTextRcc(1000)
                End If
            Catch ex As Exception
                frmDebug.subWriteLogs(ftnElapsedTimeS & " EXCEPTION in ftnGetTextFromRecognizer :  " & ex.ToString())
            End Try

            Return strDialog
        End Function


    End Class
End Module
