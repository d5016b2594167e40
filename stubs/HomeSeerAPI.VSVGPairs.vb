' Stands in for the maker's HomeSeerAPI library, which cannot be had here.
Imports Newtonsoft.Json

Namespace Global.HomeSeerAPI

    Public Class VSVGPairs

        ''' <summary>
        ''' Single is the older name of SingleValue and has the same value.
        ''' </summary>
        Public Enum VSVGPairType
            SingleValue = 0
            Range = 1
            [Single] = SingleValue
        End Enum

        ''' <summary>
        ''' Value to status text: a single value gives Status, a range gives the value formatted
        ''' with the range settings. Also says how the value is offered as a control.
        ''' </summary>
        <Serializable()>
        Public Class VSPair
            Private mvarControlStatus As ePairStatusControl

            Public ControlUse As ePairControlUse
            Public PairType As VSVGPairType
            Public Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public RangeStatusDivisor As Double
            Public ValueOffset As Double
            Public RangeStatusDecimals As Integer
            Public RangeStatusPrefix As String = ""
            Public RangeStatusSuffix As String = ""
            Public Status As String = ""
            Public PairButtonImage As String = ""
            Public HasScale As Boolean
            Public IncludeValues As Boolean = True
            Public StringList As String()
            Public Render As Enums.CAPIControlType
            Public Render_Location As Object
            Public PairButtonImageType As Object

            Public Sub New()
            End Sub

            Public Sub New(ControlStatus As ePairStatusControl)
                mvarControlStatus = ControlStatus
            End Sub

            <JsonProperty()>
            Public Property ControlStatus As ePairStatusControl
                Get
                    Return mvarControlStatus
                End Get
                Private Set(value As ePairStatusControl)
                    mvarControlStatus = value
                End Set
            End Property

            ''' <summary>
            ''' Moves the pair to another status kind; the pair list uses this when it re-files a
            ''' pair.
            ''' </summary>
            Public WriteOnly Property NewControlStatusUpdateForUtilityOnly As ePairStatusControl
                Set(value As ePairStatusControl)
                    mvarControlStatus = value
                End Set
            End Property

            Public Function GetPairString(Value As Double, ScaleText As String, AddlData As String()) As String
                If PairType = VSVGPairType.Range Then Return GetRangePairString(Value, ScaleText, AddlData)
                Return If(Status, "")
            End Function

            Public Function GetRangePairString(Value As Double, ScaleText As String, AddlData As String()) As String
                Dim s As String = PairText.RangeText(Value, RangeStatusDivisor, ValueOffset, RangeStatusDecimals,
                                                     RangeStatusPrefix, RangeStatusSuffix, IncludeValues, HasScale, ScaleText)
                If s = "" Then Return If(Status, "")
                Return s
            End Function
        End Class

        ''' <summary>
        ''' Value to graphic: the graphic shown for a single value or for a range of values.
        ''' </summary>
        <Serializable()>
        Public Class VGPair
            Public PairType As VSVGPairType
            Public Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public Graphic As String = ""

            Public Function GetGraphic(Value As Double) As String
                If PairType = VSVGPairType.Range Then
                    If Value >= RangeStart AndAlso Value <= RangeEnd Then Return If(Graphic, "")
                ElseIf Value = Me.Value Then
                    Return If(Graphic, "")
                End If
                Return ""
            End Function
        End Class

    End Class

    ''' <summary>
    ''' The text of a range status, shared by the legacy pairs and the modern status classes.
    ''' </summary>
    Friend Module PairText

        ''' <summary>
        ''' The scale placeholder a range text may hold; it is replaced by the device's scale text.
        ''' </summary>
        Friend Const ScaleToken As String = "@S@"

        ''' <summary>
        ''' Prefix, the value (divided by divisor when that is not 0, plus offset, with the given
        ''' decimals) and suffix. The value is left out when includeValue is False.
        ''' </summary>
        Friend Function RangeText(value As Double, divisor As Double, offset As Double, decimals As Integer,
                                  prefix As String, suffix As String, includeValue As Boolean,
                                  hasScale As Boolean, scaleText As String) As String
            Dim s As String = prefix
            If includeValue Then
                Dim v As Double = value
                If divisor <> 0 Then v = v / divisor
                v += offset
                s &= v.ToString("F" & Math.Max(0, decimals).ToString())
            End If
            s &= suffix
            If hasScale Then s = s.Replace(ScaleToken, If(scaleText, ""))
            Return s
        End Function

    End Module

End Namespace
