Imports System.Globalization
Imports IGWebAppSecure.Main

Partial Public Module draraVel
#Region "Public Constants"
    ''' <summary>
    ''' The defaults in this region stay in force until InitModule overwrites them from the
    ''' AppSettings rows of tblCtcLookup. A key missing from that table keeps its default here.
    ''' </summary>
    Public AppIP As String = "localhost" 'iControls App, not draraVel
    Public AppName As String = "/draraVel" 'iControls App, not draraVel
    Public AppProtocol As String = "https://" 'iControls App, not draraVel

    ''' <summary>
    ''' After loading, InitModule fills any empty email or print value from the level above it:
    ''' email from App, print from email. For example, an EMAILAPPIP row with empty text and an
    ''' APPIP row of 'srv1' leave EmailAppIP as 'srv1'. PrintAppIP then also becomes 'srv1' if its
    ''' own row is empty too.
    ''' </summary>
    Public EmailAppIP As String = "localhost"
    Public EmailAppName As String = "/draraVel"
    Public EmailAppProtocol As String = "http://"
    Public PrintAppIP As String = "localhost"
    Public PrintAppName As String = "/draraVel"
    Public PrintAppProtocol As String = "http://"
    ''' <summary>
    ''' These flags are set by InitModule. They are True only when the stored Description reads as
    ''' the integer 1.
    ''' </summary>
    Public EmailHeader As Boolean = False
    Public EmailEmbed As Boolean = False
    ''' <summary>
    ''' This is filled from the PERSONSEARCHSECURITYMODEL row, and NZInt makes a missing value 0.
    ''' </summary>
    Friend PersonSearchSecurityModel As Integer 'Model used by HaveContactPermission
    ''' <summary>
    ''' These tag names are filled from AppSettings. Each non-empty name is also passed to
    ''' _AddNewTags at start-up. An empty or absent row registers nothing, and an absent row leaves
    ''' the field Nothing.
    ''' </summary>
    Public HardBounceTag As String
    Public SoftBounceTag As String
    Public NoEmailTag As String
    Public NoMobileTag As String
    Public NoFaxTag As String
    Public EmailErrorTag As String
    Public MobileErrorTag As String
    Public FaxErrorTag As String

    ''' <summary>
    ''' This is True only when the HITCOUNT row holds 1.
    ''' </summary>
    Friend HitCount As Boolean = False
    ''' <summary>
    ''' This default path is kept unless an IMPTPATH row exists. A row with empty text replaces it
    ''' with the empty string.
    ''' </summary>
    Friend ImptPath As String = "C:\Inetpub\Database"
    ''' <summary>
    ''' This is read near the end of InitModule from the ContactSecSetting category, key 'Admin',
    ''' and passed through NZStr.
    ''' </summary>
    Private AdminTarget As String 'Target (Person/Business) Code for Admin
    Public DefaultForwardEmail As String 'if preferred email is not available, use this to notify that a mail cannot be delivered
    Friend RedirectProtocol As String = "http://"
    Public AutoReversePath As Boolean = False 'read the reversed emailpath using ListMan or substibute logic to get the actual emailpath from the ListmanID
    ''' <summary>
    ''' These shared default objects are created by InitModule. The two settings objects are also
    ''' built lazily by GetDefaultEmailSettings and GetDefaultSMSSettings if they are still Nothing.
    ''' </summary>
    Private DefaultEmailSettings As EmailSettings.clsSettings
    Private DefaultSMSSettings As SMSSettings.clsSettings
    Private DefaultEmailSvc As clsCommsEmailSvc
    Private DefaultSMSSvc As clsCommsSMSSvc
    ''' <summary>
    ''' This holds 0 unless an ADMINLOGINID row gives NZInt an integer.
    ''' </summary>
    Public AdminLoginID As Integer

    'constants for other modules
    Friend DTFI As DateTimeFormatInfo = GetDTFI()
    ''' <summary>
    ''' These field initializers run when the module is first used, before InitModule. InitModule
    ''' later re-reads CtcDir and CtcDirRootID, but the two entity directory values keep what was
    ''' read here.
    ''' </summary>
    Friend CtcGrpFileDir As String = GetCtcLookupDesc("CtcConfig", "CtcDir")
    ''' <summary>
    ''' NZInt maps a missing lookup value to the root ID 0.
    ''' </summary>
    Friend CtcGrpFileRootID As Integer = NZInt(GetCtcLookupDesc("CtcConfig", "CtcDirRootID"), 0)
    Friend CtcEntityFileDir As String = GetCtcLookupDesc("CtcConfig", "CtcEntityDir")
    Friend CtcEntityFileRootID As Integer = NZInt(GetCtcLookupDesc("CtcConfig", "CtcEntityDirRootID"), 0)
