' Stand-in for System.Speech.Synthesis (System.Speech.dll; Mono has no implementation): only the
' members that TorreRio calls. Nothing is spoken: each text the synthesizer would say is appended as
' a line "Speech: <text>" to TorreRio_Log.txt in the program's folder
' (AppDomain.CurrentDomain.BaseDirectory), the log the program itself writes.

Namespace System.Speech.Synthesis

    Public NotInheritable Class SpeechSynthesizer
        Implements IDisposable

        Private Shared ReadOnly objLogLock As New Object

        ''' <summary>0 to 100.</summary>
        Public Property Volume As Integer = 100

        Public Sub SetOutputToDefaultAudioDevice()
        End Sub

        Public Sub Speak(textToSpeak As String)
            subWriteSpeech(textToSpeak)
        End Sub

        Public Sub SpeakAsync(textToSpeak As String)
            subWriteSpeech(textToSpeak)
        End Sub

        Private Shared Sub subWriteSpeech(strText As String)
            Try
                SyncLock objLogLock
                    File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TorreRio_Log.txt"), "Speech: " & strText & vbCrLf)
                End SyncLock
            Catch ex As IOException
                Trace.WriteLine("Speech: " & strText)   'the log is busy: the line goes to the trace instead
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
