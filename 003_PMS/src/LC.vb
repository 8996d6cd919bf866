' Checks a signed license for module SP9 in two separate ways. The nested verifier reads a license
' file found through a registry home directory. It then checks module, database identifier and
' expiry plus a 60-day grace period through the inherited license library. The outer path starts
' at IsItOK, which calls VerifyLicenseDotNet. That method first consults a per-module expiry
' cached in the session's global data, then fetches the license text from an admin-setting object
' or a file, checks its CAPICOM signature and signer key, extracts tagged fields and compares
' dates. Helpers report failures through a shared numeric Reason that IsItOK turns into exception
' text, and Compare_Date leaves the parsed date in LicenseDay/Month/Year for VerifyLicenseDotNet
' to write back to the cache.
Imports CAPICOM
Imports System.IO
Imports DS.Solution.Common.License
Imports SmarTeam.Std.Interop.SmarTeam.SMApplic
Imports System
Imports Microsoft.Win32

Public Class LC
    ''' <summary>
    ''' Base64 key text, compared exactly against the signer certificate's encoded public key once
    ''' line breaks are stripped, and handed to the license library as the key by the nested
    ''' verifier.
    ''' </summary>
    Private Const CorrectPublicKey As String = "MIGJAoGBAKPWltI5MH7E/x9Dv6+Wob3yHoKNYIUpBRGD5I2PeJfhQNiezdlcsylI9Js28nxb+OicUUzr" + _
    "8MQnb6b6M7wponcp8wFm2zxe8sRfRE6Ov7HFK6aePuah9JscMH/+OTOwMCOP1lX48/tNXGiky55yfsnY" + _
    "BDJkKYOrZiDBxwchlQk9AgMBAAE="

    ''' <summary>
    ''' Feeds the inherited verifier its inputs (database identifier, file name, module "SP9", key,
    ''' 60-day grace) and keeps the NoL value of the last license that passed. SetVerifier and
    ''' SetLicenseFileName must be called before LicenseText or VerifyLicense, since both fields
    ''' start as Nothing and the identifier is uppercased during verification.
    ''' </summary>
    Protected Class PMSLicenseVerifier
        Inherits DS.Solution.Common.License.LicenseVerifier

        Private DatabaseIdentifierString As String
        ''' <summary>
        ''' Filled only by a successful VerifyLicense; it stays Nothing until then.
        ''' </summary>
        Private noli As String
        Private LicenseFileName As String

        Public Sub SetVerifier(ByVal Identifier As String)
            DatabaseIdentifierString = Identifier
        End Sub

        Protected Overloads Overrides ReadOnly Property DatabaseIdentifier() As String
            Get
                Return DatabaseIdentifierString
            End Get
        End Property

        Protected Overrides ReadOnly Property GracePeriod() As Integer
            Get
                Return 60
            End Get
        End Property

        Public ReadOnly Property NoL() As String
            Get
                Return noli
            End Get
        End Property

        Public Overrides ReadOnly Property LicenseText() As String
            Get
                Dim Directory As String
                Dim licfile As StreamReader
                ' The default value of this HKLM key holds the directory; a missing key or value
                ' raises an exception instead of trying another location.
                Dim DirKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SmarTeam\SmarTeam\HomeDir")
                If DirKey Is Nothing Then
                    Throw New Exception("Can't read license key.(SOFTWARE\SmarTeam\SmarTeam\HomeDir)")
                End If
                Directory = CType(DirKey.GetValue(""), String)
                If Directory Is Nothing Then
                    Throw New Exception("Can't read Direcory information from (SOFTWARE\SmarTeam\SmarTeam\HomeDir)")
                End If
                Directory += "\" & LicenseFileName
                ' licfile stays Nothing when OpenText throws, so the Finally closes only a reader
                ' that was opened; the open error itself still reaches the caller.
                Try
                    licfile = File.OpenText(Directory)
                    Return licfile.ReadToEnd()
                Finally
                    If Not licfile Is Nothing Then
                        licfile.Close()
                    End If
                End Try
            End Get
        End Property

        Public Sub SetLicenseFileName(ByVal _LicenseFileName As String)
            LicenseFileName = _LicenseFileName
        End Sub

        Protected Overloads Overrides ReadOnly Property [Module]() As String
            Get
                Return "SP9"
            End Get
        End Property

        Protected Overloads Overrides ReadOnly Property PublicKey() As String
            Get
                Return CorrectPublicKey
            End Get
        End Property

        Public Overrides Function VerifyLicense() As License

            ' Parsing and key handling happen inside the library's License constructor; the checks
            ' below only compare the fields it exposes.
            Dim lic As DS.Solution.Common.License.License = New DS.Solution.Common.License.License(LicenseText, PublicKey)

            ' Module and database comparisons are case-insensitive; each mismatch throws a
            ' LicenseException carrying the parsed license.
            If Not lic.Module.ToUpper.Equals([Module].ToUpper) Then
                Throw New LicenseException(lic, "Incorrect License module : license is for module " & lic.Module)
            End If

            If Not lic.DBIdentifier.ToUpper.Equals(DatabaseIdentifier.ToUpper) Then
                Throw New LicenseException(lic, "Incorrect License DB identifier : license is for database " & " Identifier " & lic.DBIdentifier)
            End If

            ' Despite its name this variable holds a Date: first the license expiry, then today's
            ' date.
            Dim ExpiryDateString As Date = lic.ExpiryDate

            Dim GraceExpiryDate As Date = ExpiryDateString.AddDays(GracePeriod)

            ExpiryDateString = Date.Today()

            ' Example: with expiry day E, GraceExpiryDate is E+60; today equal to E+60 still
            ' passes because only a strictly later date throws, so E+61 fails.
            If ExpiryDateString.CompareTo(GraceExpiryDate) > 0 Then
                Throw New LicenseException(lic, "License expired on " & lic.ExpiryDate.ToString(License.dateFormat))
            End If

            noli = lic.NoL
            Return lic

        End Function

        ''' <summary>
        ''' Returns True only for an unexpired license. An expired license still inside the grace
        ''' period becomes a LicenseException with the remaining-day count, and every
        ''' LicenseException is rethrown as a plain Exception with the same message, so callers get
        ''' either True or an exception.
        ''' </summary>
        Public Overrides Function VerifyLicenseAndDisplayMessageBox() As Boolean

            Dim message As String

            Dim remainingGraceDays As Integer

            Try
                Dim lic As License = VerifyLicense()
                If lic.ExpiryDate < Today Then
                    ' Example: expired ten and a half days ago, Subtract gives 10.5 days, Days
                    ' truncates to 10, and the remaining count is 60 - 10 = 50.
                    remainingGraceDays = GracePeriod - Date.Now.Subtract(lic.ExpiryDate).Days
                    message = "Your license for module " & lic.Module & " expired on " & _
                        lic.ExpiryDate.ToString(License.dateFormat) & "." & vbCrLf & _
                         "You can use the application for another " & remainingGraceDays & " days."
                    Throw New LicenseException(lic, message)
                Else
                    Return (True)
                End If
            Catch lex As LicenseException
                Throw New Exception(lex.Message)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Groups the eight lookup settings given to VerifyLicenseDotNet so the retrieval helpers take
    ''' one value; the file path itself is built from the session's home directory rather than from
    ''' wDirLicenseFile.
    ''' </summary>
    Public Structure LicenceParameter
        Public wAdminAttribName1 As String      ' - (optional) Admin setting attrib 1 name (for example TDMX_SUBJECT)
        Public wAdminValue1 As String       ' - (optional) Admin setting value (for example "LICENSE") 
        Public wAdminAttribName2 As String      ' - (optional) Admin setting attrib 1 name (for example TDMX_TITLE)
        Public wAdminValue2 As String          ' - (optional) Admin setting value (for example FOLDER)
        Public wAdminLongValueName As String    ' - (mandatory) Long value name for license key (for example TDMX_VALUE_LONG)
        Public wAdminClassName As String        ' - (optional) Admin setting class name (For example "Admin Setting")
        Public wModuleName As String            ' - (mandatory) Name of the module to verify licence for (Vformat, Word, ... ). (SR10)
        Public wDirLicenseFile As String     ' - (optional) Home dir of Smartreador (SR9)
    End Structure

    ''' <summary>
    ''' Day, month and year of the last date Compare_Date parsed, whether or not that date was in
    ''' the future; VerifyLicenseDotNet formats them into the cached check string.
    ''' </summary>
    Private tmpLicenseDay As Integer
    Private tmpLicenseMonth As Integer
    Private tmpLicenseYear As Integer

    ''' <summary>
    ''' Session global-data keys: the first gets "_" plus the module name so each module caches its
    ''' own result, while the error-code key is one value shared by all modules.
    ''' </summary>
    Const NM_GLOBAL_LICENCE_CHECKED As String = "LICENSE_CHECK"
    Const NM_GLOBAL_ERROR_CODE As String = "ERROR_CODE"

    ''' <summary>
    ''' Runs the check with fixed settings: admin class "Admin Setting" where TDMX_SUBJECT equals
    ''' "LICENSE", text in TDMX_VALUE_LONG, module "SP9", session home directory. It returns the
    ''' marker string on success. Any failure, including the exceptions thrown in the Select below,
    ''' is caught by the same handler and rethrown with "License Error : " in front.
    ''' </summary>
    Public Function IsItOK(ByRef SmSession As ISmSession, ByVal ID As String) As String

        Try

            Dim intErrorCode As Integer

            If Not VerifyLicenseDotNet(SmSession, "TDMX_SUBJECT", "LICENSE", "", "", "TDMX_VALUE_LONG", "Admin Setting", "SP9", SmSession.Config.HomeDirectory, intErrorCode) Then
                ' Codes without a case here, such as the signature, key, module, database and date
                ' codes 31-35, 40, 50, 90 and 100, or -1 after an unexpected error, get the
                ' generic message.
                Select Case intErrorCode
                    Case 0	'The smsession pointer is nil
                        Throw New Exception("Smsession is nil")
                    Case 1	'The array of parameter is not Right
                        Throw New Exception("The array of parameter is not right")
                    Case 10	'Unable to find the admin setting class
                        Throw New Exception("The admin setting class does not exist in the database")
                    Case 11 'Unable to find the long values attribute
                        Throw New Exception("The long value attribute does not exist in the database")
                    Case 12  'attrib 1 is empty or does not exist
                        Throw New Exception("The attribute 1 is empty or does not exist in the database")
                    Case 13	'value 1 is empty
                        Throw New Exception("The value of the attribute 1 is empty")
                    Case 14	'attrib 2 doesnt exist
                        Throw New Exception("The attribute 2 does not exit in the database")
                    Case 15  'value 2 is empty
                        Throw New Exception("The value of the attribute 2 is empty")
                    Case 20 'The SmQuery return too or no results
                        Throw New Exception("No or too admin settings found")
                    Case 21 ' the folder not found
                        Throw New Exception("Folder specified does not exist or is not accessible")
                    Case 30 'The module is empty 
                        Throw New Exception("Module is empty")
                    Case Else
                        Throw New Exception("License Error")
                End Select
            Else
                'Licence retrieved
                IsItOK = "iTiSoK"
            End If

        Catch gpError As Exception
            Throw New Exception("License Error : " & gpError.Message)
        End Try

    End Function


    Public Property LicenseDay() As Integer
        Get

            Return tmpLicenseDay

        End Get
        Set(ByVal Value As Integer)

            tmpLicenseDay = Value
        End Set
    End Property

    Public Property LicenseMonth() As Integer
        Get
            Return tmpLicenseMonth
        End Get
        Set(ByVal Value As Integer)
            tmpLicenseMonth = Value
        End Set
    End Property

    Public Property LicenseYear() As Integer
        Get
            Return tmpLicenseYear
        End Get
        Set(ByVal Value As Integer)
            tmpLicenseYear = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a cached or freshly verified license is valid for the module. Reason
    ''' starts at -1 and is set by whichever step fails. Every path through L0 writes the outcome to
    ''' session global data, so later calls skip the database and signature work until the cached
    ''' expiry passes.
    ''' </summary>
    Public Function VerifyLicenseDotNet(ByRef smSession As ISmSession, ByRef wAdminAttribName1 As String, ByRef wAdminValue1 As String, _
    ByRef wAdminAttribName2 As String, ByRef wAdminValue2 As String, ByRef wAdminLongValueName As String, _
    ByRef wAdminClassName As String, ByRef wModuleName As String, ByRef wDirLicenseFile As String, _
    Optional ByRef Reason As Integer = 0) As Boolean

        Dim strLicenseText As String
        Dim wLicenceParameter As LicenceParameter
        Dim wObjSignedData As New CAPICOM.SignedData

        ' Any runtime error below jumps to L1, which resumes at L0, so the failure is still
        ' recorded in the cache with the current Reason.
        On Error GoTo L1

        VerifyLicenseDotNet = False
        strLicenseText = ""
        Reason = -1

        ' Exits before L0 because the cache writes there need a session.
        If smSession Is Nothing Then
            Reason = 0
            Exit Function
        End If

        With wLicenceParameter

            .wAdminAttribName1 = wAdminAttribName1 '- (optional) Admin setting attrib 1 name (for example TDMX_SUBJECT)
            .wAdminValue1 = wAdminValue1           '- (optional) Admin setting value (for example "LICENSE") 
            .wAdminAttribName2 = wAdminAttribName2 '- (optional) Admin setting attrib 1 name (for example TDMX_TITLE)
            .wAdminValue2 = wAdminValue2           '- (optional) Admin setting value (for example FOLDER)
            .wAdminLongValueName = wAdminLongValueName '- (mandatory) Long value name for license key (for example TDMX_VALUE_LONG)
            .wAdminClassName = wAdminClassName     '- (optional) Admin setting class name (For example "Admin Setting")
            .wModuleName = wModuleName             '- (mandatory) Name of the module to verify licence for (Vformat, Word, ... ). (SR10)
            .wDirLicenseFile = wDirLicenseFile     '- (optional) Home dir of Smartreador (SR9)

        End With

        'This from here allows us to avoid going to database at each command
        If wLicenceParameter.wModuleName = "" Then
            ' An empty module name is rejected with 33 before the cache is read or written.
            Reason = 33
            Exit Function
        End If

        ' A previous success stores a date string, a previous failure stores False.
        ' Check_Date_Only accepts only the digit pattern, so a cached False or an expired cached
        ' date falls through to full verification. A Reason of 90 or 100 set by an expired cached
        ' date stays if a later step fails without setting its own.
        If Not IsDBNull(smSession.GlobalData.Value(NM_GLOBAL_LICENCE_CHECKED + "_" + wLicenceParameter.wModuleName)) Then
            If Check_Date_Only(smSession.GlobalData.Value(NM_GLOBAL_LICENCE_CHECKED + "_" + wLicenceParameter.wModuleName), Reason) Then
                ' After a successful run the shared error code holds -1, so this normally restores
                ' Reason to -1.
                Reason = smSession.GlobalData.Value(NM_GLOBAL_ERROR_CODE)
                VerifyLicenseDotNet = True
                ' Skips retrieval and decoding; L0 then rewrites the same date, which
                ' Check_Date_Only left in the License properties through Compare_Date.
                GoTo L0
            End If
        End If

        'Retrieve Licence Text
        If Not RetrieveLicence(smSession, wLicenceParameter, strLicenseText, Reason) Then
            GoTo L0
        End If

        If Decode_License_Capicom(smSession, wLicenceParameter, strLicenseText, Reason) Then
            VerifyLicenseDotNet = True
        End If

        On Error GoTo 0

L0:

        If VerifyLicenseDotNet Then
            ' Example: LicenseDay 5, LicenseMonth 3 and a four-digit year give "05-03-" followed
            ' by the year, matching the "##-##-####" pattern Check_Date_Only expects next time.
            smSession.GlobalData.Value(NM_GLOBAL_LICENCE_CHECKED + "_" + wLicenceParameter.wModuleName) = Format(LicenseDay, "00") + "-" + Format(LicenseMonth, "00") + "-" + Format(LicenseYear, "0000")
            smSession.GlobalData.Value(NM_GLOBAL_ERROR_CODE) = -1
        Else
            ' Storing False keeps the key non-null, but Check_Date_Only rejects it, so every later
            ' call verifies fully again.
            smSession.GlobalData.Value(NM_GLOBAL_LICENCE_CHECKED + "_" + wLicenceParameter.wModuleName) = False
            smSession.GlobalData.Value(NM_GLOBAL_ERROR_CODE) = Reason
        End If

        Exit Function

L1:
        Resume L0


    End Function

    ''' <summary>
    ''' Returns the text between the first "&lt;Name&gt;" and the first "&lt;/Name&gt;" in Source,
    ''' matching tags case-insensitively. A missing tag, or an error such as a closing tag before
    ''' the opening one giving a negative length, yields "".
    ''' </summary>
    Private Function GetElement(ByVal Source As String, ByVal ElementName As String) As String

        Dim lngStartBegin As Integer
        Dim lngStartEnd As Integer
        Dim lngStartValue As Integer
        Dim lngLenValue As Integer
        Dim lngLenEnd As Integer

        GetElement = ""

        On Error GoTo L0


        lngLenEnd = Len(ElementName)
        lngStartBegin = InStr(1, Source, "<" & ElementName & ">", CompareMethod.Text)


        If lngStartBegin > 0 Then
            lngStartEnd = InStr(1, Source, "</" & ElementName & ">", CompareMethod.Text)
        Else
            Exit Function
        End If


        If lngStartEnd > 0 Then
            ' Example: Source "<Module>SP9</Module>" with ElementName "Module" (length 6) has the
            ' opening tag at 1 and the closing tag at 12. The length is 12-1-6-2 = 3 and the start
            ' is 1+6+2 = 9, giving "SP9"; the 2 covers the opening tag's angle brackets.
            lngLenValue = lngStartEnd - lngStartBegin - lngLenEnd - 2
            lngStartValue = lngStartBegin + lngLenEnd + 2
            GetElement = Mid(Source, lngStartValue, lngLenValue)
        Else
            Exit Function
        End If

        On Error GoTo 0

        Exit Function

