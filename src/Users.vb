''' <summary>
''' Holds one user's record (name, password, rights, id and a page-access bitmask), with each
''' property reading or writing its backing field unchecked. page_access starts at
''' DefaultPageAccess, 127, which is the sum of all seven ePAGE_ACCESS flags, so a new user can
''' reach every page.
''' </summary>
Public Class Users
	Private mvarUserName As String = ""
	Private mvarPassword As String = ""
	Private mvarRights As Integer
	Private mvarID As Integer
	Private mvarPageAccess As Integer = DefaultPageAccess
	Public Const DefaultPageAccess As Integer = 127

	Public Property Rights As Integer
		Get
			Rights = mvarRights
		End Get
		Set(Value As Integer)
			mvarRights = Value
		End Set
	End Property

	Public Property password As String
		Get
			password = mvarPassword
		End Get
		Set(Value As String)
			mvarPassword = Value
		End Set
	End Property

	Public Property username As String
		Get
			username = mvarUserName
		End Get
		Set(Value As String)
			mvarUserName = Value
		End Set
	End Property
	Public Property page_access As Integer
		Get
			Return mvarPageAccess
		End Get
		Set(Value As Integer)
			mvarPageAccess = Value
		End Set
	End Property


	Public Property id As Integer
		Get
			id = mvarID
		End Get
		Set(Value As Integer)
			mvarID = Value
		End Set
	End Property

	''' <summary>
	''' Each flag is a single bit, so flags combine with Or and are tested with And; for example, 1
	''' Or 8 gives 9, meaning events and cameras.
	''' </summary>
	Public Enum ePAGE_ACCESS
		PAGE_ACCESS_EVENTS = 1
		PAGE_ACCESS_COUNTERS_TIMERS = 2
		PAGE_ACCESS_LOG = 4
		PAGE_ACCESS_CAMERAS = 8
		PAGE_ACCESS_DEVICE_CONTROL = 16
		PAGE_ACCESS_PLUGIN_MANAGEMENT = 32
		PAGE_ACCESS_DASHBOARD = 64
	End Enum

End Class
