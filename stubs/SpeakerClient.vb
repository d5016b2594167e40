' Stands in for a speaker client, the outside program that speaks what the server tells it (written down in Speaker/speaker.log, and into a WAV file with espeak-ng where installed) and passes the phrases it hears to the server.
Imports System.IO

''' <summary>
''' Hear is what the client's microphone recognised; the server handles PhraseHeard. Here the microphone is the
''' file Speaker/heard.txt: once listening, each line written to it is heard, then the file is removed.
''' </summary>
Public Class SpeakerClient
    Public Shared Event PhraseHeard(Host As String, Instance As String, Phrase As String)
    Private Shared mvarMicrophone As Threading.Timer

    Public Shared Sub Listen()
        mvarMicrophone = New Threading.Timer(Sub()
                                                 Dim heard As String = Path.Combine(Folder, "heard.txt")
                                                 If Not File.Exists(heard) Then Exit Sub
                                                 Dim lines() As String = File.ReadAllLines(heard)
                                                 File.Delete(heard)
                                                 For Each line As String In lines
                                                     If line.Trim <> "" Then Hear(Host, Instance, line.Trim)
                                                 Next
                                             End Sub, Nothing, 1000, 1000)
    End Sub

    Public Shared Sub Hear(Host As String, Instance As String, Phrase As String)
        RaiseEvent PhraseHeard(Host, Instance, Phrase)
    End Sub

    ''' <summary>
    ''' The name and instance this client connects to the server with.
    ''' </summary>
    Public Shared ReadOnly Host As String = Environment.MachineName
    Public Shared ReadOnly Instance As String = "Default"

    Public Shared ReadOnly Property Folder As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Speaker")
        End Get
    End Property

    Private Shared mvarLock As New Object

    ''' <summary>
    ''' Writes the text down and speaks it into a WAV file; with wait, returns once the file is written.
    ''' </summary>
    Public Shared Sub Speak(toHost As String, toInstance As String, text As String, wait As Boolean)
        Dim wav As String = Path.Combine(Folder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fffffff") & ".wav")
        Record(toHost, toInstance, "speak", text & " -> " & wav)
        Try
            Dim p As Process = Process.Start(New ProcessStartInfo("espeak-ng", "--stdin -w """ & wav & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
            p.StandardInput.Write(text)
            p.StandardInput.Close()
            If wait Then p.WaitForExit()
        Catch ex As Exception
            Record(toHost, toInstance, "speak", "no WAV file, espeak-ng could not be run: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes down an audio command (pause, resume, mute, unmute).
    ''' </summary>
    Public Shared Sub Audio(toHost As String, toInstance As String, command As String)
        Record(toHost, toInstance, "audio", command)
    End Sub

    Private Shared Sub Record(toHost As String, toInstance As String, what As String, text As String)
        SyncLock mvarLock
            Directory.CreateDirectory(Folder)
            File.AppendAllText(Path.Combine(Folder, "speaker.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " | " & toHost & ":" & toInstance & " | " & what & " | " & text & Environment.NewLine)
        End SyncLock
    End Sub

End Class
