' Keeps one repeat type per contact in tblCtcContactRepeats, keyed by RepeatContactID, which must
' be set before either public call. SetRepeatEvent counts the rows for that id and inserts a row
' when the count is zero, otherwise it updates RepeatType. getEventRepeats loads RepeatType from
' the first matching row back into the object.
Imports System.Web.UI.WebControls
Public Class CtcEventRepeat
#Region "Declarations"
    Private _RepeatContactID As Integer
    Private _RepeatType As Integer
    Private _ErrorMessage As String
#End Region

#Region "Properties"

    Public Property RepeatContactID() As Integer
        Get
            Return _RepeatContactID
        End Get
        Set(ByVal value As Integer)
            _RepeatContactID = value
        End Set
    End Property

    Public Property RepeatType() As Integer
        Get
            Return _RepeatType
        End Get
        Set(ByVal value As Integer)
            _RepeatType = value
        End Set
    End Property


    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property

#End Region

#Region "Methods"

    Private Function InsertContactRepeat() As Boolean
        Dim strSQL As String
        ' The insert names no columns, so the table's columns must be exactly these two, in this
        ' order.
        strSQL = "INSERT INTO tblCtcContactRepeats VALUES(" & SQLQuotes(_RepeatContactID, DBType.DBStringN) & "," & SQLQuotes(_RepeatType, DBType.DBStringN) & ")"
        Return NZInt(ExecSQLNonQuery(strSQL, 240, False, ""), 0)
    End Function

    Private Function UpdateContactRepeat() As Boolean
        ' Updates every row with this RepeatContactID.
        Dim strSQL As String = "UPDATE tblCtcContactRepeats SET RepeatType=" & SQLQuotes(_RepeatType, DBType.DBStringN) & " WHERE RepeatContactID=" & _RepeatContactID
        Return NZInt(ExecSQLNonQuery(strSQL, 240, False, ""), 0)
    End Function

    Private Function CheckRepeatContactID() As Boolean
        Dim strSQL As String
        strSQL = "SELECT Count(RepeatContactID) FROM tblCtcContactRepeats WHERE RepeatContactID=" & _RepeatContactID
        ' Converts the row count to Boolean, so any nonzero count reads as True and leads to an
        ' update.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
    End Function

    Public Sub SetRepeatEvent()
        If Not CheckRepeatContactID() Then
            InsertContactRepeat()
        Else
            UpdateContactRepeat()
        End If
    End Sub

    Public Sub getEventRepeats()
        Dim strSQL As String
        strSQL = "SELECT * FROM tblCtcContactRepeats WHERE RepeatContactID=" & _RepeatContactID
        Dim dt As New DataTable
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            With dt
                ' If no row matches, _RepeatType keeps its previous value.
                _RepeatType = NZInt(.Rows(0)("RepeatType"), 0)
            End With
        End If

    End Sub

#End Region

End Class
