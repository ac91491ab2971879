' Collects recognition results from several optional sources into one shared queue of text lines
' that start with "object", and lets callers take them one at a time. subStartImageRecognition
' resets the recognizer and the queue, then turns polling on. The classAddImageToQueue loop then
' polls every 200 ms, turning recognizer text and fiducial data into queue entries. Polling
' continues until subEndImageRecognition turns it off and empties the queue. ftnGetNextObject
' consumes entries and discards any that are not object lines.
Option Explicit On

Namespace TorreRio
Module modImageRecognition
    ''' <summary>
    ''' Synchronized wrapper so the polling loop can enqueue while callers dequeue; 24 is only the
    ''' starting capacity.
    ''' </summary>
    Public RecognizedImagesQueue As Collections.Queue = Collections.Queue.Synchronized(New Collections.Queue(24))

    '==========================================================
    '======= Visual Recognition (image recognition) ===========
    '==========================================================

    Public Sub subStartImageRecognition()
        If ftnVisualRecognizerEnabled() Then
            ftnSendToRecognizer("clear")
            RecognizedImagesQueue.Clear()
            ' If the polling thread added an entry between Clear and this check, that entry is
            ' removed here.
            If RecognizedImagesQueue.Count Then RecognizedImagesQueue.Dequeue()
            ftnSendToRecognizer("events")
            ' The empty placeholder holds no "object", so ftnGetNextObject skips it.
            RecognizedImagesQueue.Enqueue("")
            classAddImageToQueue.boolGetMoreRecognizedImages = True
        End If
    End Sub

    Public Sub subEndImageRecognition()
        If ftnVisualRecognizerEnabled() Then
            classAddImageToQueue.boolGetMoreRecognizedImages = False

            ' Each enabled recognizer is told to clear, waiting up to 1000 ms for "OK".
            If boolEnableLocalRCC Then ftnLRCC_Communicate("clear", "OK", 1000)

            If boolEnableBotRCC Then
                ftnER1_Communicate("clear", "OK", 1000)
            End If
            classAddImageToQueue.boolGetMoreRecognizedImages = False

            If boolVerboseLogFile Then frmDebug.subWriteLogs(Color.Purple, "////// End Image Recognition //////")
            ' The queue is emptied last, so entries added before polling stopped are discarded.
            RecognizedImagesQueue.Clear()
        End If
    End Sub

    Public Function ftnGetNextObject() As String
        Dim strRecognizedObject As String = ""
        Try
            ' Dequeues until it reaches an entry containing "object", dropping the others; it
            ' returns "" when the queue runs out first or stop or shutdown is raised.
            Do While RecognizedImagesQueue.Count > 0 And InStr(strRecognizedObject, "object") = 0 And Not boolStop And Not boolShutDown
                strRecognizedObject = Convert.ToString(RecognizedImagesQueue.Dequeue())
            Loop
            If InStr(strRecognizedObject, "object") = 0 Then strRecognizedObject = ""
        Catch ex As Exception
            frmDebug.subWriteLogs(Color.Green, " EXCEPTION in ftnGetNextObject")
        End Try
        Return strRecognizedObject
    End Function
    '=========================================================
    '      Send Text to Recognizer (LocalRCC or BotRCC)
    '=========================================================

    Public Function ftnSendToRecognizer(ByVal strTextToSend As String) As String
        Dim strResponse As String = ""

        ' The local RCC reply comes first and the bot RCC reply is appended, so with both enabled
        ' the result holds both.
        If boolEnableLocalRCC Then strResponse = ftnLRCC_Communicate(strTextToSend, "OK", 1000)

        If boolEnableBotRCC Then strResponse &= ftnER1_Communicate(strTextToSend, "OK", 1000)

        Return strResponse
    End Function

    Public Class classAddImageToQueue
        Public Shared boolGetMoreRecognizedImages As Boolean = False

        Public Sub subGetMoreRecognizedImages()
            Try
                ' One exception anywhere ends this loop for good, since the Try sits outside it.
                Do While Not boolShutDown
                    If boolGetMoreRecognizedImages Then
                        If boolEnableLocalRR Then subGetMoreFiducialRecognitions()
                        If ftnVisualRecognizerEnabled() Then subGetMoreRecognitions()
                    End If
                    Threading.Thread.Sleep(200)
                Loop
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subGetMoreRecognizedImages")
            End Try
        End Sub

        Public Sub subGetMoreRecognitions()
            Try
                Dim intCount1 As Integer = 0, intCount2 As Integer = 0, strImageArray() As String = Nothing, strItems() As String = Nothing, strImageRecognized As String = ""
                ' Appending " EndOfText" keeps the text non-empty. Line feeds are removed and
                ' carriage returns split the lines, so both CR LF and bare CR endings work.
                strImageRecognized = ftnGetTextFromRecognizer() & " EndOfText"
                strImageRecognized = strImageRecognized.Replace(Chr(10), "") 'line feed 

                'anything of significance?
                strImageArray = strImageRecognized.Split(Chr(13)) 'carriage return 
                Do While intCount1 <= UBound(strImageArray) And Not boolShutDown
                    If InStr(strImageArray(intCount1), "object") Then
                        'need to trim data before "object from GotAGlyph"
                        Dim intIndex As Integer = strImageArray(intCount1).IndexOf("object")
                        strImageArray(intCount1) = strImageArray(intCount1).Substring(intIndex, strImageArray(intCount1).Length - intIndex)
                        'Parse the image information returned from GotAGlyph
                        strItems = strImageArray(intCount1).Split(" ")
                        ' Only lines with at least seven space-separated tokens are queued; for
                        ' example, object "A" 70 100 320 200 150 has exactly seven.
                        If UBound(strItems) >= 6 Then
                            RecognizedImagesQueue.Enqueue(strImageArray(intCount1))
                            intCount2 += 1
                        End If
                    End If
                    intCount1 += 1
                Loop
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subGetMoreRecognitions")
            End Try
        End Sub

        Public Sub subGetMoreFiducialRecognitions()
            Try
                Dim typeFiducial(64) As typeImageRecognized, strImageRecognized As String = "", intCount1 As Integer = 0
                ' An empty first name ends the loop at once if nothing is written into slot 0.
                typeFiducial(0).Name = ""

                GetFiducials(typeFiducial)
                ' Stops at the first empty name or after 64 entries.
                Do While typeFiducial(intCount1).Name <> "" And intCount1 < 64 And Not boolShutDown
                    ' Builds the same line shape as the recognizer path: quoted name, fixed 70
                    ' 100, pixel X, fixed 200, range, then Rotation and the Y rotation, giving at
                    ' least seven tokens.
                    strImageRecognized = "object """ & typeFiducial(intCount1).Name & """ 70 100 " & _
                                                    typeFiducial(intCount1).intPixelX & " 200 " & _
                                                    typeFiducial(intCount1).Range & " Rotation " & _
                                                    typeFiducial(intCount1).sngYRotation & vbCrLf
                    RecognizedImagesQueue.Enqueue(strImageRecognized)
                    intCount1 += 1
                Loop
            Catch ex As Exception
                frmDebug.subWriteLogs(Color.Green, " EXCEPTION in subGetMoreFiducialRecognitions")
            End Try
        End Sub

        Private Function ftnGetTextFromRecognizer() As String
            Dim strTextReceived As String = ""
            ' Text from every enabled source is concatenated; GotAGlyph is read until ">" arrives,
            ' and the bot RCC is read only while the bot is not moving.
            If boolEnableGotAGlyph Then
                strTextReceived = ftnGotAGlyph_Communicate("glyph", ">", 1000)
            End If

            If boolEnableLocalRCC Then
                strTextReceived &= ftnGetTextLRCC(1000)
            End If
            If boolEnableBotRCC And Not boolBotIsMoving Then strTextReceived &= ftnGetER1Response(1000)
            If boolEnableAVM Then strTextReceived &= ftnGetAVMResponse()

            Return strTextReceived
        End Function

    End Class
End Module
End Namespace
