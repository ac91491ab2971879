' Stand-in for System.Speech.Recognition and System.Speech.Recognition.SrgsGrammar
' (System.Speech.dll; Mono has no implementation): only the members that TorreRio calls.
' The default audio input (the microphone) is a text file: appSetting "SpeechInputFile", else
' "Microphone.txt" in the current folder. While the engine recognizes, each line added to the file
' is heard as one phrase. A phrase that a loaded grammar allows (case ignored) raises
' SpeechRecognized through the synchronization context of the thread that created the engine, as
' System.Speech raises its events; other phrases are not recognized.

Namespace System.Speech.Recognition

    Public Enum RecognizeMode
        [Single]
        Multiple
    End Enum

    Public Class RecognitionResult
        Public ReadOnly Property Text As String
        Friend Sub New(strText As String)
            Text = strText
        End Sub
    End Class

    Public Class RecognitionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Result As RecognitionResult
        Friend Sub New(rrResult As RecognitionResult)
            Result = rrResult
        End Sub
    End Class

    Public Class SpeechRecognizedEventArgs
        Inherits RecognitionEventArgs
        Friend Sub New(rrResult As RecognitionResult)
            MyBase.New(rrResult)
        End Sub
    End Class

    Public Class Grammar
        Friend ReadOnly lstPhrases As List(Of String)
        Public Sub New(srgsDocument As SrgsDocument)
            If srgsDocument.Root Is Nothing Then Throw New ArgumentException("The SRGS document has no root rule")
            lstPhrases = srgsDocument.Root.ftnPhrases()
        End Sub
    End Class

    Public Class SpeechRecognitionEngine
        Implements IDisposable

        Private ReadOnly lstGrammars As New List(Of Grammar)
        Private ReadOnly scCreator As SynchronizationContext = SynchronizationContext.Current
        Private strInputFile As String
        Private boolRecognizing As Boolean

        Public Event SpeechRecognized As EventHandler(Of SpeechRecognizedEventArgs)

        Public Sub LoadGrammar(grammar As Grammar)
            lstGrammars.Add(grammar)
        End Sub

        ''' <summary>The microphone: the text file named at the top of this file.</summary>
        Public Sub SetInputToDefaultAudioDevice()
            strInputFile = Path.GetFullPath(If(ConfigurationManager.AppSettings("SpeechInputFile"), "Microphone.txt"))
        End Sub

        ''' <summary>Listens, until RecognizeAsyncStop, to the lines added to the input file from now on.</summary>
        Public Sub RecognizeAsync(mode As RecognizeMode)
            If strInputFile Is Nothing Then Throw New InvalidOperationException("No input set for the recognizer")
            If boolRecognizing Then Throw New InvalidOperationException("The recognizer is already recognizing")
            boolRecognizing = True
            Dim lngHeard As Long = If(File.Exists(strInputFile), New FileInfo(strInputFile).Length, 0)
            Dim thrListen As New Thread(Sub() subListen(lngHeard)) With {.IsBackground = True, .Name = "SpeechInput"}
            thrListen.Start()
        End Sub

        Public Sub RecognizeAsyncStop()
            boolRecognizing = False
        End Sub

        Private Sub subListen(ByVal lngHeard As Long)
            Do While boolRecognizing
                If File.Exists(strInputFile) AndAlso New FileInfo(strInputFile).Length > lngHeard Then
                    Using fsInput As New FileStream(strInputFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        fsInput.Position = lngHeard
                        Dim bytAdded(CInt(fsInput.Length - lngHeard) - 1) As Byte
                        fsInput.Read(bytAdded, 0, bytAdded.Length)
                        ' Only whole lines are heard: a line still being written waits for its end.
                        Dim intEnd As Integer = Array.LastIndexOf(bytAdded, CByte(10))
                        If intEnd >= 0 Then
                            lngHeard += intEnd + 1
                            For Each strLine As String In Text.Encoding.UTF8.GetString(bytAdded, 0, intEnd).Split(ControlChars.Lf)
                                subHear(strLine)
                            Next
                        End If
                    End Using
                End If
                Thread.Sleep(100)
            Loop
        End Sub

        Private Sub subHear(ByVal strLine As String)
            Dim strHeard As String = String.Join(" ", strLine.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries))
            For Each grmGrammar As Grammar In lstGrammars
                For Each strPhrase As String In grmGrammar.lstPhrases
                    If String.Equals(strPhrase, strHeard, StringComparison.OrdinalIgnoreCase) Then
                        Dim e As New SpeechRecognizedEventArgs(New RecognitionResult(strPhrase))
                        If scCreator Is Nothing Then
                            RaiseEvent SpeechRecognized(Me, e)
                        Else
                            scCreator.Post(Sub(state) RaiseEvent SpeechRecognized(Me, e), Nothing)
                        End If
                        Return
                    End If
                Next
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            boolRecognizing = False
        End Sub

    End Class

End Namespace

Namespace System.Speech.Recognition.SrgsGrammar

    Public MustInherit Class SrgsElement
        ''' <summary>Every word sequence this element matches.</summary>
        Friend MustOverride Function ftnPhrases() As List(Of String)
    End Class

    ''' <summary>A choice of alternatives, each a word or phrase.</summary>
    Public Class SrgsOneOf
        Inherits SrgsElement
        Private ReadOnly strAlternatives() As String
        Public Sub New(ParamArray alternateItems() As String)
            strAlternatives = alternateItems
        End Sub
        Friend Overrides Function ftnPhrases() As List(Of String)
            Return New List(Of String)(strAlternatives)
        End Function
    End Class

    ''' <summary>A rule matches its elements one after the other.</summary>
    Public Class SrgsRule
        Private ReadOnly lstElements As New List(Of SrgsElement)
        Public ReadOnly Property Id As String
        Public Sub New(id As String)
            Me.Id = id
        End Sub
        Public Sub Add(element As SrgsElement)
            lstElements.Add(element)
        End Sub
        Friend Function ftnPhrases() As List(Of String)
            Dim lstPhrases As New List(Of String) From {""}
            For Each selElement As SrgsElement In lstElements
                lstPhrases = (From strBefore In lstPhrases, strNext In selElement.ftnPhrases() Select (strBefore & " " & strNext).Trim()).ToList()
            Next
            Return lstPhrases
        End Function
    End Class

    Public Class SrgsDocument
        Public ReadOnly Property Rules As New Collection(Of SrgsRule)
        Public Property Root As SrgsRule
    End Class

End Namespace
