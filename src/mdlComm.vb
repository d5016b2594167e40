' Declares the codes and data shapes of a license and account exchange: the action requested, the
' license type, the response codes with their texts, and the overall result. clsLicenseData holds
' one license's data for local use. clsHSJSON models a message as a header plus an untyped info
' object, with nested classes for licenses, services, accounts and responses. Nothing here sends,
' parses or checks anything; the members are enums and plain get/set properties.
Imports System.ComponentModel

Public Module mdlComm
    ''' <summary>
    ''' Numbered from 1, so no member matches the 0 of an unset Integer.
    ''' </summary>
    Public Enum eHSJSON_Action
        HomeSeer_Registration = 1
        HomeSeer_Upgrade = 2
        Token_Request = 3
        Token_Transfer = 4
        myHS_Create_Account = 5
        myHS_Get_Subscription_Info = 6
        myHS_Add_System_To_Subscription = 7
        myHS_Replace_Primary_System = 8
        myHS_CheckLogin = 9
    End Enum

    ''' <summary>
    ''' Original is 0, so an Integer license_type_code left at its default matches it.
    ''' </summary>
    Public Enum eHSJSON_License_Type
        Original = 0
        'Old
        [New] = 1
        'New
    End Enum

    ''' <summary>
    ''' Each Description attribute holds the text for its code and can be read through
    ''' System.ComponentModel's DescriptionAttribute on the enum field. The values run from 0 to 32
    ''' without gaps, then jump to 100 and 300.
    ''' </summary>
    Public Enum eHSJSON_Response
        <Description("A license is required.")> No_License = 0
        <Description("An upgrade and qualifying license are required.")> No_Licenses = 1 ' Dual level
        <Description("Product has been registered.")> OK = 2
        <Description("Upgrade has been registered.")> OK_Upgrade = 3
        <Description("This license is not valid.")> Invalid = 4 ' Customer Service
        <Description("License does not match product.")> No_LicenseMatch = 5
        <Description("Version does not match product.")> No_VersionMatch = 6
        <Description("No unlocks left for this product.")> No_Unlocks = 7
        <Description("This license/password combination is not valid.")> InvalidLP = 8 ' Customer Service
        <Description("Services request completed.")> OK_Services = 9
        <Description("Transfer request completed.")> OK_Transfer = 10
        <Description("This upgrade requires a qualifying HomeSeer license.")> Needs_HomeSeerQualifier = 11
        <Description("This upgrade requires a qualifying HS4 license.")> Needs_HS4Qualifier = 12
        <Description("This license must be registered.")> No_Registration = 13
        <Description("This license cannot be used for upgrading.")> No_Upgrade = 14
        <Description("This license cannot be used for this upgrade.")> Wrong_Upgrade = 15
        <Description("A myHS account was created. An email has been sent to the address provided. Please follow the instructions in the email to complete the verification process.")> myHS_Account_Created = 16
        <Description("Please enter a valid HomeSeer License/Password combination.")> myHS_Bad_PasswordCombo = 17
        <Description("That username is taken.")> myHS_Username_Taken = 18
        <Description("That license is already registered to another account.")> myHS_License_Already_Registered = 19
        <Description("GUID generation failed.")> myHS_GUID_Gen_Failure = 20
        <Description("Email address failed format verification.")> myHS_Email_Address_Failure = 21
        <Description("Failed to create user. Please retry or contact Customer Support.")> my_Create_User_Failure = 22
        <Description("Account password must have at least one upper case letter, one number, and one special character.")> myHS_Password_Validation_Failure = 23
        <Description("You are not authorized for these features.")> myHS_No_Authorization = 24
        <Description("Your old License/Password combination was not found.")> myHS_No_LicPass_Old = 25
        <Description("Your new License/Password combination was not found.")> myHS_No_LicPass_New = 26
        <Description("Your primary license has been changed.")> myHS_Primary_License_Changed = 27
        <Description("A subscription is required to use the additional features.")> myHS_No_Subscription = 28
        <Description("Maximum licenses allowed has been reached.")> myHS_Max_Lic_Allowed = 29
        <Description("That License/Password combination was not found.")> myHS_LicPass_Not_Found = 30
        <Description("The system has been added to the subscription.")> myHS_System_Added = 31
        <Description("That Username/Password combination was not found.")> myHS_UserPass_Not_Found = 32


        ''' <summary>
        ''' General has no Description, so a lookup of its text finds no attribute.
        ''' </summary>
        General = 100
        <Description("This license/password combination is incorrect.")> BadPassword = 300
    End Enum

    ''' <summary>
    ''' Starts at 1: a default 0 matches no member.
    ''' </summary>
    Public Enum eHSJSON_ResultType
        hs3_license_needed = 1
        hs4_license_needed = 2
    End Enum

    ''' <summary>
    ''' Successful is 0, so an unset value of this type reads as success.
    ''' </summary>
    Public Enum eHSJSON_Result
        Successful = 0 ' all good
        Unsuccessful = 1 'HS or myHS Unable to process request
    End Enum

    ''' <summary>
    ''' A mutable holder of one license with its unlock count, status, ID and address. Each property
    ''' reads and writes its backing field with no checks, and the string fields start as Nothing.
    ''' </summary>
    Public Class clsLicenseData
        Private _License As clsHSJSON.clsLicense
        Private _AlgData1 As String
        Private _UnlocksLeft As Integer
        Private _Status As String
        Private _HSID As String
        Private _IPAddress As String

        Property License As clsHSJSON.clsLicense
            Get
                Return _License
            End Get
            Set(value As clsHSJSON.clsLicense)
                _License = value
            End Set
        End Property

        Property AlgData1 As String
            Get
                Return _AlgData1
            End Get
            Set(value As String)
                _AlgData1 = value
            End Set
        End Property

        Property UnlocksLeft As Integer
            Get
                Return _UnlocksLeft
            End Get
            Set(value As Integer)
                _UnlocksLeft = value
            End Set
        End Property

        Property Status As String
            Get
                Return _Status
            End Get
            Set(value As String)
                _Status = value
            End Set
        End Property

        Property HSID As String
            Get
                Return _HSID
            End Get
            Set(value As String)
                _HSID = value
            End Set
        End Property

        Property IPAddress As String
            Get
                Return _IPAddress
            End Get
            Set(value As String)
                _IPAddress = value
            End Set
        End Property

    End Class

    Public Class clsHSJSON

        Public Class clsHeader
            Public Property source As String
            ''' <summary>
            ''' version is a Decimal and action_code an Integer, while result_code is kept as a
            ''' String.
            ''' </summary>
            Public Property version As Decimal
            Public Property action_code As Integer
            Public Property action As String
            Public Property result_code As String
            Public Property result As String
        End Class

        Public Class clsLicenses
            ''' <summary>
            ''' Starts as an empty list, so a new object can be added to without a Nothing check.
            ''' </summary>
            Public Property licenses As New List(Of clsLicense)
        End Class

        Public Class clsServices
            ''' <summary>
            ''' Both lists start empty, so a new object can be filled without Nothing checks.
            ''' </summary>
            Public Property licenses As New List(Of clsLicense)
            Public Property services As New List(Of String)
        End Class

        Public Class clsLicense
            Public Property ID As String
            Public Property password As String
            Public Property productID As String
            Public Property version As String
            ''' <summary>
            ''' An Integer code next to the text in license_type; 0 matches
            ''' eHSJSON_License_Type.Original.
            ''' </summary>
            Public Property license_type_code As Integer
            Public Property license_type As String
        End Class

        Public Class cls_myHS_Account
            Public Property username As String
            Public Property password As String
        End Class

        Public Class cls_myHS_Account_Create
            Public Property ID As String
            Public Property password As String
            Public Property email As String
            Public Property account_password As String
        End Class

        ''' <summary>
        ''' Has the same four properties as cls_myHS_Account_AddSystem, but the two stay separate
        ''' types.
        ''' </summary>
        Public Class cls_myHS_Account_ReplacePrimary
            Public Property username As String
            Public Property password As String
            Public Property license As String
            Public Property lic_password As String
        End Class

        Public Class cls_myHS_Account_AddSystem
            Public Property username As String
            Public Property password As String
            Public Property license As String
            Public Property lic_password As String
        End Class

        Public Class clsResponse
            Public Property type_code As String
            Public Property type_desc As String
            Public Property Product_Name As String
            Public Property Product_Type As String
            Public Property productID As String
            Public Property Sku As String
            ''' <summary>
            ''' HS_Type starts at eHS_Type.Normal, while response_info is an untyped Object left as
            ''' Nothing.
            ''' </summary>
            Public Property HS_Type As Integer = eHS_Type.Normal
            Public Property response_info As Object

            ''' <summary>
            ''' Nested inside clsResponse, but no property of clsResponse refers to it.
            ''' </summary>
            Public Class clsSubscription
                Public Property HasSubscription As Boolean
                Public Property AtSystemLimit As Boolean
                Public Property PrimaryLicense As String
            End Class

        End Class

        ''' <summary>
        ''' Starts as a new clsHeader, so a new message's header is not Nothing until it is
        ''' replaced.
        ''' </summary>
        Public Property header As New clsHeader

        Public Property info As Object  'clsLicenses or clsServices
    End Class

End Module
