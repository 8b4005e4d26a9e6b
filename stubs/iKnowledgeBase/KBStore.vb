' Stand-in for the maker's iKnowledgeBase library, written for draraVel to run here.
' Database and file-store helpers shared by KBAPI and the controls. Nuggets, versions and files live in
' tblKBNuggets, tblKBNuggetVersions, tblKBNuggetFiles, tblKBNuggetSecurity, tblKBNuggetCategory and
' tblKBUploadFiles (the columns modPhotoUpdate uses); the file bytes live in a folder on this machine.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Hosting

Namespace iKnowledgeBase

    Friend Module KBStore

        Friend Const FirstVersion As String = "1"

        Friend Function ConnStr() As String
            Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
        End Function

        Private Function NewCommand(ByVal Conn As SqlConnection, ByVal SQL As String, ByVal Params() As Object) As SqlCommand
            Dim cmd As New SqlCommand(SQL, Conn)
            cmd.CommandTimeout = 240
            ' Params come in name/value pairs: "@InfoID", 12, "@Name", "a.txt" ...
            For i As Integer = 0 To UBound(Params) - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(Params(i)), If(Params(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Function Scalar(ByVal SQL As String, ParamArray Params() As Object) As Object
            Using conn As New SqlConnection(ConnStr())
                conn.Open()
                Dim o As Object = NewCommand(conn, SQL, Params).ExecuteScalar()
                If o Is DBNull.Value Then Return Nothing
                Return o
            End Using
        End Function

        Friend Function NonQuery(ByVal SQL As String, ParamArray Params() As Object) As Integer
            Using conn As New SqlConnection(ConnStr())
                conn.Open()
                Return NewCommand(conn, SQL, Params).ExecuteNonQuery()
            End Using
        End Function

        Friend Function Table(ByVal SQL As String, ParamArray Params() As Object) As DataTable
            Dim dt As New DataTable
            Using conn As New SqlConnection(ConnStr())
                conn.Open()
                Using da As New SqlDataAdapter(NewCommand(conn, SQL, Params))
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Friend Function ToInt(ByVal o As Object, Optional ByVal Def As Integer = 0) As Integer
            If o Is Nothing OrElse o Is DBNull.Value OrElse Not IsNumeric(o) Then Return Def
            Return CInt(o)
        End Function

        Friend Function ToStr(ByVal o As Object) As String
            If o Is Nothing OrElse o Is DBNull.Value Then Return ""
            Return CStr(o)
        End Function

        ''' <summary>The nugget's current version: LatestVer, else its highest version row.</summary>
        Friend Function CurrentVersion(ByVal InfoID As Integer) As String
            Dim v As String = ToStr(Scalar("SELECT LatestVer FROM tblKBNuggets WHERE InfoID=@InfoID", "@InfoID", InfoID))
            If Len(v) = 0 Then v = ToStr(Scalar("SELECT TOP 1 Version FROM tblKBNuggetVersions WHERE InfoID=@InfoID ORDER BY Version DESC", "@InfoID", InfoID))
            Return v
        End Function

        ''' <summary>Creates an empty nugget with its first version; returns the new InfoID or 0.</summary>
        Friend Function CreateNugget(ByVal Title As String, ByVal LoginID As Object) As Integer
            Dim InfoID As Integer = ToInt(Scalar("INSERT INTO tblKBNuggets (Title, Keywords, Summary, LatestVer, ReqdApprovalCnt) VALUES (@Title, '', '', @Ver, 0); SELECT SCOPE_IDENTITY()",
                                                 "@Title", Title, "@Ver", FirstVersion))
            If InfoID > 0 Then
                NonQuery("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy, PostedBy, PostedOn) VALUES (@InfoID, @Ver, 'Live', @By, @By, GETDATE())",
                         "@InfoID", InfoID, "@Ver", FirstVersion, "@By", LoginID)
            End If
            Return InfoID
        End Function

        ''' <summary>Copies a nugget (row, current version, security, category and file links); returns the new InfoID or 0.</summary>
        Friend Function CopyNugget(ByVal SrcInfoID As Integer) As Integer
            Dim ver As String = CurrentVersion(SrcInfoID)
            If Len(ver) = 0 Then Return 0
            Dim NewID As Integer = ToInt(Scalar("INSERT INTO tblKBNuggets (Title, Keywords, Summary, LatestVer, ReqdApprovalCnt, TemplateID) SELECT Title, Keywords, Summary, @Ver, ReqdApprovalCnt, TemplateID FROM tblKBNuggets WHERE InfoID=@Src; SELECT SCOPE_IDENTITY()",
                                               "@Ver", ver, "@Src", SrcInfoID))
            If NewID <= 0 Then Return 0
            NonQuery("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy, PostedBy, PostedOn, EffectDateFrom, EffectDateTo) SELECT @New, Version, Status, CreatedBy, PostedBy, PostedOn, EffectDateFrom, EffectDateTo FROM tblKBNuggetVersions WHERE InfoID=@Src AND Version=@Ver",
                     "@New", NewID, "@Src", SrcInfoID, "@Ver", ver)
            If ToInt(Scalar("SELECT COUNT(*) FROM tblKBNuggetVersions WHERE InfoID=@New", "@New", NewID)) = 0 Then
                NonQuery("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, PostedOn) VALUES (@New, @Ver, 'Live', GETDATE())", "@New", NewID, "@Ver", ver)
            End If
            NonQuery("INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) SELECT @New, Permission, Target FROM tblKBNuggetSecurity WHERE InfoID=@Src", "@New", NewID, "@Src", SrcInfoID)
            NonQuery("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID, Flag) SELECT @New, CategoryID, Flag FROM tblKBNuggetCategory WHERE InfoID=@Src", "@New", NewID, "@Src", SrcInfoID)
            ' The copy links the same stored files; a file shared this way is copied before it is changed (see SaveText).
            NonQuery("INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID, Details, Tag, PageOrder, PageName, FileType) SELECT @New, Version, FileID, Details, Tag, PageOrder, PageName, FileType FROM tblKBNuggetFiles WHERE InfoID=@Src AND Version=@Ver",
                     "@New", NewID, "@Src", SrcInfoID, "@Ver", ver)
            Return NewID
        End Function

        ''' <summary>The nugget template named by Key (tblKBLookup NuggetTemplate), or 0.</summary>
        Friend Function TemplateInfoID(ByVal Key As String) As Integer
            If Len(Key) = 0 Then Return 0
            Return ToInt(Scalar("SELECT TOP 1 Description FROM tblKBLookup WHERE LookupCat='NuggetTemplate' AND LookupKey=@Key", "@Key", Key))
        End Function

        ' ---------------- files ----------------

        ''' <summary>
        ''' Root folder of the stored files: appSettings "KBFileRootDir", else tblKBLookup Directories/KB_FileRootDir,
        ''' else App_Data/KB under the web application.
        ''' </summary>
        Friend Function FileRootDir() As String
            Dim root As String = ConfigurationManager.AppSettings("KBFileRootDir")
            If Len(root) = 0 Then root = ToStr(Scalar("SELECT TOP 1 Description FROM tblKBLookup WHERE LookupCat='Directories' AND LookupKey='KB_FileRootDir'"))
            If Len(root) = 0 OrElse Not Path.IsPathRooted(root) Then
                Dim app As String = HostingEnvironment.ApplicationPhysicalPath
                If Len(app) = 0 Then app = AppDomain.CurrentDomain.BaseDirectory
                root = Path.Combine(Path.Combine(app, "App_Data"), If(Len(root) = 0, "KB", root))
            End If
            Return root
        End Function

        ''' <summary>Stored path of a file: 1000 files per leaf folder, e.g. FileID 1234567 → root/000/001/234/1234567.jpg.</summary>
        Friend Function StoredPath(ByVal FileID As Integer, ByVal Ext As String) As String
            Dim n As String = Format(FileID \ 1000, "000000000")
            Return Path.Combine(FileRootDir(), Path.Combine(n.Substring(0, 3), Path.Combine(n.Substring(3, 3), Path.Combine(n.Substring(6, 3), FileID & Ext))))
        End Function

        ''' <summary>Stores bytes as a new file and links it to the nugget's current version; returns the FileID or 0.</summary>
        Friend Function AddFile(ByVal InfoID As Integer, ByVal FileName As String, ByVal Data As Stream, ByVal Details As String, ByVal LoginID As Object) As Integer
            Dim ver As String = CurrentVersion(InfoID)
            If Len(ver) = 0 Then Return 0
            Dim FileID As Integer = ToInt(Scalar("INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy, ULDate) VALUES (@Name, '', @By, GETDATE()); SELECT SCOPE_IDENTITY()",
                                                 "@Name", FileName, "@By", LoginID))
            If FileID <= 0 Then Return 0
            Dim target As String = StoredPath(FileID, Path.GetExtension(FileName))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            Using fs As New FileStream(target, FileMode.Create, FileAccess.Write)
                Data.CopyTo(fs)
            End Using
            NonQuery("UPDATE tblKBUploadFiles SET FilePath=@Path, FileInfo=@Info WHERE FileID=@FileID",
                     "@Path", target, "@Info", CStr(New FileInfo(target).Length), "@FileID", FileID)
            NonQuery("INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID, Details) VALUES (@InfoID, @Ver, @FileID, @Details)",
                     "@InfoID", InfoID, "@Ver", ver, "@FileID", FileID, "@Details", If(Details, ""))
            Return FileID
        End Function

        ''' <summary>Unlinks a file from a nugget version (all versions when Version is Nothing) and removes it once no nugget links it.</summary>
        Friend Sub UnlinkFile(ByVal InfoID As Integer, ByVal FileID As Integer, ByVal Version As String)
            If Version Is Nothing Then
                NonQuery("DELETE FROM tblKBNuggetFiles WHERE InfoID=@InfoID AND FileID=@FileID", "@InfoID", InfoID, "@FileID", FileID)
            Else
                NonQuery("DELETE FROM tblKBNuggetFiles WHERE InfoID=@InfoID AND FileID=@FileID AND Version=@Ver", "@InfoID", InfoID, "@FileID", FileID, "@Ver", Version)
            End If
            If ToInt(Scalar("SELECT COUNT(*) FROM tblKBNuggetFiles WHERE FileID=@FileID", "@FileID", FileID)) = 0 Then
                Dim fp As String = ToStr(Scalar("SELECT FilePath FROM tblKBUploadFiles WHERE FileID=@FileID", "@FileID", FileID))
                NonQuery("DELETE FROM tblKBUploadFiles WHERE FileID=@FileID", "@FileID", FileID)
                If Len(fp) > 0 AndAlso File.Exists(fp) Then File.Delete(fp)
                Dim thumb As String = ThumbPath(fp)
                If Len(thumb) > 0 AndAlso File.Exists(thumb) Then File.Delete(thumb)
            End If
        End Sub

        Friend Function ThumbPath(ByVal FilePath As String) As String
            If Len(FilePath) = 0 Then Return ""
            Return Path.Combine(Path.GetDirectoryName(FilePath), Path.GetFileNameWithoutExtension(FilePath) & "t" & Path.GetExtension(FilePath))
        End Function

        ''' <summary>FileID of the file named FileName in the nugget's current version, or 0.</summary>
        Friend Function FindByName(ByVal InfoID As Integer, ByVal FileName As String) As Integer
            Return ToInt(Scalar("SELECT TOP 1 NF.FileID FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID=NF.FileID WHERE NF.InfoID=@InfoID AND NF.Version=@Ver AND UF.FileName=@Name ORDER BY NF.FileID DESC",
                                "@InfoID", InfoID, "@Ver", CurrentVersion(InfoID), "@Name", FileName))
        End Function

        Friend Function ReadText(ByVal FileID As Integer) As String
            Dim fp As String = ToStr(Scalar("SELECT FilePath FROM tblKBUploadFiles WHERE FileID=@FileID", "@FileID", FileID))
            If Len(fp) = 0 OrElse Not File.Exists(fp) Then Return Nothing
            Return File.ReadAllText(fp)
        End Function

        ''' <summary>
        ''' Writes Text into the nugget's file FileID. A file that another nugget also links (after a clone) is
        ''' copied first, so the other nugget keeps its content; the FileID written is returned.
        ''' </summary>
        Friend Function SaveText(ByVal InfoID As Integer, ByVal FileID As Integer, ByVal Text As String, ByVal LoginID As Object) As Integer
            Dim r As DataTable = Table("SELECT FileName, FilePath FROM tblKBUploadFiles WHERE FileID=@FileID", "@FileID", FileID)
            If r.Rows.Count = 0 Then Return 0
            Dim others As Integer = ToInt(Scalar("SELECT COUNT(*) FROM tblKBNuggetFiles WHERE FileID=@FileID AND InfoID<>@InfoID", "@FileID", FileID, "@InfoID", InfoID))
            If others > 0 Then
                Dim details As String = ToStr(Scalar("SELECT TOP 1 Details FROM tblKBNuggetFiles WHERE FileID=@FileID AND InfoID=@InfoID", "@FileID", FileID, "@InfoID", InfoID))
                Dim NewID As Integer
                Using ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Text))
                    NewID = AddFile(InfoID, ToStr(r.Rows(0)("FileName")), ms, details, LoginID)
                End Using
                If NewID > 0 Then UnlinkFile(InfoID, FileID, Nothing)
                Return NewID
            End If
            Dim fp As String = ToStr(r.Rows(0)("FilePath"))
            Directory.CreateDirectory(Path.GetDirectoryName(fp))
            File.WriteAllText(fp, Text)
            NonQuery("UPDATE tblKBUploadFiles SET FileInfo=@Info, ULDate=GETDATE(), UploadedBy=@By WHERE FileID=@FileID",
                     "@Info", CStr(New FileInfo(fp).Length), "@By", LoginID, "@FileID", FileID)
            Return FileID
        End Function

        ''' <summary>Adds Text as a new file of the nugget; returns the FileID or 0.</summary>
        Friend Function AddText(ByVal InfoID As Integer, ByVal FileName As String, ByVal Text As String, ByVal LoginID As Object) As Integer
            Using ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(If(Text, "")))
                Return AddFile(InfoID, FileName, ms, "", LoginID)
            End Using
        End Function

        ''' <summary>The signed-in login as the sign-in library (IGWebAppSecure) answers it, or DBNull.</summary>
        Friend Function CurrentLoginID() As Object
            Dim t As Type = Type.GetType("IGWebAppSecure.Main, IGWebAppSecure")
            Dim m As Reflection.MethodInfo = If(t Is Nothing, Nothing, t.GetMethod("GetCurrentLoginID", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static))
            If m Is Nothing Then Return DBNull.Value
            Dim args(m.GetParameters().Length - 1) As Object
            For i As Integer = 0 To args.Length - 1
                args(i) = Type.Missing
            Next
            Dim v As Object = m.Invoke(Nothing, Reflection.BindingFlags.OptionalParamBinding Or Reflection.BindingFlags.InvokeMethod, Nothing, args, Nothing)
            If v Is Nothing OrElse Not IsNumeric(v) OrElse CInt(v) <= 0 Then Return DBNull.Value
            Return CInt(v)
        End Function

    End Module

End Namespace
