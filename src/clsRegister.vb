Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Keeps the record of every registered product in a dictionary of license objects keyed by
''' lowercased name, stored encrypted on disk, and works out registration and trial status from it.
''' InitLicenses reads the registration server setting and calls RestoreLicenses, which decrypts and
''' deserializes the file or builds a fresh unregistered host entry. GetLicense loads this state
''' lazily on first use. DoRegisterInternet, CreatePluginLicense and SaveLicense change entries and
''' call SaveLicenses to rewrite the whole file. GetRegistrationStatus, DaysLeftOnTrial and IsDemo
''' read each entry's registered flag, licenseID and dateCreated to decide between registered, trial
''' and unregistered.
''' </summary>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class clsRegister
    ''' <summary>
    ''' Holds the outcome text of the last DoRegisterInternet or SaveLicense call.
    ''' DoRegisterInternet clears it at its start, and several success paths also write a next-step
    ''' prompt into it, so a non-empty value does not always mean failure.
    ''' </summary>
    Public Shared LastErrorString As String = ""
#Region "Constants"
    ''' <summary>
    ''' Dictionary key of the host's own license entry. It is already lowercase, so the direct Add
    ''' in RestoreLicenses matches the lowercased lookup in GetLicense.
    ''' </summary>
    Public Const HS_LIC_FILE As String = "hs4"
    ''' <summary>
    ''' Trial window in days used by GetRegistrationStatus and DaysLeftOnTrial. Entries backdated by
    ''' 60 days are therefore 30 days past the window as soon as they are created.
    ''' </summary>
    Private Shared defautlTrialLengthDays As Integer = 30

#End Region

#Region "Subs"
    ''' <summary>
    ''' NORMAL is 28 and TRIAL is implicitly 29. DoRegisterInternet maps the server's Product_Type
    ''' strings "28" and "29" onto these two values.
    ''' </summary>
    Public Enum lic_types
        NORMAL = 28
        TRIAL
    End Enum

    ''' <summary>
    ''' Values run from 1 to 4 in declared order. DoRegisterInternet picks one from the server's
    ''' result and type codes.
    ''' </summary>
    Public Enum ProcessRegResponse
        success = 1
        fail_hs3_lic_needed
        fail_hs4_lic_needed
        fail_generic
    End Enum

    Private Enum USERNUMBER
        NOT_USED = 1
        REGISTERED_COMPUTER_ID = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum

    Private Enum USERNUMBER_OLD
        ALIAS_FILE_SUFFIX = 1
        LICENSE_TYPE = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum


    Private Enum USERSTRING
        AUTHOR = 2
        PASSWORD = 7
    End Enum

    Friend Enum EXPIREMODE
        NONE = 1
        DEMO = 2
        PERIODIC = 3
        SHAREWARE = 4
        EXECUTIONCOUNT = 5
    End Enum

    Friend Enum OperationStatusValue
        OPER_OK = 1
        OPER_FAIL = 2
        OPER_BAD_LIC_FILE = 3
        OPER_WRONG_LIC_FILE = 4
    End Enum

    ''' <summary>
    ''' Stored in license.edition. GetHSEditionString reports HS4STANDARD and HS4ZEES2_PIHUB under
    ''' the same display text.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Enum editions
        HS4STANDARD = 8
        HS4PRO = 9
        HS4ZEES2_PIHUB = 10
    End Enum

    ''' <summary>
    ''' One serialized entry of the licenses file. dateCreated starts as the construction time, and
    ''' the trial checks measure from it. licenseID is an Integer, so string IDs assigned to it are
    ''' converted by VB rules: "00000" becomes 0, and non-numeric text throws.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class license
        Public licenseName As String = ""
        Public dateCreated As DateTime = Now
        Public licenseID As Integer
        Public licensePassword As String = ""
        Public registered As Boolean
        Public edition As editions = editions.HS4STANDARD
        Public productName As String = ""
        Public isUserInfoRegistered As Boolean
        Public plugid As String = ""
    End Class

    ''' <summary>
    ''' Nothing until RestoreLicenses runs, and GetLicense triggers that load on first access. Every
    ''' key is the lowercased license or plugin name.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Private Shared allLicenses As Dictionary(Of String, license)
    <Reflection.Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Private Shared seven_day_or_thirty_day_trial_just_started As Boolean
    Private Shared LicFileLocObj As Object = New Object
    ''' <summary>
    ''' Serializes the whole dictionary, encrypts it with the concatenated s1 through s9 values, and
    ''' overwrites licenses.bin under the Config folder. RestoreLicenses must use the same
    ''' concatenation to read the file back. Every change in this class reaches disk only through
    ''' this method.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Private Shared Sub SaveLicenses()
        Try
            Dim MsgXMLstring As String = ""

            SerializeObject(allLicenses, MsgXMLstring)

            Dim EncMsgXMLstring As String = CryptoAPI.EncryptData(MsgXMLstring, s1 + s2 + s3 + s4 + s5 + s6 + s7 + s8 + s9, "", "")

            File.WriteAllText(FixPath(gExePath + "\Config\licenses.bin"), EncMsgXMLstring)

        Catch ex As Exception
            ' On any write failure the host entry's dateCreated is set 60 days back. With a 30-day
            ' window, GetRegistrationStatus and DaysLeftOnTrial then treat any trial on that entry
            ' as finished.
            Try
                Dim thisLic As license = GetLicense(HS_LIC_FILE)
                thisLic.dateCreated = Date.Now.AddDays(-60)
            Catch ex2 As Exception

            End Try
        End Try

    End Sub

    <Reflection.Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Public Shared Sub RestoreLicenses()
        Dim NewStartFromScratch As Boolean
        Try
            ' A new empty dictionary is assigned before reading, so that a failed read still
            ' leaves a non-null field for the lookups below.
            allLicenses = New Dictionary(Of String, license)
            Dim EncMsgXMLstring As String = File.ReadAllText(FixPath(gExePath + "\Config\licenses.bin"))

            Dim MsgXMLstring As String = CryptoAPI.DecryptData(EncMsgXMLstring, s1 + s2 + s3 + s4 + s5 + s6 + s7 + s8 + s9, "", "")

            DeSerializeObject(MsgXMLstring, allLicenses)

        Catch ex As Exception
            NewStartFromScratch = True
        End Try
        If allLicenses Is Nothing Then
            NewStartFromScratch = True
        Else
            ' allLicenses is not Nothing here, so this GetLicense call cannot re-enter
            ' InitLicenses.
            Dim thisLic As license = GetLicense(HS_LIC_FILE)
            If thisLic Is Nothing Then thisLic = New license
            ' licenseID = "0" compares the Integer with the string converted to 0. An ID of 55555
            ' or 0 therefore resets the host entry to HS4STANDARD, names it "HS4 STD", dates it 60
            ' days back so no trial remains, and rewrites the file.
            If thisLic.licenseID.ToString = "55555" Or (thisLic.licenseID = "0") Then
                'to accomodate purchasers of pro version before Bid1 license
                'first look for HS4 STD stored licensing that records late 2019 licenses as ID 00000
                thisLic.dateCreated = Date.Now.Subtract(New TimeSpan(60, 0, 0, 0))
                thisLic.licenseID = 0
                thisLic.productName = "HS4 STD"
                thisLic.edition = editions.HS4STANDARD
                SaveLicenses()
            ElseIf thisLic.licenseID.ToString = "0" Then
                'it is unregistered 
            Else
                'it is registered, nothing to change
            End If

        End If

        ' Builds the fresh host entry under HS_LIC_FILE. It is unregistered, has ID 0 and an empty
        ' password, and is dated 60 days back, so GetRegistrationStatus reports it as
        ' NOT_REGISTERED.
        If NewStartFromScratch Then
            'start from scratch
            allLicenses = New Dictionary(Of String, license)
            Dim newLic As New license
            ' Assigning "00000" to the Integer field stores 0, the value GetRegistrationStatus and
            ' CreatePluginLicense treat as not registered.
            newLic.licenseID = "00000"
            newLic.licenseName = HS_LIC_FILE
            newLic.productName = "HS4 STD"
            newLic.edition = editions.HS4STANDARD
            newLic.licensePassword = ""
            newLic.registered = False
            newLic.dateCreated = Date.Now.Subtract(New TimeSpan(60, 0, 0, 0))
            Try
                allLicenses.Add(HS_LIC_FILE, newLic)
            Catch ex2 As Exception
            End Try
            ' Writing at once means the next start finds a readable file and does not rebuild from
            ' scratch again.
            SaveLicenses()
        End If
    End Sub

    ''' <summary>
    ''' Reads an optional registration server override into regserver before loading licenses, and
    ''' logs a warning whenever the value differs from the default host. DoRegisterInternet builds
    ''' its URL from regserver, so this must run first; GetLicense calls it when allLicenses is
    ''' still Nothing.
    ''' </summary>
    Public Shared Sub InitLicenses()

        regserver = Global_Utils.GetConfigSetting("HomeSeer", "Settings", "regserver", "accounts.example")
        If regserver <> "accounts.example" Then
            Global_Utils.WriteMon(LogType.LOG_TYPE_WARNING, "License registration server override is set to " & regserver, "", 0, "HomeSeer", 0, True)
        End If
        RestoreLicenses()
    End Sub

