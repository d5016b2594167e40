Namespace Classes
''' <summary>
''' Holds public fields only and has no logic of its own. PortName defaults to COM1, and
''' InstanceName, ID and LastError default to empty strings. The other strings start as Nothing.
''' </summary>
Public Class clsPlugInfo
   Public FileName As String
   Public PluginName As String
   Public Capabilities As Integer
   Public AccessLevel As Integer
   Public RegistrationStatus As String
   Public PlugVersion As String
   Public ProgID As String
   Public HSCOMPort As Boolean = False
   Public PortName As String = "COM1"
   Public SupportsMultipleInstances As Boolean
   Public SupportsMultipleInstancesSingleEXE As Boolean
   Public InstanceName As String = ""
   Public HSOwned As Boolean
   Public ID As String = ""
   Public LastError As String = ""
End Class
End Namespace
