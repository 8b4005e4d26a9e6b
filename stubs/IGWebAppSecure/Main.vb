' Stand-in for the maker's IGWebAppSecure library, written for draraVel to run here.
' The sign-in service. Logins are rows of tblSecLogins (LoginID, Username, Password, DispName, Status,
' Mobile); Password holds "PBKDF2$<iterations>$<salt base64>$<hash base64>" (see HashPassword).
' Status: A = active (may sign in), V = pending verification, D = disabled, E = external.
' The signed-in login lives in the ASP.NET session (and, for handlers without session state, in the
' application cache under the session-id cookie). Security tables (tblCtc*Security) hold in Target
' a ";"-separated list of entries: "*" (every signed-in login), "u{username}" (a login) or
' "c{username}" (the creator, filled in by the program's GenCreatorParserSQL).
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Web.Caching

Namespace IGWebAppSecure

    Public Module Main

        ''' <summary>Permission numbers of the tblCtc*Security tables (2 = edit/update).</summary>
        Public Enum PermEnum As Integer
            Update = 2
        End Enum

        ''' <summary>Permission numbers of the tblCtc*Security tables (4 = view/read only).</summary>
        Public Enum PermissionLevel As Integer
            [ReadOnly] = 4
        End Enum

        Private Const SesLoginID As String = "IGWAS_LoginID"
        Private Const SesUsername As String = "IGWAS_Username"
        Private Const SesDispName As String = "IGWAS_DispName"
        Private Const SesImpPrev As String = "IGWAS_ImpPrevLoginID"
        Private Const KeyPrefix As String = "IGWAS_Key_"
        Private Const NotLoggedIn As Integer = -1

        Private Function Session() As System.Web.SessionState.HttpSessionState
            If HttpContext.Current Is Nothing Then Return Nothing
            Return HttpContext.Current.Session
        End Function

#Region "Current login"

        ''' <summary>The signed-in LoginID, or -1 when nobody is signed in.</summary>
        Public Function GetCurrentLoginID() As Integer
            Dim S = Session()
            If S Is Nothing AndAlso HttpContext.Current IsNot Nothing Then
                ' A handler without session state: the login kept for the request's session-id cookie.
                Dim C As HttpCookie = HttpContext.Current.Request.Cookies("ASP.NET_SessionId")
                Dim ID As Object = If(C Is Nothing, Nothing, HttpRuntime.Cache(KeyPrefix & "sid_" & C.Value))
                Return If(ID Is Nothing, NotLoggedIn, CInt(ID))
            End If
            If S Is Nothing OrElse S(SesLoginID) Is Nothing Then Return NotLoggedIn
            Return CInt(S(SesLoginID))
        End Function

        Public Function GetCurrentUserName() As String
            Dim S = Session()
            If S Is Nothing OrElse S(SesUsername) Is Nothing Then Return ""
            Return CStr(S(SesUsername))
        End Function

        Public Function GetCurrentDispName() As String
            Dim S = Session()
            If S Is Nothing OrElse S(SesDispName) Is Nothing Then Return ""
            Return CStr(S(SesDispName))
        End Function

        ''' <summary>Puts the login into the session, with the security condition the pages splice into their SQL and the skin folder (Session("SkinPath")) the pages take their images from.</summary>
        Friend Function SetSessionLogin(ByVal LoginID As Integer) As Boolean
            Dim Row As DataRow = LoginRow(LoginID)
            If Row Is Nothing Then Return False
            Dim S = Session()
            S(SesLoginID) = LoginID
            HttpRuntime.Cache.Insert(KeyPrefix & "sid_" & S.SessionID, LoginID, Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(S.Timeout))
            S(SesUsername) = CStr(Row("Username"))
            S(SesDispName) = If(TypeOf Row("DispName") Is DBNull, "", CStr(Row("DispName")))
            Dim Cond As String = GenerateRecipientQueryStringForLoginID(LoginID, "Target")
            S("recipientstring") = Cond
            S("RecipientString") = Cond
            If Len(CStr(S("SkinPath"))) = 0 Then S("SkinPath") = VirtualPathUtility.ToAbsolute("~/styles/default")
            Return True
        End Function

        Private Function LoginRow(ByVal LoginID As Integer) As DataRow
            Dim Tbl As DataTable = Db.Table("SELECT LoginID, Username, DispName, Status FROM tblSecLogins WHERE LoginID = @p0", LoginID)
            If Tbl.Rows.Count = 0 Then Return Nothing
            Return Tbl.Rows(0)
        End Function

        Private Function LoginField(ByVal LoginID As Integer, ByVal Field As String) As String
            Dim Row As DataRow = LoginRow(LoginID)
            If Row Is Nothing OrElse TypeOf Row(Field) Is DBNull Then Return ""
            Return CStr(Row(Field))
        End Function

        Public Function GetUsername(ByVal LoginID As Integer) As String
            Return LoginField(LoginID, "Username")
        End Function

        Public Function GetDisplayName(ByVal LoginID As Integer) As String
            Return LoginField(LoginID, "DispName")
        End Function

        Public Function GetUserStatus(ByVal LoginID As Integer) As String
            Return LoginField(LoginID, "Status")
        End Function