#End Region

#Region "User Info Registrations"
    Public Shared UserInfoRegistrationStatusText As String = ""
    ''' <summary>
    ''' Posts the user's contact details as a form body built by plain concatenation, and stores the
    ''' server's reply text in UserInfoRegistrationStatusText. The entry's isUserInfoRegistered flag
    ''' is set whenever URLAction returns without throwing, and is kept only in memory until the
    ''' next SaveLicenses call.
    ''' </summary>
    Public Shared Sub RegisterUserInfo(ByVal licFile As String, scompanyname As String, sfirstname As String, slastname As String, saddress As String, saddress2 As String, saddress3 As String, semail As String, sstate As String, scity As String, szip As String, scountry As String, stelephone As String, snotify As String, kpw As String, klic As String)
        Dim reg_URL As String = ""
        Dim parms As String = ""
        Dim result As String = ""
        UserInfoRegistrationStatusText = ""
        reg_URL = "https://register.example/reg/postuserregdatahs3.asp"
        Try
            parms = "LicenseID=" & klic & "&CompanyName=" & scompanyname & "&FirstName=" & sfirstname & "&LastName=" & slastname & "&MailAddr1=" & saddress & "&MailAddr2=" & saddress2 & "&MailAddr3=" & saddress3 & "&City=" & scity & "&State=" & sstate & "&Country=" & scountry & "&Voice=" & stelephone & "&EMail=" & semail & "&Zip=" & szip & "&Notify=" & snotify
            Dim hswr As New hswebrequest
            result = hswr.URLAction(reg_URL, "POST", parms, "", True)
            ' URLAction reports a TLS certificate problem with the literal "CertificateError",
            ' which is replaced by a readable message for the status text.
            If result = "CertificateError" Then result = "Unable to connect with registration server, certificate error"
            UserInfoRegistrationStatusText = result
            'write status to license file
            Dim thisLic As license = GetLicense(licFile)
            If thisLic IsNot Nothing Then
                thisLic.isUserInfoRegistered = True
            End If
        Catch ex As Exception
            UserInfoRegistrationStatusText = "Unable to contact registration server: " & ex.Message
        End Try
    End Sub