#End Region

#Region "Initialization"
    ''' <summary>
    ''' This is set from the DEBUGLEVEL row and stays 0 when that row is absent.
    ''' </summary>
    Private DebugLevel As Integer = 0
    Public EnableSSL As Boolean = False

    ''' <summary>
    ''' Loads start-up configuration in a fixed order: date and lock settings, the AppSettings rows,
    ''' the Ctc directory values, the fallback chain for endpoints, AdminTarget, and finally the
    ''' default email and SMS objects. Any runtime error jumps to err_handler and skips every later
    ''' step. It then appends a message to ErrMsg and returns False, while values already assigned
    ''' before the error stay in place.
    ''' </summary>
    Public Function InitModule(Optional ByRef ErrMsg As String = "") As Boolean
        On Error GoTo err_handler

        Dim blnSuccess As Boolean = False

        ' LogDir is read first because the settings objects built at the end of this function
        ' receive it.
        LogDir = System.Configuration.ConfigurationManager.AppSettings("LogPath")
        FullDayStartTime = GetFullDayStartTime()
        FullDayEndTime = GetFullDayEndTime()
        ' These event status keys are resolved by their names.
        EventCancelledKey = GetStatusKey("Cancelled")
        EventPendingKey = GetStatusKey("Pending")
        RecordLockDurationMSecs = GetRecordLockDurationInMSecs()

        'Init Public Const from CtcLookup table
        Dim sSQL As String
        ' Only the AppSettings category is read. Each row is matched on its key in the loop below.
        sSQL = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='AppSettings'"
        Dim dt As New DataTable
        ExecSQLDR(sSQL, dt, 240)
        Dim dr As DataRow
        Dim skey As String
        For Each dr In dt.Rows
            ' Keys are upper-cased, so 'AppIP' and 'APPIP' match the same branch. A key that
            ' matches no branch is ignored. If a key appears twice, the later row wins, because
            ' each branch simply overwrites the field.
            skey = UCase(NZStr(dr("LookupKey")))
            If skey = "PERSONSEARCHSECURITYMODEL" Then
                PersonSearchSecurityModel = NZInt(dr("Description"), 0)
            ElseIf skey = "IMPTPATH" Then
                ImptPath = NZStr(dr("Description"))
            ElseIf skey = "APPIP" Then
                AppIP = NZStr(dr("Description"))
            ElseIf skey = "APPNAME" Then
                AppName = NZStr(dr("Description"))
            ElseIf skey = "APPPROTOCOL" Then
                AppProtocol = NZStr(dr("Description"))
            ElseIf skey = "EMAILAPPIP" Then
                EmailAppIP = NZStr(dr("Description"))
            ElseIf skey = "EMAILAPPNAME" Then
                EmailAppName = NZStr(dr("Description"))
            ElseIf skey = "EMAILAPPPROTOCOL" Then
                EmailAppProtocol = NZStr(dr("Description"))
            ElseIf skey = "PRINTAPPIP" Then
                PrintAppIP = NZStr(dr("Description"))
            ElseIf skey = "PRINTAPPNAME" Then
                PrintAppName = NZStr(dr("Description"))
            ElseIf skey = "PRINTAPPPROTOCOL" Then
                PrintAppProtocol = NZStr(dr("Description"))
            ElseIf skey = "EMAILHEADER" Then
                ' Only a value NZInt reads as 1 gives True. A missing value, which NZInt maps to
                ' 0, gives False, and so do 0 and 2.
                EmailHeader = IIf(NZInt(dr("Description"), 0) = 1, True, False)
            ElseIf skey = "EMAILEMBED" Then
                EmailEmbed = IIf(NZInt(dr("Description"), 0) = 1, True, False)
            ElseIf skey = "DEBUGLEVEL" Then
                ' This is read as an integer, with 0 when the value is missing.
                DebugLevel = NZInt(dr("Description"), 0)
            ElseIf skey = "HITCOUNT" Then
                HitCount = IIf(NZInt(dr("Description"), 0) = 1, True, False)
            ElseIf skey = "REDIRECTPROTOCOL" Then
                RedirectProtocol = NZStr(dr("Description"))
            ElseIf skey = "AUTOREVERSEPATH" Then
                AutoReversePath = IIf(NZInt(dr("Description"), 0) = 1, True, False)
            ElseIf skey = "ENABLESSL" Then
                EnableSSL = IIf(NZInt(dr("Description"), 0) = 1, True, False)
            ElseIf skey = "HARDBOUNCETAG" Then
                HardBounceTag = NZStr(dr("Description"), "")
                ' The tag is registered only when it is non-empty. Every tag branch passes the
                ' same 999 argument to _AddNewTags.
                If Len(HardBounceTag) > 0 Then
                    _AddNewTags(HardBounceTag, 999)
                End If
            ElseIf skey = "SOFTBOUNCETAG" Then
                SoftBounceTag = NZStr(dr("Description"), "")
                If Len(SoftBounceTag) > 0 Then
                    _AddNewTags(SoftBounceTag, 999)
                End If
            ElseIf skey = "NOEMAILTAG" Then
                NoEmailTag = NZStr(dr("Description"), "")
                If Len(NoEmailTag) > 0 Then
                    _AddNewTags(NoEmailTag, 999)
                End If
            ElseIf skey = "NOMOBILETAG" Then
                NoMobileTag = NZStr(dr("Description"), "")
                If Len(NoMobileTag) > 0 Then
                    _AddNewTags(NoMobileTag, 999)
                End If
            ElseIf skey = "NOFAXTAG" Then
                NoFaxTag = NZStr(dr("Description"), "")
                If Len(NoFaxTag) > 0 Then
                    _AddNewTags(NoFaxTag, 999)
                End If
            ElseIf skey = "EMAILERRORTAG" Then
                EmailErrorTag = NZStr(dr("Description"), "")
                If Len(EmailErrorTag) > 0 Then
                    _AddNewTags(EmailErrorTag, 999)
                End If
            ElseIf skey = "MOBILEERRORTAG" Then
                MobileErrorTag = NZStr(dr("Description"), "")
                If Len(MobileErrorTag) > 0 Then
                    _AddNewTags(MobileErrorTag, 999)
                End If
            ElseIf skey = "FAXERRORTAG" Then
                FaxErrorTag = NZStr(dr("Description"), "")
                If Len(FaxErrorTag) > 0 Then
                    _AddNewTags(FaxErrorTag, 999)
                End If
            ElseIf skey = "DEFAULTFORWARDEMAIL" Then
                ' An empty or missing row leaves this as the empty string.
                DefaultForwardEmail = NZStr(dr("Description"), "")
            ElseIf skey = "ADMINLOGINID" Then
                AdminLoginID = NZInt(dr("Description"), 0)
            End If
        Next

        '\\\\\Init other Modules' Public Const////////
        CtcGrpFileDir = GetCtcLookupDesc("CtcConfig", "CtcDir")
        ' Re-reading here uses the lookup table as it stands when InitModule runs, rather than
        ' when the field initializers ran.
        CtcGrpFileRootID = NZInt(GetCtcLookupDesc("CtcConfig", "CtcDirRootID"), 0)

        '//////Special handling for EmailApp Protocol, IP and Name/////////
        If Len(EmailAppIP) = 0 Then
            ' The order of the fallbacks matters. Email values are settled first, so an empty
            ' print value inherits an email value that may itself have come from App.
            EmailAppIP = AppIP
        End If
        If Len(EmailAppName) = 0 Then
            EmailAppName = AppName
        End If
        If Len(EmailAppProtocol) = 0 Then
            EmailAppProtocol = AppProtocol
        End If

        If Len(PrintAppIP) = 0 Then
            PrintAppIP = EmailAppIP
        End If
        If Len(PrintAppName) = 0 Then
            PrintAppName = EmailAppName
        End If
        If Len(PrintAppProtocol) = 0 Then
            PrintAppProtocol = EmailAppProtocol
        End If

        If Len(RedirectProtocol) = 0 Then
            RedirectProtocol = EmailAppProtocol
        End If

        'Init AdminTarget
        AdminTarget = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='ContactSecSetting' AND LookupKey='Admin'", 240))

        ' ErrMsg is passed on so the settings constructors receive it too. Creating these objects
        ' here means the GetDefault getters return them instead of building new ones.
        DefaultEmailSettings = New EmailSettings.clsSettings(ConnStr, 1, LogDir, True, ErrMsg)
        DefaultSMSSettings = New SMSSettings.clsSettings(ConnStr, 1, LogDir, True, ErrMsg)
        DefaultEmailSvc = New clsCommsEmailSvc(1)
        DefaultSMSSvc = New clsCommsSMSSvc(1)

        ' This returns before the label, so a run with no error never reaches the error text.
        Return True