#End Region

#Region "Sign in and out"

        ''' <summary>
        ''' Checks Username and Password against tblSecLogins and, when they match an active login, signs it
        ''' in. Returns 1 when signed in, 0 for a wrong username or password, -1 for a login that is not
        ''' active; StatusMsg gets the reason. External (domain) sign-in is not available here.
        ''' </summary>
        Public Function LoginUser(ByVal Username As String, ByVal Password As String, ByRef StatusMsg As String,
                                  Optional ByVal Domain As String = "", Optional ByVal ExternalAuth As Boolean = False) As Integer
            If ExternalAuth OrElse Len(Domain) > 0 Then
                StatusMsg = "External sign-in is not available."
                Return 0
            End If
            Dim Tbl As DataTable = Db.Table("SELECT LoginID, Password, Status FROM tblSecLogins WHERE Username = @p0", Trim(Username))
            If Tbl.Rows.Count = 0 OrElse Not VerifyPassword(Password, If(TypeOf Tbl.Rows(0)("Password") Is DBNull, "", CStr(Tbl.Rows(0)("Password")))) Then
                StatusMsg = "Invalid username or password."
                Return 0
            End If
            If UCase(CStr(Tbl.Rows(0)("Status"))) <> "A" Then
                StatusMsg = "This login is not active."
                Return -1
            End If
            SetSessionLogin(CInt(Tbl.Rows(0)("LoginID")))
            StatusMsg = ""
            Return 1
        End Function

        ''' <summary>Signs out: the session is emptied and ended.</summary>
        Public Sub LogoutUser()
            Dim S = Session()
            If S Is Nothing Then Exit Sub
            HttpRuntime.Cache.Remove(KeyPrefix & "sid_" & S.SessionID)
            S.Clear()
            S.Abandon()
        End Sub

#End Region