L0:
        Exit Function
    End Function

    ''' <summary>
    ''' Reads the license text from the long-value attribute of the single admin-setting object
    ''' selected by one or two attribute/value pairs. Returns True with an empty string when nothing
    ''' matches, so RetrieveLicence can fall back to the file. Returns False with Reason 11-15 for
    ''' invalid settings or 20 for an ambiguous result.
    ''' </summary>
    Private Function GetAdminLongValue(ByVal smSession As SmSession, ByVal StructLicence As LicenceParameter, ByRef strLongValue As String, Optional ByRef Reason As Integer = 0) As Boolean
        Dim objAdmSetting As ISmObject
        Dim smBehavior As ISmBehavior
        Dim smQueryDef As ISmQueryDefinition
        Dim smQuery As ISmQuery

        On Error GoTo L1

        GetAdminLongValue = False

        ' A missing class sets True and an empty value. The following check then raises on the
        ' missing class, and the handler exits through L0 with that True result, leaving
        ' RetrieveLicence to read the file.
        If smSession.MetaInfo.SmClassByName(StructLicence.wAdminClassName) Is Nothing Then
            strLongValue = ""
            GetAdminLongValue = True
        End If

        If StructLicence.wAdminLongValueName = "" Or Not smSession.MetaInfo.SmClassByName(StructLicence.wAdminClassName).AttributeExists(StructLicence.wAdminLongValueName) Then
            Reason = 11
            Exit Function
        End If

        If StructLicence.wAdminAttribName1 = "" Or Not smSession.MetaInfo.SmClassByName(StructLicence.wAdminClassName).AttributeExists(StructLicence.wAdminAttribName1) Then
            Reason = 12
            Exit Function
        End If

        ' Attribute 1 and its value are required. Attribute 2 is optional, but once its name is
        ' given the attribute must exist (14) and its value must be non-empty (15).
        If StructLicence.wAdminValue1 = "" Then
            Reason = 13
            Exit Function
        End If

        If StructLicence.wAdminAttribName2 <> "" And Not smSession.MetaInfo.SmClassByName(StructLicence.wAdminClassName).AttributeExists(StructLicence.wAdminAttribName2) Then
            Reason = 14
            Exit Function
        End If

        If StructLicence.wAdminValue2 = "" And StructLicence.wAdminAttribName2 <> "" Then
            Reason = 15
            Exit Function
        End If

        ' Authorization, confirmation and view settings are changed on a clone of the default
        ' behavior, which is passed only to RunEx below.
        smBehavior = smSession.ObjectStore.DefaultBehavior.Clone()

        smBehavior.CheckAuthorization = False
        smBehavior.ConfirmOperations = ConfirmOperationEnum.SM_CONFIRM_NO
        smBehavior.ViewObjectAuthorization = ViewObjectAuthorizationEnum.SM_VIEW_OBJECTS_NONE

        smQuery = smSession.ObjectStore.NewQuery
        smQueryDef = smQuery.QueryDefinition

        ' "F" is the alias tying the role, the selected column and both conditions to the admin
        ' class.
        smQueryDef.Roles.Add(smSession.MetaInfo.SmClassByName(StructLicence.wAdminClassName).ClassId, "F")

        smQueryDef.Select.Add(StructLicence.wAdminLongValueName, "F", False)

        smQueryDef.Where.Add("", StructLicence.wAdminAttribName1, "=", StructLicence.wAdminValue1, False, "F")

        If StructLicence.wAdminAttribName2 <> "" Then
            smQueryDef.Where.Add("", StructLicence.wAdminAttribName2, "=", StructLicence.wAdminValue2, False, "F")
        End If

        smQueryDef.MaxBlobSize = -1

        smQuery.RunEx(smBehavior)

        ' One record with the column present loads the object and reads the value; zero records
        ' means no admin setting and returns empty. Two or more records, or one lacking the
        ' column, fail with 20.
        If (smQuery.QueryResult.RecordCount = 1) And smQuery.QueryResult.Headers.HeaderExists(StructLicence.wAdminLongValueName) Then
            ' The row becomes an object that is retrieved before its long value is read as a
            ' string.
            objAdmSetting = smSession.ObjectStore.ObjectFromData(smQuery.QueryResult.GetRecord(0), False).Clone()

            objAdmSetting.Retrieve()

            strLongValue = objAdmSetting.Data.ValueAsString(StructLicence.wAdminLongValueName)

            GetAdminLongValue = True
        ElseIf smQuery.QueryResult.RecordCount = 0 Then
            strLongValue = ""
            GetAdminLongValue = True
        Else
            Reason = 20
            Exit Function
        End If

