' Stands in for the maker's HomeSeer.PluginSdk library, which cannot be had here.
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeerAPI

Namespace Global.HomeSeer.PluginSdk.Devices

    ''' <summary>
    ''' Only Normal is declared here. The SDK's EFeatureDisplayType also has Important and Hidden,
    ''' so a feature can only carry the normal display type in this stub.
    ''' </summary>
    Public Enum EFeatureDisplayType
        Normal = 0
    End Enum

    ''' <summary>
    ''' What a device is: the API it belongs to, its type number and a short text.
    ''' </summary>
    Public Class TypeInfo
        Public Property ApiType As DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI
        Public Property DeviceType As Integer
        Public Property Summary As String = ""
    End Class

    ''' <summary>
    ''' Data a plug-in keeps with a device or feature.
    ''' </summary>
    Public Class PlugExtraData
        Public Property NamedData As New Dictionary(Of String, Object)
        Public Property UnNamedData As New List(Of Object)
    End Class

    ''' <summary>
    ''' A span of values and how a value in it is written: prefix, the value (divided by Divisor
    ''' when that is not 0, plus Offset, with DecimalPlaces decimals) and suffix.
    ''' </summary>
    Public Class ValueRange
        Public Property Min As Double
        Public Property Max As Double
        Public Property DecimalPlaces As Integer
        Public Property Prefix As String = ""
        Public Property Suffix As String = ""
        Public Property Divisor As Double
        Public Property Offset As Double
        Public Property ShowValue As Boolean = True
        Public Property HasScale As Boolean

        Public Sub New(min As Double, max As Double)
            Me.Min = min
            Me.Max = max
        End Sub

        Friend Function IsValueInRange(value As Double) As Boolean
            Return value >= Min AndAlso value <= Max
        End Function

        Friend Function GetStringForValue(value As Double) As String
            Return PairText.RangeText(value, Divisor, Offset, DecimalPlaces, Prefix, Suffix, ShowValue, HasScale, "")
        End Function

        Friend Function Clone() As ValueRange
            Return DirectCast(MemberwiseClone(), ValueRange)
        End Function
    End Class

    ''' <summary>
    ''' The label and graphic shown for a value or a range of values.
    ''' </summary>
    Public Class StatusGraphic
        Public Property Label As String = ""
        Public Property Graphic As String = ""
        Public Property Value As Double
        Public Property IsRange As Boolean
        Public Property TargetRange As New ValueRange(0, 0)
        Public Property ControlUse As EControlUse

        Public Property RangeMin As Double
            Get
                Return TargetRange.Min
            End Get
            Set(value As Double)
                TargetRange.Min = value
            End Set
        End Property

        Public Property RangeMax As Double
            Get
                Return TargetRange.Max
            End Get
            Set(value As Double)
                TargetRange.Max = value
            End Set
        End Property

        Public Function Clone() As StatusGraphic
            Dim c As StatusGraphic = DirectCast(MemberwiseClone(), StatusGraphic)
            c.TargetRange = TargetRange.Clone()
            Return c
        End Function

        ''' <summary>
        ''' The single value, or the start of the range.
        ''' </summary>
        Public Function GetTargetValue() As Double
            If IsRange Then Return RangeMin
            Return Value
        End Function

        Friend Function IsValueInRange(value As Double) As Boolean
            If IsRange Then Return TargetRange.IsValueInRange(value)
            Return value = Me.Value
        End Function

        ''' <summary>
        ''' True with the text for value when value is this graphic's and there is text to show:
        ''' the range text for a range (or Label when that is empty), else Label.
        ''' </summary>
        Public Function TryGetLabelForValue(ByRef label As String, value As Double, additionalData As String()) As Boolean
            If Not IsValueInRange(value) Then Return False
            Dim s As String = ""
            If IsRange Then s = TargetRange.GetStringForValue(value)
            If s = "" Then s = Me.Label
            If String.IsNullOrEmpty(s) Then Return False
            label = s
            Return True
        End Function
    End Class

    Public Class StatusGraphicCollection
        Private ReadOnly mvarList As New List(Of StatusGraphic)

        ''' <summary>
        ''' The first graphic that covers targetValue, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(targetValue As Double) As StatusGraphic
            Get
                For Each g As StatusGraphic In mvarList
                    If g.IsValueInRange(targetValue) Then Return g
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mvarList.Count
            End Get
        End Property

        Public ReadOnly Property Values As List(Of StatusGraphic)
            Get
                Return New List(Of StatusGraphic)(mvarList)
            End Get
        End Property

        Friend Sub Add(graphic As StatusGraphic)
            mvarList.Add(graphic)
        End Sub
    End Class

    ''' <summary>
    ''' What devices and features share. Each setter records the property as changed until
    ''' RevertChanges clears the record.
    ''' </summary>
    Public MustInherit Class AbstractHsDevice
        Private ReadOnly mvarData As New Dictionary(Of String, Object)
        Private ReadOnly mvarChanges As New Dictionary(Of String, Object)

        Protected Sub New(ref As Integer)
            Me.Ref = ref
        End Sub

        Public ReadOnly Property Ref As Integer

        Protected Function GetValue(Of T)(name As String) As T
            Dim o As Object = Nothing
            If mvarData.TryGetValue(name, o) AndAlso o IsNot Nothing Then Return DirectCast(o, T)
            Return Nothing
        End Function

        Protected Sub SetValue(name As String, value As Object)
            mvarData(name) = value
            mvarChanges(name) = value
        End Sub

        ''' <summary>
        ''' Forgets the recorded changes; the values stay as set.
        ''' </summary>
        Public Sub RevertChanges()
            mvarChanges.Clear()
        End Sub

        Public Property Name As String
            Get
                Return GetValue(Of String)(NameOf(Name))
            End Get
            Set(value As String)
                SetValue(NameOf(Name), value)
            End Set
        End Property

        Public Property Address As String
            Get
                Return GetValue(Of String)(NameOf(Address))
            End Get
            Set(value As String)
                SetValue(NameOf(Address), value)
            End Set
        End Property

        Public Property [Interface] As String
            Get
                Return GetValue(Of String)(NameOf([Interface]))
            End Get
            Set(value As String)
                SetValue(NameOf([Interface]), value)
            End Set
        End Property

        Public Property Location As String
            Get
                Return GetValue(Of String)(NameOf(Location))
            End Get
            Set(value As String)
                SetValue(NameOf(Location), value)
            End Set
        End Property

        Public Property Location2 As String
            Get
                Return GetValue(Of String)(NameOf(Location2))
            End Get
            Set(value As String)
                SetValue(NameOf(Location2), value)
            End Set
        End Property

        Public Property UserNote As String
            Get
                Return GetValue(Of String)(NameOf(UserNote))
            End Get
            Set(value As String)
                SetValue(NameOf(UserNote), value)
            End Set
        End Property

        Public Property UserAccess As String
            Get
                Return GetValue(Of String)(NameOf(UserAccess))
            End Get
            Set(value As String)
                SetValue(NameOf(UserAccess), value)
            End Set
        End Property

        Public Property VoiceCommand As String
            Get
                Return GetValue(Of String)(NameOf(VoiceCommand))
            End Get
            Set(value As String)
                SetValue(NameOf(VoiceCommand), value)
            End Set
        End Property

        Public Property Status As String
            Get
                Return GetValue(Of String)(NameOf(Status))
            End Get
            Set(value As String)
                SetValue(NameOf(Status), value)
            End Set
        End Property

        Public Property StatusString As String
            Get
                Return GetValue(Of String)(NameOf(StatusString))
            End Get
            Set(value As String)
                SetValue(NameOf(StatusString), value)
            End Set
        End Property

        Public Property DisplayedStatus As String
            Get
                Return GetValue(Of String)(NameOf(DisplayedStatus))
            End Get
            Set(value As String)
                SetValue(NameOf(DisplayedStatus), value)
            End Set
        End Property

        Public Property Value As Double
            Get
                Return GetValue(Of Double)(NameOf(Value))
            End Get
            Set(value As Double)
                SetValue(NameOf(Value), value)
            End Set
        End Property

        Public Property Version As Double
            Get
                Return GetValue(Of Double)(NameOf(Version))
            End Get
            Set(value As Double)
                SetValue(NameOf(Version), value)
            End Set
        End Property

        Public Property LastChange As Date
            Get
                Return GetValue(Of Date)(NameOf(LastChange))
            End Get
            Set(value As Date)
                SetValue(NameOf(LastChange), value)
            End Set
        End Property

        Public Property Misc As UInteger
            Get
                Return GetValue(Of UInteger)(NameOf(Misc))
            End Get
            Set(value As UInteger)
                SetValue(NameOf(Misc), value)
            End Set
        End Property

        Public Property AssociatedDevices As HashSet(Of Integer)
            Get
                Return GetValue(Of HashSet(Of Integer))(NameOf(AssociatedDevices))
            End Get
            Set(value As HashSet(Of Integer))
                SetValue(NameOf(AssociatedDevices), value)
            End Set
        End Property

        Public Property IsValueInvalid As Boolean
            Get
                Return GetValue(Of Boolean)(NameOf(IsValueInvalid))
            End Get
            Set(value As Boolean)
                SetValue(NameOf(IsValueInvalid), value)
            End Set
        End Property

        Public Property Relationship As Enums.eRelationship
            Get
                Return GetValue(Of Enums.eRelationship)(NameOf(Relationship))
            End Get
            Set(value As Enums.eRelationship)
                SetValue(NameOf(Relationship), value)
            End Set
        End Property

        Public Property TypeInfo As TypeInfo
            Get
                Return GetValue(Of TypeInfo)(NameOf(TypeInfo))
            End Get
            Set(value As TypeInfo)
                SetValue(NameOf(TypeInfo), value)
            End Set
        End Property

        Public Property PlugExtraData As PlugExtraData
            Get
                Return GetValue(Of PlugExtraData)(NameOf(PlugExtraData))
            End Get
            Set(value As PlugExtraData)
                SetValue(NameOf(PlugExtraData), value)
            End Set
        End Property
    End Class

    Public Class HsDevice
        Inherits AbstractHsDevice

        Public Sub New(ref As Integer)
            MyBase.New(ref)
        End Sub
    End Class

    ''' <summary>
    ''' A feature of a device: its value with the controls and status graphics that go with it.
    ''' </summary>
    Public Class HsFeature
        Inherits AbstractHsDevice

        Public Sub New(ref As Integer)
            MyBase.New(ref)
        End Sub

        Public ReadOnly Property StatusControls As New StatusControlCollection
        Public ReadOnly Property StatusGraphics As New StatusGraphicCollection

        Public Property AdditionalStatusData As List(Of String)
            Get
                Return GetValue(Of List(Of String))(NameOf(AdditionalStatusData))
            End Get
            Set(value As List(Of String))
                SetValue(NameOf(AdditionalStatusData), value)
            End Set
        End Property

        Public Property DisplayType As EFeatureDisplayType
            Get
                Return GetValue(Of EFeatureDisplayType)(NameOf(DisplayType))
            End Get
            Set(value As EFeatureDisplayType)
                SetValue(NameOf(DisplayType), value)
            End Set
        End Property

        Public Property Image As String
            Get
                Return GetValue(Of String)(NameOf(Image))
            End Get
            Set(value As String)
                SetValue(NameOf(Image), value)
            End Set
        End Property

        Public ReadOnly Property DisplayPriority As Integer
            Get
                Return GetValue(Of Integer)(NameOf(DisplayPriority))
            End Get
        End Property

        Public Sub SetDisplayPriority(priority As Integer)
            SetValue(NameOf(DisplayPriority), priority)
        End Sub

        Public Sub AddStatusControls(controls As List(Of StatusControl))
            For Each c As StatusControl In controls
                StatusControls.Add(c)
            Next
            SetValue(NameOf(StatusControls), StatusControls)
        End Sub

        Public Sub AddStatusGraphics(graphics As List(Of StatusGraphic))
            For Each g As StatusGraphic In graphics
                StatusGraphics.Add(g)
            Next
            SetValue(NameOf(StatusGraphics), StatusGraphics)
        End Sub

        Public Function HasGraphicForValue(value As Double) As Boolean
            Return StatusGraphics(value) IsNot Nothing
        End Function
    End Class

End Namespace

Namespace Global.HomeSeer.PluginSdk.Devices.Controls

    ''' <summary>
    ''' Same numbers as HomeSeerAPI.ePairControlUse.
    ''' </summary>
    Public Enum EControlUse
        ''' <summary>
        ''' Only the first five control uses are declared here. The SDK's EControlUse goes on with
        ''' many more, such as play, pause and stop, so any use above OnAlternate has no name in
        ''' this stub.
        ''' </summary>
        NotSpecified = 0
        [On] = 1
        Off = 2
        [Dim] = 3
        OnAlternate = 4
    End Enum

    ''' <summary>
    ''' A control offered for a feature: the value (or range of values) it sets and how it is shown.
    ''' </summary>
    Public Class StatusControl
        Public Property Label As String = ""
        Public Property ControlType As Enums.CAPIControlType
        Public Property ControlUse As EControlUse
        Public Property TargetValue As Double
        Public Property IsRange As Boolean
        Public Property TargetRange As New ValueRange(0, 0)
        Public Property Location As Object
        Public Property ButtonImage As String = ""
        Public Property ButtonImageType As Object
        Public Property ControlStates As List(Of String)

        ''' <summary>
        ''' Set when the control came from a legacy pair that was also a status.
        ''' </summary>
        Friend AlsoStatus As Boolean

        Friend Function IsValueInRange(value As Double) As Boolean
            If IsRange Then Return TargetRange.IsValueInRange(value)
            Return value = TargetValue
        End Function

        ''' <summary>
        ''' The range text for a range (or Label when that is empty), else Label.
        ''' </summary>
        Public Function GetLabelForValue(value As Double, additionalData As String()) As String
            Dim s As String = ""
            If IsRange Then s = TargetRange.GetStringForValue(value)
            If s = "" Then s = Label
            Return s
        End Function
    End Class

    Public Class StatusControlCollection
        Private ReadOnly mvarList As New List(Of StatusControl)

        ''' <summary>
        ''' The first control that covers targetValue, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(targetValue As Double) As StatusControl
            Get
                For Each c As StatusControl In mvarList
                    If c.IsValueInRange(targetValue) Then Return c
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mvarList.Count
            End Get
        End Property

        Public ReadOnly Property Values As List(Of StatusControl)
            Get
                Return New List(Of StatusControl)(mvarList)
            End Get
        End Property

        Friend Sub Add(control As StatusControl)
            mvarList.Add(control)
        End Sub
    End Class

    ''' <summary>
    ''' A request to a plug-in to set a device to a control's value.
    ''' </summary>
    Public Class ControlEvent
        Public Property TargetRef As Integer
        Public Property CCIndex As Integer
        Public Property Label As String = ""
        Public Property ControlValue As Double
        Public Property ControlType As Enums.CAPIControlType
        Public Property ControlUse As EControlUse
        Public Property ControlStrings As String()
    End Class

End Namespace
