' Stand-in for System.Speech.Recognition and System.Speech.Recognition.SrgsGrammar
' (System.Speech.dll; Mono has no implementation): only the members that TorreRio calls.
' There is no microphone: the engine loads grammars, listens to silence and never recognizes
' anything by itself. EmulateRecognize(text) feeds it a phrase as if heard: when the phrase is one
' that a loaded grammar allows (case ignored), SpeechRecognized is raised with that phrase.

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
        Private boolInputSet As Boolean
        Private boolRecognizing As Boolean

        Public Event SpeechRecognized As EventHandler(Of SpeechRecognizedEventArgs)

        Public Sub LoadGrammar(grammar As Grammar)
            lstGrammars.Add(grammar)
        End Sub

        ''' <summary>There is no microphone: the input is silence.</summary>
        Public Sub SetInputToDefaultAudioDevice()
            boolInputSet = True
        End Sub

        Public Sub RecognizeAsync(mode As RecognizeMode)
            If Not boolInputSet Then Throw New InvalidOperationException("No input set for the recognizer")
            If boolRecognizing Then Throw New InvalidOperationException("The recognizer is already recognizing")
            boolRecognizing = True
        End Sub

        Public Sub RecognizeAsyncStop()
            boolRecognizing = False
        End Sub

        ''' <summary>Recognizes inputText as if heard; Nothing when no loaded grammar allows it.</summary>
        Public Function EmulateRecognize(inputText As String) As RecognitionResult
            If lstGrammars.Count = 0 Then Throw New InvalidOperationException("No grammar loaded")
            Dim strHeard As String = String.Join(" ", inputText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
            For Each grmGrammar As Grammar In lstGrammars
                For Each strPhrase As String In grmGrammar.lstPhrases
                    If String.Equals(strPhrase, strHeard, StringComparison.OrdinalIgnoreCase) Then
                        Dim rrResult As New RecognitionResult(strPhrase)
                        RaiseEvent SpeechRecognized(Me, New SpeechRecognizedEventArgs(rrResult))
                        Return rrResult
                    End If
                Next
            Next
            Return Nothing
        End Function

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
