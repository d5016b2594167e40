''' <summary>
''' Holds log type labels as constants; only the warning label is defined.
''' </summary>
Public Class LogType
    Public Const LOG_TYPE_WARNING As String = "Warning"
End Class