L0:
        smBehavior = Nothing
        smQuery = Nothing
        smQueryDef = Nothing

        Exit Function

L1:
        Resume L0
    End Function

    ''' <summary>
    ''' Fills LicenseText from the admin setting when a class name is given. If that yields nothing,
    ''' it reads a file in the session home directory named by GetRealName(smSession, "License"). A
    ''' failed admin lookup stops with its Reason and no file fallback; an error opening or reading
    ''' the file resumes at L0 and returns False with Reason unchanged.
    ''' </summary>
    Private Function RetrieveLicence(ByVal smSession As SmSession, ByVal StructLicence As LicenceParameter, ByRef LicenseText As String, Optional ByRef Reason As Integer = 0) As Boolean

        Dim Licfile As TextReader
        Dim strConfFile As String
        Dim strLicFile As String

        RetrieveLicence = False

        On Error GoTo L1

        If StructLicence.wAdminClassName <> "" Then
            If Not GetAdminLongValue(smSession, StructLicence, LicenseText, Reason) Then
                Exit Function
            End If
        End If

        If LicenseText = "" Then

            'Admin Setting not found or empty or inexistant
            'We start using the File

            If StructLicence.wModuleName = "" Then
                Reason = 30
                GoTo L0
            Else
                strConfFile = GetRealName(smSession, "License")
                strLicFile = smSession.Config.HomeDirectory & "\" & strConfFile
                Licfile = New StreamReader(strLicFile)
            End If
            If Not Licfile Is Nothing Then
                LicenseText = Licfile.ReadToEnd()
                Licfile.Close()
            Else
                'Unable to find the licence file
                Reason = 40
                Exit Function
            End If
        End If

        On Error GoTo 0

        RetrieveLicence = True

        'Admin Setting found and filled
        Exit Function

