' Keeps a set of value-to-graphic pairs in a Hashtable. A single-value pair is keyed by its Value
' and a range pair by its RangeStart, both turned to strings with ToString. GetGraphic,
' GetPairByValue and ContainsValue find a stored pair with the same value or a range that contains
' the number. New pairs enter through SetValue, which runs AddAPair: it checks the pair, tests it
' against stored ranges with CheckRangePair, removes the entry it replaces with
' CheckRemovePair_Util and stores it with AddAPair_Util. The ClearValue methods and ClearAll take
' entries out, and internalPairs hands the same table to code in the assembly.
Imports HomeSeerAPI

Namespace Classes
<Serializable()> Public Class clsVGPairs

#Region "Vars"
    ''' <summary>
    ''' Maps a key string to a VGPair, so a lookup must format the number exactly as it was
    ''' formatted when the pair was stored.
    ''' </summary>
    Private mvarList As Hashtable
    Public PairsProtected As Boolean = False
#End Region

    Public Sub New()
        Me.mvarList = New Hashtable
    End Sub

    ''' <summary>
    ''' Returns the graphic for a number. An exact key hit serves either pair type; otherwise the
    ''' first range whose bounds include Value wins. For example, with a range 10..20 keyed "10",
    ''' Value 15 misses the key and is found in the scan. Gives "" when nothing matches, and returns
    ''' error text instead of throwing, for example when the table is Nothing.
    ''' </summary>
    Public Function GetGraphic(ByVal Value As Double) As String
        Try
            Dim pair As VSVGPairs.VGPair
            If (mvarList.ContainsKey(Value.ToString)) Then
                pair = CType(mvarList(Value.ToString), VSVGPairs.VGPair)
                ' A key stored with a Nothing entry falls through to the range scan instead of
                ' failing.
                If (pair Is Nothing) Then GoTo SwitchRefresh
                If (pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                    Return pair.GetGraphic(Value)
                ElseIf (pair.PairType = VSVGPairs.VSVGPairType.Range) Then
                    Return pair.GetGraphic(Value)
                End If
            End If
SwitchRefresh:
            ' Hashtable order is not defined, so if stored ranges overlap, which one is returned
            ' is not fixed.
            For Each pair In mvarList.Values
                If (pair Is Nothing) Then Continue For
                If (pair.PairType = VSVGPairs.VSVGPairType.Range) Then
                    If (Value >= pair.RangeStart And Value <= pair.RangeEnd) Then
                        Return pair.GetGraphic(Value)
                    End If
                End If
            Next
            Return ""
        Catch ex As Exception
            Return "Error getting graphic pair: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Scans every pair rather than looking up the key, so it finds a range by any number inside
    ''' it, not only its start. Returns Nothing for an empty or missing table, for no match, or on
    ''' any exception.
    ''' </summary>
    Public Function GetPairByValue(ByVal Value As Double) As VSVGPairs.VGPair
        If (Me.mvarList Is Nothing) Then Return Nothing
        If (Me.mvarList.Count < 1) Then Return Nothing
        Try
            For Each pair As VSVGPairs.VGPair In Me.mvarList.Values
                If (pair Is Nothing) Then Continue For
                If (pair.PairType = VSVGPairs.VSVGPairType.SingleValue And pair.Value = Value) Then Return pair
                If (pair.PairType = VSVGPairs.VSVGPairType.Range) Then
                    If (Value >= pair.RangeStart And Value <= pair.RangeEnd) Then Return pair
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives code in the same assembly the table object itself. A Set replaces it wholesale without
    ''' passing through AddAPair's checks.
    ''' </summary>
    Friend Property internalPairs() As Hashtable
        Get
            Return mvarList
        End Get
        Set(ByVal Value As Hashtable)
            mvarList = Value
        End Set
    End Property

    ''' <summary>
    ''' Reports only whether a match exists. The Value comparison is made for range pairs too, and
    ''' any exception during the scan ends it with False.
    ''' </summary>
    Public Function ContainsValue(ByVal value As Double) As Boolean
        If (Me.mvarList Is Nothing) Then Return False
        If (Me.mvarList.Count < 1) Then Return False
        Try
            For Each pair As VSVGPairs.VGPair In Me.mvarList.Values
                If (pair.Value = value) Then Return True
                If (pair.PairType = VSVGPairs.VSVGPairType.Range) Then
                    If (pair.RangeStart <= value And pair.RangeEnd >= value) Then Return True
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty array, when the table is missing or empty. Nothing entries are
    ''' left out.
    ''' </summary>
    Public Function GetAllPairs() As VSVGPairs.VGPair()
        If (Me.mvarList Is Nothing) Then Return Nothing
        If (Me.mvarList.Count < 1) Then Return Nothing
        Dim lst As New System.Collections.Generic.List(Of VSVGPairs.VGPair)
        Dim valPair As VSVGPairs.VGPair = Nothing
        For Each valPair In mvarList.Values
            If (valPair Is Nothing) Then Continue For
            lst.Add(valPair)
        Next
        Return lst.ToArray()
    End Function

    ''' <summary>
    ''' Exact key lookup used by AddAPair. Hashtable's indexer gives Nothing for an absent key, so
    ''' the result is a one-element array or Nothing, never an empty array.
    ''' </summary>
    Private Function GetPair(ByVal Value As Double) As VSVGPairs.VGPair()
        Dim lst As New System.Collections.Generic.List(Of VSVGPairs.VGPair)
        Dim valPair As VSVGPairs.VGPair = Nothing
        Try
            valPair = CType(mvarList.Item(Value.ToString), VSVGPairs.VGPair)
        Catch ex As Exception
            valPair = Nothing
        End Try
        If (Not valPair Is Nothing) Then lst.Add(valPair)
        If (lst.Count > 0) Then Return lst.ToArray()
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes the first entry whose start and end both equal the arguments. Returning right after
    ''' Remove stops the For Each before it moves on over the changed table. With no match the
    ''' function ends without a Return and yields False, the Boolean default.
    ''' </summary>
    Public Function ClearValueByRange(ByVal RangeStart As Double, ByVal RangeEnd As Double) As Boolean
        Try
            For Each str As String In mvarList.Keys
                Dim pr As VSVGPairs.VGPair = CType(mvarList(str), VSVGPairs.VGPair)
                If Not (pr Is Nothing) Then
                    If (pr.RangeStart = RangeStart And pr.RangeEnd = RangeEnd) Then
                        mvarList.Remove(str) : Return True
                    End If
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes by key only, so ClearValue(10) removes a single pair for 10 or a range starting at
    ''' 10. A number inside a range but not at its start removes nothing and returns False.
    ''' </summary>
    Public Function ClearValue(ByVal Value As Double) As Boolean
        Try
            Dim bRet As Boolean = False
            If (mvarList.ContainsKey(Value.ToString)) Then mvarList.Remove(Value.ToString) : bRet = True
            Return bRet
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the table rather than clearing it, so a Hashtable obtained earlier through
    ''' internalPairs keeps the old entries.
    ''' </summary>
    Public Sub ClearAll()
        mvarList = New Hashtable
    End Sub

    ''' <summary>
    ''' Returns True when the incoming Pair may sit beside the stored fPair. An identical range is
    ''' not a conflict, so it can be replaced. A start or end inside fPair, or a range covering
    ''' fPair, is a conflict. Example: with fPair 10..20, Pair 15..30 fails the start test and range
    ''' 5..25 fails the covering test.
    ''' </summary>
    Public Function CheckRangePair(ByRef fPair As VSVGPairs.VGPair, ByRef Pair As VSVGPairs.VGPair) As Boolean
        If (fPair Is Nothing And Pair Is Nothing) Then Return True
        If (fPair Is Nothing) Then Return False
        If (Pair Is Nothing) Then Return False
        If (fPair.PairType = VSVGPairs.VSVGPairType.Range) Then
            'fPair is a range pair.
            'Check start and end values for conflict
            If (Pair.RangeStart = fPair.RangeStart And Pair.RangeEnd = fPair.RangeEnd) Then Return True
            If (Pair.RangeStart >= fPair.RangeStart And Pair.RangeEnd <= fPair.RangeEnd) Then Return False
            If (Pair.RangeStart >= fPair.RangeStart And Pair.RangeStart <= fPair.RangeEnd) Then Return False
            If (Pair.RangeEnd >= fPair.RangeStart And Pair.RangeEnd <= fPair.RangeEnd) Then Return False
            If (Pair.PairType = VSVGPairs.VSVGPairType.Range And Pair.RangeStart <= fPair.RangeStart And Pair.RangeEnd >= fPair.RangeEnd) Then Return False
        End If
        ' A stored single-value fPair never blocks the incoming pair here.
        Return True
    End Function

    Private Function AddAPair(ByRef Pair As VSVGPairs.VGPair) As Boolean
        If (Pair Is Nothing) Then Return False
        If (Pair.PairType <> VSVGPairs.VSVGPairType.SingleValue And Pair.PairType <> VSVGPairs.VSVGPairType.Range) Then Return False
        'Check values
        Dim bSingle As Boolean = (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue)
        ' A single pair whose graphic for its own value is empty is refused.
        If (bSingle And StringIsNullOrEmpty(Pair.GetGraphic(Pair.Value))) Then Return False
        Dim fPair As VSVGPairs.VGPair
        If (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
            'Getting a pair that is a single value
            Dim pairArr As VSVGPairs.VGPair() = Nothing
            Try
                ' For a single pair only the entry stored under the same key is compared; ranges
                ' stored under other keys are not checked.
                pairArr = Me.GetPair(Pair.Value)
                If (pairArr Is Nothing) Then
                    If (AddAPair_Util(Pair) = False) Then
                        Return False
                    End If
                Else
                    'Check that this does not conflict with another range pair
                    For Each fPair In pairArr
                        If (Not fPair Is Nothing) Then
                            If (Me.CheckRangePair(fPair, Pair) = False) Then Return False
                        End If
                    Next
                    ' All checks finish before any removal, so a refused pair leaves the table
                    ' unchanged.
                    For Each fPair In pairArr
                        If (Not fPair Is Nothing) Then
                            ' Drops the entry under the same key so that the following Add does
                            ' not meet a duplicate key.
                            Me.CheckRemovePair_Util(fPair, Pair)
                        End If
                    Next
                    If (AddAPair_Util(Pair) = False) Then
                        Return False
                    End If
                End If
                Return True
            Catch ex As Exception
                WriteMon("Warning", "Exception adding a (single) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End If
        'Now check for other range pairs that might conflict with this pair
        Try
            ' Every stored pair is checked against the new range, then the entry under the same
            ' start, if any, is replaced. Re-adding 10..20 passes CheckRangePair, removes the old
            ' key "10" and stores the new pair.
            Dim pairArr As VSVGPairs.VGPair() = Me.GetPair(Pair.RangeStart)
            If (pairArr Is Nothing) Then
                For Each fPair In mvarList.Values()
                    If (Not fPair Is Nothing) Then
                        If (Me.CheckRangePair(fPair, Pair) = False) Then Return False
                    End If
                Next
                'Add pair
                If (AddAPair_Util(Pair) = False) Then
                    Return False
                End If
            Else
                For Each fPair In mvarList.Values()
                    If (Not fPair Is Nothing) Then
                        If (Me.CheckRangePair(fPair, Pair) = False) Then Return False
                    End If
                Next
                For Each fPair In pairArr
                    If (Not fPair Is Nothing) Then
                        Me.CheckRemovePair_Util(fPair, Pair)
                    End If
                Next
                If (AddAPair_Util(Pair) = False) Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            WriteMon("Warning", "Exception adding a (range) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hashtable.Add throws on a key already present; that exception is logged and turned into
    ''' False, so an entry left under the same key makes the add fail.
    ''' </summary>
    Private Function AddAPair_Util(ByRef Pair As VSVGPairs.VGPair) As Boolean
        If (Pair Is Nothing) Then Return False
        Try
            If (Pair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
                mvarList.Add(Pair.Value.ToString, Pair)
                Return True
            End If
            mvarList.Add(Pair.RangeStart.ToString, Pair)
            Return True
        Catch ex As Exception
            WriteMon("Warning", "Exception adding a (single VGPair) pair to the collection: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the stored fPair only when the incoming pair has the same value, or the same start
    ''' for a range. Hashtable.Remove of an absent key does nothing.
    ''' </summary>
    Private Sub CheckRemovePair_Util(ByRef fPair As VSVGPairs.VGPair, ByRef Pair As VSVGPairs.VGPair)
        If (fPair.PairType = VSVGPairs.VSVGPairType.SingleValue) Then
            If (Pair.Value = fPair.Value) Then
                Try
                    mvarList.Remove(fPair.Value.ToString)
                Catch ex As Exception
                End Try
            End If
        Else
            If (Pair.RangeStart = fPair.RangeStart) Then
                Try
                    mvarList.Remove(fPair.RangeStart.ToString)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public way to add or replace a pair. It first creates the table if internalPairs set it to
    ''' Nothing.
    ''' </summary>
    Public Function SetValue(ByRef Pair As VSVGPairs.VGPair) As Boolean
        If (mvarList Is Nothing) Then mvarList = New Hashtable
        Return AddAPair(Pair)
    End Function

    ''' <summary>
    ''' Counts every stored entry, including Nothing entries that GetAllPairs skips.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            If (Me.mvarList Is Nothing) Then Return 0
            Return Me.mvarList.Count
        End Get
    End Property

End Class
End Namespace
