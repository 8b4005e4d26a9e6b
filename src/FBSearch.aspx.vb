Imports System.Web

Public Class FBSearch
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strParam As String
        Dim strTp As String

        If Not IsPostBack Then
            If Not Request.QueryString("tp") = "" Then
                ifrSearch.Attributes("src") = Request.QueryString("tp")
            End If

            If Not Request.QueryString("bp") = "" Then
                hBp.Value = Request.QueryString("bp")
            End If

            strTp = ifrSearch.Attributes("src")
            strParam = hBp.Value
            ifrSearch.Attributes("src") &= "&bp=" & strParam
            hBp.Value &= "&tp=" & strTp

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

            ifrSearch.Attributes("src") = Replace(ifrSearch.Attributes("src"), "&", "?", 1, 1)
            hBp.Value = Replace(hBp.Value, "&", "?", 1, 1)
        End If
    End Sub

End Class
