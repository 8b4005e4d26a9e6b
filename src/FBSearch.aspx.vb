Imports System.Web

Public Class FBSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs only on the first request. It builds the frame URL and the hidden bp value so that each
    ''' one carries the other, plus every other query value.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strParam As String
        Dim strTp As String

        If Not IsPostBack Then
            ' A tp value that is not a local path is ignored, and the frame keeps the src set in
            ' its markup.
            If Not Request.QueryString("tp") = "" AndAlso IsLocalPath(Request.QueryString("tp")) Then
                ifrSearch.Attributes("src") = Request.QueryString("tp")
            End If

            If Not Request.QueryString("bp") = "" Then
                hBp.Value = Request.QueryString("bp")
            End If

            strTp = ifrSearch.Attributes("src")
            strParam = hBp.Value
            ifrSearch.Attributes("src") &= "&bp=" & strParam
            hBp.Value &= "&tp=" & strTp

            ' bp and tp were already added above, so they are skipped; every other key is appended
            ' with its value URL-encoded.
            For Each strKey As String In Request.QueryString.Keys
                Select Case strKey
                    Case Is = "bp"
                        Continue For
                    Case Is = "tp"
                        Continue For
                End Select

                ifrSearch.Attributes("src") &= "&" & strKey & "=" & Server.UrlEncode(Request.QueryString(strKey))
                hBp.Value &= "&" & strKey & "=" & Server.UrlEncode(Request.QueryString(strKey))
            Next

            ' Only the first "&" becomes "?". Example: "/a.aspx&bp=x&k=v" becomes
            ' "/a.aspx?bp=x&k=v".
            ifrSearch.Attributes("src") = Replace(ifrSearch.Attributes("src"), "&", "?", 1, 1)
            hBp.Value = Replace(hBp.Value, "&", "?", 1, 1)
        End If
    End Sub

    ''' <summary>
    ''' Rejects control characters and URLs starting with "//" or "\\". A colon is accepted only
    ''' after a "/", "\", "?" or "#". Example: "p.aspx?t=a:b" passes, while "http:x" fails.
    ''' </summary>
    Private Function IsLocalPath(ByVal strUrl As String) As Boolean
        For Each c As Char In strUrl
            If Char.IsControl(c) Then Return False
        Next
        If strUrl.TrimStart().Replace("\"c, "/"c).StartsWith("//") Then Return False
        Dim intColon As Integer = strUrl.IndexOf(":"c)
        Dim intEnd As Integer = strUrl.IndexOfAny(New Char() {"/"c, "\"c, "?"c, "#"c})
        Return intColon < 0 OrElse (intEnd >= 0 AndAlso intEnd < intColon)
    End Function

End Class
