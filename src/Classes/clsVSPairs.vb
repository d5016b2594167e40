' Keeps a device's value/status pairs in one insertion-ordered dictionary and answers lookups by
' numeric value. Each pair goes under a string key built from its value (or, for a range, its
' RangeStart), plain for Both, prefixed "s" for Status-only and "c" for Control-only. Lookups
' first try the exact keys for a value and then scan the range pairs in insertion order. Every add
' goes through AddAPair, which rejects overlapping ranges, removes the entry in the same slot and
' then writes the key through AddAPair_Util. The Clear methods and ChangePairStatusControl depend
' on that key scheme.
Option Strict On
Option Explicit On

Imports System.Collections.Specialized
Imports HomeSeerAPI

Namespace Classes

    ''' <summary>
    ''' The only state is the ordered dictionary and the PairsProtected flag. Both fields are part
    ''' of the serialized form.
    ''' </summary>
    <Serializable()>
    Public Class clsVSPairs
        ''' <summary>
        ''' Maps a key string to a VSVGPairs.VSPair. Keys come from Double.ToString(), such as "5",
        ''' "s5" or "c5", so a lookup finds an entry only when its value formats to the same text.
        ''' </summary>
        Private mvarList As OrderedDictionary

        Public PairsProtected As Boolean = False

        Public Sub New()
            mvarList = New OrderedDictionary
        End Sub

        ''' <summary>
        ''' Exposes the dictionary itself, not a copy. A dictionary assigned here must use the same
        ''' "s"/"c"/plain key scheme, or the key-based lookups and Clear methods will not find its
        ''' entries.
        ''' </summary>
        Friend Property internalPairs() As OrderedDictionary
            Get
                Return (mvarList)
            End Get
            Set(ByVal Value As OrderedDictionary)
                mvarList = (Value)
            End Set
        End Property

        ''' <summary>
        ''' Returns True if any pair's Value equals the number, or if any range pair covers it,
        ''' bounds included. A missing or empty dictionary gives False, and so does any exception
        ''' raised during the scan.
        ''' </summary>
        Public Function ContainsValue(ByVal value As Double) As Boolean
            If (mvarList Is Nothing) Then
                Return (False)
            ElseIf (mvarList.Count < 1) Then
                Return (False)
            End If
            Try
                ' Value is compared even for range pairs, so a range whose own Value field equals
                ' the number matches here without the range test.
                For Each vsp As VSVGPairs.VSPair In mvarList.Values
                    If (vsp.Value = value) Then
                        Return (True)
                    ElseIf (vsp.PairType = VSVGPairs.VSVGPairType.Range) Then
                        If (vsp.RangeStart <= value And vsp.RangeEnd >= value) Then
                            Return (True)
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return (False)
        End Function

        ''' <summary>
        ''' Returns the display text of the pair that controls Value. A Control-only pair is
        ''' preferred over a Both pair, and an exact key is preferred over a range scan. Returns ""
        ''' when nothing matches.
        ''' </summary>
        Public Function GetStringControl(ByVal Value As Double, ByVal Scale As String, ByVal AddData() As String) As String
            Dim vsPair As VSVGPairs.VSPair
            Dim vsPairs() As VSVGPairs.VSPair = Nothing
            Try
                ' Gets at most the "c" entry and the plain entry (only if it is Both) keyed at
                ' this exact value.
                vsPairs = GetControlBothPair(Value)
                If (vsPairs Is Nothing) Then
                ElseIf (vsPairs.Length < 1) Then
                Else
                    For Each vsPair In vsPairs
                        If (vsPair Is Nothing) Then Continue For
                        ' Control-only is tried first, so when a "c" entry and a Both entry share
                        ' the value, the Control-only text wins.
                        If (vsPair.ControlStatus = ePairStatusControl.Control) Then 'control
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        End If
                    Next 'next
                    For Each vsPair In vsPairs
                        If (vsPair Is Nothing) Then Continue For
                        If (vsPair.ControlStatus = ePairStatusControl.Both) Then 'both
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        End If
                    Next 'next
                End If
                ' Falls back to ranges keyed elsewhere. For example, with a Control range 10–20
                ' and a lookup of 15, no "c15" key exists, so this scan finds the range. The
                ' bounds are inclusive.
                For Each vsPair In mvarList.Values
                    If (vsPair Is Nothing) Then Continue For
                    If (vsPair.PairType <> VSVGPairs.VSVGPairType.Range) Then Continue For
                    If (vsPair.ControlStatus = ePairStatusControl.Control) Then 'control
                        If (Value >= vsPair.RangeStart And Value <= vsPair.RangeEnd) Then
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        End If
                    End If
                Next 'next
                For Each vsPair In mvarList.Values
                    If (vsPair Is Nothing) Then Continue For
                    If (vsPair.PairType <> VSVGPairs.VSVGPairType.Range) Then Continue For
                    If (vsPair.ControlStatus = ePairStatusControl.Both) Then 'both
                        If (Value >= vsPair.RangeStart And Value <= vsPair.RangeEnd) Then
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        End If
                    End If
                Next 'next
                ' Nothing matched. Callers get an empty string, not Nothing.
                Return ("")
            Catch ex As Exception
                ' Exceptions are not raised to the caller. The message comes back as the display
                ' text instead.
                Return ("Error getting pair: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Finds the ControlUse of the status-side pair for Value, using the same order as
        ''' GetString: exact key first, Status before Both, then a scan of the ranges. Returns
        ''' Not_Specified when nothing matches or on an exception.
        ''' </summary>
        Public Function GetControlUse(ByVal Value As Double) As ePairControlUse
            Dim vsPair As VSVGPairs.VSPair
            Dim vsPairs() As VSVGPairs.VSPair = Nothing
            Try
                ' At most one pair: the "s" key if present, otherwise the plain key.
                vsPairs = GetStatusOnlyPair(Value)
                If (vsPairs Is Nothing) Then
                ElseIf (vsPairs.Length < 1) Then
                Else
                    For Each vsPair In vsPairs
                        If (vsPair Is Nothing) Then Continue For
                        ' A single-value pair found by exact key is accepted whatever its status.
                        ' A range pair found this way must be Status here, and Both in the next
                        ' loop.
                        If (vsPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                            Return (vsPair.ControlUse)
                        ElseIf (vsPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                            If (vsPair.ControlStatus = ePairStatusControl.Status) Then
                                Return (vsPair.ControlUse)
                            End If
                        End If
                    Next
                    For Each vsPair In vsPairs
                        If (vsPair Is Nothing) Then Continue For
                        If (vsPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                            If (vsPair.ControlStatus = ePairStatusControl.Both) Then
                                Return (vsPair.ControlUse)
                            End If
                        End If
                    Next
                End If
                ' The range scan skips Control-only pairs, because only Status or Both pairs
                ' describe a status.
                For Each vsPair In mvarList.Values
                    If (vsPair Is Nothing) Then Continue For
                    If (vsPair.PairType <> VSVGPairs.VSVGPairType.Range) Then Continue For
                    If (vsPair.ControlStatus = ePairStatusControl.Control) Then Continue For 'must be status or both
                    If (vsPair.ControlStatus = ePairStatusControl.Status) Then
                        If (Value >= vsPair.RangeStart And Value <= vsPair.RangeEnd) Then
                            Return (vsPair.ControlUse)
                        End If
                    End If
                Next 'next
                For Each vsPair In mvarList.Values
                    If (vsPair Is Nothing) Then Continue For
                    If (vsPair.PairType <> VSVGPairs.VSVGPairType.Range) Then Continue For
                    If (vsPair.ControlStatus = ePairStatusControl.Control) Then Continue For 'must be status or both
                    If (vsPair.ControlStatus = ePairStatusControl.Both) Then
                        If (Value >= vsPair.RangeStart And Value <= vsPair.RangeEnd) Then
                            Return (vsPair.ControlUse)
                        End If
                    End If
                Next 'next
                ' Nothing covered Value.
                Return (ePairControlUse.Not_Specified)
            Catch ex As Exception
                WriteMon("Error", "Exception getting pair for ControlUse: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return (ePairControlUse.Not_Specified)
            End Try
        End Function
        ''' <summary>
        ''' Works like GetControlUse with the same lookup order, but returns the pair's rendered
        ''' text for Value, Scale and AddData. Returns "" on no match and an error string on an
        ''' exception.
        ''' </summary>
        Public Function GetString(ByVal Value As Double, ByVal Scale As String, ByVal AddData() As String) As String
            Dim vsPair As VSVGPairs.VSPair
            Dim vsPairs() As VSVGPairs.VSPair = Nothing
            Try
                vsPairs = GetStatusOnlyPair(Value)
                If (vsPairs Is Nothing) Then
                ElseIf (vsPairs.Length < 1) Then
                Else
                    For Each vsPair In vsPairs
                        If (vsPair Is Nothing) Then Continue For
                        If (vsPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        ElseIf (vsPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                            If (vsPair.ControlStatus = ePairStatusControl.Status) Then
                                Return (vsPair.GetPairString(Value, Scale, AddData))
                            End If
                        End If
                    Next 'next
                    For Each vsPair In vsPairs
                        If (vsPair Is Nothing) Then Continue For
                        If (vsPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                            If (vsPair.ControlStatus = ePairStatusControl.Both) Then
                                Return (vsPair.GetPairString(Value, Scale, AddData))
                            End If
                        End If
                    Next 'next
                End If
                For Each vsPair In mvarList.Values
                    If (vsPair Is Nothing) Then Continue For
                    If (vsPair.PairType <> VSVGPairs.VSVGPairType.Range) Then Continue For
                    If (vsPair.ControlStatus = ePairStatusControl.Control) Then Continue For 'must be status or both
                    If (vsPair.ControlStatus = ePairStatusControl.Status) Then
                        If (Value >= vsPair.RangeStart And Value <= vsPair.RangeEnd) Then
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        End If
                    End If
                Next 'next
                For Each vsPair In mvarList.Values
                    If (vsPair Is Nothing) Then Continue For
                    If (vsPair.PairType <> VSVGPairs.VSVGPairType.Range) Then Continue For
                    If (vsPair.ControlStatus = ePairStatusControl.Control) Then Continue For 'must be status or both
                    If (vsPair.ControlStatus = ePairStatusControl.Both) Then 'both
                        If (Value >= vsPair.RangeStart And Value <= vsPair.RangeEnd) Then
                            Return (vsPair.GetPairString(Value, Scale, AddData))
                        End If
                    End If
                Next 'next
                Return ("")
            Catch ex As Exception
                Return ("Error getting pair: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Moves Pair to a new status slot. If the change is refused, the old state is put back.
        ''' Returns True on success, and also when the status is already NewStatusControl. Returns
        ''' False when Pair is Nothing or when the stored pair differs from Pair.
        ''' </summary>
        Public Function ChangePairStatusControl(ByRef Pair As VSVGPairs.VSPair, _
                ByVal NewStatusControl As ePairStatusControl) As Boolean
            If (Pair Is Nothing) Then Return (False)
            If (Pair.ControlStatus = NewStatusControl) Then Return (True)
            Dim fPair As VSVGPairs.VSPair = Nothing
            Try
                ' Looks up the stored pair under Pair's current status. Only a pair with exactly
                ' that status matches, because GetPairByValue filters on it.
                fPair = GetPairByValue(Pair.Value, Pair.ControlStatus)
                If (fPair Is Nothing) Then
                    ' No stored pair exists in the old slot, so Pair is simply given the new
                    ' status and added through the normal overlap checks.
                    Pair.NewControlStatusUpdateForUtilityOnly = NewStatusControl
                    Return (AddAPair(Pair))
                End If
                'check if the same
                Dim same As Boolean = False
                ' Compares the stored and given pairs field by field: Value, status, range bounds,
                ' Render and ControlUse. Only when they are identical is the old entry replaced.
                If (fPair.Value = Pair.Value AndAlso fPair.ControlStatus = Pair.ControlStatus) Then
                    If (fPair.RangeStart = Pair.RangeStart AndAlso fPair.RangeEnd = Pair.RangeEnd) Then
                        If (fPair.Render = Pair.Render AndAlso fPair.ControlUse = Pair.ControlUse) Then
                            same = True
                        End If
                    End If
                End If
                If (same = True) Then
                    Dim oldStatus As ePairStatusControl = Pair.ControlStatus
                    If (Pair.ControlStatus = ePairStatusControl.Status) Then
                        ' The stored entry is removed from the key of its old status. For example,
                        ' a Status pair at 5 is removed from "s5" before it is re-added as Both
                        ' under "5".
                        ClearStatusOnlyValue(Pair.Value)
                    ElseIf (Pair.ControlStatus = ePairStatusControl.Control) Then
                        ClearControlOnlyValue(Pair.Value)
                    Else
                        ClearBothOnlyValue(Pair.Value)
                    End If
                    Pair.NewControlStatusUpdateForUtilityOnly = NewStatusControl
                    ' AddAPair runs the overlap checks against the remaining entries, so the move
                    ' can still be refused.
                    If (AddAPair(Pair) = True) Then Return (True)
                    ' The new status was refused, so the old entry is put back as it was.
                    Pair.NewControlStatusUpdateForUtilityOnly = oldStatus
                    fPair.NewControlStatusUpdateForUtilityOnly = oldStatus
                    ' The restored pair is written straight back with AddAPair_Util, skipping the
                    ' overlap checks, since it was valid before the change.
                    AddAPair_Util(fPair)
                    Return (False)
                End If
                ' A different pair occupies the slot, and it is left untouched.
                Return (False)
            Catch ex As Exception
                Return (False)
            End Try

        End Function

        ''' <summary>
        ''' Returns the first pair in insertion order that is either a single value equal to value
        ''' or a range that covers it with inclusive bounds. Status is ignored. Returns Nothing when
        ''' the dictionary is empty or missing, when nothing matches, or on an exception.
        ''' </summary>
        Public Function GetPairByValue(ByVal value As Double) As VSVGPairs.VSPair
            If (mvarList Is Nothing) Then
                Return (Nothing)
            ElseIf (mvarList.Count < 1) Then
                Return (Nothing)
            End If
            Try
                For Each sPair As VSVGPairs.VSPair In mvarList.Values
                    If (sPair Is Nothing) Then Continue For
                    If (sPair.PairType = VSVGPairs.VSVGPairType.SingleValue And sPair.Value = value) Then
                        Return (sPair)
                    ElseIf (sPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                        If (value >= sPair.RangeStart And value <= sPair.RangeEnd) Then
                            Return (sPair)
                        End If
                    End If
                Next
                Return (Nothing)
            Catch ex As Exception
                Return (Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Same scan as the one-argument overload, filtered by status. With Status or Control, only
        ''' pairs of exactly that status match. With Both, pairs of every status are considered.
        ''' </summary>
        Public Function GetPairByValue(ByVal Value As Double, ByVal CSType As ePairStatusControl) As VSVGPairs.VSPair
            If (mvarList Is Nothing) Then
                Return (Nothing)
            ElseIf (mvarList.Count < 1) Then
                Return (Nothing)
            End If
            Try
                For Each sPair As VSVGPairs.VSPair In mvarList.Values
                    If (sPair Is Nothing) Then Continue For
                    ' For example, CSType = Status skips Both and Control pairs here, before the
                    ' match test runs.
                    If (CSType <> ePairStatusControl.Both) Then
                        If (CSType <> sPair.ControlStatus) Then Continue For
                    End If
                    If (CSType = ePairStatusControl.Status) Then
                        If ((sPair.ControlStatus = ePairStatusControl.Both) Or (sPair.ControlStatus = ePairStatusControl.Status)) Then
                        Else
                            Continue For
                        End If
                    ElseIf (CSType = ePairStatusControl.Control) Then
                        If ((sPair.ControlStatus = ePairStatusControl.Both) Or (sPair.ControlStatus = ePairStatusControl.Control)) Then
                        Else
                            Continue For
                        End If
                    End If
                    If (sPair.PairType = VSVGPairs.VSVGPairType.SingleValue And sPair.Value = Value) Then
                        Return (sPair)
                    ElseIf (sPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                        If (Value >= sPair.RangeStart And Value <= sPair.RangeEnd) Then
                            Return (sPair)
                        End If
                    End If
                Next
                Return (Nothing)
            Catch ex As Exception
                Return (Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Reverse lookup: finds the pair whose rendered text matches sIn, trimmed and
        ''' case-insensitive, and writes its number into dVal. Pairs are tried in insertion order
        ''' and the first match wins. dVal is left unchanged when the result is False.
        ''' </summary>
        Public Function MatchString( _
                ByRef sIn As String, _
                ByRef dVal As Double, _
                ByVal Scale As String, _
                ByVal AddData() As String) As Boolean
            If (StringIsNullOrEmpty(sIn) = True) Then Return (False)
            Dim pv As String
            Try
                If (mvarList Is Nothing) Then Return (False)
                If (mvarList.Count < 1) Then Return (False)
                For Each sPair As VSVGPairs.VSPair In mvarList.Values
                    If (sPair Is Nothing) Then Continue For
                    If (sPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                        ' A single value is rendered at its own Value and must equal the input
                        ' exactly, apart from case and surrounding spaces.
                        pv = sPair.GetPairString(sPair.Value, Scale, AddData)
                        If (pv.Trim.ToLower = sIn.Trim.ToLower) Then
                            dVal = sPair.Value
                            Return (True)
                        End If
                    Else
                        ' A range is rendered at its RangeStart. Without IncludeValues the text
                        ' must match exactly. With IncludeValues it is enough that the rendered
                        ' text contains sIn, and dVal becomes RangeStart in either case.
                        If (sPair.IncludeValues = False) Then
                            pv = sPair.GetPairString(sPair.RangeStart, Scale, AddData)
                            If (pv.Trim.ToLower = sIn.Trim.ToLower) Then
                                dVal = sPair.RangeStart
                                Return (True)
                            End If
                        Else
                            pv = sPair.GetPairString(sPair.RangeStart, Scale, AddData)
                            If (pv.Trim.ToLower.Contains(sIn.Trim.ToLower) = True) Then
                                dVal = sPair.RangeStart
                                Return (True)
                            End If
                        End If
                    End If
                Next 'next
                Return (False)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Removes the entries under the plain, "s" and "c" keys for Value, whatever their type.
        ''' Range pairs are keyed by RangeStart, so a range is removed only when Value is its start.
        ''' Returns True if at least one key was removed, and False on an exception, for example a
        ''' missing dictionary.
        ''' </summary>
        Public Function ClearValue(ByVal Value As Double) As Boolean
            Try
                Dim Found As Boolean = False
                If ((mvarList.Contains(Value.ToString()))) Then
                    mvarList.Remove(Value.ToString())
                    Found = True
                End If
                If ((mvarList.Contains("s" & Value.ToString()))) Then
                    mvarList.Remove("s" & Value.ToString())
                    Found = True
                End If
                If ((mvarList.Contains("c" & Value.ToString()))) Then
                    mvarList.Remove("c" & Value.ToString())
                    Found = True
                End If
                Return (Found)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Removes only the "s" entry for Value. Returns whether it existed.
        ''' </summary>
        Public Function ClearStatusOnlyValue(ByVal Value As Double) As Boolean
            Try
                Dim Found As Boolean = False
                If ((mvarList.Contains("s" & Value.ToString()))) Then
                    mvarList.Remove("s" & Value.ToString())
                    Found = True
                End If
                Return (Found)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Removes only the "c" entry for Value. Returns whether it existed.
        ''' </summary>
        Public Function ClearControlOnlyValue(ByVal Value As Double) As Boolean
            Try
                Dim Found As Boolean = False
                If ((mvarList.Contains("c" & Value.ToString()))) Then
                    mvarList.Remove("c" & Value.ToString())
                    Found = True
                End If
                Return (Found)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Removes the plain-keyed entry for Value. If none exists, it removes the first entry of
        ''' any status whose Value field equals Value, for example a pair keyed by a RangeStart that
        ''' differs from its Value.
        ''' </summary>
        Public Function ClearBothOnlyValue(ByVal Value As Double) As Boolean
            Try
                Dim Found As Boolean = False
                If ((mvarList.Contains(Value.ToString()))) Then
                    mvarList.Remove(Value.ToString())
                    Found = True
                End If
                If (Found = False) Then
                    'search for the range
                    Dim i As Integer = 0
                    For Each vsp As VSVGPairs.VSPair In mvarList.Values
                        If (vsp.Value = Value) Then
                            ' Returning right after RemoveAt means the enumeration never moves on
                            ' over the changed collection. The counter i follows the entry's
                            ' position for RemoveAt.
                            mvarList.RemoveAt(i)
                            Return (True)
                        End If
                        i += 1
                    Next
                End If
                Return (Found)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Replaces the dictionary with a new empty one, so even a dictionary set through
        ''' internalPairs is dropped from this object.
        ''' </summary>
        Public Sub ClearAll()
            mvarList = New OrderedDictionary()
        End Sub

        ''' <summary>
        ''' Collects the entries keyed exactly at Value: plain first, then "s", then "c". Returns
        ''' Nothing instead of an empty array when none exist.
        ''' </summary>
        Private Function GetAnyPair(ByVal Value As Double) As VSVGPairs.VSPair()
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            Dim vsPair As VSVGPairs.VSPair = Nothing
            Try
                ' A missing key gives Nothing from the dictionary indexer. The Try only covers a
                ' missing dictionary or a cast failure.
                vsPair = CType(mvarList(Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (Not vsPair Is Nothing) Then
                AllPairs.Add(vsPair)
                ' A Both entry fills the whole slot, so the "s" and "c" keys are not looked at.
                If (vsPair.ControlStatus = ePairStatusControl.Both) Then
                    Return (AllPairs.ToArray())
                End If
            End If
            Try
                vsPair = CType(mvarList("s" & Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (Not vsPair Is Nothing) Then
                AllPairs.Add(vsPair)
            End If
            Try
                vsPair = CType(mvarList("c" & Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (Not vsPair Is Nothing) Then
                AllPairs.Add(vsPair)
            End If
            If (AllPairs.Count > 0) Then
                Return (AllPairs.ToArray())
            End If
            Return (Nothing)
        End Function

        ''' <summary>
        ''' Returns every non-Nothing pair in insertion order. Returns Nothing, not an empty array,
        ''' when the dictionary is missing or empty.
        ''' </summary>
        Public Function GetAllPairs() As VSVGPairs.VSPair()
            If (mvarList Is Nothing) Then Return (Nothing)
            If (mvarList.Count < 1) Then Return (Nothing)
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            Dim vsPair As VSVGPairs.VSPair = Nothing
            For Each vsPair In mvarList.Values
                If (vsPair Is Nothing) Then Continue For
                AllPairs.Add(vsPair)
            Next
            Return (AllPairs.ToArray())
        End Function

        ''' <summary>
        ''' Returns pairs that report status, meaning Both or Status. It always returns an array,
        ''' empty when nothing qualifies.
        ''' </summary>
        Public Function GetStatusPairs() As VSVGPairs.VSPair()
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            If (mvarList Is Nothing) Then Return (AllPairs.ToArray())
            If (mvarList.Count < 1) Then Return (AllPairs.ToArray())
            Dim vsPair As VSVGPairs.VSPair = Nothing
            For Each vsPair In mvarList.Values
                If (vsPair Is Nothing) Then Continue For
                If ((vsPair.ControlStatus = ePairStatusControl.Both) Or _
                    (vsPair.ControlStatus = ePairStatusControl.Status)) Then
                    AllPairs.Add(vsPair)
                End If
            Next
            Return (AllPairs.ToArray())
        End Function

        ''' <summary>
        ''' Returns only Status pairs, which leaves out Both. It always returns an array.
        ''' </summary>
        Public Function GetStatusOnlyPairs() As VSVGPairs.VSPair()
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            If (mvarList Is Nothing) Then Return (AllPairs.ToArray())
            If (mvarList.Count < 1) Then Return (AllPairs.ToArray())
            Dim vsPair As VSVGPairs.VSPair = Nothing
            For Each vsPair In mvarList.Values
                If (vsPair Is Nothing) Then Continue For
                If ((vsPair.ControlStatus = ePairStatusControl.Status)) Then
                    AllPairs.Add(vsPair)
                End If
            Next
            Return (AllPairs.ToArray())
        End Function

        ''' <summary>
        ''' Returns Both and Control pairs. Returns Nothing for a missing or empty dictionary, but
        ''' an empty array when pairs exist and none of them control.
        ''' </summary>
        Public Function GetControlPairs() As VSVGPairs.VSPair()
            If (mvarList Is Nothing) Then Return (Nothing)
            If (mvarList.Count < 1) Then Return (Nothing)
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            Dim vsPair As VSVGPairs.VSPair = Nothing
            For Each vsPair In mvarList.Values
                If (vsPair Is Nothing) Then Continue For
                If ((vsPair.ControlStatus = ePairStatusControl.Both) Or (vsPair.ControlStatus = ePairStatusControl.Control)) Then
                    AllPairs.Add(vsPair)
                End If
            Next
            Return (AllPairs.ToArray())
        End Function

        ''' <summary>
        ''' Returns a one-element array holding the "s" entry for Value, or, if there is none, the
        ''' plain entry. Returns Nothing when neither key exists.
        ''' </summary>
        Private Function GetStatusOnlyPair(ByVal Value As Double) As VSVGPairs.VSPair()
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            Dim vsPair As VSVGPairs.VSPair = Nothing
            Try
                vsPair = CType(mvarList("s" & Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (vsPair Is Nothing) Then
                Try
                    vsPair = CType(mvarList(Value.ToString()), VSVGPairs.VSPair)
                Catch ex As Exception
                    vsPair = Nothing
                End Try
            End If
            If (Not vsPair Is Nothing) Then
                AllPairs.Add(vsPair)
            End If
            If (AllPairs.Count > 0) Then
                Return (AllPairs.ToArray())
            End If
            Return (Nothing)
        End Function

        ''' <summary>
        ''' Returns a one-element array holding the "c" entry for Value, or Nothing.
        ''' </summary>
        Private Function GetControlOnlyPair(ByVal Value As Double) As VSVGPairs.VSPair()
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            Dim vsPair As VSVGPairs.VSPair = Nothing
            Try
                vsPair = CType(mvarList("c" & Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (Not vsPair Is Nothing) Then
                AllPairs.Add(vsPair)
            End If
            If (AllPairs.Count > 0) Then
                Return (AllPairs.ToArray())
            End If
            Return (Nothing)
        End Function

        ''' <summary>
        ''' Returns the "c" entry followed by the plain entry (only if that one is Both), so callers
        ''' see Control-only first. Returns Nothing when neither exists.
        ''' </summary>
        Private Function GetControlBothPair(ByVal Value As Double) As VSVGPairs.VSPair()
            Dim AllPairs As New List(Of VSVGPairs.VSPair)()
            Dim vsPair As VSVGPairs.VSPair = Nothing
            Try
                vsPair = CType(mvarList("c" & Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (Not vsPair Is Nothing) Then
                AllPairs.Add(vsPair)
            End If
            Try
                vsPair = CType(mvarList(Value.ToString()), VSVGPairs.VSPair)
            Catch ex As Exception
                vsPair = Nothing
            End Try
            If (Not vsPair Is Nothing) Then
                If (vsPair.ControlStatus = ePairStatusControl.Both) Then
                    AllPairs.Add(vsPair)
                End If
            End If
            If (AllPairs.Count > 0) Then
                Return (AllPairs.ToArray())
            End If
            Return (Nothing)
        End Function

        ''' <summary>
        ''' Writes Pair under its key without any overlap checks. For example, a Status single value
        ''' 5 goes under "s5", and a Both range 10–20 goes under "10". Returns False for Nothing or
        ''' an unrecognized status.
        ''' </summary>
        Private Function AddAPair_Util(ByRef Pair As VSVGPairs.VSPair) As Boolean
            If (Pair Is Nothing) Then Return (False)
            Try
                If (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                    If (Pair.ControlStatus = ePairStatusControl.Both) Then
                        ' OrderedDictionary.Add throws on a duplicate key. The Catch below turns
                        ' that into a logged warning and a False result, leaving the existing
                        ' entry in place.
                        mvarList.Add(Pair.Value.ToString(), Pair)
                        Return (True)
                    ElseIf (Pair.ControlStatus = ePairStatusControl.Control) Then
                        mvarList.Add("c" & Pair.Value.ToString(), Pair)
                        Return (True)
                    ElseIf (Pair.ControlStatus = ePairStatusControl.Status) Then
                        mvarList.Add("s" & Pair.Value.ToString(), Pair)
                        Return (True)
                    End If
                Else
                    If (Pair.ControlStatus = ePairStatusControl.Both) Then
                        ' Range pairs are keyed by RangeStart, not Value, so the key-based lookups
                        ' find a range only at its start value. Other values inside it are found
                        ' by the range scans.
                        mvarList.Add(Pair.RangeStart.ToString(), Pair)
                        Return (True)
                    ElseIf (Pair.ControlStatus = ePairStatusControl.Control) Then
                        mvarList.Add("c" & Pair.RangeStart.ToString(), Pair)
                        Return (True)
                    ElseIf (Pair.ControlStatus = ePairStatusControl.Status) Then
                        mvarList.Add("s" & Pair.RangeStart.ToString(), Pair)
                        Return (True)
                    End If
                End If
                Return (False)
            Catch ex As Exception
                ' The failure is reported through WriteMon, and the caller only sees False.
                WriteMon("Warning", "Exception adding a (single-" & _
                            Pair.ControlStatus.ToString() & ") pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Removes the existing entry fPair when Pair would take its slot. That happens when both
        ''' are Control-only or both are Status-only with the same key value, or when fPair is Both
        ''' with the same key value, whatever Pair's status is. The key value is Value for single
        ''' pairs and RangeStart for ranges, and fPair's type decides which one is used.
        ''' </summary>
        Private Sub CheckRemovePair_Util(ByRef fPair As VSVGPairs.VSPair, ByRef Pair As VSVGPairs.VSPair)
            If (fPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                If ((fPair.ControlStatus = ePairStatusControl.Control) And _
                    (Pair.ControlStatus = ePairStatusControl.Control) And _
                    (Pair.Value = fPair.Value)) Then
                    Try
                        mvarList.Remove("c" & fPair.Value.ToString())
                    Catch ex As Exception
                    End Try
                ElseIf ((fPair.ControlStatus = ePairStatusControl.Status) And _
                        (Pair.ControlStatus = ePairStatusControl.Status) And _
                         (Pair.Value = fPair.Value)) Then
                    Try
                        mvarList.Remove("s" & fPair.Value.ToString())
                    Catch ex As Exception
                    End Try
                ElseIf ((fPair.ControlStatus = ePairStatusControl.Both) _
                         And (Pair.Value = fPair.Value)) Then
                    ' A Both entry gives way to any new pair at its value. For example, adding a
                    ' Status pair at 5 removes the Both entry "5", and afterwards only "s5" is
                    ' stored.
                    Try
                        mvarList.Remove(fPair.Value.ToString())
                    Catch ex As Exception
                    End Try
                End If
            Else
                If ((fPair.ControlStatus = ePairStatusControl.Control) And _
                    (Pair.ControlStatus = ePairStatusControl.Control) And _
                    (Pair.RangeStart = fPair.RangeStart)) Then
                    Try
                        mvarList.Remove("c" & fPair.RangeStart.ToString())
                    Catch ex As Exception
                    End Try
                ElseIf ((fPair.ControlStatus = ePairStatusControl.Status) And _
                        (Pair.ControlStatus = ePairStatusControl.Status) And _
                         (Pair.RangeStart = fPair.RangeStart)) Then
                    Try
                        mvarList.Remove("s" & fPair.RangeStart.ToString())
                    Catch ex As Exception
                    End Try
                ElseIf ((fPair.ControlStatus = ePairStatusControl.Both) _
                         And (Pair.RangeStart = fPair.RangeStart)) Then
                    Try
                        mvarList.Remove(fPair.RangeStart.ToString())
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns False when Pair conflicts with the existing fPair, and True when Pair may be
        ''' added. Two Nothing arguments count as compatible, and a single Nothing as a conflict.
        ''' Only a range fPair can cause a conflict, and only if it has Pair's status or is Both.
        ''' </summary>
        Public Function CheckRangePair(ByRef fPair As VSVGPairs.VSPair, _
                                                        ByRef Pair As VSVGPairs.VSPair) As Boolean
            If ((fPair Is Nothing) And (Pair Is Nothing)) Then
                Return (True)
            ElseIf (fPair Is Nothing) Then
                Return (False)
            ElseIf (Pair Is Nothing) Then
                Return (False)
            End If

            ' Against a single-value fPair the result is always True.
            If (fPair.PairType = VSVGPairs.VSVGPairType.Range) Then
                ' Identical bounds are allowed, because the add that follows replaces the entry in
                ' that slot. The ElseIf chain means that identical bounds with an unrelated status
                ' also end at True.
                If (Pair.RangeStart = fPair.RangeStart AndAlso Pair.RangeEnd = fPair.RangeEnd) Then
                    If ((Pair.ControlStatus = fPair.ControlStatus) Or (fPair.ControlStatus = ePairStatusControl.Both)) Then
                        Return (True)
                    End If
                ElseIf ((Pair.RangeStart >= fPair.RangeStart) And (Pair.RangeEnd <= fPair.RangeEnd)) Then
                    ' Worked case: fPair Both 10–20. A new Control 12–18 lies inside it and is
                    ' refused. A new 15–25 starts inside it and is refused at the next test. A new
                    ' 25–30 passes all tests and gets True.
                    If ((Pair.ControlStatus = fPair.ControlStatus) Or (fPair.ControlStatus = ePairStatusControl.Both)) Then
                        Return (False)
                    End If
                ElseIf ((Pair.RangeStart >= fPair.RangeStart) And (Pair.RangeStart <= fPair.RangeEnd)) Then
                    If ((Pair.ControlStatus = fPair.ControlStatus) Or (fPair.ControlStatus = ePairStatusControl.Both)) Then
                        Return (False)
                    End If
                ElseIf ((Pair.RangeEnd >= fPair.RangeStart) And (Pair.RangeEnd <= fPair.RangeEnd)) Then
                    If ((Pair.ControlStatus = fPair.ControlStatus) Or (fPair.ControlStatus = ePairStatusControl.Both)) Then
                        Return (False)
                    End If
                ElseIf ((Pair.PairType = VSVGPairs.VSVGPairType.Range) And (Pair.RangeStart <= fPair.RangeStart) And (Pair.RangeEnd >= fPair.RangeEnd)) Then
                    ' Only a range Pair can enclose fPair. For example, Status 5–30 around Status
                    ' 10–20 is refused.
                    If ((Pair.ControlStatus = fPair.ControlStatus) Or (fPair.ControlStatus = ePairStatusControl.Both)) Then
                        Return (False)
                    End If
                End If
            End If
            Return (True)
        End Function

        ''' <summary>
        ''' Validates Pair and stores it, replacing whatever occupies its slot. All conflict checks
        ''' run before any removal, so a refused pair leaves the collection unchanged.
        ''' </summary>
        Private Function AddAPair(ByRef Pair As VSVGPairs.VSPair) As Boolean
            If (Pair Is Nothing) Then Return (False)
            ' Pair types other than SingleValue and Range are refused without touching the
            ' collection.
            If ((Pair.PairType <> VSVGPairs.VSVGPairType.SingleValue) And _
                    (Pair.PairType <> VSVGPairs.VSVGPairType.Range)) Then Return (False)

            Dim vsPair As VSVGPairs.VSPair
            Dim vsPairs() As VSVGPairs.VSPair

            If (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                Try
                    ' A single value is checked only against entries keyed at its own value
                    ' string, so it is not tested against ranges that start elsewhere.
                    vsPairs = GetAnyPair(Pair.Value)
                    If (vsPairs Is Nothing) Then
                        If (AddAPair_Util(Pair) = False) Then Return (False)
                    Else
                        For Each vsPair In vsPairs
                            If (vsPair Is Nothing) Then Continue For
                            If (CheckRangePair(vsPair, Pair) = False) Then Return (False)
                        Next
                        ' Removes the Both entry, or the entry with the same status, at this value
                        ' before the write, so AddAPair_Util does not hit a duplicate key.
                        For Each vsPair In vsPairs
                            If (vsPair Is Nothing) Then Continue For
                            CheckRemovePair_Util(vsPair, Pair)
                        Next
                        If (AddAPair_Util(Pair) = False) Then Return (False)
                    End If
                    Return (True)
                Catch ex As Exception
                    WriteMon("Warning", "Exception adding a (single VSPair) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return (False)
                End Try
            Else

                Try
                    vsPairs = GetAnyPair(Pair.RangeStart)
                    If (vsPairs Is Nothing) Then
                        ' A range is checked against every stored entry, because it may overlap
                        ' ranges that start at other values.
                        For Each vsPair In mvarList.Values
                            If (vsPair Is Nothing) Then Continue For
                            If (CheckRangePair(vsPair, Pair) = False) Then Return (False)
                        Next
                        If (AddAPair_Util(Pair) = False) Then Return (False)
                    Else
                        ' The same full overlap check runs when entries already sit at RangeStart.
                        ' Those entries are then removed slot by slot before the write.
                        For Each vsPair In mvarList.Values
                            If (vsPair Is Nothing) Then Continue For
                            If (CheckRangePair(vsPair, Pair) = False) Then Return (False)
                        Next
                        For Each vsPair In vsPairs
                            If (vsPair Is Nothing) Then Continue For
                            CheckRemovePair_Util(vsPair, Pair)
                        Next
                        If (AddAPair_Util(Pair) = False) Then Return (False)
                    End If
                    Return (True)
                Catch ex As Exception
                    WriteMon("Warning", "Exception adding a (range) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return (False)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Public way to add or replace a pair. It creates the dictionary if it was set to Nothing,
        ''' then applies the AddAPair rules. Returns False when the pair is refused.
        ''' </summary>
        Public Function SetValue(ByRef Pair As VSVGPairs.VSPair) As Boolean
            If (mvarList Is Nothing) Then
                mvarList = New OrderedDictionary
            End If
            Return (AddAPair(Pair))
        End Function

        ''' <summary>
        ''' Raw entry count. It includes any Nothing values and counts each key once.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                If (mvarList Is Nothing) Then Return (0)
                Return (mvarList.Count)
            End Get
        End Property

        ''' <summary>
        ''' Counts Both and Status pairs, so a Both pair is counted here and also in CountControl.
        ''' </summary>
        Public ReadOnly Property CountStatus() As Integer
            Get
                Dim mcount As Integer = 0
                If (mvarList Is Nothing) Then Return (0)
                For Each sPair As VSVGPairs.VSPair In mvarList.Values
                    If (sPair Is Nothing) Then Continue For
                    If ((sPair.ControlStatus = ePairStatusControl.Both) Or (sPair.ControlStatus = ePairStatusControl.Status)) Then
                        mcount += 1
                    End If
                Next
                Return (mcount)
            End Get
        End Property

        ''' <summary>
        ''' Counts Both and Control pairs.
        ''' </summary>
        Public ReadOnly Property CountControl() As Integer
            Get
                Dim mcount As Integer = 0
                If (mvarList Is Nothing) Then Return (0)
                For Each sPair As VSVGPairs.VSPair In mvarList.Values
                    If (sPair Is Nothing) Then Continue For
                    If ((sPair.ControlStatus = ePairStatusControl.Both) Or (sPair.ControlStatus = ePairStatusControl.Control)) Then
                        mcount += 1
                    End If
                Next
                Return (mcount)
            End Get
        End Property

        ''' <summary>
        ''' Counts only Status pairs and leaves Both pairs out.
        ''' </summary>
        Public ReadOnly Property CountStatusOnly() As Integer
            Get
                Dim mcount As Integer = 0
                If (mvarList Is Nothing) Then Return (0)
                For Each sPair As VSVGPairs.VSPair In mvarList.Values
                    If (sPair Is Nothing) Then Continue For
                    If (sPair.ControlStatus = ePairStatusControl.Status) Then
                        mcount += 1
                    End If
                Next
                Return (mcount)
            End Get
        End Property

    End Class

End Namespace
