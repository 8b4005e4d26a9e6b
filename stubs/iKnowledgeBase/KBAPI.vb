' Stand-in for the maker's iKnowledgeBase library, written for draraVel to run here.
' KBAPI: reads and writes knowledge-base nuggets (tblKBNuggets & co.) and their stored files.
Imports System.IO

Namespace iKnowledgeBase

    Public NotInheritable Class KBAPI

        Private Sub New()
        End Sub

        Private Shared Function Fail(ByRef ErrMsg As String, ByVal Where As String, ByVal ex As Exception) As Boolean
            ErrMsg &= "KB " & Where & " error: " & ex.Message & "<br>"
            Return False
        End Function

        ''' <summary>The files of the nugget's current version (FileID, FileName, Details, ...).</summary>
        Public Shared Sub GetNuggetFilesDT(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "")
            GetNuggetFilesDT(InfoID, dt, True, "", ErrMsg)
        End Sub

        ''' <summary>
        ''' As above; with AllFiles False only the files whose extension is in ExtFilter (comma separated,
        ''' e.g. "jpg,gif") are returned, or every file when ExtFilter is empty.
        ''' </summary>
        Public Shared Sub GetNuggetFilesDT(ByVal InfoID As Integer, ByRef dt As DataTable, ByVal AllFiles As Boolean, ByVal ExtFilter As String, Optional ByRef ErrMsg As String = "")
            Try
                dt = Table("SELECT NF.InfoID, NF.Version, NF.FileID, UF.FileName, NF.Details, NF.Tag, NF.PageOrder, NF.PageName, NF.FileType, UF.FileInfo, UF.ULDate, UF.UploadedBy" &
                           " FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID=NF.FileID" &
                           " WHERE NF.InfoID=@InfoID AND NF.Version=@Ver ORDER BY UF.FileName, NF.FileID",
                           "@InfoID", InfoID, "@Ver", CurrentVersion(InfoID))
                If Not AllFiles AndAlso Len(Trim(ExtFilter)) > 0 Then
                    Dim exts As New List(Of String)
                    For Each x As String In Split(LCase(ExtFilter), ",")
                        If Len(Trim(x)) > 0 Then exts.Add("." & Trim(x).TrimStart("."c))
                    Next
                    For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                        If Not exts.Contains(LCase(Path.GetExtension(ToStr(dt.Rows(i)("FileName"))))) Then dt.Rows.RemoveAt(i)
                    Next
                    dt.AcceptChanges()
                End If
            Catch ex As Exception
                Fail(ErrMsg, "GetNuggetFilesDT", ex)
            End Try
        End Sub

        ''' <summary>Sets the nugget's title, keywords and summary.</summary>
        Public Shared Function UpdateNugget(ByVal InfoID As Integer, ByVal Title As String, ByVal Keywords As String, ByVal Summary As String, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                Return NonQuery("UPDATE tblKBNuggets SET Title=@Title, Keywords=@Keywords, Summary=@Summary WHERE InfoID=@InfoID",
                                "@Title", Title, "@Keywords", Keywords, "@Summary", Summary, "@InfoID", InfoID) > 0
            Catch ex As Exception
                Return Fail(ErrMsg, "UpdateNugget", ex)
            End Try
        End Function

        ''' <summary>
        ''' FileID of the file called BaseName.ext (ext one of Extensions, split by Separator) in the nugget's
        ''' current version, e.g. "Photo" + "gif,jpg" finds Photo.jpg; -1 when there is none.
        ''' </summary>
        Public Shared Function SearchForFileInNugget(ByVal InfoID As Integer, ByVal BaseName As String, ByVal Extensions As String, ByVal Separator As String, Optional ByRef ErrMsg As String = "") As Integer
            Try
                Dim dt As DataTable = Table("SELECT NF.FileID, UF.FileName FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID=NF.FileID" &
                                            " WHERE NF.InfoID=@InfoID AND NF.Version=@Ver ORDER BY NF.FileID DESC",
                                            "@InfoID", InfoID, "@Ver", CurrentVersion(InfoID))
                For Each r As DataRow In dt.Rows
                    Dim fn As String = ToStr(r("FileName"))
                    If String.Equals(Path.GetFileNameWithoutExtension(fn), BaseName, StringComparison.OrdinalIgnoreCase) Then
                        For Each x As String In Split(Extensions, Separator)
                            If String.Equals(Path.GetExtension(fn).TrimStart("."c), Trim(x), StringComparison.OrdinalIgnoreCase) Then Return ToInt(r("FileID"))
                        Next
                    End If
                Next
            Catch ex As Exception
                Fail(ErrMsg, "SearchForFileInNugget", ex)
            End Try
            Return -1
        End Function

        ''' <summary>FileID of the file named exactly FileName in the nugget's current version, or 0.</summary>
        Public Shared Function SearchForSpecificFilenameInNugget(ByVal InfoID As Integer, ByVal FileName As String, Optional ByRef ErrMsg As String = "") As Integer
            Try
                Return FindByName(InfoID, FileName)
            Catch ex As Exception
                Fail(ErrMsg, "SearchForSpecificFilenameInNugget", ex)
                Return 0
            End Try
        End Function

        ''' <summary>Removes a file from the nugget (and from the store once nothing links it).</summary>
        Public Shared Function DelNuggetFile(ByVal InfoID As Integer, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
            If InfoID <= 0 OrElse FileID <= 0 Then Return False
            Try
                UnlinkFile(InfoID, FileID, Nothing)
                Return True
            Catch ex As Exception
                Return Fail(ErrMsg, "DelNuggetFile", ex)
            End Try
        End Function

        ''' <summary>Removes every file of one version of the nugget.</summary>
        Public Shared Function DelAllVerFiles(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                For Each r As DataRow In Table("SELECT FileID FROM tblKBNuggetFiles WHERE InfoID=@InfoID AND Version=@Ver", "@InfoID", InfoID, "@Ver", If(Version, "")).Rows
                    UnlinkFile(InfoID, ToInt(r("FileID")), Version)
                Next
                Return True
            Catch ex As Exception
                Return Fail(ErrMsg, "DelAllVerFiles", ex)
            End Try
        End Function

        ''' <summary>Removes one version row of the nugget.</summary>
        Public Shared Function DelNuggetVersion(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                NonQuery("DELETE FROM tblKBNuggetVersions WHERE InfoID=@InfoID AND Version=@Ver", "@InfoID", InfoID, "@Ver", If(Version, ""))
                Return True
            Catch ex As Exception
                Return Fail(ErrMsg, "DelNuggetVersion", ex)
            End Try
        End Function

        ''' <summary>The nugget's current version ("" when the nugget does not exist).</summary>
        Public Shared Function GetLatestVersion(ByVal InfoID As Integer) As String
            Return CurrentVersion(InfoID)
        End Function

        ''' <summary>Deletes the nugget with all its versions, files, security and categories.</summary>
        Public Shared Function DeleteNugget(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
            If InfoID <= 0 Then Return True
            Try
                For Each r As DataRow In Table("SELECT DISTINCT FileID FROM tblKBNuggetFiles WHERE InfoID=@InfoID", "@InfoID", InfoID).Rows
                    UnlinkFile(InfoID, ToInt(r("FileID")), Nothing)
                Next
                NonQuery("DELETE FROM tblKBNuggetVersions WHERE InfoID=@InfoID", "@InfoID", InfoID)
                NonQuery("DELETE FROM tblKBNuggetSecurity WHERE InfoID=@InfoID", "@InfoID", InfoID)
                NonQuery("DELETE FROM tblKBNuggetCategory WHERE InfoID=@InfoID", "@InfoID", InfoID)
                NonQuery("DELETE FROM tblKBNuggets WHERE InfoID=@InfoID", "@InfoID", InfoID)
                Return True
            Catch ex As Exception
                Return Fail(ErrMsg, "DeleteNugget", ex)
            End Try
        End Function

        ''' <summary>
        ''' Copies nugget SrcInfoID into a new nugget, whose InfoID comes back in NewInfoID and is appended to
        ''' InfoIDList (comma separated).
        ''' </summary>
        Public Shared Function CloneNugget(ByVal SrcInfoID As Integer, ByRef NewInfoID As Integer, ByRef InfoIDList As String, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                Dim id As Integer = CopyNugget(SrcInfoID)
                If id <= 0 Then
                    ErrMsg &= "Knowledge-base item " & SrcInfoID & " could not be copied.<br>"
                    Return False
                End If
                NewInfoID = id
                InfoIDList = If(Len(InfoIDList) > 0, InfoIDList & ",", "") & CStr(id)
                Return True
            Catch ex As Exception
                Return Fail(ErrMsg, "CloneNugget", ex)
            End Try
        End Function

        ''' <summary>Sends the stored file to the browser (as a download unless Inline) and ends the response.</summary>
        Public Shared Sub DownloadFile(ByVal FileID As Integer, Optional ByVal Inline As Boolean = False, Optional ByRef ErrMsg As String = "")
            Dim r As DataTable
            Try
                r = Table("SELECT FileName, FilePath FROM tblKBUploadFiles WHERE FileID=@FileID", "@FileID", FileID)
            Catch ex As Exception
                Fail(ErrMsg, "DownloadFile", ex)
                Return
            End Try
            If r.Rows.Count = 0 OrElse Not File.Exists(ToStr(r.Rows(0)("FilePath"))) Then
                ErrMsg &= "The file no longer exists.<br>"
                Return
            End If
            Dim resp As HttpResponse = HttpContext.Current.Response
            Dim fn As String = ToStr(r.Rows(0)("FileName"))
            resp.Clear()
            resp.ContentType = MimeMapping.GetMimeMapping(fn)
            resp.AddHeader("Content-Disposition", If(Inline, "inline", "attachment") & "; filename=""" & Replace(fn, """", "") & """")
            resp.WriteFile(ToStr(r.Rows(0)("FilePath")))
            resp.End()
        End Sub

        ''' <summary>The text of the nugget's file FileName (e.g. an .html page) in Html.</summary>
        Public Shared Function GetFileHTML(ByVal FileName As String, ByVal InfoID As Integer, ByRef Html As String, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                Dim id As Integer = FindByName(InfoID, FileName)
                Dim s As String = If(id > 0, ReadText(id), Nothing)
                If s Is Nothing Then
                    ErrMsg &= "File " & FileName & " not found.<br>"
                    Return False
                End If
                Html = s
                Return True
            Catch ex As Exception
                Return Fail(ErrMsg, "GetFileHTML", ex)
            End Try
        End Function

    End Class

End Namespace