#End Region

#Region "Online Registrations"

    ''' <summary>
    ''' Returns an empty string when no entry exists under licName, for example before any
    ''' registration.
    ''' </summary>
    Public Shared ReadOnly Property GetRegPassword(licName As String) As String
        Get
            Dim thisLic As license = GetLicense(licName)
            If thisLic Is Nothing Then Return ""
            Return thisLic.licensePassword
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the entry is missing. CreatePluginLicense treats 0 as a host that is not yet
    ''' registered.
    ''' </summary>
    Public Shared ReadOnly Property GetLicenseID(ByVal licName As String) As Integer
        Get
            Dim thisLic As license = GetLicense(licName)
            If thisLic Is Nothing Then Return 0
            Return thisLic.licenseID
        End Get
    End Property

    ''' <summary>
    ''' Asks the server for a plugin license tied to the host's license ID. A reply of the form
    ''' "Licensed|&lt;id&gt;" is stored as a registered entry under the lowercased plugin name,
    ''' reusing the host's password, and the method returns "". Any other reply is returned as the
    ''' error text. An empty reply also returns "", so callers cannot tell it apart from success by
    ''' the return value alone.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Public Shared Function CreatePluginLicense(plugname As String) As String
        Dim hswr As New hswebrequest
        Dim result As String = ""
        Dim lic_id As Integer = GetLicenseID(HS_LIC_FILE)           'the hosting customer's license ID
        If lic_id = 0 Then Return ""          'not yet registered
        Dim parms As String = "LICENSEID=" & lic_id.ToString & "&HS3ID=" & plugname
        result = hswr.URLAction("https://register.example/reg/getcode-plugin.asp", "POST", parms, "", True)
        ' Nothing from URLAction becomes a fixed message telling the user to contact support.
        If result Is Nothing Then Return "Error obtaining a license, contact technical support, no return from server."
        If result = "" Then Return ""
        ' For example, "Licensed|1234" splits into "Licensed" and "1234", giving licenseID 1234. A
        ' reply with no second field, or a non-numeric ID, throws inside the Try, and the raw
        ' reply is returned instead.
        Dim resultsplit() As String = result.Split("|")
        Try
            If resultsplit(0) = "Licensed" Then
                'good to go
                Dim plugid As String = resultsplit(1)
                Dim pw As String = GetRegPassword(HS_LIC_FILE)
                Dim pname As String = plugname

                Dim newLic As New license
                newLic.licenseID = CType(plugid, Integer)
                newLic.licenseName = plugname
                newLic.productName = pname
                newLic.licensePassword = pw
                newLic.registered = True 'until we have trial license

                'now save this in 
                Try
                    ' Dictionary.Remove returns False on a missing key rather than throwing.
                    ' Removing first and then adding replaces any earlier entry for the plugin.
                    allLicenses.Remove(plugname.ToLower)
                Catch ex As Exception

                End Try
                Try
                    allLicenses.Add(plugname.ToLower, newLic)
                Catch ex As Exception

                End Try
                SaveLicenses()
                Return ""
            Else
                Return result
            End If

        Catch ex As Exception
            Return result
        End Try

    End Function

    'accepts the JSON license id and password
    Public Shared Function DoRegisterInternet(ByVal actioncode As mdlComm.eHSJSON_Action,
                                              ByVal licName As String,
                                              ByVal klic As String,
                                              ByVal kpw As String,
                                              ByVal plugver As String,
                                              ByVal upgradelic As String,
                                              ByVal upgradepass As String,
                                              ByVal tokenupoldlicid As String,
                                              ByVal tokenupoldpass As String,
                                              ByVal plugid As String,
                                              ByVal AccessLevel As Integer,
                                              ByRef IsHomeTroller As Boolean,
                                              ByVal myhsuser As String,
                                              ByVal myhspass As String,
                                              ByRef response_object As Object) As ProcessRegResponse

        ' Sends one JSON request to the JSON_Comm endpoint on regserver and interprets the reply
        ' according to the action code. The request body depends on the action: account
        ' credentials for the myHS actions, one license for registration, two licenses for upgrade
        ' and token actions. On a successful registration or upgrade, SaveLicense updates the
        ' local entry. The result is reported through the return value, LastErrorString,
        ' IsHomeTroller and response_object.
        Dim serializerObj As New JavaScriptSerializer
        Dim hs_info As New mdlComm.clsHSJSON
        Dim hs_response As New mdlComm.clsHSJSON
        Dim res As String = ""
        Dim resjson As String = ""

        Dim reg_URL As String = "https://" & regserver & "/JSON_Comm"
        Dim licenses As New mdlComm.clsHSJSON.clsLicenses
        Dim services As New mdlComm.clsHSJSON.clsServices
        ' Cleared so that a message left over from an earlier call cannot be reported for this
        ' one.
        LastErrorString = ""


        Try
            Dim request As System.Net.HttpWebRequest
            request = WebRequest.Create(reg_URL)
            hs_info.header.source = "HomeSeer"
            hs_info.header.version = 4
            hs_info.header.action_code = actioncode
            hs_info.header.action = actioncode.Description


            ' Each action fills hs_info.info with a different object shape, and the serializer
            ' writes whatever shape was chosen. An action not listed here sends the header with no
            ' info.
            Select Case actioncode
                Case mdlComm.eHSJSON_Action.myHS_CheckLogin
                    Dim account_info As New mdlComm.clsHSJSON.cls_myHS_Account
                    account_info.password = myhspass
                    account_info.username = myhsuser
                    hs_info.info = account_info

                Case mdlComm.eHSJSON_Action.myHS_Create_Account
                    Dim account_info As New mdlComm.clsHSJSON.cls_myHS_Account_Create
                    account_info.account_password = myhspass
                    account_info.email = myhsuser
                    account_info.ID = klic
                    account_info.password = kpw
                    hs_info.info = account_info

                Case mdlComm.eHSJSON_Action.myHS_Replace_Primary_System
                    Dim account_info As New mdlComm.clsHSJSON.cls_myHS_Account_ReplacePrimary
                    account_info.username = myhsuser
                    account_info.password = myhspass
                    account_info.license = klic
                    account_info.lic_password = kpw
                    hs_info.info = account_info


                Case mdlComm.eHSJSON_Action.myHS_Add_System_To_Subscription
                    Dim account_info As New mdlComm.clsHSJSON.cls_myHS_Account_AddSystem
                    account_info.username = myhsuser
                    account_info.password = myhspass
                    account_info.license = klic
                    account_info.lic_password = kpw
                    hs_info.info = account_info

                Case mdlComm.eHSJSON_Action.myHS_Get_Subscription_Info
                    Dim account_info As New mdlComm.clsHSJSON.cls_myHS_Account
                    account_info.username = myhsuser
                    account_info.password = myhspass
                    hs_info.info = account_info


                Case mdlComm.eHSJSON_Action.HomeSeer_Registration
                    Dim newlic As New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = klic
                    newlic.password = kpw
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.[New]
                    newlic.license_type = mdlComm.eHSJSON_License_Type.[New].Description
                    newlic.productID = licName
                    newlic.version = plugver
                    licenses.licenses.Add(newlic)
                    hs_info.info = licenses

                ' Upgrade sends the new license marked New and the old one marked Original, both
                ' carrying licName as productID.
                Case mdlComm.eHSJSON_Action.HomeSeer_Upgrade
                    'setup new license
                    Dim newlic As New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = klic
                    newlic.password = kpw
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.[New]
                    newlic.license_type = mdlComm.eHSJSON_License_Type.[New].Description
                    newlic.productID = licName
                    licenses.licenses.Add(newlic)
                    'setup old license
                    newlic = New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = upgradelic
                    newlic.password = upgradepass
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.Original
                    newlic.license_type = mdlComm.eHSJSON_License_Type.Original.Description
                    newlic.productID = licName
                    licenses.licenses.Add(newlic)
                    hs_info.info = licenses 'got two licenses

                ' Token_Request sends the same pair as an upgrade, except that the old license
                ' carries no productID.
                Case mdlComm.eHSJSON_Action.Token_Request
                    'setup new license
                    Dim newlic As New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = klic
                    newlic.password = kpw
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.[New]
                    newlic.license_type = mdlComm.eHSJSON_License_Type.[New].Description
                    newlic.productID = licName
                    licenses.licenses.Add(newlic)
                    'setup old license
                    newlic = New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = tokenupoldlicid
                    newlic.password = tokenupoldpass
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.Original
                    newlic.license_type = mdlComm.eHSJSON_License_Type.Original.Description
                    licenses.licenses.Add(newlic)
                    hs_info.info = licenses 'got two licenses

                Case mdlComm.eHSJSON_Action.Token_Transfer
                    'setup new license
                    Dim newlic As New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = klic
                    newlic.password = kpw
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.[New]
                    newlic.license_type = mdlComm.eHSJSON_License_Type.[New].Description
                    newlic.productID = licName
                    licenses.licenses.Add(newlic)
                    'setup old license
                    newlic = New mdlComm.clsHSJSON.clsLicense
                    newlic.ID = tokenupoldlicid
                    newlic.password = tokenupoldpass
                    newlic.license_type_code = mdlComm.eHSJSON_License_Type.Original
                    newlic.license_type = mdlComm.eHSJSON_License_Type.Original.Description
                    licenses.licenses.Add(newlic)
                    'setup services parent
                    For Each newlic In licenses.licenses
                        services.licenses.Add(newlic)
                    Next
                    hs_info.info = services 'got two licenses in a service request
            End Select

            resjson = serializerObj.Serialize(hs_info)

            ' 2nd test with a byte array
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(resjson)
            Dim requestStream As System.IO.Stream = Nothing

            ' Send the data.
            request.ContentLength = bytes.Length
            ' ContentLength is set and chunked sending is enabled. With buffering off, the body is
            ' streamed straight to the connection.
            request.AllowWriteStreamBuffering = False
            request.SendChunked = True
            request.Method = "POST"
            request.ContentType = "application/json"
            ' Integer.MaxValue milliseconds is about 24.8 days, so in practice the call waits for
            ' the server however long it takes.
            request.Timeout = Integer.MaxValue
            requestStream = request.GetRequestStream()
            requestStream.Write(bytes, 0, bytes.Length)
            ' The request stream must be closed before GetResponse, or HttpWebRequest does not
            ' finish sending the body.
            If requestStream IsNot Nothing Then requestStream.Close()

            Dim resObject As Newtonsoft.Json.Linq.JObject

            ' Any network, read or JSON parse failure here becomes fail_generic with a fixed
            ' message. Only the header is parsed at this point; the info part is deserialized
            ' later, per action.
            Try
                ' The header, info and response objects
                Dim response As System.Net.WebResponse = request.GetResponse()
                Dim rstream As Stream = response.GetResponseStream()
                Dim sr As StreamReader = New StreamReader(rstream)
                res = sr.ReadToEnd()
                sr.Dispose()
                response.Dispose()

                'Extract JSON Response 
                resObject = Newtonsoft.Json.Linq.JObject.Parse(res)
                hs_response.header = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsHeader)(resObject.Item("header").ToString)

            Catch ex As Exception
                LastErrorString = "Communication error with server"
                Return ProcessRegResponse.fail_generic
            End Try
            Console.WriteLine("DoREgister Response")
            'return the result code
            Select Case hs_response.header.action_code
                Case mdlComm.eHSJSON_Action.HomeSeer_Registration
                    Select Case hs_response.header.result_code
                        Case 0
                            'we are good, update the system
                            Dim new_lic As lic_types
                            DoRegisterInternet = ProcessRegResponse.success

                            Dim hs_response_info As mdlComm.clsHSJSON.clsResponse

                            hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)

                            ' An HS_Type of 1 sets both the global gIsHomeTroller and the ByRef
                            ' IsHomeTroller; any other value clears both.
                            If hs_response_info.HS_Type = 1 Then
                                gIsHomeTroller = True
                                IsHomeTroller = True
                            Else
                                gIsHomeTroller = False
                                IsHomeTroller = False
                            End If

                            ' For a plugin registration at AccessLevel 4, the returned Sku must
                            ' contain "HS4" in any letter case, or the registration fails without
                            ' saving anything.
                            If plugid <> "" And AccessLevel = 4 Then
                                If hs_response_info.Sku.ToUpper.Contains("HS4") Then
                                    'do nothing newplugname is the pluginname in lower case
                                Else
                                    DoRegisterInternet = ProcessRegResponse.fail_generic
                                    LastErrorString = "Registration was not successful. License is not valid for this HS4 PlugIn."
                                End If
                            End If
                            ' Product_Type "28" becomes NORMAL and "29" becomes TRIAL. Any other
                            ' value leaves new_lic at 0, and SaveLicense then stores the ID and
                            ' password without changing the registered flag or dateCreated.
                            If DoRegisterInternet <> ProcessRegResponse.fail_generic Then
                                If hs_response_info.Product_Type = "28" Then
                                    new_lic = lic_types.NORMAL
                                ElseIf hs_response_info.Product_Type = "29" Then
                                    new_lic = lic_types.TRIAL
                                End If
                                ' The server's productID is passed as the product name, which
                                ' SaveLicense uses to choose the host edition. When SaveLicense
                                ' returns False, it has already written LastErrorString.
                                Dim result As Boolean = SaveLicense(licName, new_lic, hs_response_info.productID, klic, kpw, plugid)
                                If Not result Then DoRegisterInternet = ProcessRegResponse.fail_generic
                            End If

                        ' A non-zero result is mapped through type_code so that callers can tell a
                        ' missing older-generation license from a missing current one. Any other
                        ' type code falls back to the server's description.
                        Case Else
                            Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                            hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)

                            Select Case hs_response_info.type_code
                                Case mdlComm.eHSJSON_ResultType.hs3_license_needed
                                    DoRegisterInternet = ProcessRegResponse.fail_hs3_lic_needed
                                    LastErrorString = "Registration was not successful. An HS3 license is needed."
                                Case mdlComm.eHSJSON_ResultType.hs4_license_needed
                                    DoRegisterInternet = ProcessRegResponse.fail_hs4_lic_needed
                                    LastErrorString = "Registration was not successful. An HS4 license is needed."
                                Case Else
                                    DoRegisterInternet = ProcessRegResponse.fail_generic
                                    LastErrorString = "Registration was not successful. " & hs_response_info.type_desc
                            End Select
                    End Select

                ' Upgrade saves the new license the same way as registration, but skips the
                ' hardware-type and plugin Sku checks.
                Case mdlComm.eHSJSON_Action.HomeSeer_Upgrade
                    Select Case hs_response.header.result_code
                        Case 0
                            'we are good, update the system
                            Dim new_lic As lic_types
                            DoRegisterInternet = ProcessRegResponse.success

                            Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                            hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)

                            'get the new license type, this is important
                            If hs_response_info.Product_Type = "28" Then
                                new_lic = lic_types.NORMAL
                            ElseIf hs_response_info.Product_Type = "29" Then
                                new_lic = lic_types.TRIAL
                            End If
                            Dim result As Boolean = SaveLicense(licName, new_lic, hs_response_info.productID, klic, kpw, plugid)
                            If Not result Then
                                DoRegisterInternet = ProcessRegResponse.fail_generic

                            Else
                                ' On success this holds a prompt for the next step, the services
                                ' transfer, rather than an error.
                                LastErrorString = "Services - Provide a license to get services to transfer to New license"
                            End If

                        Case Else
                            DoRegisterInternet = ProcessRegResponse.fail_generic
                            Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                            hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                            LastErrorString = "Registration was not successful. " & hs_response_info.type_desc
                    End Select

                ' A successful token request changes no local license data; it only sets the
                ' prompt for the transfer step.
                Case mdlComm.eHSJSON_Action.Token_Request
                    Select Case hs_response.header.result_code
                        Case 0
                            'we good for token request
                            DoRegisterInternet = ProcessRegResponse.success
                            LastErrorString = "Select to transfer services to new license"
                        Case Else
                            DoRegisterInternet = ProcessRegResponse.fail_generic
                            Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                            hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                            LastErrorString = "Services request was not successful. " & hs_response_info.type_desc
                    End Select

                Case mdlComm.eHSJSON_Action.Token_Transfer
                    If hs_response.header.result_code = 0 Then
                        DoRegisterInternet = ProcessRegResponse.success
                        LastErrorString = "Product registration is complete. Click Restart to register another product."
                    Else
                        DoRegisterInternet = ProcessRegResponse.fail_generic
                        Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                        hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                        LastErrorString = "Transfer request was not successful. " & hs_response_info.type_desc
                    End If
                ' On success the subscription details are read from info.response_info and handed
                ' back through response_object, which is left untouched if that part deserializes
                ' to Nothing.
                Case mdlComm.eHSJSON_Action.myHS_Get_Subscription_Info
                    If hs_response.header.result_code = 0 Then
                        DoRegisterInternet = ProcessRegResponse.success
                        LastErrorString = ""

                        Dim sub_result As mdlComm.clsHSJSON.clsResponse.clsSubscription
                        sub_result = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse.clsSubscription)(resObject.Item("info").Item("response_info").ToString)
                        If sub_result IsNot Nothing Then
                            response_object = sub_result
                        End If
                    Else
                        DoRegisterInternet = ProcessRegResponse.fail_generic
                        Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                        hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                        LastErrorString = hs_response_info.type_desc
                    End If
                Case mdlComm.eHSJSON_Action.myHS_Add_System_To_Subscription
                    If hs_response.header.result_code = 0 Then
                        DoRegisterInternet = ProcessRegResponse.success
                        LastErrorString = "System was added successfully"


                    Else
                        DoRegisterInternet = ProcessRegResponse.fail_generic
                        Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                        hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                        LastErrorString = hs_response_info.type_desc
                    End If
                Case mdlComm.eHSJSON_Action.myHS_Replace_Primary_System
                    If hs_response.header.result_code = 0 Then
                        DoRegisterInternet = ProcessRegResponse.success
                        LastErrorString = "Primary system replaced successfully"


                    Else
                        DoRegisterInternet = ProcessRegResponse.fail_generic
                        Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                        hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                        LastErrorString = hs_response_info.type_desc
                    End If
                Case mdlComm.eHSJSON_Action.myHS_CheckLogin
                    If hs_response.header.result_code = 0 Then
                        DoRegisterInternet = ProcessRegResponse.success
                        LastErrorString = ""

                    Else
                        DoRegisterInternet = ProcessRegResponse.fail_generic
                        Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                        hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                        LastErrorString = hs_response_info.type_desc
                    End If

                Case mdlComm.eHSJSON_Action.myHS_Create_Account
                    If hs_response.header.result_code = 0 Then
                        DoRegisterInternet = ProcessRegResponse.success
                        LastErrorString = "Your MyHS account is ready for activation. You will receive an activation email that you need to acknowledge in order to complete the account creation."

                    Else
                        DoRegisterInternet = ProcessRegResponse.fail_generic
                        Dim hs_response_info As mdlComm.clsHSJSON.clsResponse
                        hs_response_info = serializerObj.Deserialize(Of mdlComm.clsHSJSON.clsResponse)(resObject.Item("info").ToString)
                        ' A type_code of 19 gets a dedicated message naming the license ID already
                        ' linked to another account.
                        If hs_response_info.type_code = 19 Then
                            LastErrorString = "Your MyHS account could not be created because this system license " & klic & " is already linked to another account. Contact support if you believe this is an error."
                        Else
                            LastErrorString = hs_response_info.type_desc
                        End If
                    End If
            End Select
        Catch ex As Exception
            'throw an error
            LastErrorString = "Unknown registration error, contact support: " & ex.Message
            ' Any exception outside the inner response handling, such as a failed request stream
            ' or a missing info field, ends here as fail_generic.
            DoRegisterInternet = ProcessRegResponse.fail_generic
            Console.WriteLine("Error in DoRegisterInternet: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Accepts a server certificate only when the TLS layer reported no policy errors at all.
    ''' </summary>
    Private Shared Function ValidateRemoteCertificate(sender As Object, certificate As X509Certificate,
            chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

#Region "Registration"


    ''' <summary>
    ''' Writes a server-confirmed license into the dictionary and saves the file. For the host
    ''' entry, product_name chooses the edition: "HS4 PRO" gives HS4PRO, "HS4 STD" or "HS4 PI HUB"
    ''' gives HS4STANDARD, and any other name is rejected with an error text. Returns False on
    ''' rejection or on any exception, for example a non-numeric klic that cannot convert to the
    ''' Integer licenseID.
    ''' </summary>
    Private Shared Function SaveLicense(licname As String,
                                        lic_type As lic_types,
                                        product_name As String,
                                        klic As String,
                                        kpw As String,
                                        plugid As String) As Boolean
        Try
            'now try to update our license structure
            Dim thisLic As license = GetLicense(licname)
            If thisLic IsNot Nothing Then
                'this plugin or HS is already registered in our list so go ahead and change its regid and password
                If thisLic.licenseName = HS_LIC_FILE Then 'for HS updates
                    If product_name = "HS4 PRO" Then
                        thisLic.edition = editions.HS4PRO
                    ElseIf (product_name = "HS4 STD") Or (product_name = "HS4 PI HUB") Then
                        thisLic.edition = editions.HS4STANDARD
                    Else
                        LastErrorString = "Invalid License ID/Password combination. Contact technical support if you need assistance."
                        Return False
                    End If
                Else
                    'can add error checking for product mismatch
                End If

                ' NORMAL marks the entry registered. TRIAL marks it unregistered and sets
                ' dateCreated to now, so every trial registration restarts the window.
                If lic_type = lic_types.NORMAL Then
                    thisLic.registered = True
                ElseIf lic_type = lic_types.TRIAL Then
                    thisLic.registered = False
                    thisLic.dateCreated = Now
                Else
                    'unknown new license type
                End If

                thisLic.plugid = plugid

                thisLic.licenseID = klic
                thisLic.licensePassword = kpw
                thisLic.productName = product_name

                SaveLicenses()
            Else
                'this license name is not already in our list, add it and save as registered or not (depends on whether trial version registration)
                thisLic = New license
                thisLic.plugid = plugid
                thisLic.licenseID = klic
                thisLic.licenseName = licname
                thisLic.productName = product_name
                thisLic.licensePassword = kpw

                If lic_type = lic_types.NORMAL Then
                    thisLic.registered = True
                ElseIf lic_type = lic_types.TRIAL Then
                    thisLic.registered = False
                    thisLic.dateCreated = Now
                Else

                End If

                Try
                    ' The key is lowercased to match GetLicense. A duplicate key is swallowed by
                    ' the empty Catch, and SaveLicenses still runs.
                    allLicenses.Add(licname.ToLower, thisLic)
                Catch ex As Exception

                End Try

                SaveLicenses()
            End If

        Catch ex As Exception
            LastErrorString = "Unknown error: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    <Reflection.Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Friend Shared Sub SaveLicenseID(licName As String, klic As String, kpw As String)

        Dim newPluginLicense As license = GetLicense(licName)
        If newPluginLicense Is Nothing Then
            newPluginLicense = New license
        End If
        newPluginLicense.licenseName = licName
        newPluginLicense.licenseID = klic
        newPluginLicense.licensePassword = kpw
    End Sub

    ''' <summary>
    ''' Turns a hex string into bytes, two characters per byte: "0aff" gives 0x0A and 0xFF. For an
    ''' odd length such as "0af", the array has 3 \ 2 - 1 = 0 as its top index, and Substring(2, 2)
    ''' throws.
    ''' </summary>
    Private Shared Function StringToByteArray(ByVal hex As String) As Byte()
        Dim NumberChars As Integer = hex.Length
        Dim bytes(NumberChars \ 2 - 1) As Byte
        For i As Integer = 0 To NumberChars - 1 Step 2
            bytes(i \ 2) = Convert.ToByte(hex.Substring(i, 2), 16)
        Next
        Return bytes
    End Function
#End Region

#Region "Check Registration"
    ''' <summary>
    ''' False when no entry exists. The flag is set by RegisterUserInfo.
    ''' </summary>
    Friend Shared ReadOnly Property IsUserInfoRegistered(licName As String) As Boolean
        Get
            Dim thisLic As license = GetLicense(licName)
            If thisLic Is Nothing Then Return False
            Return thisLic.isUserInfoRegistered
        End Get
    End Property
    ''' <summary>
    ''' Reading returns the text of the last RegisterUserInfo call, whatever licFile is passed.
    ''' Assigning any value clears that text.
    ''' </summary>
    Friend Shared Property UserInfoRegistrationStatus(licFile As String) As String
        Get
            Try
                Return UserInfoRegistrationStatusText
            Catch ex As Exception
                Return "Unknown error"
            End Try
        End Get
        Set(value As String)
            Try
                UserInfoRegistrationStatusText = ""
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' True as soon as any entry exists under licName. Because GetRegistrationStatus creates
    ''' entries on first check, this usually reads True after that first call.
    ''' </summary>
    Friend Shared ReadOnly Property HasTrialStarted(licName As String) As Boolean
        Get
            Dim thisLic As license = GetLicense(licName)
            If thisLic Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Every read and update in this class goes through here. The name is lowercased to match the
    ''' stored keys, the file is loaded on first use, and Nothing is returned both for a missing
    ''' name and for any load or lookup exception.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=False, ApplyToMembers:=True)>
    Private Shared Function GetLicense(licenseName As String) As license
        Try
            If allLicenses Is Nothing Then InitLicenses()
            If allLicenses.ContainsKey(licenseName.ToLower) Then
                Return allLicenses(licenseName.ToLower)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing 'not found
    End Function


    ''' <summary>
    ''' Falls back to HS4STANDARD when the host entry is missing.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Shared Function GetHSEdition() As editions
        Dim licInfo As license = GetLicense(HS_LIC_FILE)
        If licInfo Is Nothing Then Return editions.HS4STANDARD
        Return licInfo.edition
    End Function

    ''' <summary>
    ''' Returns an empty string only for an edition value outside the three enum members.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Shared Function GetHSEditionString() As String
        Select Case GetHSEdition()
            Case editions.HS4STANDARD, editions.HS4ZEES2_PIHUB : Return "HS4 Standard"
            Case editions.HS4PRO : Return "HS4 Pro"
            Case Else : Return ""
        End Select
    End Function

    Public Shared ReadOnly Property GetRegistrationStatus(ByVal licName As String, Optional ByVal ConvertToTrial As Boolean = False, Optional ByVal SkipConfigCheck As Boolean = False, Optional ByVal HSOwned As Boolean = False, Optional plugid As String = "") As HomeSeerAPI.Enums.REGISTRATION_MODES
        Get
            ' The status starts as NOT_REGISTERED and keeps that value on any path below that does
            ' not assign a new one.
            Dim regstatus As HomeSeerAPI.Enums.REGISTRATION_MODES = HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
            ' A non-empty plugid, rather than licName, becomes the dictionary key, so one plugin
            ' name can hold separate entries for each plugid.
            Dim checkp As String = plugid
            If checkp = "" Then checkp = licName
            Dim thisLic As clsRegister.license = GetLicense(checkp)
            ' First check for this key. A host entry is created backdated 60 days, so it is
            ' unregistered with no trial. A plugin started with SkipConfigCheck gets an entry
            ' dated now but stays NOT_REGISTERED.
            If thisLic Is Nothing Then
                thisLic = New clsRegister.license
                If licName = HS_LIC_FILE Then
                    thisLic.edition = clsRegister.editions.HS4STANDARD
                    thisLic.dateCreated = Date.Now.Subtract(New TimeSpan(60, 0, 0, 0))
                    regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
                Else
                    If SkipConfigCheck Then
                        'don't look in the Config files in case this is a plugin and it is first being run and getting registered for us
                    Else
                        ' A plugin not set to load returns TRIAL, or ALWAYS_REGISTERED when
                        ' HSOwned on a Pro host, without creating an entry. A plugin that is set
                        ' to load gets a TRIAL entry dated now, unless it is HSOwned on Pro.
                        If Not PluginUtil.pluginSetting.PluginSetToLoad(licName.ToLower, "") And Not (licName = HS_LIC_FILE) Then
                            If HSOwned And GetHSEdition() = editions.HS4PRO Then
                                regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.ALWAYS_REGISTERED
                            Else
                                regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL
                            End If

                            Return regstatus
                        Else
                            If HSOwned And GetHSEdition() = editions.HS4PRO Then
                                regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.ALWAYS_REGISTERED
                                Return regstatus
                            Else
                                thisLic.dateCreated = Now
                                regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL
                            End If
                        End If
                    End If
                End If
                ' The new entry is stored and written at once, so later calls find it and measure
                ' its trial window from this dateCreated.
                thisLic.licenseName = checkp
                thisLic.plugid = plugid
                Try
                    allLicenses.Add(checkp.ToLower, thisLic)
                Catch ex As Exception

                End Try
                SaveLicenses()
            Else
                ' Only an edition value outside the three enum members fails this check.
                If GetHSEdition() <> editions.HS4STANDARD And GetHSEdition() <> editions.HS4PRO And GetHSEdition() <> editions.HS4ZEES2_PIHUB Then
                    'not registered to be a plugin
                    Return HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
                Else
                    ' When a plugid is given, a registered entry counts only if its stored plugid
                    ' matches the one passed in.
                    If plugid <> "" Then
                        If thisLic.registered And thisLic.plugid = plugid Then
                            Return HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED
                        End If
                    Else
                        If thisLic.registered Then Return HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED
                    End If
                End If
                'if we are here then we are dealing with something with a trial license
                If HSOwned And GetHSEdition() = editions.HS4PRO Then
                    ' Reached only when the entry was not reported as registered above.
                    regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.ALWAYS_REGISTERED
                    'plugin is a pro plugin distributed with the HS4 Pro version, never show it in list and always allow
                Else
                    ' For the host, ID 0 means not registered, and an unregistered entry with an
                    ' ID gets the trial window. A plugin always gets the window. For example,
                    ' dateCreated 10 days ago plus 30 days falls 20 days in the future, giving
                    ' TRIAL; 31 days ago plus 30 falls 1 day in the past, giving NOT_REGISTERED.
                    If licName = HS_LIC_FILE Then
                        'HS4 Standard
                        If thisLic.licenseID = 0 Then
                            'not registered
                            regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
                        Else
                            If Not thisLic.registered Then
                                'full system licensed, check trial - needs to be within trial length
                                If thisLic.dateCreated.AddDays(defautlTrialLengthDays) < Now Then
                                    'trial is over
                                    regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
                                Else
                                    'trial is good
                                    regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL
                                End If
                            Else
                                'registered, dont need to check trial
                            End If

                        End If
                    Else
                        'Plug-in
                        If thisLic.dateCreated.AddDays(defautlTrialLengthDays) < Now Then
                            'trial is over
                            regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.NOT_REGISTERED
                        Else
                            'trial is good
                            regstatus = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL
                        End If
                    End If
                End If

            End If

            ' Covers the paths that set regstatus without returning early.
            Return regstatus
        End Get
    End Property

    ''' <summary>
    ''' Subtracts the whole days elapsed since dateCreated from the window; TimeSpan.Days drops
    ''' partial days. Created 2 days and 23 hours ago gives 30 - 2 = 28. A missing entry gives the
    ''' full 30, and an entry backdated 60 days gives -30.
    ''' </summary>
    Public Shared ReadOnly Property DaysLeftOnTrial(licName As String) As Integer
        Get
            Dim thisLic As license = GetLicense(licName)
            If thisLic Is Nothing Then Return defautlTrialLengthDays
            Dim ts As TimeSpan = Now - thisLic.dateCreated
            Dim DaysLeft As Integer = defautlTrialLengthDays - ts.Days
            Return DaysLeft
        End Get
    End Property

    ''' <summary>
    ''' True while DaysLeftOnTrial is above zero, whatever the registered flag. Day 29 elapsed
    ''' leaves 1 and gives True; day 30 leaves 0 and gives False.
    ''' </summary>
    Friend Shared ReadOnly Property IsDemo(licName As String) As Boolean
        Get
            If DaysLeftOnTrial(licName) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend Enum license_type_values
        LIC_TYPE_PLUGIN_OR_HS = 0
        LIC_TYPE_SCRIPT = 1
    End Enum
    Friend Shared ReadOnly Property LicenseType(licFile As String) As license_type_values
        Get
            Try

            Catch ex As Exception

            End Try
        End Get
    End Property
#End Region
#End Region
End Class
