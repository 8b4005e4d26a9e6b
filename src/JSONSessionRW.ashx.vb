Imports System.Web
Imports draraVel.modData
Imports draraVel.modJSON
Imports draraVel.draraVel
Imports draraVel.modLogging
Imports IGWebAppSecure.Main
Imports iKnowledgeBase.iKnowledgeBase

''' <summary>
''' Uses the same preprocessing and error reply as the search handler but implements
''' IRequiresSessionState, so session state is read-write and ASP.NET serializes requests from one
''' session.
''' </summary>
Public Class JSONSessionRW
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo ErrorHandler
        Dim Data As Object
        'Preprocess Request - Dont try to parse Request data as JSON - Don't check UploadedDocIDs
        If Not PreprocessWebPart(context, Data, True, False, False) Then Exit Sub
        ' Only an empty Case Else exists, so every action returns after preprocessing without
        ' writing a reply.
        Select Case LCase(context.Request.Params("Action"))
            Case Else
        End Select
        Exit Sub

ErrorHandler:
        ModuleLog("Error in DraraVel.JSONSessionRW.ashx.ProcessRequest() : " & Err().Number & ", Description: " & Err().Description & ", Error: " & Err().ToString(), SeverityLvl.ErrorNotify)
        Call SendJSON(ResultCodes.AJAX, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