err_handler:
        ' The text is appended, so any earlier content of ErrMsg is kept. Err holds the error that
        ' caused the jump.
        ErrMsg &= "draraVel InitModule Err " & Err.Number & ": " & Err.Description
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Returns the shared settings object. It creates that object on first use when InitModule has
    ''' not run or stopped before creating it. Every later call returns the same instance.
    ''' </summary>
    Public Function GetDefaultEmailSettings() As EmailSettings.clsSettings
        If DefaultEmailSettings Is Nothing Then
            DefaultEmailSettings = New EmailSettings.clsSettings(ConnStr, 1, LogDir, True)
        End If

        Return DefaultEmailSettings
    End Function

    ''' <summary>
    ''' This works the same way for SMS, using the same constructor arguments as the email getter.
    ''' </summary>
    Public Function GetDefaultSMSSettings() As SMSSettings.clsSettings
        If DefaultSMSSettings Is Nothing Then
            DefaultSMSSettings = New SMSSettings.clsSettings(ConnStr, 1, LogDir, True)
        End If

        Return DefaultSMSSettings
    End Function
#End Region

#Region "Wrappers"

    ''' <summary>
    ''' This is a thin wrapper, and the rules live in _HavetabPermission. The wrappers below use it
    ''' to guard tab changes.
    ''' </summary>
    Public Function HaveTabPermission(ByVal TabName As String, ByVal PermissionType As Permission) As Boolean
        HaveTabPermission = _HavetabPermission(TabName, PermissionType)
    End Function

    ''' <summary>
    ''' Checks Edit permission on the security template, not on the tab. When that check fails,
    ''' nothing is created, a message is appended to strError, and the result is 0, the Integer
    ''' default, since nothing is assigned. TemplateID defaults to 'Default'.
    ''' </summary>
    Public Function AddNewTab(ByVal TabName As String, ByVal URL As String, ByVal Disabled As Boolean, ByVal CSS As String, ByVal JS As String, ByVal DispOrder As Integer, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = Nothing) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Tab) Then
            AddNewTab = _AddNewTab(TabName, URL, Disabled, CSS, JS, DispOrder, TemplateID, strError)
        Else
            strError &= "You do not have sufficient permission to use that security template.<br>"
        End If

    End Function

    ''' <summary>
    ''' Needs Edit permission on the tab itself. The template check is added only when TemplateID is
    ''' supplied, so a Nothing TemplateID skips it. Each refusal appends a message ending in
    ''' '&lt;br&gt;' and returns 0.
    ''' </summary>
    Public Function UpdateTab(ByVal TabName As String, ByVal URL As String, ByVal Disabled As Boolean, ByVal CSS As String, ByVal JS As String, ByVal DispOrder As Integer, Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        If HaveTabPermission(TabName, Permission.Edit) Then
            If Not TemplateID Is Nothing Then
                If Not HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Tab) Then
                    strError &= "You do not have sufficient permissin to use that security template.<br>"
                    Exit Function
                End If
            End If
            UpdateTab = _UpdateTab(TabName, URL, Disabled, CSS, JS, DispOrder, TemplateID, strError)
        Else
            strError &= "You do not have sufficient permission to edit this contact tab.<br>"
        End If
    End Function

    ''' <summary>
    ''' Deleting needs the Security level on the tab, the same level required to read or change its
    ''' permissions below. A refusal returns 0.
    ''' </summary>
    Public Function DeleteTab(ByVal TabName As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveTabPermission(TabName, Permission.Security) Then
            Return _DeleteTab(TabName, strError)
        Else
            strError &= "You do not have sufficient permission to delete this contact tab.<br>"
        End If
    End Function

    ''' <summary>
    ''' dt is filled only when the caller holds the Security level. Otherwise it is left as passed
    ''' in and only strError changes.
    ''' </summary>
    Public Sub GetTabPermissions(ByVal TabName As String, ByRef dt As DataTable, Optional ByRef strError As String = Nothing)
        If HaveTabPermission(TabName, Permission.Security) Then
            Call _GetTabPermissions(TabName, dt)
        Else
            strError &= "You do not have sufficient permission to view security permission of this contact tab.<br>"
        End If
    End Sub

    ''' <summary>
    ''' The caller's Security level on the tab is checked first. The level being granted to Target
    ''' is passed through unchanged.
    ''' </summary>
    Public Function UpdateTabPermission(ByVal TabName As String, ByVal PermissionType As Permission, ByVal Target As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveTabPermission(TabName, Permission.Security) Then
            Return _UpdateTabPermission(TabName, PermissionType, Target, strError)
        Else
            strError &= "You do not have sufficient permission to update security permission of this contact tab.<br>"
        End If
    End Function

    ''' <summary>
    ''' Each overload logs its inputs at DebugInfo level before delegating, so the e-mail address
    ''' appears in the debug log. This overload passes no login or target, while the other two pass
    ''' an explicit LoginID or Target.
    ''' </summary>
    Public Function HaveSpecialEmailPermission(ByVal Email As String, ByVal PermissionType As SpecialEmailPermission) As Boolean
        ModuleLog("HaveSpecialEmailPermission: Email= " & Email & " PermissionType = " & CInt(PermissionType), modLogging.SeverityLvl.DebugInfo, False, False)
        Return _HaveSpecialEmailPermission(Email, PermissionType)
    End Function

    Public Function HaveSpecialEmailPermission(ByVal Email As String, ByVal LoginID As Integer, ByVal PermissionType As SpecialEmailPermission) As Boolean
        ModuleLog("HaveSpecialEmailPermission: Email= " & Email & " LoginID = " & LoginID & " PermissionType = " & CInt(PermissionType), modLogging.SeverityLvl.DebugInfo, False, False)
        Return _HaveSpecialEmailPermission(Email, LoginID, PermissionType)
    End Function

    Public Function HaveSpecialEmailPermission(ByVal Email As String, ByVal Target As String, ByVal PermissionType As SpecialEmailPermission) As Boolean
        ModuleLog("HaveSpecialEmailPermission: Email= " & Email & " Target = " & Target & " PermissionType = " & CInt(PermissionType), modLogging.SeverityLvl.DebugInfo, False, False)
        Return _HaveSpecialEmailPermission(Email, Target, PermissionType)
    End Function

    ''' <summary>
    ''' No permission test is made in this wrapper; everything is left to _AddNewSpecialEmail.
    ''' </summary>
    Public Function AddNewSpecialEmail(ByVal Email As String, ByVal Action As String, ByVal ID As String, ByVal FromOption As String, ByVal FromName As String, ByVal FromAddress As String, ByVal ReplyToOption As String, ByVal ReplyToName As String, ByVal ReplyToAddress As String, ByVal Description As String, Optional ByRef strError As String = Nothing) As Integer
        AddNewSpecialEmail = _AddNewSpecialEmail(Email, Action, ID, FromOption, FromName, FromAddress, ReplyToOption, ReplyToName, ReplyToAddress, Description, strError)
    End Function

    ''' <summary>
    ''' This runs only when HttpContext.Current is Nothing, meaning outside an ASP.NET request, for
    ''' example from a background process. Inside a request it always refuses, appends a message,
    ''' and returns 0.
    ''' </summary>
    Public Function AddNewSpecialEmailWithConnStr(ByVal Email As String, ByVal Action As String, ByVal ID As String, ByVal FromOption As String, ByVal FromName As String, ByVal FromAddress As String, ByVal ReplyToOption As String, ByVal ReplyToName As String, ByVal ReplyToAddress As String, ByVal Description As String, Optional ByRef strError As String = Nothing) As Integer
        If System.Web.HttpContext.Current Is Nothing Then
            AddNewSpecialEmailWithConnStr = _AddNewSpecialEmail(Email, Action, ID, FromOption, FromName, FromAddress, ReplyToOption, ReplyToName, ReplyToAddress, Description, strError)
        Else
            strError &= "You do not have sufficient permission to add this special email.<br>"
        End If
    End Function

    ''' <summary>
    ''' This uses the module's ConnStr and makes no check here. The WithConnStr variant below lets
    ''' callers outside a request pass a different connection string.
    ''' </summary>
    Public Function UpdateSpecialEmail(ByVal Email As String, ByVal Action As String, ByVal ID As String, ByVal FromOption As String, ByVal FromName As String, ByVal FromAddress As String, ByVal ReplyToOption As String, ByVal ReplyToName As String, ByVal ReplyToAddress As String, ByVal Description As String, Optional ByRef strError As String = Nothing) As Integer
        UpdateSpecialEmail = _UpdateSpecialEmail(ConnStr, Email, Action, ID, FromOption, FromName, FromAddress, ReplyToOption, ReplyToName, ReplyToAddress, Description, strError)
    End Function

    ''' <summary>
    ''' The same no-request rule decides whether the supplied connection string is used at all.
    ''' </summary>
    Public Function UpdateSpecialEmailWithConnStr(ByVal _ConnStr As String, ByVal Email As String, ByVal Action As String, ByVal ID As String, ByVal FromOption As String, ByVal FromName As String, ByVal FromAddress As String, ByVal ReplyToOption As String, ByVal ReplyToName As String, ByVal ReplyToAddress As String, ByVal Description As String, Optional ByRef strError As String = Nothing) As Integer
        If System.Web.HttpContext.Current Is Nothing Then
            UpdateSpecialEmailWithConnStr = _UpdateSpecialEmail(_ConnStr, Email, Action, ID, FromOption, FromName, FromAddress, ReplyToOption, ReplyToName, ReplyToAddress, Description, strError)
        Else
            strError &= "You do not have sufficient permission to edit this special email.<br>"
        End If
    End Function

    ''' <summary>
    ''' Like UpdateSpecialEmail, this delegates with the module ConnStr and makes no check of its
    ''' own.
    ''' </summary>
    Public Function DeleteSpecialEmail(ByVal Email As String, Optional ByRef strError As String = Nothing) As Integer
        DeleteSpecialEmail = _DeleteSpecialEmail(ConnStr, Email, strError)
    End Function

    Public Function DeleteSpecialEmailWithConnStr(ByVal _ConnStr As String, ByVal Email As String, Optional ByRef strError As String = Nothing) As Integer
        If System.Web.HttpContext.Current Is Nothing Then
            DeleteSpecialEmailWithConnStr = _DeleteSpecialEmail(_ConnStr, Email, strError)
        Else
            strError &= "You do not have sufficient permission to delete this special email.<br>"
        End If

    End Function

    ''' <summary>
    ''' Requires the Security level on the address, checked through the two-argument overload, which
    ''' also writes a debug log line.
    ''' </summary>
    Public Sub GetSpecialEmailPermissions(ByVal Email As String, ByRef dt As DataTable, Optional ByRef strError As String = Nothing)
        If HaveSpecialEmailPermission(Email, SpecialEmailPermission.Security) Then
            Call _GetSpecialEmailPermissions(Email, dt)
        Else
            strError &= "You do not have sufficient permission to view security permission of this special email.<br>"
        End If
    End Sub

    ''' <summary>
    ''' The same Security check guards changes to the permissions of this address.
    ''' </summary>
    Public Function UpdateSpecialEmailPermission(ByVal Email As String, ByVal PermissionType As SpecialEmailPermission, ByVal Target As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveSpecialEmailPermission(Email, SpecialEmailPermission.Security) Then
            Return _UpdateSpecialEmailPermission(Email, PermissionType, Target, strError)
        Else
            strError &= "You do not have sufficient permission to update security permission of this special email.<br>"
        End If
    End Function

#End Region

#Region "Data Functions"
    ''' <summary>
    ''' Every parameter is optional and defaults to Nothing, so callers name only the fields they
    ''' hold. All of them are forwarded in the same order to _IsPotentialDup.
    ''' </summary>
    Public Function IsPotentialDup(Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal PTel1 As String = Nothing, Optional ByVal PTel2 As String = Nothing, Optional ByVal PMobile As String = Nothing, Optional ByVal PFax As String = Nothing, Optional ByVal PEmail1 As String = Nothing, Optional ByVal PEmail2 As String = Nothing, Optional ByVal PWebsite1 As String = Nothing, Optional ByVal PWebsite2 As String = Nothing, Optional ByVal Organisation As String = Nothing, Optional ByVal Designation As String = Nothing, Optional ByVal Department As String = Nothing, Optional ByVal Tel1 As String = Nothing, Optional ByVal Tel2 As String = Nothing, Optional ByVal Mobile As String = Nothing, Optional ByVal Fax As String = Nothing, Optional ByVal Email1 As String = Nothing, Optional ByVal Email2 As String = Nothing, Optional ByVal Website1 As String = Nothing, Optional ByVal Website2 As String = Nothing) As Boolean
        IsPotentialDup = _IsPotentialDup(FirstName, MiddleName, LastName, DisplayName, PTel1, PTel2, PMobile, PFax, PEmail1, PEmail2, PWebsite1, PWebsite2, Organisation, Designation, Department, Tel1, Tel2, Mobile, Fax, Email1, Email2, Website1, Website2)
    End Function

    ''' <summary>
    ''' This follows the same pattern over Organisation and the M-prefixed fields, forwarded
    ''' unchanged to _IsPotentialDup2.
    ''' </summary>
    Public Function IsPotentialDup2(Optional ByVal Organisation As String = Nothing, Optional ByVal MHouseNo As String = Nothing, Optional ByVal MUnitNo As String = Nothing, Optional ByVal MStreet As String = Nothing, Optional ByVal MBuilding As String = Nothing, Optional ByVal MTel1 As String = Nothing, Optional ByVal MTel2 As String = Nothing, Optional ByVal MFax As String = Nothing, Optional ByVal MMobile As String = Nothing, Optional ByVal MEmail As String = Nothing, Optional ByVal MWebsite As String = Nothing) As Boolean
        IsPotentialDup2 = _IsPotentialDup2(Organisation, MHouseNo, MUnitNo, MStreet, MBuilding, MTel1, MTel2, MFax, MMobile, MEmail, MWebsite)
    End Function

    ''' <summary>
    ''' Fills dt and returns the Integer result of _GetPotentialDup.
    ''' </summary>
    Public Function GetPotentialDup(ByRef dt As DataTable) As Integer
        GetPotentialDup = _GetPotentialDup(dt)
    End Function


#End Region
#Region "Security Functions"
    ''' <summary>
    ''' Builds the string for the login returned by GetCurrentLoginID, with no permission check,
    ''' unlike GenerateRolecipientString2.
    ''' </summary>
    Public Function GetRolecipientString2(Optional ByVal FieldName As String = "RoleID", Optional ByVal DefaultRoleID As Integer = -1) As String
        GetRolecipientString2 = _GenerateRolecipientString2(GetCurrentLoginID(), FieldName, DefaultRoleID)
    End Function

    Public Function GetRolecipientStringWithConnStr(ByVal _ConnStr As String, Optional ByVal FieldName As String = "RoleID", Optional ByVal DefaultRoleID As Integer = -1) As String
        GetRolecipientStringWithConnStr = _GenerateRolecipientString2(GetCurrentLoginID(), FieldName, DefaultRoleID)
    End Function

    ''' <summary>
    ''' This is keyed on a person instead of a login, with the same FieldName and DefaultRoleID
    ''' defaults.
    ''' </summary>
    Public Function GetRolecipientStringFromPersonID(ByVal PersonID As Integer, Optional ByVal FieldName As String = "RoleID", Optional ByVal DefaultRoleID As Integer = -1) As String
        GetRolecipientStringFromPersonID = _GenerateRolecipientStringFromPersonID(PersonID, FieldName, DefaultRoleID)
    End Function

    Public Function GetRolecipientStringFromPersonIDWithConnStr(ByVal PersonID As Integer, ByVal _ConnStr As String, Optional ByVal FieldName As String = "RoleID", Optional ByVal DefaultRoleID As Integer = -1) As String
        GetRolecipientStringFromPersonIDWithConnStr = _GenerateRolecipientStringFromPersonID(PersonID, FieldName, DefaultRoleID)
    End Function

    ''' <summary>
    ''' With View permission on the login's person, this delegates. Without it, the result is the
    ''' name returned by MakeFieldNameSafe followed by ' IN (DefaultRoleID)', so the defaults give
    ''' that name plus ' IN (-1)', and a message is appended to strError.
    ''' </summary>
    Public Function GenerateRolecipientString2(ByVal LoginID As Integer, Optional ByVal FieldName As String = "RoleID", Optional ByVal DefaultRoleID As Integer = -1, Optional ByRef strError As String = Nothing) As String
        If HaveLoginPersonPermission(LoginID, Permission.View) Then
            GenerateRolecipientString2 = _GenerateRolecipientString2(LoginID, FieldName, DefaultRoleID)
        Else
            GenerateRolecipientString2 = MakeFieldNameSafe(FieldName) & " IN (" & DefaultRoleID & ")"
            strError &= "You do not have sufficient permission to retrieve this contact information.<br>"
        End If
    End Function

    ''' <summary>
    ''' This delegates directly to _HaveContactPermission.
    ''' </summary>
    Public Function HaveContactPermission(ByVal ContactID As Integer, ByVal PermissionType As Permission) As Boolean
        Return _HaveContactPermission(ContactID, PermissionType)
    End Function

    ''' <summary>
    ''' This delegates directly to _HaveContactInfoPermission.
    ''' </summary>
    Public Function HaveContactInfoPermission(ByVal ContactInfoID As Integer, ByVal PermissionType As Permission) As Boolean
        Return _HaveContactInfoPermission(ContactInfoID, PermissionType)
    End Function

    ''' <summary>
    ''' This delegates directly to _HaveSchedulePermission.
    ''' </summary>
    Public Function HaveSchedulePermission(ByVal SDID As Integer, ByVal PermissionType As Permission) As Boolean
        Return _HaveSchedulePermission(SDID, PermissionType)
    End Function

    ''' <summary>
    ''' The database function fnCtc_CanAccessPersonID decides access. All three values are Integers,
    ''' so the text holds only numbers. For example, LoginID 12, PersonID 345 and a permission value
    ''' of 2 give 'SELECT dbo.fnCtc_CanAccessPersonID(12,345, 2 )'.
    ''' </summary>
    Public Function CanAccessPerson(ByVal LoginID As Integer, ByVal PersonID As Integer, ByVal PermissionType As Permission) As Boolean
        Dim strSQL As String = "SELECT dbo.fnCtc_CanAccessPersonID(" & LoginID & "," & PersonID & ", " & CInt(PermissionType) & " )"
        ' NZBool turns a NULL scalar into the False passed here.
        Return NZBool(ExecSQLScalar(strSQL, 240, False, ""), False)
    End Function

    ''' <summary>
    ''' This checks the login returned by GetCurrentLoginID against the person.
    ''' </summary>
    Public Function HavePersonPermission(ByVal PersonID As Integer, ByVal PermissionType As Permission) As Boolean
        Return CanAccessPerson(GetCurrentLoginID(), PersonID, PermissionType)
    End Function

    ''' <summary>
    ''' This gives exactly the same answer as HavePersonPermission.
    ''' </summary>
    Public Function HavePersonTempPermission(ByVal PersonID As Integer, ByVal PermissionType As Permission) As Boolean
        HavePersonTempPermission = HavePersonPermission(PersonID, PermissionType)
    End Function

    ''' <summary>
    ''' Resolves the role to the PersonID stored on it and reuses the person check. For example,
    ''' RoleID 7 runs 'SELECT PersonID FROM tblCtcRoles WHERE RoleID=7'.
    ''' </summary>
    Public Function HaveRolePermission(ByVal RoleID As Integer, ByVal PermissionType As Permission) As Boolean
        Dim strSQL As String = "SELECT PersonID FROM tblCtcRoles WHERE RoleID=" & RoleID
        Dim PersonID As Integer = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
        ' A missing row or NULL becomes 0 through NZInt. Any PersonID of 0 or less returns False
        ' without calling CanAccessPerson.
        If PersonID > 0 Then
            HaveRolePermission = CanAccessPerson(GetCurrentLoginID(), PersonID, PermissionType)
        Else
            Return False
        End If
    End Function

#End Region
End Module