#Region "Keys: impersonation and password reset"

        Private Function NewKey() As String
            Dim Bytes(15) As Byte
            Using Rng As New RNGCryptoServiceProvider()
                Rng.GetBytes(Bytes)
            End Using
            Return BitConverter.ToString(Bytes).Replace("-", "")
        End Function

        ''' <summary>Keeps a key (kind, LoginID, extra text) in the application cache until it expires.</summary>
        Private Function StoreKey(ByVal Kind As String, ByVal LoginID As Integer, ByVal Extra As String, ByVal Minutes As Integer) As String
            Dim Key As String = NewKey()
            HttpRuntime.Cache.Insert(KeyPrefix & Key, New String() {Kind, CStr(LoginID), Extra}, Nothing,
                                     DateTime.Now.AddMinutes(Minutes), Cache.NoSlidingExpiration)
            Return Key
        End Function

        ''' <summary>Returns and removes a stored key of that kind; Nothing when unknown or expired.</summary>
        Friend Function TakeKey(ByVal Kind As String, ByVal Key As String) As String()
            If Len(Key) = 0 Then Return Nothing
            Dim Entry = TryCast(HttpRuntime.Cache.Remove(KeyPrefix & Key), String())
            If Entry Is Nothing OrElse Entry(0) <> Kind Then Return Nothing
            Return Entry
        End Function

        ''' <summary>A one-time key that lets ImpersonateUser sign in as Username; "" when there is no such login.</summary>
        Public Function GenImpersonationKey3(ByVal Username As String, ByVal Minutes As Integer, Optional ByVal RelURL As String = "") As String
            Dim ID As Object = Db.Scalar("SELECT LoginID FROM tblSecLogins WHERE Username = @p0", Username)
            If ID Is Nothing OrElse TypeOf ID Is DBNull Then Return ""
            Return StoreKey("imp", CInt(ID), RelURL, Minutes)
        End Function

        ''' <summary>
        ''' A one-time key for the page Security/Impersonate.aspx?ImpKey=..., which signs the requester in as
        ''' LoginID and shows RelURL (used to fetch a page as that login, e.g. for e-mail bodies).
        ''' </summary>
        Public Function GenExtImpersonationKey(ByVal ConnStr As String, ByVal LoginID As Integer, ByVal Minutes As Integer, ByVal RelURL As String) As String
            If Db.TableOn(ConnStr, "SELECT LoginID FROM tblSecLogins WHERE LoginID = @p0", LoginID).Rows.Count = 0 Then Return ""
            Return StoreKey("ext", LoginID, RelURL, Minutes)
        End Function

        ''' <summary>Signs in as the login of an impersonation key, remembering who was signed in before.</summary>
        Public Function ImpersonateUser(ByVal Key As String) As Boolean
            Dim Entry() As String = TakeKey("imp", Key)
            If Entry Is Nothing Then Return False
            Dim S = Session()
            Dim Prev As Integer = GetCurrentLoginID()
            If Not SetSessionLogin(CInt(Entry(1))) Then Return False
            If S(SesImpPrev) Is Nothing Then S(SesImpPrev) = Prev
            Return True
        End Function

        ''' <summary>Ends an impersonation: the login signed in before it comes back (or nobody).</summary>
        Public Sub DelMyImpersonationSession()
            Dim S = Session()
            If S Is Nothing OrElse S(SesImpPrev) Is Nothing Then Exit Sub
            Dim Prev As Integer = CInt(S(SesImpPrev))
            S.Remove(SesImpPrev)
            If Not (Prev > 0 AndAlso SetSessionLogin(Prev)) Then
                HttpRuntime.Cache.Remove(KeyPrefix & "sid_" & S.SessionID)
                For Each K As String In New String() {SesLoginID, SesUsername, SesDispName, "recipientstring", "RecipientString"}
                    S.Remove(K)
                Next
            End If
        End Sub

        ''' <summary>A key for a password reset of LoginID, valid for Minutes; "" with ErrMsg when the login is unknown.</summary>
        Public Function GenPasswordResetKey(ByVal LoginID As Integer, ByVal Reason As String, ByVal Minutes As Integer, ByRef ErrMsg As String) As String
            If LoginRow(LoginID) Is Nothing Then
                ErrMsg &= "Login not found."
                Return ""
            End If
            Return StoreKey("reset", LoginID, Reason, Minutes)
        End Function

#End Region

