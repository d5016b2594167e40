''' <summary>
''' Decides whether a spoken phrase matches a voice command, allowing any two adjacent words of the
''' command to be run together. MatchedVRPhrase normalises the command and compares the phrase
''' against the command and each of its fused variants. It records a hit in a VRPhraseMatch and, on
''' a single match, can rewrite the caller's phrase to an event reference token.
''' </summary>
Module VR_Utilities


    Public Class VRPhraseMatch
        Public VRPhrase As String
        Public WordCount As Integer
        Public PhraseCount As Integer = 1
    End Class


    Function MatchedVRPhrase(VoiceCommand As String, ByRef parsed_phrase As String, Optional evRef As Integer = 0) As Boolean


        Dim i As Integer
        Dim phrase As String = ""
        Dim retb As Boolean
        Dim phrasematch As New VRPhraseMatch
        Dim wordcount As Integer = 0

        Dim workstring As String = parsed_phrase.ToLower

        phrase = VoiceCommand.ToLower
        phrase = Replace(phrase, "-", " ")
        phrase = Replace(phrase, "_", " ")
        phrase = phrase.Trim

        Dim words() As String = phrase.Split(Chr(32))

        Dim lwork As String = phrase
        ' tmparr(0) is the index of the word fused with the following word, and tmparr(1) steps
        ' forward until it reaches the last word index, which ends the search.
        Dim tmparr(1) As Integer

        retb = False

        Do
            wordcount = lwork.Split(Chr(32)).Length
            ' For example, the command "Living-Room Lights" is tried as "living room lights", then
            ' "livingroom lights", then "living roomlights". The loop stops at the first variant
            ' that equals the lowered phrase.
            If workstring = lwork Then
                retb = True
                If wordcount > phrasematch.WordCount Then
                    phrasematch.VRPhrase = lwork
                    phrasematch.WordCount = wordcount
                    phrasematch.PhraseCount = 1
                ElseIf wordcount = phrasematch.WordCount Then
                    If lwork.Length > phrasematch.VRPhrase.Length Then
                        phrasematch.VRPhrase = lwork
                        phrasematch.PhraseCount = 1
                    Else
                        phrasematch.PhraseCount += 1
                    End If
                End If
            Else

                If tmparr(1) <> (words.GetUpperBound(0)) AndAlso wordcount > 1 Then
                    If tmparr(0) = tmparr(1) Then
                        tmparr(1) += 1
                    Else
                        tmparr(0) += 1
                        tmparr(1) += 1
                    End If
                    lwork = ""
                    For i = 0 To words.GetUpperBound(0)
                        lwork = lwork & words(i)
                        If i <> tmparr(0) Then lwork = lwork & " "
                    Next
                    lwork = Trim(lwork)
                Else
                    Exit Do
                End If
            End If
        Loop Until retb

        retb = False

        ' In VB a Nothing string compares equal to "", so this is False when no variant matched.
        If phrasematch.VRPhrase <> "" Then
            If phrasematch.PhraseCount = 1 Then

                If evRef > 0 Then
                    ' Because the matched variant equals the whole phrase apart from case, the
                    ' entire phrase is replaced. For example, "LivingRoom Lights" with evRef 12
                    ' becomes "EVREF:12".
                    parsed_phrase = Replace(parsed_phrase, phrasematch.VRPhrase, "EVREF:" & evRef, 1, -1, CompareMethod.Text)

                End If

                retb = True

            End If
        End If

        Return retb


    End Function


End Module
