Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports System.Xml
Namespace TorreRio
Module modFaceRecognition

    '-------------------------------------------------------------------------------------------------------------------------
    ' 1.	Get image.
    ' 2.	Convert image to Grayscale.
    ' 3.	Do resize.
    ' 4.	Do equalize. (maybe)
    ' 4.5	Aquire face data to nomialize photos. They will be resized to the smallest face size.
    ' 5.	Detect faces.
    ' 6.    Save each face as a seperate JPG file. Put them in directory TrainedFaces.
    ' 7.	Detect faces.
    ' 8.	Resize face image
    ' 9.	Compare them with saved faces in TrainedFaces directory.
    '-------------------------------------------------------------------------------------------------------------------------


    '-------------------------------------------------------------------------------------------------
    'Created: robot motion control system
    'File: modFaceRecognition.vb
    'Contains the module for processing face recognition.
    '------------------------------------------------------------------------------------------------

    Private Image_Encoder_JPG As System.Drawing.Imaging.ImageCodecInfo '--- (Jpg Image Encoder (This Filters Out Bmp, Gif, etc))

    Dim tfrFacesRecognized(10) As typeFaceClassifier

    '  Recognize a face------------------------------------------------------------------------------------
    Public Function ftnFaceRecognitionLoad() As Boolean
        ' On an exception the function returns False.
        Try

            ' This is built before ftnLoadTrainingData runs, so it takes the intContTrain left by
            ' an earlier load, which is zero on the first call.
            termCrit = New MCvTermCriteria(intContTrain, 0.001)
            ' Load Pre trained faces and labels from disk
            boolTrained = ftnLoadTrainingData()
            Return boolTrained
        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in ftnFaceRecognitionLoad :  " & ex.ToString)
        End Try


    End Function

    Public Function ftnClassifierRecognize(ByVal Input_image As Image(Of Gray, Byte)) As String
        Try
            If boolTrained Then
                Dim Eigen_Recog As String
                ' Returns the label of the nearest training image. It returns an empty string when
                ' the eigen distance is over the 5000 threshold set when the recognizer was built.
                Eigen_Recog = eigenFaceRecognizer.Recognize(Input_image)
                Return Eigen_Recog
            Else
                ' An empty string means no name. Callers treat it as an empty slot.
                Return ""
            End If

        Catch ex As Exception
            Dim strMessage = " EXCEPTION in ftnClassifierRecognize :  " & ex.ToString
            ftnClassifierRecognize = ""
            ' get the error message, if any...
            frmDebug.subWriteLogs(strMessage)

        End Try

    End Function


    Public Sub subFaceClassifierDispose()
        eigenFaceRecognizer = Nothing
        ingTrainingList = Nothing
        strNamesList = Nothing
        ' Forces the dropped training images to be collected now rather than later.
        GC.Collect()
    End Sub
    '-------------------------------------------------------------------------------------------------------------------------
    ' Here the training samples of the class chosen are loaded
    ' 1. for each image in directory one by one are taken from directory "TrainedFaces" 
    ' 2. from the file name, the person's name is extracted. The person's name must be in the file name and 
    ' if images are of the chosen class then the respective label is given ( "Person_number" + label )
    '-------------------------------------------------------------------------------------------------------------------------
    Public Function ftnLoadTrainingData() As Boolean
        Try
            Dim blnLoadFaceData As Boolean = False
            Dim strPersonName As String = ""

            strNamesList.Clear()
            ingTrainingList.Clear()
            ' The labels file is deleted so the loop below rebuilds it from the jpg files alone.
            ' The first ftnSaveTrainingXml call creates the file and later calls append to it.
            If System.IO.File.Exists(Application.StartupPath + "/TrainedFaces/TrainedLabels.xml") Then
                My.Computer.FileSystem.DeleteFile(Application.StartupPath + "/TrainedFaces/TrainedLabels.xml")
            End If
            ' Check if the directory for trained faces exists, if not, create it
            If Not IO.Directory.Exists(Application.StartupPath + "/TrainedFaces/") Then
                IO.Directory.CreateDirectory(Application.StartupPath + "/TrainedFaces/")
            End If
            ' Find the training images in the directory
            Dim intFileLen As Integer
            ' Dir keeps its search state between calls, so no other Dir call with a pattern may
            ' run inside this loop.
            Dim strFiles As String = Dir(Application.StartupPath & "\TrainedFaces\*.jpg")
            Do While Len(strFiles) > 0
                ' Every jpg in the folder becomes a training image, so all of them must be the
                ' 100x100 grayscale size that the save paths write.
                ingTrainingList.Add(New Image(Of Gray, Byte)(Application.StartupPath & "\TrainedFaces\" & strFiles))
                ' get the person name from the name of the file sent to this function
                strPersonName = Replace(strFiles, ".jpg", "")
                ' get first occurence of _
                intFileLen = InStr(strPersonName, "_")
                ' get the name in the middle of the file name between _ and _
                strPersonName = Mid(strPersonName, intFileLen + 1)
                ' get the name up first occurence of _
                intFileLen = InStr(strPersonName, "_")
                ' Example: "face_Bob_12345.jpg" gives "Bob". A file name with no underscore gives
                ' an empty name, because Max stops Left from getting a negative length.
                strPersonName = Left(strPersonName, System.Math.Max(intFileLen - 1, 0))
                ' Add person's name to the list of names
                strNamesList.Add(strPersonName)
                ' add Face data to the Trained Labels list 
                ftnSaveTrainingXml(strFiles, strPersonName)

                ' Label count increment
                intNumLabels = intNumLabels + 1

                ' go find next file
                strFiles = Dir()
            Loop ' file length greater than 0 

            intContTrain = intNumLabels

            blnLoadFaceData = intNumLabels >= 10
            ' Eigen face recognizer
            If ingTrainingList.ToArray.Length() <> 0 Then
                '-------------------------------------------------------------------------------------------------------------------------
                ' the labels and pictures in the array are used to create the classifier 
                '  ingTrainingList.ToArray(), strNamesList.ToArray()
                '-------------------------------------------------------------------------------------------------------------------------
                eigenFaceRecognizer = New EigenObjectRecognizer(
                    ingTrainingList.ToArray(), strNamesList.ToArray(), 5000, termCrit)
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in ftnLoadTrainingData :  " & ex.ToString)
            Return False
        End Try
    End Function

    Private termCrit As MCvTermCriteria

    Private eigenFaceRecognizer As EigenObjectRecognizer

    Private intContTrain, intNumLabels As Integer

    Private Face As HaarCascade = New HaarCascade("haarcascade_frontalface_alt2.xml")


    '--- (Jpg Image Encoder (This Filters Out Bmp, Gif, etc))

    Private ENC_Parameters As New System.Drawing.Imaging.EncoderParameters(1)
    Private ENC As New System.Drawing.Imaging.EncoderParameter(Imaging.Encoder.Quality, 100)
    Dim xmlDocumnt As XmlDocument = New XmlDocument()
    Dim imageResult As Image(Of Gray, Byte)
    Private emcuFont As MCvFont = New MCvFont(FONT.CV_FONT_HERSHEY_COMPLEX, 0.5, 0.5)
    ''' <summary>
    ''' Frames that arrive while this is set are skipped, not queued.
    ''' </summary>
    Private boolFaceRecognitionBusy As Boolean = False
    Private ingTrainingList As New List(Of Image(Of Gray, Byte))() ' the TrainedFaces images array
    Private strNamesList As New List(Of String)() 'the TrainedFaces names array
    Private boolRECORD As Boolean = False
    Private intResultsListPos As Integer = 0
    Private ImagestoWrite As New List(Of Image(Of Gray, Byte))


    ''' <summary>
    ''' ByRef lets the caller get back the resized frame with the boxes and names drawn on it.
    ''' </summary>
    Public Sub subFaceRecognition(ByRef currentFrame As Image(Of Bgr, Byte))
        Try

            If Not boolFaceRecognitionBusy Then
                boolFaceRecognitionBusy = True
                ' do face detection
                currentFrame = currentFrame.Resize(CInt(480 * (currentFrame.Width / currentFrame.Height)), 480, 0)
                ' convert to gray
                Dim grayFrame As Image(Of Gray, Byte) = currentFrame.Convert(Of Gray, Byte)()

                '--Face Detector
                Dim faces As MCvAvgComp() = ftnFindFaces(grayFrame)

                ' The detector returns an array even when no faces are found. With zero faces the
                ' loop does not run, and all slots stay blank.
                If faces IsNot Nothing Then

                    Dim shortFaceIndex As Short = 0
                    ' here we need to priority sort the faces to find closest face
                    Dim faceclassifiers(10) As typeFaceClassifier
                    For Each f As MCvAvgComp In faces

                        '*****1. Aquire Face *****************************************************

                        'resizing face for current taining
                        Dim result As Image(Of Gray, Byte) = currentFrame.Copy(f.rect).Convert(Of Gray, Byte)()
                        ' Faces are scaled to 100x100 with interpolation 2 (cubic) and then
                        ' equalized. The training files go through the same steps, so live faces
                        ' match them.
                        imageResult = result.Resize(100, 100, 2)
                        imageResult._EqualizeHist()


                        '*****2. Draw Phase   *********************************************
                        currentFrame.Draw(f.rect, New Bgr(Color.Red), 2)


                        '*****3. Record Phase   *********************************************
                        If boolRECORD Then
                            ' subRecordFaces saves the face just put in imageResult and then
                            ' clears boolRECORD, so each request saves only one face.
                            subRecordFaces(faces)
                        End If


                        faceclassifiers(shortFaceIndex).X = CInt(f.rect.X + (f.rect.Width / 2))
                        faceclassifiers(shortFaceIndex).Y = CInt(f.rect.Y + (f.rect.Height / 2))
                        ' Height plus width is kept as a rough measure of how near the face is.
                        faceclassifiers(shortFaceIndex).intSize = (f.rect.Height + f.rect.Width)

                        '*****4. Recognize Phase   *********************************************
                        If boolTrained Then
                            faceclassifiers(shortFaceIndex).strFaceName = ftnClassifierRecognize(imageResult)
                            currentFrame.Draw(faceclassifiers(shortFaceIndex).strFaceName, emcuFont, New Drawing.Point(f.rect.X - 2, f.rect.Y - 2), New Bgr(Color.LightGreen))
                        Else
                            ' This name is not empty, so subWhoAmI still reports an unrecognised
                            ' face.
                            faceclassifiers(shortFaceIndex).strFaceName = "unidentified"
                        End If


                        shortFaceIndex = shortFaceIndex + 1
                        shortFaceIndex = CShort(System.Math.Min(shortFaceIndex, 9))
                    Next
                    ' The whole array is swapped in as one reference, so readers never see a set
                    ' from this frame that is only partly filled.
                    tfrFacesRecognized = faceclassifiers
                Else

                    tfrFacesRecognized.Initialize()
                End If
                boolFaceRecognitionBusy = False
            End If
        Catch ex As Exception
            ' Reset here so that one failed frame does not block every later frame.
            boolFaceRecognitionBusy = False
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in subFaceRecognition :  " & ex.ToString)
        End Try
    End Sub
    Public Function ftnFindFaces(ByRef grayframe As Image(Of Gray, Byte)) As MCvAvgComp()
        ' Scale step 1.3, at least 4 overlapping hits, Canny pruning and a 20x20 minimum window.
        ' The (0) takes the results for the single gray channel.
        Dim detectedFaces As MCvAvgComp() = grayframe.DetectHaarCascade(
                       Face, 1.3, 4,
                       HAAR_DETECTION_TYPE.DO_CANNY_PRUNING,
                       New Size(20, 20))(0)
        ftnFindFaces = detectedFaces
    End Function

    Private resultImages As New List(Of Image(Of Gray, Byte))

    Public Sub subRecordFaces(ByRef faces As MCvAvgComp())
        Try
            If boolRECORD And faces.Length > 0 Then ' Save in the buffer list until number of faces specified on screen is reached
                resultImages.Add(imageResult)
                subSpeak("play phrase click")
                ftnSaveTrainingData(imageResult.ToBitmap)
                subWait_ms(500) ' wait until picture is written so that OpenCV doesn't collide with GDI+
                ' Clearing the flag tells the wait loop in subTrainWebcam that a face was taken.
                boolRECORD = False
            End If

        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in subRecordFaces :  " & ex.ToString)
        End Try

    End Sub

    Public Sub subWhoAmI()
        Try
            If Not boolEnableFaceRecognition Then
                Exit Sub
            End If
            If tfrFacesRecognized(0).strFaceName = "" Then
                subSpeak(" I see no one")
            Else
                Dim shortFaceIndex As Short = 0
                ' Names are read up to the first blank slot. An empty name from the recognizer
                ' therefore hides every face after it, and a blank slot 0 is reported as nobody.
                Do Until tfrFacesRecognized(shortFaceIndex).strFaceName = "" Or boolShutDown
                    subSpeak(" I see " & tfrFacesRecognized(shortFaceIndex).strFaceName)
                    shortFaceIndex = shortFaceIndex + 1
                Loop
            End If
        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in subWhoAmI :  " & ex.ToString)
        End Try
    End Sub
    Public Function ftnSaveTrainingData(face_data As System.Drawing.Image) As Boolean
        Try
            ' create random name of face
            If strPersonName <> "" Then

                Dim rndm As New Random()
                Dim blnFileNameGood As Boolean = True
                Dim strFileName As String = "face_" & strPersonName & "_" & rndm.Next.ToString & ".jpg"
                ' Check if the directory for trained faces exists, if not, create it
                If Not System.IO.Directory.Exists(Application.StartupPath & "/TrainedFaces/") Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "/TrainedFaces/")
                End If
                ' blnFileNameGood stays True while the candidate name already exists on disk. A
                ' new random suffix is drawn until the name is unused.
                Do While blnFileNameGood And Not boolShutDown
                    If Not IO.File.Exists(Application.StartupPath & "/TrainedFaces/" & strFileName) Then
                        blnFileNameGood = False
                    Else
                        strFileName = "face_" & strPersonName & "_" & rndm.Next.ToString & ".jpg"
                        frmDebug.subWriteLogs(" ftnSaveTrainingData :  " & strFileName)
                        subWait_ms(500)  ' give time to OpenCV to finish the training so they don't collide
                    End If
                Loop
                face_data.Save(System.Convert.ToString(Application.StartupPath & "/TrainedFaces/") & strFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
                frmDebug.subWriteLogs(" ftnSaveTrainingData :  END ")
                ' The jpg has already been written, so a False result here means only that the XML
                ' entry failed.
                ftnSaveTrainingData = ftnSaveTrainingXml(strFileName, strPersonName)

            Else
                subSpeak("tell me the name first")
                ftnSaveTrainingData = False
            End If
        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in ftnSaveTrainingData :  " & ex.ToString)
            ftnSaveTrainingData = False
        End Try
    End Function

    Public Function ftnSaveTrainingXml(strFileName As String, strPersonName As String) As Boolean
        Try
            If IO.File.Exists(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml") Then
                Dim blnLoadLabelsCheck As Boolean = True
                ' Retries every 10 ms until the file loads or shutdown begins; content that is not
                ' valid XML is not retried. If shutdown stops it first, the document is empty, the
                ' root is Nothing and the append throws, so False is returned.
                Do While blnLoadLabelsCheck And Not boolShutDown
                    Try

                        xmlDocumnt.Load(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
                        blnLoadLabelsCheck = False
                    Catch exXml As XmlException
                        Throw
                    Catch ex As Exception
                        xmlDocumnt = Nothing
                        ' A fresh document makes sure a failed load leaves no partial nodes
                        ' behind.
                        xmlDocumnt = New XmlDocument()
                        Threading.Thread.Sleep(10)
                    End Try

                Loop
                Dim xmlRoot As XmlElement = xmlDocumnt.DocumentElement
                'Append New Node
                Dim xmlNewFaceNode As XmlElement = xmlDocumnt.CreateElement("FACE")
                Dim xmlNewNamedNode As XmlElement = xmlDocumnt.CreateElement("NAME")
                Dim xmlNewFileNode As XmlElement = xmlDocumnt.CreateElement("FILE")
                xmlNewNamedNode.InnerText = strPersonName
                xmlNewFileNode.InnerText = strFileName
                xmlNewFaceNode.AppendChild(xmlNewNamedNode)
                xmlNewFaceNode.AppendChild(xmlNewFileNode)
                xmlRoot.AppendChild(xmlNewFaceNode)
                'Save Back To The Document
                xmlDocumnt.Save(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
            Else
                ' Raw Data method: Create Scripted XML file. 
                Using fws As IO.FileStream = IO.File.OpenWrite(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
                Using XmlWT As XmlWriter = XmlWriter.Create(fws)
                    XmlWT.WriteStartDocument()
                    XmlWT.WriteStartElement("Faces_For_Training")
                    XmlWT.WriteStartElement("FACE")
                    XmlWT.WriteElementString("NAME", strPersonName)
                    XmlWT.WriteElementString("FILE", strFileName)
                    XmlWT.WriteEndElement()
                    XmlWT.WriteEndElement()
                    XmlWT.WriteEndDocument()
                    XmlWT.Close()
                    fws.Close()
                End Using
                End Using
            End If
            Return True
        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in ftnSaveTrainingXml :  " & ex.ToString)
            Return False
        End Try

    End Function


    Public Sub subTrainWebcam(ByVal intNumOfFacesToAquire As Integer)
        Try
            resultImages.Clear()
            boolRECORD = True
            ' A single 30 second deadline covers the whole request, not each face. The waits also
            ' end on shutdown, localization or driving.
            Dim datTimeout As Date = Now.AddMilliseconds(30000)
            Do While intNumOfFacesToAquire > 0 And Now < datTimeout And boolRECORD And Not boolShutDown And Not boolLocalizationInProgress And Not boolDrivingToDestination
                ' wait for faces to be centered and recorded by picture left center and right into resultImages
                Do While Now < datTimeout And boolRECORD And Not boolShutDown And Not boolLocalizationInProgress And Not boolDrivingToDestination

                    subWait_ms(50)

                Loop

                ' Only subRecordFaces clears boolRECORD, and it does so after saving, so the count
                ' drops only when a face was actually stored.
                If Not boolRECORD Then
                    intNumOfFacesToAquire = intNumOfFacesToAquire - 1
                End If

                boolRECORD = intNumOfFacesToAquire > 0 And Now < datTimeout
            Loop
            ' Cleared so that later frames stop recording when the wait ends for any other reason.
            boolRECORD = False
            frmDebug.subWriteLogs(" subTrainWebcam :  END " & (Now >= datTimeout) & " " & boolRECORD & "  " & intNumOfFacesToAquire)


        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in subTrainWebcam :  " & ex.ToString)
        End Try
    End Sub


    Public Sub subTrainPhoto()
        Try
            Dim Face As HaarCascade = New HaarCascade("haarcascade_frontalface_alt2.xml")
            frmTorreRioTop.OpenFD.Title = "Select a Photo"
            frmTorreRioTop.OpenFD.Filter = "(Image Files)|*.jpg;*.png;*.bmp;*.gif;*.ico|Jpg, | *.jpg|Png, | *.png|Bmp, | *.bmp|Gif, | *.gif|Ico | *.ico"
            If (frmTorreRioTop.OpenFD.ShowDialog() <> Windows.Forms.DialogResult.Cancel) Then
                frmDebug.subWriteLogs("file " & frmTorreRioTop.OpenFD.FileName)

                '----------------------------------------------
                Dim Picture_Display_Src As Image(Of Bgr, Byte) = New Image(Of Bgr, Byte)(frmTorreRioTop.OpenFD.FileName)
                Dim Picture_Display_Processed As Image(Of Gray, Byte) = Picture_Display_Src.Convert(Of Gray, Byte)()
                Dim faces As MCvAvgComp() = ftnFindFaces(Picture_Display_Processed)
                If faces IsNot Nothing Then
                    ' here we need to priority sort the faces to find closest face
                    Dim faceclassifiers(10) As typeFaceClassifier
                    For Each f As MCvAvgComp In faces
                        'resizing face for current taining
                        Dim result As Image(Of Gray, Byte) = Picture_Display_Src.Copy(f.rect).Convert(Of Gray, Byte)()
                        Dim Pic_Result_Resize As Image(Of Gray, Byte) = result.Resize(100, 100, 2)
                        Pic_Result_Resize._EqualizeHist()
                        ftnSaveTrainingData(Pic_Result_Resize.ToBitmap)

                    Next
                End If
                '------------------------------------------


            End If
            '----------------------------------------------
        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in subTrainPhoto :  " & ex.ToString)
        End Try

    End Sub

    Public Sub subLookAtMe()
        Try
            Dim boolFaceRecognitionState As Boolean = boolEnableFaceRecognition
            If Not boolEnableFaceRecognition Or Not boolEnableVideo Then
                boolEnableVideo = True
                frmVideo.subVideoStart()
                ' These waits give the video and recognition loop time to fill tfrFacesRecognized
                ' before slot 0 is read.
                subWait_ms(1000)
                boolEnableFaceRecognition = True
                If Not boolTrained Then
                    boolTrained = ftnFaceRecognitionLoad()
                End If
                subWait_ms(1500)
            End If

            ' Slot 0 is the first detected face, and the faces are not sorted by size.
            Dim ticFaceDiffCenterCoordinates As typeFaceClassifier = tfrFacesRecognized(0)
            ' Verify the face is recognizable by name
            boolStop = False

            If ticFaceDiffCenterCoordinates.strFaceName <> "" Then
                ' Bot says "Ok"
                subSpeak("play phrase 'OK")
                ' Make sure the error in Y center is greater than the error threshold
                ' If it is not, then do not move, don't move or tilt
                Dim sngOrientationChange As Single
                Dim sngArmChange As Single
                Dim sngCenterDiff As Single
                ' This is the vertical offset of the face from the image centre, converted to
                ' camera pixels and then to FOV units. Example: a 640x480 camera, FOV 60 and Y =
                ' 120 give -(120 - 240) * 60 / 640 = 11.25, so a positive value means the face is
                ' above centre.
                sngCenterDiff = -(ticFaceDiffCenterCoordinates.Y * ticCameraResolution.Y / 480 - ticCameraResolution.Y / 2) * sngCameraFOV / ticCameraResolution.X
                'If the arm is enabled and the Y differential is high enough, move the arm and check
                If frmArm.boolEnableArm And Math.Abs(sngCenterDiff) > 5 Then
                    ' Get the center error in ticFaceDiffCenterCoordinates.Y to decide if arm moves a little or not 
                    ' Now move the arm
                    frmArm.taaNewArmAngles = frmArm.taaArmAngles
                    ' The shoulder takes half of the vertical correction and the elbow takes all
                    ' of it.
                    frmArm.taaNewArmAngles.sngShoulder = frmArm.ftnJointAngleVerify(frmArm.taaArmAngles.sngShoulder + sngCenterDiff / 2)
                    frmArm.taaNewArmAngles.sngElbow += sngCenterDiff ' If we move forward, the face is going down and away from center, so adjust the arm up
                    ' Only move the arm to the new position, do not time the stab 
                    frmArm.boolMoveToNewAnglesAPI = True
                End If
                ' Make sure the error in X center is greater than the error threshold
                ' If is is note, do no more the bot
                sngOrientationChange = (ticCameraResolution.X / 2 - ticFaceDiffCenterCoordinates.X * ticCameraResolution.Y / 480) * sngCameraFOV / ticCameraResolution.X
                ' Turns smaller than 5 units are ignored so the bot does not react to small
                ' offsets.
                If Math.Abs(sngOrientationChange) > 5 Then

                    'Now start spinning in the right direction until Orientation gets to 0
                    Dim tbpTargetPose As typeBotPose = tbpBotPose
                    tbpTargetPose.Orientation = ftnConvertTo360(tbpTargetPose.Orientation + sngOrientationChange)
                    tbpBotPose = ftnBotTurn(tbpBotPose, False, tbpTargetPose)

                End If
            Else
                ' Bot says "I don't see anyone"
                subSpeak("play phraseA  'I dont see anyone'")
            End If
            ' Only the recognition flag is restored, and video stays enabled.
            boolEnableFaceRecognition = boolFaceRecognitionState
        Catch ex As Exception
            ' get the error message, if any...
            frmDebug.subWriteLogs(" EXCEPTION in subLookAtMe :  " & ex.ToString)
        End Try
    End Sub

End Module
End Namespace