#Region "Logins: add, change, check"

        ''' <summary>"PBKDF2$10000$salt$hash" (PBKDF2-SHA1, 16-byte salt, 32-byte hash, base64).</summary>
        Friend Function HashPassword(ByVal Password As String) As String
            Dim Salt(15) As Byte
            Using Rng As New RNGCryptoServiceProvider()
                Rng.GetBytes(Salt)
            End Using
            Using Kdf As New Rfc2898DeriveBytes(If(Password, ""), Salt, 10000)
                Return "PBKDF2$10000$" & Convert.ToBase64String(Salt) & "$" & Convert.ToBase64String(Kdf.GetBytes(32))
            End Using
        End Function

        Friend Function VerifyPassword(ByVal Password As String, ByVal Stored As String) As Boolean
            Dim Parts() As String = Split(Stored, "$")
            If Parts.Length <> 4 OrElse Parts(0) <> "PBKDF2" Then Return False
            Using Kdf As New Rfc2898DeriveBytes(If(Password, ""), Convert.FromBase64String(Parts(2)), CInt(Parts(1)))
                Return Convert.ToBase64String(Kdf.GetBytes(32)) = Parts(3)
            End Using
        End Function

        ''' <summary>
        ''' True when Username can name a login: not empty, without the characters ; { } ' and not used by a
        ''' login other than ExcludeLoginID.
        ''' </summary>
        Public Function IsValidUsername(ByVal Username As String, Optional ByVal ExcludeLoginID As Integer = -1) As Boolean
            Username = Trim(Username)
            If Len(Username) = 0 OrElse Regex.IsMatch(Username, "[;{}']") Then Return False
            Dim ID As Object = Db.Scalar("SELECT TOP 1 LoginID FROM tblSecLogins WHERE Username = @p0 AND LoginID <> @p1", Username, ExcludeLoginID)
            Return ID Is Nothing OrElse TypeOf ID Is DBNull
        End Function

        ''' <summary>Creates a login; returns its LoginID, or 0 with ErrMsg when the username can't be used.</summary>
        Public Function AddNewUser(ByVal Username As String, ByVal DispName As String, ByVal Status As String, ByVal Password As String,
                                   Optional ByVal Mobile As String = "", Optional ByRef ErrMsg As String = "") As Integer
            If Not IsValidUsername(Username) Then
                ErrMsg &= "Username is invalid or already in use."
                Return 0
            End If
            Dim ID As Object = Db.Scalar("INSERT INTO tblSecLogins (Username, Password, DispName, Status, Mobile) VALUES (@p0, @p1, @p2, @p3, @p4); SELECT SCOPE_IDENTITY();",
                                         Trim(Username), HashPassword(Password), If(DispName, ""), If(Len(Status) > 0, Status, "A"), If(Mobile, ""))
            If ID Is Nothing OrElse TypeOf ID Is DBNull Then
                ErrMsg &= "Error creating the login."
                Return 0
            End If
            Return CInt(ID)
        End Function

        ''' <summary>Changes a login's display name, status and mobile; arguments left Nothing or "" stay as they are.</summary>
        Public Function UpdateUser(ByVal LoginID As Integer, Optional ByVal DispName As String = Nothing,
                                   Optional ByVal Status As String = Nothing, Optional ByVal Mobile As String = Nothing) As Boolean
            If LoginRow(LoginID) Is Nothing Then Return False
            Dim Sets As New List(Of String), Args As New List(Of Object)
            If Len(DispName) > 0 Then Sets.Add("DispName = @p" & Args.Count) : Args.Add(DispName)
            If Len(Status) > 0 Then Sets.Add("Status = @p" & Args.Count) : Args.Add(Status)
            If Len(Mobile) > 0 Then Sets.Add("Mobile = @p" & Args.Count) : Args.Add(Mobile)
            If Sets.Count > 0 Then
                Args.Add(LoginID)
                If Db.NonQuery("UPDATE tblSecLogins SET " & String.Join(", ", Sets) & " WHERE LoginID = @p" & (Args.Count - 1), Args.ToArray()) <> 1 Then Return False
            End If
            If LoginID = GetCurrentLoginID() Then SetSessionLogin(LoginID)
            Return True
        End Function

        ''' <summary>Sets a new password and/or username (an empty one is left as it is); False with ErrMsg on failure.</summary>
        Public Function ChangeUsernamePassword(ByVal LoginID As Integer, ByVal NewPassword As String, ByVal NewUsername As String, ByRef ErrMsg As String) As Boolean
            If LoginRow(LoginID) Is Nothing Then
                ErrMsg &= "Login not found."
                Return False
            End If
            If Len(NewUsername) > 0 Then
                If Not IsValidUsername(NewUsername, LoginID) Then
                    ErrMsg &= "Username is invalid or already in use."
                    Return False
                End If
                Db.NonQuery("UPDATE tblSecLogins SET Username = @p0 WHERE LoginID = @p1", Trim(NewUsername), LoginID)
            End If
            If Len(NewPassword) > 0 Then
                Db.NonQuery("UPDATE tblSecLogins SET Password = @p0 WHERE LoginID = @p1", HashPassword(NewPassword), LoginID)
            End If
            If LoginID = GetCurrentLoginID() Then SetSessionLogin(LoginID)
            Return True
        End Function

        Public Function GenRandomPassword(ByVal Length As Integer) As String
            Const Chars As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnpqrstuvwxyz23456789"
            Dim Bytes(Math.Max(Length, 1) - 1) As Byte
            Using Rng As New RNGCryptoServiceProvider()
                Rng.GetBytes(Bytes)
            End Using
            Dim Sb As New System.Text.StringBuilder()
            For Each B As Byte In Bytes
                Sb.Append(Chars(B Mod Chars.Length))
            Next
            Return Sb.ToString()
        End Function

#End Region

