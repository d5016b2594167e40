' Mirrors a time-zone record holding bias values and dates plus standard and daylight name
' buffers. Initialize allocates both buffers, and ReDim(63) gives each one 64 bytes.
Option Strict On
Option Explicit On

Imports Scheduler.Classes

Namespace Classes

    Public Structure TIME_ZONE_INFORMATION
        Public bias As Int32
        <VBFixedArray(63)>
        Public StandardName() As Byte
        Public StandardDate As SYSTEMTIME
        Public StandardBias As Int32
        <VBFixedArray(63)>
        Public DaylightName() As Byte
        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As Int32
        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure

End Namespace