L0:
        Exit Function

L1:
        Resume L0
    End Function

    ''' <summary>
    ''' Verifies the text as a CAPICOM signed message, then accepts it only if: the first signer's
    ''' key equals CorrectPublicKey, the embedded Module matches the requested one
    ''' case-insensitively, DatabaseID equals the uppercased session identifier, and ExpiryDate
    ''' passes Verify_Date. Failures set 31, 34, 33, 32 or a date code.
    ''' </summary>
    Private Function Decode_License_Capicom(ByVal smSession As smSession, ByVal StructLicence As LicenceParameter, ByVal LicenseText As String, Optional ByRef Reason As Integer = 0) As Boolean


        Dim Module1 As String
        Dim DatabaseID As String
        Dim ExpiryDate As String
        Dim objSignCert As CAPICOM.Certificate
        Dim objSignData As New CAPICOM.SignedData
        Dim strPubKey As String
        Dim Verifres As Boolean

        Verifres = False

        On Error Resume Next

        ' CAPICOM_VERIFY_SIGNATURE_ONLY checks the signature without validating the signer
        ' certificate's chain; binding the message to the expected signer rests on the key
        ' comparison below.
        objSignData.Verify(LicenseText, 0, CAPICOM_SIGNED_DATA_VERIFY_FLAG.CAPICOM_VERIFY_SIGNATURE_ONLY)

        If Err.Number <> 0 Then
            ' This error code maps to Reason 31; any other verification error exits with False and
            ' Reason unchanged.
            If Err.Number = -2146893818 Then
                Reason = 31
                Exit Function
            Else
                Exit Function
            End If
        End If

        On Error GoTo L1


        objSignCert = CType(objSignData.Signers.Item(1), Signer).Certificate

        ' Line breaks are removed from the encoded key text before the exact, case-sensitive
        ' comparison with the constant.
        strPubKey = Replace(objSignCert.PublicKey.EncodedKey.Value, vbCrLf, "")

        If strPubKey <> CorrectPublicKey Then
            Reason = 34
            Exit Function
        End If


        Module1 = GetElement(objSignData.Content, "Module")
        DatabaseID = GetElement(objSignData.Content, "DatabaseID")
        ExpiryDate = GetElement(objSignData.Content, "ExpiryDate")

        If UCase(Module1) <> UCase(StructLicence.wModuleName) Then
            Reason = 33
            Exit Function
        End If

        ' Only the session side is uppercased, so the license's DatabaseID must already be
        ' uppercase to match.
        If UCase(smSession.Database.Identifier) <> DatabaseID Then
            Reason = 32
            Exit Function
        End If

        If Verify_Date(ExpiryDate, Reason) Then
            Verifres = True
        Else
            'Reason filled by Verify_Date
        End If

        On Error GoTo 0

