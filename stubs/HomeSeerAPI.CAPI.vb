' Stands in for the maker's HomeSeerAPI library, which cannot be had here.
Namespace Global.HomeSeerAPI

    Public Class CAPI

        Public Enum CAPIControlResponse
            Indeterminate = 0
            All_Success = 1
            Some_Failed = 2
            All_Failed = 3
        End Enum

        ''' <summary>
        ''' One way to control a device: the value it sets and how it is shown.
        ''' </summary>
        <Serializable()>
        Public Class CAPIControl

            <Serializable()>
            Public Class clsValueRange
                Public RangeStart As Double
                Public RangeEnd As Double
                Public RangeStatusDivisor As Double
                Public RangeStatusValueOffset As Double
                Public RangeStatusDecimals As Integer
                Public RangeStatusPrefix As String = ""
                Public RangeStatusSuffix As String = ""
                Public ScaleReplace As String = ""
                Public HasScale As Boolean
            End Class

            Public Ref As Integer
            Public CCIndex As Integer
            Public Label As String = ""
            Public ControlValue As Double
            Public ControlType As Enums.CAPIControlType
            Public ControlUse As ePairControlUse
            Public ControlLocation As Object
            Public ControlButtonType As Object
            Public ControlButtonCustom As String = ""
            Public ControlStringList As String()
            Public Range As clsValueRange
            Public SingleRangeEntry As Boolean

            Public Sub New()
            End Sub

            Public Sub New(dvRef As Integer)
                Ref = dvRef
            End Sub
        End Class

        ''' <summary>
        ''' A device's status as the web pages show it.
        ''' </summary>
        <Serializable()>
        Public Class CAPIStatus
            Public Value As Double
            Public Status As String = ""
            Public StatusHTML As String = ""
            Public ImageFile As String = ""
            Public ClassName As String = ""
        End Class

    End Class

End Namespace