#Region "Security conditions"

        ''' <summary>A field name (optionally alias.field or [field]) with every other character removed.</summary>
        Public Function MakeFieldNameSafe(ByVal FieldName As String) As String
            Return Regex.Replace(If(FieldName, ""), "[^A-Za-z0-9_\.\[\]]", "")
        End Function

        ''' <summary>
        ''' The SQL condition that is true where the Target list in FieldName grants the login: "*", its
        ''' "u{username}" or its "c{username}". Nobody signed in: a condition that is never true.
        ''' </summary>
        Public Function GenerateRecipientQueryStringForLoginID(ByVal LoginID As Integer, ByVal FieldName As String) As String
            If LoginID <= 0 Then Return "(1=0)"
            Dim Username As String = If(LoginID = GetCurrentLoginID(), GetCurrentUserName(), GetUsername(LoginID))
            If Len(Username) = 0 Then Return "(1=0)"
            Dim F As String = MakeFieldNameSafe(FieldName)
            Dim U As String = Replace(Username, "'", "''")
            Dim List As String = "N';' + " & F & " + N';'"
            Return "(" & F & " = N'*' OR CHARINDEX(N';u{" & U & "};', " & List & ") > 0 OR CHARINDEX(N';c{" & U & "};', " & List & ") > 0)"
        End Function

#End Region

#Region "Page helpers"

        ''' <summary>
        ''' JavaScript statement (single quotes only, so it fits in an HTML attribute) that opens URL in a
        ''' window named WindowID of the given size; 0 leaves the size to the browser. The URL goes in as
        ''' given, so callers may splice script into it ("...'+x.value+'...").
        ''' </summary>
        Public Function JSPopupWindowCall(ByVal URL As String, ByVal WindowID As String, ByVal Width As Integer, ByVal Height As Integer,
                                          ByVal Resizable As Boolean, ByVal Scrollbars As Boolean, ByVal Status As Boolean,
                                          Optional ByVal Center As Boolean = True) As String
            Dim Features As String = "resizable=" & If(Resizable, "yes", "no") & ",scrollbars=" & If(Scrollbars, "yes", "no") & ",status=" & If(Status, "yes", "no")
            If Width > 0 Then Features &= ",width=" & Width
            If Height > 0 Then Features &= ",height=" & Height
            Dim Pos As String = ""
            If Center AndAlso Width > 0 AndAlso Height > 0 Then
                Pos = "+',left='+Math.max(0,(screen.width-" & Width & ")/2)+',top='+Math.max(0,(screen.height-" & Height & ")/2)"
            End If
            Dim Name As String = Regex.Replace(If(WindowID, ""), "[^A-Za-z0-9_]", "_")
            Return "window.open('" & Db.ResolveAppUrl(URL) & "','" & Name & "','" & Features & "'" & Pos & ");"
        End Function

        ''' <summary>An HTML link showing Text that opens URL in a popup window (see JSPopupWindowCall).</summary>
        Public Function JSPopupWindowHTML(ByVal URL As String, ByVal WindowID As String, ByVal Text As String,
                                          Optional ByVal Width As Integer = 700, Optional ByVal Height As Integer = 500,
                                          Optional ByVal Resizable As Boolean = True, Optional ByVal Scrollbars As Boolean = True,
                                          Optional ByVal Status As Boolean = True, Optional ByVal Center As Boolean = True,
                                          Optional ByVal CssClass As String = "") As String
            Return "<a href=""javascript:void(0);""" & If(Len(CssClass) > 0, " class=""" & HttpUtility.HtmlAttributeEncode(CssClass) & """", "") &
                   " onclick=""" & JSPopupWindowCall(URL, WindowID, Width, Height, Resizable, Scrollbars, Status, Center) & "return false;"">" & Text & "</a>"
        End Function

        ''' <summary>Sends the browser to URL ("~/" allowed); an empty URL reloads the current page.</summary>
        Public Sub RedirectToURL(ByVal URL As String)
            Dim Ctx As HttpContext = HttpContext.Current
            If Len(URL) = 0 Then URL = Ctx.Request.RawUrl
            Ctx.Response.Redirect(Db.ResolveAppUrl(URL), True)
        End Sub

        ''' <summary>"scheme://host[:port]/app" of the current request, without a trailing slash.</summary>
        Public Function GetReqFullAppPath() As String
            Dim Req As HttpRequest = HttpContext.Current.Request
            Return (Req.Url.GetLeftPart(UriPartial.Authority) & Req.ApplicationPath).TrimEnd("/"c)
        End Function

#End Region

    End Module

End Namespace
