' Attaches an uploaded image file to a contact person by storing it as a file of a knowledge-base
' nugget that is linked to one of the person's roles. AttachPhoto validates the ID, the file's
' existence, extension and decodability, and optionally the caller's edit permission, then finds
' the role and its InfoID and passes the file's parts to _AttachPhoto. When the role has no
' InfoID, a template nugget is cloned (main row, version, security, files, category) and the new
' InfoID is written back to the role. The photo then either replaces the version's existing
' "Photo.*" upload record or becomes a new one, is copied into a folder tree keyed by FileID, and
' gets a thumbnail, and the source file is deleted only on success. The file root and thumbnail
' sizes are read from tblKBLookup on each use.
Imports System.Drawing
Imports System.IO
Imports IGWebAppSecure.Main
Imports Telerik.Web.UI

Public Module modPhotoUpdate

    ''' <summary>
    ''' Nine-digit zero-padded pattern, so FileID \ 1000 always becomes a nine-character string in
    ''' GenDirNesting, e.g. 1234567 \ 1000 = 1234 gives "000001234".
    ''' </summary>
    Private Const InfoIDDirFmt As String = "000000000"

    ''' <summary>
    ''' Returns True only when the photo was stored. Each validation failure sets ErrMsg, but the
    ''' failures after the role lookup return False with ErrMsg left empty. InfoID is ByRef through
    ''' _AttachPhoto and CloneNugget, so it comes back as the role's InfoID or the newly cloned one.
    ''' </summary>
    Friend Function AttachPhoto(ByVal FullFilePath As String, ByVal EntityID As Integer, ByVal DontChkSecurity As Boolean, ByRef InfoID As Integer, ByRef ErrMsg As String) As Boolean

        ErrMsg = ""

        If NZInt(EntityID) <= 0 Then
            ErrMsg = "Invalid or missing EntityID"
            Return False
        End If

        Dim fiPhoto As New FileInfo(FullFilePath)
        If Not fiPhoto.Exists() Then
            ErrMsg = "Invalid or missing photo file"
            Return False
        End If
        ' The extension is lowercased first, so ".JPG" passes; ".bmp" is refused here even though
        ' IsWebSafeImageFormat accepts it later.
        Select Case LCase(fiPhoto.Extension)
            Case ".jpg", ".jpeg", ".gif", ".png" '...valid photo file type
            Case Else
                ErrMsg = "Invalid photo file type"
                Return False
        End Select
        Try
            ' Decoding the file rejects content that is not an image despite a valid extension;
            ' the empty Using block disposes the image at once, releasing the file lock before the
            ' file is copied and later deleted.
            Using imgChk As Image = Image.FromFile(FullFilePath)
            End Using
        Catch ex As Exception
            ErrMsg = "Invalid photo file"
            Return False
        End Try

        ' Passing True for DontChkSecurity skips the edit-permission check entirely.
        If Not DontChkSecurity Then
            If Not CanAccessPerson(GetCurrentLoginID, EntityID, Permission.Edit) Then
                ErrMsg = "No permission to update photo"
                Return False
            End If
        End If

        Dim dt As DataTable = Nothing
        Dim RoleID As Integer
        Dim FileDirPath, FileOrigSavedName, FileExt As String

        ' Ordering by ISNULL(R.InfoID,0) DESC picks the role that already has the highest InfoID,
        ' so a person with several roles reuses an existing nugget. A new one is cloned only when
        ' no role has one, because a NULL InfoID arrives here as 0.
        If ExecSQLDR("SELECT TOP 1 R.RoleID, R.InfoID" & _
                     " FROM tblCtcPersons P" & _
                     " INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID" & _
                     " WHERE P.PersonID=" & EntityID & _
                     " ORDER BY ISNULL(R.InfoID,0) DESC", dt) > 0 Then
            RoleID = NZInt(dt.Rows(0)("RoleID"))
            InfoID = NZInt(dt.Rows(0)("InfoID"))
            ' A missing RoleID ends the call with False and no ErrMsg.
            If RoleID <= 0 Then Return False
            ' The file travels on as directory, bare name and extension; every helper below
            ' rebuilds the full source path from these three parts.
            FileDirPath = fiPhoto.DirectoryName
            FileOrigSavedName = Path.GetFileNameWithoutExtension(fiPhoto.Name)
            FileExt = fiPhoto.Extension
            Return _AttachPhoto(FileDirPath, FileOrigSavedName, FileExt, EntityID, RoleID, InfoID)
        End If

        ' Reached when the person has no role rows at all.
        Return False
    End Function

    ''' <summary>
    ''' Expects the source file at DirPath\Filename+FileExt. Returns True once the photo record
    ''' exists and points at the stored copy, and only then deletes the source.
    ''' </summary>
    Private Function _AttachPhoto(ByVal DirPath As String, ByVal Filename As String, ByVal FileExt As String, ByVal EntityID As Integer, ByVal RoleID As Integer, ByRef InfoID As Integer) As Boolean
        Dim Success As Boolean = False
        Dim SQL, PhotoFilePath As String
        Dim CurrVer As String = ""
        Dim PhotoFileID As Integer = -1

        ' A new nugget must be cloned and linked to the role before a photo file can be attached
        ' to it. If the UPDATE fails after a successful clone, InfoID already holds the new ID
        ' while the function returns False.
        If InfoID <= 0 Then
            ' Exit Function returns the default False.
            If Not CloneNugget(InfoID) Then Exit Function
            SQL = "UPDATE tblCtcRoles SET InfoID=" & InfoID & _
                  " WHERE RoleID=" & RoleID
            If ExecSQLNonQuery(SQL) <= 0 Then
                ModuleLog("Err Updating RoleID w InfoID, SQL: " & SQL)
                Exit Function
            End If
        End If

        '...check for and if necessary add nugget file for photo
        CurrVer = GetRelevantVer(InfoID)
        ' The photo is recognised by a stored name starting with "Photo.", because UpdKBFileRecord
        ' renames every photo record to "Photo" plus its extension. A match for this InfoID and
        ' version means the existing record is overwritten rather than a second one added.
        SQL = "SELECT tblKBNuggetFiles.FileID FROM tblKBUploadFiles INNER JOIN tblKBNuggetFiles ON tblKBUploadFiles.FileID = tblKBNuggetFiles.FileID WHERE (tblKBUploadFiles.FileName LIKE N'Photo.%') AND (tblKBNuggetFiles.InfoID=" & InfoID & ") AND (tblKBNuggetFiles.Version=" & SQLQuotes(CurrVer) & ")"
        PhotoFileID = NZInt(ExecSQLScalar(SQL))
        ' Zero or less means this InfoID has no photo file for CurrVer yet.
        If PhotoFileID <= 0 Then
            PhotoFileID = AddKBPhotoFile(DirPath, Filename, FileExt)
            If PhotoFileID > 0 Then
                ' The new file is linked under the same CurrVer that the lookup above searched, so
                ' the next call for this person finds it and takes the update branch.
                If AssignFileToNugget(InfoID, CurrVer, PhotoFileID, Nothing, FileType:=1) Then
                    Success = True
                End If ' assign photo file to nugget
            End If ' add photo file
        Else
            If UpdateKBPhotoFile(PhotoFileID, DirPath, Filename, FileExt) Then
                Success = True
            End If
        End If ' has photo file yes no

        ' Deleting the upload only after success leaves it in place when attaching fails. Errors
        ' from the delete are swallowed, so they cannot turn a stored photo into a failure.
        If Success Then
            Try
                PhotoFilePath = Path.Combine(DirPath, Filename & FileExt)
                If File.Exists(PhotoFilePath) Then
                    File.Delete(PhotoFilePath)
                End If
            Catch ex As Exception

            End Try
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Overwrites the stored copy at the path derived from FileID; CopyFile with overwrite first
    ''' moves the old file aside as an "Old_" backup. The thumbnail result is not checked, so
    ''' Success depends only on the copy and the record update.
    ''' </summary>
    Private Function UpdateKBPhotoFile(ByVal FileID As Integer, ByVal DirPath As String, ByVal Filename As String, ByVal FileExt As String) As Boolean
        Dim Success As Boolean = False
        Dim FullTmpPath As String = Path.Combine(DirPath, Filename & FileExt)
        ' GenDirNesting ends with a separator, so the ID and extension are appended directly, e.g.
        ' FileID 1234567 with ".png" gives <root>\000\001\234\1234567.png.
        Dim FullPath As String = GenDirNesting(FileID) & FileID & FileExt
        If Not CopyFile(FullTmpPath, FullPath, True) Then
            ModuleLog("Err UpdateKBPhotoFile Copying File (" & FullTmpPath & " to " & FullPath & ")")
        Else
            GenThumbnail(FullPath, GenThumbnailPath(FullPath), GetGenerateImageThumbnailsWidth(), GetGenerateImageThumbnailsHeight())
            If UpdKBFileRecord(FileID, FullPath, FileExt) Then Success = True
        End If
        Return Success
    End Function

    ''' <summary>
    ''' Builds the INSERT column and value lists side by side. -1 marks PageOrder and FileType as
    ''' not given. PageName and Tag always go to AddInsertField, which leaves them out whenever
    ''' CheckNothing reports them empty for their type.
    ''' </summary>
    Private Function AssignFileToNugget(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByVal Details As String,
                               Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1,
                               Optional ByVal Tag As String = Nothing) As Boolean
        Dim InsCols As String = "InfoID, Version, FileID, Details"
        Dim InsVals As String = InfoID & ", " & SQLQuotes(Version) & ", " & FileID & ", " & SQLQuotes(Details)

        If PageOrder <> -1 Then AddInsertField(InsCols, InsVals, PageOrder, "PageOrder", DBType.DBNumeric)
        AddInsertField(InsCols, InsVals, PageName, "PageName", DBType.DBStringN, 50)
        If FileType <> -1 Then AddInsertField(InsCols, InsVals, FileType, "FileType", DBType.DBNumeric)
        AddInsertField(InsCols, InsVals, Tag, "Tag", DBType.DBStringN, 50)

        ' True when at least one row was inserted.
        Return (ExecSQLNonQuery("INSERT INTO tblKBNuggetFiles (" & InsCols & ") VALUES (" & InsVals & ")") > 0)
    End Function

    ''' <summary>
    ''' The upload record is created first because its identity value decides the storage path.
    ''' Returns the new FileID, or 0 if the record or the copy fails, since Exit Function leaves the
    ''' default value. UpdKBFileRecord's result is not checked here.
    ''' </summary>
    Private Function AddKBPhotoFile(ByVal DirPath As String, ByVal Filename As String, ByVal FileExt As String) As Integer
        ' This first version of the record holds the temporary source path and the original name;
        ' UpdKBFileRecord rewrites both once the copy is in place.
        Dim FileID As Integer = CreateKBFileRecord(DirPath & "\" & Filename & FileExt, Filename, FileExt)
        If FileID <= 0 Then
            ModuleLog("Err AddKBPhotoFile Generating FileID")
            Exit Function
        Else
            Dim FullTmpPath As String = Path.Combine(DirPath, Filename & FileExt)
            Dim FullPath As String = GenDirNesting(FileID) & FileID & FileExt
            If Not CopyFile(FullTmpPath, FullPath, True) Then
                ModuleLog("Err AddKBPhotoFile Copying File (" & FullTmpPath & " to " & FullPath & ")")
                Exit Function
            Else
                GenThumbnail(FullPath, GenThumbnailPath(FullPath), GetGenerateImageThumbnailsWidth(), GetGenerateImageThumbnailsHeight())
                UpdKBFileRecord(FileID, FullPath, FileExt)
                Return FileID
            End If
        End If
    End Function

    Private Function CreateKBFileRecord(ByVal FullPath As String, ByVal Filename As String, ByVal FileExt As String) As Integer
        ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the scalar result is the
        ' identity generated by this INSERT, i.e. the new FileID.
        Return ExecSQLScalar("INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy) VALUES (" & SQLQuotes(Filename & FileExt) & ", " & SQLQuotes(FullPath) & ", " & GetCurrentLoginID() & "); SELECT SCOPE_IDENTITY()")
    End Function

    ''' <summary>
    ''' Sets the stored name to "Photo" plus the extension regardless of the uploaded name, which
    ''' the LIKE 'Photo.%' lookup in _AttachPhoto depends on. It also records the stored path,
    ''' size/dimension info, the server time and the current login.
    ''' </summary>
    Private Function UpdKBFileRecord(ByVal FileID As Integer, ByVal FullPath As String, ByVal FileExt As String) As Boolean
        Return (ExecSQLNonQuery("UPDATE tblKBUploadFiles SET FileName=" & SQLQuotes("Photo" & FileExt) & _
                                            ", FilePath=" & SQLQuotes(FullPath) & _
                                            ", FileInfo=" & SQLQuotes(GenFileInfo(FullPath)) & _
                                            ", ULDate=GETDATE(), UploadedBy=" & GetCurrentLoginID() & _
                " WHERE FileID = " & FileID) > 0)
    End Function

    ''' <summary>
    ''' Reads the nugget's own LatestVer pointer; GetRelevantVer treats an empty result as no live
    ''' version.
    ''' </summary>
    Private Function GetLatestLiveVersion(ByVal InfoID As Integer) As String
        Return NZStr(ExecSQLScalar("SELECT LatestVer FROM tblKBNuggets WHERE InfoID=" & InfoID))
    End Function

    ''' <summary>
    ''' Fallback version source: the highest Version row for the nugget in descending sort order.
    ''' </summary>
    Private Function GetLatestVersion(ByVal InfoID As Integer) As String
        Return NZStr(ExecSQLScalar("SELECT TOP 1 Version FROM tblKBNuggetVersions WHERE InfoID=" & InfoID & " ORDER BY Version DESC"))
    End Function

    ''' <summary>
    ''' Returns "size" or "size;width;height", e.g. a 20480-byte 640x480 PNG gives "20480;640;480".
    ''' On an exception it returns what was built so far: empty if the file can't be read, size only
    ''' if decoding fails.
    ''' </summary>
    Private Function GenFileInfo(ByVal FilePath As String) As String
        Dim FileInfo As String = ""
        Dim FileExt As String
        Try
            Dim fi As New FileInfo(FilePath)
            FileInfo = fi.Length.ToString
            fi = Nothing

            FileExt = Path.GetExtension(FilePath)
            If IsWebSafeImageFormat(FileExt) Then
                Dim img As Image = Image.FromFile(FilePath)
                FileInfo = FileInfo & ";" & img.Width & ";" & img.Height
                img.Dispose()
            End If
        Catch ex As Exception
            ModuleLog("Error " & Err.Number & " occurred in Function GenFileInfo():" & vbCrLf & Err.Description)
        End Try
        Return FileInfo
    End Function

    ''' <summary>
    ''' Case-insensitive and accepts extensions with or without the leading dot.
    ''' </summary>
    Private Function IsWebSafeImageFormat(ByVal Extension As String) As Boolean
        Select Case LCase(Extension)
            Case ".jpg", ".jpeg", ".gif", ".png", ".bmp", _
                 "jpg", "jpeg", "gif", "png", "bmp"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Creates a new nugget by copying a template whose InfoID comes from the
    ''' 'NuggetTemplate'/'ContactAdd' lookup, or 3 when that is missing or not numeric. Main row,
    ''' version and security must each succeed, in that order. InfoID is set as soon as the main row
    ''' exists, so it can be positive even when False is returned.
    ''' </summary>
    Private Function CloneNugget(ByRef InfoID As Integer) As Boolean
        Dim Success As Boolean = False
        Dim dt As DataTable = Nothing
        Dim KBCtcAddInfoID As Integer
        Dim KBCtcAddInfoIDVer As String

        ' The ISNUMERIC filter leaves @TmplInfoID NULL for a non-numeric Description, so ISNULL
        ' then applies the default.
        If ExecSQLDR("DECLARE @TmplInfoID int;" & _
                     " SELECT @TmplInfoID=Description FROM tblKBLookup WHERE LookupCat ='NuggetTemplate' AND LookupKey='ContactAdd' AND ISNUMERIC(Description)=1;" & _
                     " SET @TmplInfoID=ISNULL(@TmplInfoID, 3);" & _
                     " SELECT InfoID, LatestVer FROM tblKBNuggets WHERE InfoID=@TmplInfoID;", dt) <= 0 Then
            ModuleLog("Error draraVel modPhotoUpdate.vb CloneNugget Error!")
            Return False
        End If
        KBCtcAddInfoID = NZInt(dt.Rows(0)("InfoID"))
        KBCtcAddInfoIDVer = NZStr(dt.Rows(0)("LatestVer"))
        If KBCtcAddInfoID <= 0 Then
            ModuleLog("Error draraVel modPhotoUpdate.vb CloneNugget Invalid InfoID Error!")
            Return False
        End If

        ' The main row comes first because every later copy is keyed on the new InfoID.
        InfoID = CloneNuggetMain(KBCtcAddInfoID)
        If InfoID > 0 Then
            If CloneNuggetMainVer(InfoID, KBCtcAddInfoID, KBCtcAddInfoIDVer) Then
                If CloneNuggetSecurity(InfoID, KBCtcAddInfoID) Then
                    ' These results are not checked: a template with no files or no eligible
                    ' categories inserts zero rows, which those functions report as False, but the
                    ' clone still counts as a success.
                    CloneNuggetFiles(InfoID, KBCtcAddInfoID, KBCtcAddInfoIDVer)
                    CloneNuggetCategory(InfoID, KBCtcAddInfoID)
                    Success = True '...success!
                End If ' security
            End If ' main ver
        End If ' main

        Return Success
    End Function

    ''' <summary>
    ''' Prefers the nugget's LatestVer and falls back to its highest version row when that is empty.
    ''' A clone copies LatestVer from the template, so the first lookup normally answers.
    ''' </summary>
    Private Function GetRelevantVer(ByVal InfoID As Integer) As String
        Dim CurrVer As String = GetLatestLiveVersion(InfoID)
        If Len(CurrVer) < 1 Then CurrVer = GetLatestVersion(InfoID)
        Return CurrVer
    End Function

    Private Function GetGenerateImageThumbnailsOnUpload() As Boolean
        Return (NZInt(ExecSQLScalar("SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'ThumbnailSettings' AND LookupKey = 'ThumbnailsOnUpload'"), 1) = 1)
    End Function

    ''' <summary>
    ''' When width and height both come back 0, GenThumbnail falls back to a 50x50 box.
    ''' </summary>
    Private Function GetGenerateImageThumbnailsWidth() As Integer
        Return NZInt(GetGenerateImageThumbnailsWidthStr, 0)
    End Function

    Private Function GetGenerateImageThumbnailsHeight() As Integer
        Return NZInt(GetGenerateImageThumbnailsHeightStr, 0)
    End Function

    Private Function GetGenerateImageThumbnailsWidthStr() As String
        Return NZStr(ExecSQLScalar("SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'ThumbnailSettings' AND LookupKey = 'ThumbnailsWidth'"))
    End Function

    Private Function GetGenerateImageThumbnailsHeightStr() As String
        Return NZStr(ExecSQLScalar("SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'ThumbnailSettings' AND LookupKey = 'ThumbnailsHeight'"))
    End Function

    ''' <summary>
    ''' Copies the template's main row, including LatestVer; SCOPE_IDENTITY in the same batch
    ''' returns the new InfoID. Returns 0 or less on failure, which is logged.
    ''' </summary>
    Private Function CloneNuggetMain(ByVal KBCtcAddInfoID As Integer) As Integer
        Dim SQL As String

        SQL = "INSERT INTO tblKBNuggets (Title, Keywords, Summary, LatestVer, ReqdApprovalCnt, TemplateID)" & _
            " SELECT Title, Keywords, Summary, LatestVer, ReqdApprovalCnt, TemplateID" & _
            " FROM tblKBNuggets" & _
            " WHERE InfoID=" & KBCtcAddInfoID & _
            "; SELECT SCOPE_IDENTITY() AS NewInfoID"

        Dim NewInfoID As Integer = NZInt(ExecSQLScalar(SQL))
        If NewInfoID <= 0 Then ModuleLog("Err in CloneNuggetMain, SQL: " & SQL)
        Return NewInfoID
    End Function

    ''' <summary>
    ''' Copies only the template's LatestVer version row and keeps its Version string, so the
    ''' clone's copied LatestVer still points at a row. Status is forced to 'Pending'.
    ''' </summary>
    Private Function CloneNuggetMainVer(ByVal NewInfoID As Integer, ByVal KBCtcAddInfoID As Integer, ByVal KBCtcAddInfoIDVer As String) As Boolean
        Dim SQL As String

        SQL = "INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy, PostedBy, PostedOn, EffectDateFrom, EffectDateTo)" & _
            " SELECT " & NewInfoID & ", Version, 'Pending', CreatedBy, PostedBy, PostedOn, EffectDateFrom, EffectDateTo" & _
            " FROM tblKBNuggetVersions" & _
            " WHERE InfoID=" & KBCtcAddInfoID & _
            " AND Version=" & SQLQuotes(KBCtcAddInfoIDVer)

        Dim ChkCtr As Integer = ExecSQLNonQuery(SQL)
        If ChkCtr <= 0 Then ModuleLog("Err in CloneNuggetMainVer, SQL: " & SQL)
        Return (ChkCtr > 0)
    End Function

    ''' <summary>
    ''' Copies every permission row of the template; a template with no rows makes the clone fail.
    ''' </summary>
    Private Function CloneNuggetSecurity(ByVal NewInfoID As Integer, ByVal KBCtcAddInfoID As Integer) As Boolean
        Dim SQL As String

        SQL = "INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target)" & _
            " SELECT " & NewInfoID & ", Permission, Target" & _
            " FROM tblKBNuggetSecurity" & _
            " WHERE InfoID = " & KBCtcAddInfoID

        Dim ChkCtr As Integer = ExecSQLNonQuery(SQL)
        If ChkCtr <= 0 Then ModuleLog("Err in CloneNuggetSecurity, SQL: " & SQL)
        Return (ChkCtr > 0)
    End Function

    ''' <summary>
    ''' The new rows reference the template's existing FileIDs; no files on disk are copied.
    ''' </summary>
    Private Function CloneNuggetFiles(ByVal NewInfoID As Integer, ByVal KBCtcAddInfoID As Integer, ByVal KBCtcAddInfoIDVer As String) As Boolean
        Dim SQL As String

        SQL = "INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID, Details, Tag, PageOrder, PageName, FileType)" & _
            " SELECT " & NewInfoID & ", Version, FileID, Details, Tag, PageOrder, PageName, FileType" & _
            " FROM tblKBNuggetFiles" & _
            " WHERE InfoID=" & KBCtcAddInfoID & _
            " AND Version=" & SQLQuotes(KBCtcAddInfoIDVer)

        Dim ChkCtr As Integer = ExecSQLNonQuery(SQL)
        Return (ChkCtr > 0)
    End Function

    ''' <summary>
    ''' (Flag &amp; 1) = 0 excludes categories whose lowest flag bit is set, e.g. Flag 3 is skipped
    ''' and Flag 2 is copied.
    ''' </summary>
    Private Function CloneNuggetCategory(ByVal NewInfoID As Integer, ByVal KBCtcAddInfoID As Integer) As Boolean
        Dim SQL As String

        SQL = "INSERT INTO tblKBNuggetCategory (InfoID, CategoryID, Flag)" & _
                                " SELECT " & NewInfoID & ", CategoryID, Flag" & _
                                " FROM tblKBNuggetCategory" & _
                                " WHERE InfoID=" & KBCtcAddInfoID & _
                                " AND (Flag & 1) = 0"

        Dim ChkCtr As Integer = ExecSQLNonQuery(SQL)
        If ChkCtr <= 0 Then ModuleLog("Err in CloneNuggetCategory, SQL: " & SQL)
        Return (ChkCtr > 0)
    End Function

    ''' <summary>
    ''' Appends the name and the quoted value to both lists in step, adding ", " only when a list is
    ''' already non-empty. MaxLen trims the value before quoting, e.g. a 60-character name with
    ''' MaxLen 50 keeps its first 50. FieldData is ByRef, so the trimmed value also reaches the
    ''' caller's variable.
    ''' </summary>
    Friend Sub AddInsertField(ByRef FieldSQL As String, ByRef ValueSQL As String, ByRef FieldData As Object, ByRef FieldName As String, _
                               Optional ByVal DataType As DBType = DBType.DBStringN, Optional ByVal MaxLen As Integer = -1)
        If Not CheckNothing(FieldData, DataType) Then
            FieldSQL = FieldSQL & IIf(Len(FieldSQL) > 0, ", ", "") & FieldName
            If MaxLen > 0 Then FieldData = Left(FieldData, MaxLen)
            ValueSQL = ValueSQL & IIf(Len(ValueSQL) > 0, ", ", "") & SQLQuotes(FieldData, DataType)
        End If
    End Sub

    ''' <summary>
    ''' Fits the thumbnail inside the box by dividing both sides by the larger of the two ratios,
    ''' keeping the aspect ratio. Example: 800x600 into 100x100 gives WidthScale 8 and HeightScale
    ''' 6, so both sides are divided by 8, giving 100x75.
    ''' </summary>
    Private Function GenThumbnail(ByVal SourcePath As String, ByVal DestinationPath As String, Optional ByVal ResizeWidth As Integer = 0, Optional ByVal ResizeHeight As Integer = 0) As Boolean
        Dim Success As Boolean
        Dim OrigImg As Image
        Dim thumbnail As Image = Nothing
        Dim callb As Image.GetThumbnailImageAbort

        OrigImg = Image.FromFile(SourcePath)
        Try
            If Not OrigImg Is Nothing Then
                Dim ThumbnailHeight As Integer = OrigImg.Height
                Dim ThumbnailWidth As Integer = OrigImg.Width
                Dim HeightScale, WidthScale As Double '...scale factor

                ' Both sizes zero means no configured box, so 50x50 is used.
                If ResizeHeight = 0 And ResizeWidth = 0 Then
                    ResizeHeight = 50
                    ResizeWidth = 50
                End If
                ' A dimension left at 0 keeps its scale at 0, so the other one decides, e.g. width
                ' 100 only on 800x600 gives 100x75. Height only fails the > test and uses
                ' HeightScale.
                If ResizeWidth > 0 Then WidthScale = ThumbnailWidth / ResizeWidth
                If ResizeHeight > 0 Then HeightScale = ThumbnailHeight / ResizeHeight
                If WidthScale > HeightScale Then
                    ' Assigning the Double result to an Integer rounds it, e.g. 600 / 8 = 75
                    ' exactly, while 500 / 8 = 62.5 becomes 62.
                    ThumbnailHeight = ThumbnailHeight / WidthScale
                    ThumbnailWidth = ThumbnailWidth / WidthScale
                Else
                    ThumbnailHeight = ThumbnailHeight / HeightScale
                    ThumbnailWidth = ThumbnailWidth / HeightScale
                End If

                callb = New Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
                ' The abort delegate is a required argument; ThumbnailCallback always returns
                ' False.
                thumbnail = OrigImg.GetThumbnailImage(ThumbnailWidth, ThumbnailHeight, callb, System.IntPtr.Zero)
                If ChkFileExists(DestinationPath) Then
                    DelFile(DestinationPath)
                End If
                ' An existing thumbnail is deleted first, and the new one is saved in the source's
                ' own format, so a PNG gets a PNG thumbnail.
                thumbnail.Save(DestinationPath, OrigImg.RawFormat)
                Success = True
            End If
        Catch ex As Exception
            ModuleLog("Err generating thumbnails: " & ex.Message)
        Finally
            ' Disposing both images releases the lock that Image.FromFile holds on the stored
            ' file.
            OrigImg.Dispose()
            OrigImg = Nothing
            If Not thumbnail Is Nothing Then
                thumbnail.Dispose()
                thumbnail = Nothing
            End If
        End Try
        Return Success
    End Function

    Private Function ThumbnailCallback() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Inserts "t" before the extension, e.g. ...\1234567.png becomes ...\1234567t.png.
    ''' </summary>
    Private Function GenThumbnailPath(ByVal OriginalImagePath As String) As String
        Dim ext As String = Path.GetExtension(OriginalImagePath)
        Return Replace(OriginalImagePath, ext, "t" & ext)
    End Function

    ''' <summary>
    ''' Groups files a thousand per folder: IDs 1234000 to 1234999 all share 000\001\234\. Passing
    ''' False for WithFileRootDir returns the relative part only.
    ''' </summary>
    Private Function GenDirNesting(ByVal FileID As Integer, Optional ByVal WithFileRootDir As Boolean = True) As String
        Dim Nesting As String = Format(FileID \ 1000, InfoIDDirFmt)
        For i As Short = 1 To 3
            ' The separators go in at positions 3, 7 and 11. Each earlier separator shifts the
            ' next slot by one, and the last one lands at the end of the 11-character string,
            ' leaving a trailing separator.
            Nesting = Nesting.Insert(i * 3 + i - 1, Path.DirectorySeparatorChar)
        Next
        If WithFileRootDir Then Nesting = GetFileRootDir() & Path.DirectorySeparatorChar & Nesting
        Return Nesting
    End Function

    ''' <summary>
    ''' Queried on every call; when the setting is empty, Defaulted is set and a fixed fallback
    ''' directory is returned.
    ''' </summary>
    Private Function GetFileRootDir(Optional ByRef Defaulted As Boolean = False) As String
        Dim SQL As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileRootDir'"
        Dim RootDir As String = NZStr(ExecSQLScalar(SQL))
        If Len(RootDir) < 1 Then
            Defaulted = True
            Return "D:\FileStore"
        Else
            Return RootDir
        End If
    End Function

    ''' <summary>
    ''' True also when the file is already absent; False only when the delete throws, in which case
    ''' the path is logged.
    ''' </summary>
    Private Function DelFile(ByVal FullPath As String) As Boolean
        Try
            Dim fi As New IO.FileInfo(FullPath)
            If fi.Exists Then fi.Delete()
            DelFile = True
            fi = Nothing
        Catch ex As Exception
            ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.DelFile():" & vbCrLf & Err.Description & " " & FullPath)
        End Try
    End Function

    ''' <summary>
    ''' Creates the target folder as needed. With overwrite on, an existing target is first moved to
    ''' "Old_" plus yyMMdd, a GUID and the same extension in that folder, so the previous file is
    ''' kept. Returns True whenever the source exists, even if TargetPath is empty and nothing is
    ''' copied; a missing source gives False without an error log.
    ''' </summary>
    Private Function CopyFile(ByVal SourcePath As String, ByVal TargetPath As String, Optional ByVal OverwriteExisting As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
        ModuleLog("CopyFile " & SourcePath & " to " & TargetPath)
        Try
            Dim fi As New IO.FileInfo(SourcePath)
            If fi.Exists Then
                If Len(TargetPath) > 0 Then
                    If Not Directory.Exists(Path.GetDirectoryName(TargetPath)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(TargetPath))
                    End If
                    If OverwriteExisting And File.Exists(TargetPath) Then
                        Dim BackupPath As String = Path.Combine(Path.GetDirectoryName(TargetPath), "Old_" & Format(Now, "yyMMdd") & "_" & Guid.NewGuid.ToString() & Path.GetExtension(TargetPath))
                        ModuleLog("zzz Backing up " & TargetPath & " to " & BackupPath)
                        System.IO.File.Move(TargetPath, BackupPath)
                    End If
                    fi.CopyTo(TargetPath, OverwriteExisting)
                End If
                CopyFile = True
            End If
            fi = Nothing
        Catch ex As Exception
            ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.CopyFile():" & vbCrLf & Err.Description)
        End Try
    End Function

    Private Function MoveFile(ByVal SourcePath As String, ByVal TargetPath As String, Optional ByVal OverwriteExisting As Boolean = False) As Boolean
        ModuleLog("MoveFile " & SourcePath & " to " & TargetPath)
        Try
            Dim fi As New IO.FileInfo(SourcePath)
            If fi.Exists Then
                If Len(TargetPath) > 0 Then
                    If Not Directory.Exists(Path.GetDirectoryName(TargetPath)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(TargetPath))
                    End If
                    If OverwriteExisting And File.Exists(TargetPath) Then
                        Dim BackupPath As String = Path.Combine(Path.GetDirectoryName(TargetPath), "Old_" & Format(Now, "yyMMdd") & "_" & Guid.NewGuid.ToString() & Path.GetExtension(TargetPath))
                        ModuleLog("zzz Backing up " & TargetPath & " to " & BackupPath)
                        System.IO.File.Move(TargetPath, BackupPath)
                    End If
                    fi.MoveTo(TargetPath)
                End If
                MoveFile = True
            End If
            fi = Nothing
        Catch ex As Exception
            ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.MoveFile():" & vbCrLf & Err.Description)
        End Try
    End Function

    Private Function RenameFile(ByVal SourcePath As String, ByVal NewFileName As String, Optional ByVal OverwriteExisting As Boolean = False) As Boolean
        Dim NewPath As String
        Dim DirPath As String
        Try
            Dim fi As New IO.FileInfo(SourcePath)
            If fi.Exists Then
                If Len(NewFileName) > 0 Then
                    DirPath = Path.GetDirectoryName(SourcePath)
                    NewPath = DirPath & "\" & NewFileName
                    If OverwriteExisting And File.Exists(NewPath) Then DelFile(NewPath)
                    fi.MoveTo(NewPath)
                End If
                RenameFile = True
            End If
            fi = Nothing
        Catch ex As Exception
            ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.RenameFile():" & vbCrLf & Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' False when the file is absent or the path makes FileInfo throw; the exception is logged.
    ''' </summary>
    Private Function ChkFileExists(ByVal FullPath As String) As Boolean
        Try
            Dim fi As New IO.FileInfo(FullPath)
            ChkFileExists = fi.Exists
        Catch ex As Exception
            ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.ChkFileExists():" & vbCrLf & Err.Description)
        End Try
    End Function

End Module