L0:

        ' Reached after the date step or an error past signature verification; the early exits
        ' above return False directly.
        objSignData = Nothing
        Return Verifres

L1:
        Resume L0

    End Function


    ''' <summary>
    ''' Accepts "dd-mm-yy", "dd-mm-yyyy", "dd-Mon-yy" or "dd-Mon-yyyy" with any three characters in
    ''' the month slot. It turns the month into two digits and passes the comparison to
    ''' Compare_Date. Reason 35 means an unknown layout, 50 an unknown month.
    ''' </summary>
    Private Function Verify_Date(ByVal LicenseDate As String, Optional ByRef Reason As Integer = 0) As Boolean

        Dim dayString As String
        Dim monthString As String
        Dim yearString As String

        Verify_Date = False

        On Error GoTo L1

        If LicenseDate Like "##-##-##" Or LicenseDate Like "##-##-####" Then
            dayString = Mid(LicenseDate, 1, 2)
            monthString = Mid(LicenseDate, 4, 2)
            ' Mid with length 4 takes whatever remains, so the year is two or four digits; for
            ' "dd-Mon-yyyy" the day is characters 1-2, the month 4-6 and the year from 8 on.
            yearString = Mid(LicenseDate, 7, 4)

        ElseIf LicenseDate Like "##-???-##" Or LicenseDate Like "##-???-####" Then
            dayString = Mid(LicenseDate, 1, 2)
            monthString = Mid(LicenseDate, 4, 3)
            yearString = Mid(LicenseDate, 8, 4)
        Else
            Reason = 35
            GoTo L0
        End If

        ' UCase makes month names case-insensitive, so "mar", "Mar" and "03" all become "03"; a
        ' numeric month outside 01-12 reaches Case Else.
        Select Case UCase(monthString)
            Case "JAN", "01"
                monthString = "01"
            Case "FEB", "02"
                monthString = "02"
            Case "MAR", "03"
                monthString = "03"
            Case "APR", "04"
                monthString = "04"
            Case "MAY", "05"
                monthString = "05"
            Case "JUN", "06"
                monthString = "06"
            Case "JUL", "07"
                monthString = "07"
            Case "AUG", "08"
                monthString = "08"
            Case "SEP", "09"
                monthString = "09"
            Case "OCT", "10"
                monthString = "10"
            Case "NOV", "11"
                monthString = "11"
            Case "DEC", "12"
                monthString = "12"
            Case Else
                Reason = 50
                GoTo L0
        End Select


        If Compare_Date(dayString, monthString, yearString, Reason) Then
            Verify_Date = True
        Else
            Exit Function
        End If

        On Error GoTo 0

L0:
        Exit Function

L1:
        Resume L0

    End Function

    ''' <summary>
    ''' Returns True only when the expiry day's midnight, built by DateSerial, lies after the
    ''' current moment, so a license already fails on its own expiry day. Otherwise Reason becomes
    ''' 100 below 60 days past expiry and 90 after, and the result is False. The parsed parts reach
    ''' the License properties on both outcomes.
    ''' </summary>
    Private Function Compare_Date(ByVal strDay As String, ByVal strMonth As String, ByVal strYear As String, Optional ByRef Reason As Integer = 0) As Boolean

        Dim compareDate As Date
        Dim actualDate As Date

        Compare_Date = False

        On Error GoTo L1

        ' The string parts convert implicitly to integers; non-numeric text raises, and the
        ' handler returns False with Reason unchanged.
        compareDate = DateSerial(strYear, strMonth, strDay)
        actualDate = Date.Now()

        If DateTime.Compare(compareDate, actualDate) > 0 Then
            Compare_Date = True
        Else
            ' DateDiff counts day boundaries: expired 59 days earlier gives 59 and Reason 100; 60
            ' days gives Reason 90.
            If DateDiff("d", compareDate, actualDate) < 60 Then
                Reason = 100             'Expired but grace period
            Else
                Reason = 90            'Expired
            End If
        End If

        LicenseDay = strDay
        LicenseMonth = strMonth
        LicenseYear = strYear

        On Error GoTo 0
L0:
        Exit Function

L1:
        Resume L0

    End Function

    ''' <summary>
    ''' Copies elements 0 to 7 of licArray into the structure in field order; any error, such as a
    ''' missing index, returns False through L0.
    ''' </summary>
    Private Function Initialize_Structure(ByRef structLicense As LicenceParameter, ByVal licArray As Object) As Boolean

        On Error GoTo L1

        Initialize_Structure = False

        structLicense.wAdminAttribName1 = licArray(0)       ' - (optional) Admin setting attrib 1 name (for example TDMX_SUBJECT)
        structLicense.wAdminValue1 = licArray(1)          ' - (optional) Admin setting value (for example "LICENSE") 
        structLicense.wAdminAttribName2 = licArray(2)     ' - (optional) Admin setting attrib 1 name (for example TDMX_TITLE)
        structLicense.wAdminValue2 = licArray(3)          ' - (optional) Admin setting value (for example FOLDER)
        structLicense.wAdminLongValueName = licArray(4)    ' - (mandatory) Long value name for license key (for example TDMX_VALUE_LONG)
        structLicense.wAdminClassName = licArray(5)        ' - (optional) Admin setting class name (For example "Admin Setting")
        structLicense.wModuleName = licArray(6)           ' - (mandatory) Name of the module to verify licence for (Vformat, Word, ... ). (SR10)
        structLicense.wDirLicenseFile = licArray(7)      ' - (optional) Home dir of Smartreador (SR9)

        On Error GoTo 0

        Return True

L0:
        Exit Function

L1:
        Resume L0
    End Function

    ''' <summary>
    ''' Rechecks a cached "dd-mm-yy" or "dd-mm-yyyy" string with Compare_Date, without the database
    ''' or signature; any other text, including a cached False, returns False and leaves Reason
    ''' unchanged.
    ''' </summary>
    Private Function Check_Date_Only(ByVal Date_Saved As String, Optional ByRef Reason As Integer = 0) As Boolean

        Dim dayString As String
        Dim monthString As String
        Dim yearString As String

        Check_Date_Only = False

        On Error GoTo L1

        If Date_Saved Like "##-##-##" Or Date_Saved Like "##-##-####" Then
            If Compare_Date(Mid(Date_Saved, 1, 2), _
                        Mid(Date_Saved, 4, 2), Mid(Date_Saved, 7, 4), Reason) Then
                Check_Date_Only = True
            Else
                'Reason filled by Compare_Date
            End If
        End If

        On Error GoTo 0

L0:

        Exit Function

L1:
        Resume L0

    End Function



End Class
