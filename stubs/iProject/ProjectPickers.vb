' Stand-in for the maker's iProject library, written for draraVel to run here.
' Project pickers: text boxes that take a project's ID (or "Title (ProjectID)") and keep the ProjectID
' of a project found in tblPJTProjects; iProjectPickerACTB also offers the projects as suggestions.
Imports System.Collections.Specialized

Namespace iProject

    Public Class iProjectPickerTextBox
        Inherits TextBox

        ''' <summary>Raised on postback when the picked project changed.</summary>
        Public Event OnChange As EventHandler

        ''' <summary>The picked project's ID ("" when none).</summary>
        Public Property ProjectID() As String
            Get
                Return If(CStr(ViewState("ProjectID")), "")
            End Get
            Set(ByVal value As String)
                ViewState("ProjectID") = If(value, "")
                Text = If(value, "")
            End Set
        End Property

        ''' <summary>The ProjectID of an existing project that Typed names, or "".</summary>
        Private Shared Function Resolve(ByVal Typed As String) As String
            Typed = Trim(If(Typed, ""))
            If Len(Typed) = 0 Then Return ""
            ' "Title (ProjectID)" as the suggestions show it.
            If Typed.EndsWith(")") AndAlso Typed.LastIndexOf("(") >= 0 Then
                Dim i As Integer = Typed.LastIndexOf("(")
                Dim id As String = PjtData.ToStr(PjtData.Scalar("SELECT TOP 1 ProjectID FROM tblPJTProjects WHERE ProjectID=@ID", "@ID", Typed.Substring(i + 1, Typed.Length - i - 2).Trim()))
                If Len(id) > 0 Then Return id
            End If
            Return PjtData.ToStr(PjtData.Scalar("SELECT TOP 1 ProjectID FROM tblPJTProjects WHERE ProjectID=@T OR Title=@T", "@T", Typed))
        End Function

        Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean
            Dim textChanged As Boolean = MyBase.LoadPostData(postDataKey, postCollection)
            If Not textChanged Then Return False
            Dim id As String = Resolve(Text)
            Dim changed As Boolean = (id <> ProjectID)
            ViewState("ProjectID") = id
            Return changed
        End Function

        Protected Overrides Sub RaisePostDataChangedEvent()
            MyBase.RaisePostDataChangedEvent()
            RaiseEvent OnChange(Me, EventArgs.Empty)
        End Sub

    End Class

    Public Class iProjectPickerACTB
        Inherits iProjectPickerTextBox

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Attributes("list") = ClientID & "_projects"
            Attributes("autocomplete") = "off"
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            If Not Enabled Then Exit Sub
            writer.Write("<datalist id=""" & ClientID & "_projects"">")
            For Each r As DataRow In PjtData.Table("SELECT ProjectID, Title FROM tblPJTProjects ORDER BY Title").Rows
                writer.Write("<option value=""" & HttpUtility.HtmlAttributeEncode(PjtData.ToStr(r("ProjectID"))) & """>" & HttpUtility.HtmlEncode(PjtData.ToStr(r("Title"))) & "</option>")
            Next
            writer.Write("</datalist>")
        End Sub

    End Class

End Namespace
