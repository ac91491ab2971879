' A form collects grayscale face images, lets the user step through them one at a time and stores
' chosen ones as JPEG files in a TrainedFaces folder under the application's startup directory.
' Each stored file is also recorded, with the person's name from NAME_PERSON, in TrainedLabels.xml
' in that folder. The next and previous handlers move intResultsListPos through the public
' resultImages list and show the image at that position in picbxFaceTraining. The save buttons
' pass the shown image to ftnSaveTrainingData. Closing the form calls frmVideo.retrain.
Namespace TorreRio
Public Class frmFaceTraining
    ''' <summary>
    ''' The form's own code only reads and clears this list. Its Count is compared with
    ''' intNumFacesToAquire in one place and with a literal 10 in another.
    ''' </summary>
    Public resultImages As New List(Of Emgu.CV.Image(Of Emgu.CV.Structure.Gray, Byte))

    ''' <summary>
    ''' The next and previous handlers keep this index between 0 and Count - 1 by moving it one step
    ''' only when the target index is in range.
    ''' </summary>
    Dim intResultsListPos As Integer = 0
    ''' <summary>
    ''' Only ADD_BTN_Click compares against this value, and both of its branches do the same work.
    ''' </summary>
    Public intNumFacesToAquire As Integer = 10
    ''' <summary>
    ''' This form sets the flag from the record toggle and clears it from the single-image button.
    ''' </summary>
    Public boolRECORD As Boolean = False

    Private ImagestoWrite As New List(Of Emgu.CV.Image(Of Emgu.CV.Structure.Gray, Byte))

    Dim ENC_Parameters As System.Drawing.Imaging.EncoderParameters = New Imaging.EncoderParameters(1)
    Dim ENC As System.Drawing.Imaging.EncoderParameter = New Imaging.EncoderParameter(Drawing.Imaging.Encoder.Quality, 100)
    Dim Image_Encoder_JPG As System.Drawing.Imaging.ImageCodecInfo

    'Declare XML Document
    Dim xmlDocumnt As New System.Xml.XmlDocument()

    '######################### Load Form ###############################################
    Public Sub subFacetrainLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The form is shown only if either global flag is on. Any exception is logged rather
            ' than raised, so loading continues.
            Me.Visible = boolEnableFaceRecognition Or boolEnableVideo
            subInitializeComponent()
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in subFacetrainLoad " & ex.ToString)
        End Try
    End Sub

    Private Sub subInitializeComponent()

    End Sub

    Public Sub subStartTraining_Form()
        Me.Show()
    End Sub

    '############################### Form Close ###########################################
    Private Sub Training_Form_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Every close, whatever its cause, calls retrain. The close is never cancelled here.
        frmVideo.retrain()
    End Sub

    '################################## SAVE TRAINING DATA FUNCTION ########################################
    Public Function ftnSaveTrainingData(ByVal face_data As Image) As Boolean
        ' Returns True only when both the JPEG and its XML entry are written. Any exception is
        ' logged and gives False, which callers turn into a message box. The image may already be
        ' on disk when the XML step fails.
        Try
            Dim random As System.Random = New Random
            Dim boolFileUnique As Boolean = True
            ' Names take the form face_<name>_<non-negative random int>.jpg, for example
            ' face_X_518203.jpg for the name X.
            Dim writefilename As String = "face_" & NAME_PERSON.Text & "_" & random.Next.ToString & ".jpg"

            If Not System.IO.Directory.Exists(Application.StartupPath & "/TrainedFaces/") Then
                System.IO.Directory.CreateDirectory(Application.StartupPath & "/TrainedFaces/")
            End If

            ' The flag means "still searching": new random numbers are drawn until a name not
            ' already in the folder is found.
            While boolFileUnique
                If Not System.IO.File.Exists(Application.StartupPath & "/TrainedFaces/" & writefilename) Then
                    boolFileUnique = False
                Else
                    writefilename = "face_" & NAME_PERSON.Text & "_" & random.Next.ToString & ".jpg"
                End If
            End While

            ' The directory is checked again so that it is recreated if it disappeared after the
            ' first check. Save with ImageFormat.Jpeg uses default encoder settings, not the
            ' quality parameters held in the fields.
            If System.IO.Directory.Exists(Application.StartupPath & "/TrainedFaces/") Then
                face_data.Save(Convert.ToString(Application.StartupPath & "/TrainedFaces/") & writefilename, System.Drawing.Imaging.ImageFormat.Jpeg)
            Else
                System.IO.Directory.CreateDirectory(Application.StartupPath & "/TrainedFaces/")
                face_data.Save(Convert.ToString(Application.StartupPath & "/TrainedFaces/") & writefilename, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If

            'Save the training data in XML
            If System.IO.File.Exists(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml") Then

                Dim isXmlOpen As Boolean = True
                ' Retries every 10 ms with no upper limit while the file cannot be read. Content
                ' that is not valid XML is not retried. Each retried attempt starts a fresh
                ' XmlDocument so a partly loaded one is not reused.
                While isXmlOpen
                    Try
                        ' No resolver is set, so DTDs and external entities referenced by the file
                        ' are not fetched. The shared document field is reloaded from disk on
                        ' every call, which discards whatever it held before.
                        xmlDocumnt.XmlResolver = Nothing
                        xmlDocumnt.Load(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
                        isXmlOpen = False
                    Catch xmlEx As Xml.XmlException
                        ' A malformed file goes straight to the outer handler, which logs it and
                        ' returns False. The JPEG has already been saved by this point.
                        Throw
                    Catch
                        xmlDocumnt = Nothing
                        xmlDocumnt = New Xml.XmlDocument
                        Threading.Thread.Sleep(10)
                    End Try
                End While

                'This section will add the XML data if the document is already existing
                Dim element_parent As Xml.XmlElement = xmlDocumnt.DocumentElement
                ' The new FACE element gets NAME and FILE children and is appended as the last
                ' child of the root. This matches the shape the else branch writes for a new file.
                Dim element_face As Xml.XmlElement = xmlDocumnt.CreateElement("FACE")
                Dim element_face_name As Xml.XmlElement = xmlDocumnt.CreateElement("NAME")
                Dim element_face_file As Xml.XmlElement = xmlDocumnt.CreateElement("FILE")

                element_face_name.InnerText = NAME_PERSON.Text
                element_face_file.InnerText = writefilename
                element_face.AppendChild(element_face_name)
                element_face.AppendChild(element_face_file)
                element_parent.AppendChild(element_face)

                ' The whole document is rewritten, including all earlier entries.
                xmlDocumnt.Save(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")

            Else
                'This section will create a new XML if the document is not existing
                Using fstream As System.IO.FileStream = System.IO.File.OpenWrite(Application.StartupPath & "/TrainedFaces/TrainedLabels.xml")
                ' This branch runs only when the file is absent, so OpenWrite creates it. The
                ' writer is disposed before the stream, which flushes it first. The result is
                ' Faces_For_Training > FACE > NAME, FILE.
                Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(fstream)
                    'Create the starting node of the document
                    writer.WriteStartDocument()
                    'Write the starting node (Root Element)
                    writer.WriteStartElement("Faces_For_Training")
                    'Write the start element for the train node
                    writer.WriteStartElement("FACE")
                    'Here we write the name of the train face element
                    writer.WriteElementString("NAME", NAME_PERSON.Text)
                    'Here we write the file name of the train face element
                    writer.WriteElementString("FILE", writefilename)
                    'Write the end element for the train node
                    writer.WriteEndElement()
                    'Write the end document of root element
                    writer.WriteEndElement()
                    'Write end of the document
                    writer.WriteEndDocument()
                End Using
                End Using
            End If
            Return True
        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ftnSaveTrainingData " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the installed codecs linearly for one whose FormatID equals the format's Guid, and
    ''' returns Nothing if none matches.
    ''' </summary>
    Private Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo

        Dim codecs As System.Drawing.Imaging.ImageCodecInfo() = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()

        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function

    Private Sub Delete_Data_BTN_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteData.Click
        ' Removes every saved image and TrainedLabels.xml recursively, then recreates an empty
        ' folder. If the folder is absent, nothing happens. There is no Try, so errors reach the
        ' caller.
        If System.IO.Directory.Exists(Application.StartupPath & "/TrainedFaces/") Then
            System.IO.Directory.Delete(Application.StartupPath & "/TrainedFaces/", True)
            System.IO.Directory.CreateDirectory(Application.StartupPath & "/TrainedFaces/")
        End If
    End Sub

    ''' <summary>
    ''' Both branches save whatever image picbxFaceTraining currently shows, so the outcome does not
    ''' depend on the count.
    ''' </summary>
    Private Sub ADD_BTN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddImage.Click
        Try
            'Checks if the List has the number of faces needed for training. Default is 10 faces.    
            If resultImages.Count = intNumFacesToAquire Then
                If Not ftnSaveTrainingData(picbxFaceTraining.Image) Then
                    MessageBox.Show("Error in saving file info. Training data not saved", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                If Not ftnSaveTrainingData(picbxFaceTraining.Image) Then
                    MessageBox.Show("Error in saving file info. Training data not saved", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            frmDebug.subWriteLogs(" EXCEPTION in ADD_BTN_Click " & ex.ToString)
        End Try
    End Sub

    Private Sub Single_btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSingle.Click
        ' Switches to single-image mode: it stops recording, empties the list, hides navigation
        ' and this button, and resets the visible count to 0.
        boolRECORD = False
        resultImages.Clear()
        btnNextImage.Visible = False
        btnPrevImage.Visible = False
        btnSingle.Visible = False
        lblCount.Text = "Count: 0"
        lblCount.Visible = True
    End Sub

    Public Sub boolRECORD_BTN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecord10Faces.Click
        If boolRECORD = True Then
            boolRECORD = False
        Else
            ' When starting a recording with exactly 10 stored images, the list is cleared so a
            ' fresh set begins. Any other count is kept and added to.
            If resultImages.Count = 10 Then
                resultImages.Clear()
            End If

            boolRECORD = True
        End If
    End Sub

    Private Sub NEXT_BTN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNextImage.Click
        ' Moves forward and then shows the image at the new position, never past Count - 1. An
        ' empty list only disables the button.
        If intResultsListPos < resultImages.Count - 1 Then
            intResultsListPos = intResultsListPos + 1
            ' Each move builds a new Bitmap from the Emgu image for display.
            picbxFaceTraining.Image = resultImages.Item(intResultsListPos).ToBitmap
            btnPrevImage.Enabled = True
        Else
            btnNextImage.Enabled = False
        End If
    End Sub

    Private Sub PREV_btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevImage.Click
        ' This mirrors the next handler. At index 0 the button disables itself, and a later
        ' forward step re-enables it.
        If intResultsListPos > 0 Then
            intResultsListPos = intResultsListPos - 1
            picbxFaceTraining.Image = resultImages.Item(intResultsListPos).ToBitmap
            btnNextImage.Enabled = True
        Else
            btnPrevImage.Enabled = False
        End If
    End Sub

    Public Sub ADD_ALL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAll.Click
        ' Images are saved in list order. Each one is put into the picture box first because
        ' ftnSaveTrainingData takes a System.Drawing Image.
        Dim i As Integer
        For i = 0 To resultImages.Count - 1
            picbxFaceTraining.Image = resultImages.Item(i).ToBitmap
            If Not ftnSaveTrainingData(picbxFaceTraining.Image) Then
                ' A failure shows a message for that image, but the loop goes on with the rest.
                MessageBox.Show("Error in saving file info. Training data not saved", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' The 100 ms pause blocks the UI thread for each image. For example, ten images add
            ' about one second on top of the save time.
            Threading.Thread.Sleep(100)
        Next
        ' The button is hidden after the loop, even if some saves failed.
        btnAddAll.Visible = False
    End Sub

End Class
End Namespace
