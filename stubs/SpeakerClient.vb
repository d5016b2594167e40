' Stands in for a speaker client, the outside program that listens and passes the phrases it hears to the server.
''' <summary>
''' Hear is what the client's microphone recognised; the server handles PhraseHeard.
''' </summary>
Public Class SpeakerClient
    Public Shared Event PhraseHeard(Host As String, Instance As String, Phrase As String)

    Public Shared Sub Hear(Host As String, Instance As String, Phrase As String)
        RaiseEvent PhraseHeard(Host, Instance, Phrase)
    End Sub
End Class
