' Stand-in for System.Speech.Synthesis.SpeechSynthesizer (.NET Framework System.Speech), which
' Mono does not have. The "loudspeaker" is standard output: each utterance is written as a line
' "Speech: <text>" when it starts. Speak blocks while the text is being spoken, about 50 ms a word;
' SpeakAsync writes the line and returns at once. Version 4.0.0.0 like the framework assembly.
Imports System.Threading

Namespace System.Speech.Synthesis

    Public Class SpeechSynthesizer
        Implements IDisposable
        Private Const MillisecondsPerWord As Integer = 50

        ''' <summary>Speaks the text and returns when it has been spoken.</summary>
        Public Sub Speak(textToSpeak As String)
            Thread.Sleep(Say(textToSpeak))
        End Sub

        ''' <summary>Starts speaking the text and returns at once. (Returns a Prompt as the framework
        ''' method does, so a program built against the framework's System.Speech binds to it.)</summary>
        Public Function SpeakAsync(textToSpeak As String) As Prompt
            Say(textToSpeak)
            Return New Prompt()
        End Function

        ''' <summary>Writes the utterance and returns how long speaking it takes, in ms.</summary>
        Private Shared Function Say(text As String) As Integer
            text = If(text, "").Trim()
            Console.WriteLine("Speech: " & text)
            Console.Out.Flush()
            Return MillisecondsPerWord * text.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Length
        End Function

        ''' <summary>Standard output needs no release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>What SpeakAsync hands back: the queued utterance (nothing of it is used).</summary>
    Public Class Prompt
        Friend Sub New()
        End Sub
    End Class

End Namespace
