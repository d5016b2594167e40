Option Strict On
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Text

Public Module CryptoAPI

    '' ACQUIRECONTEXT FUNCTION FLAG VALUES
	Private Const SERVICE_PROVIDER	As String = "Microsoft Base Cryptographic Provider v1.0"
	Private Const KEY_CONTAINER		As String = "Metallica"
	Private Const PROV_RSA_FULL     As Integer = 1
	Private Const PP_NAME			As Integer = 4
	Private Const PP_CONTAINER		As Integer = 6
	Private Const CRYPT_NEWKEYSET	As Integer = 8

	Private Const ALG_CLASS_DATA_ENCRYPT As Integer = 24576
	Private Const ALG_CLASS_HASH As Integer = 32768
	Private Const ALG_TYPE_ANY As Integer = 0
	Private Const ALG_TYPE_STREAM As Integer = 2048
	Private Const ALG_SID_RC4 As Integer = 1

	Private Const ALG_SID_MD5 As Integer = 3

	Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
	Private Const CALG_RC4	As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)
	Private Const ENCRYPT_ALGORITHM As Integer = CALG_RC4
    Private Const NUMBER_ENCRYPT_PASSWORD As String = "´o¸sçPQ]"

	''' <summary>
	''' Empty salt, init vector and password pick the single-argument HSCompWebTable.Encrypt_Real;
	''' any other combination passes all four to HSCompWebTable.Encrypt. An exception is logged
	''' through WriteMon and turns into an empty result.
	''' </summary>
	Public Function EncryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String
		' A password of Nothing is treated as empty, so it takes the single-argument branch when
		' the salt and init vector are also empty.
		If Password Is Nothing Then
			Password = ""
		End If
		Dim ToReturn As String
		If SaltPhrase.Trim = "" And InitVector.Trim = "" And Password.Trim = "" Then
			Try
				ToReturn = HSCompWebTable.Encrypt_Real(data)
			Catch ex As Exception
				WriteMon("Error", "Exception in E2: " & ex.Message, "", 0, "HomeSeer", 0, True)
				ToReturn = ""
			End Try
		Else
			Try
				ToReturn = HSCompWebTable.Encrypt(data, Password, SaltPhrase, InitVector)
			Catch ex As Exception
				WriteMon("Error", "Exception in E2: " & ex.Message, "", 0, "HomeSeer", 0, True)
				ToReturn = ""
			End Try
		End If
		Return ToReturn
    End Function

	''' <summary>
	''' Empty or Nothing data gives "". Text starting with HSENC2, in any case, goes to
	''' HSCompWebTable, using the single-argument Decrypt_Real when the password, salt and init
	''' vector are all blank. All other text takes the older path below.
	''' </summary>
	Public Function DecryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String
		If String.IsNullOrEmpty(Data) Then Return ""
		If Password Is Nothing Then Password = ""
		If SaltPhrase Is Nothing Then SaltPhrase = ""
		If InitVector Is Nothing Then InitVector = ""

		If Data.ToUpper.StartsWith("HSENC2") Then
			If Password.Trim = "" And SaltPhrase.Trim = "" And InitVector.Trim = "" Then
				Return HSCompWebTable.Decrypt_Real(Data)
			Else
				Return HSCompWebTable.Decrypt(Data, Password, SaltPhrase, InitVector)
			End If
		End If

        Dim nPass As Integer, ToReturn As String = "", PassPhrase As String = ""
        Try
            ' The first 8 characters encode a number that is added to the end of the password. If
            ' the password is "abc" and the number is 123, the pass phrase becomes "abc123". The
            ' text from character 9 on is then passed to EncryptDecrypt.
            nPass = DecryptNumber(Mid(data, 1, 8))
            PassPhrase = Password & nPass
            ToReturn = EncryptDecrypt(Mid(data, 9), PassPhrase, False)
        Catch ex As Exception
            ToReturn = ""
        End Try
        Return ToReturn
    End Function

    Public Function GetCSPDetails() As String
        Return ""
    End Function

    Private Function EncryptDecrypt(ByVal data As String, ByVal Password As String, ByVal Encrypt As Boolean) As String
        Return data
    End Function

    Private Sub HandleError(ByVal Error_Renamed As String)
        ' we'll handle errors individually within
        ' the calling procedure, so here we'll just 
        ' return rather than halt the whole program.
        Return
    End Sub

    Private Function ByteToStr(ByRef ByteArray() As Byte, ByVal lLength As Integer) As String
        Dim sTemp As String = ""
        Dim i As Integer
        For i = LBound(ByteArray) To LBound(ByteArray) + lLength
            sTemp = sTemp & Chr(ByteArray(i))
        Next i
        Return sTemp

    End Function

    ' pass in a 4-byte integer
    ' we encrypt each digit by adding it to the ASCII code of the
    ' password character at the same position
    Private Function EncryptNumber(ByVal lNumber As Integer) As String
        Dim sTemp As String = ""
        Dim sNumber As String = ""
        Dim i As Integer

        sNumber = Format(lNumber, "00000000")
        sTemp = ""
        For i = 1 To 8

            sTemp = sTemp & Chr(CInt(Asc(Mid(NUMBER_ENCRYPT_PASSWORD, i, 1)) + Val(Mid(sNumber, i, 1))))

        Next i
        Return sTemp
    End Function

    ''' <summary>
    ''' Each character's code, minus the code of the character at the same position in
    ''' NUMBER_ENCRYPT_PASSWORD, gives one decimal digit. The digits are read most significant
    ''' first, so differences of 0,0,0,0,0,1,2,3 give 123.
    ''' </summary>
    Private Function DecryptNumber(ByVal sNumber As String) As Integer
        Dim lTemp As Integer, i As Integer
        For i = 1 To 8
            lTemp = 10 * lTemp + (Asc(Mid(sNumber, i, 1)) - Asc(Mid(NUMBER_ENCRYPT_PASSWORD, i, 1)))
        Next
        Return lTemp
    End Function
End Module
