' Stores one contact's event-registration window (valid-from and valid-to dates plus day counts
' before and after) in tblCtcEventReg, keyed by ContactID. Callers set the properties, then call
' setRegisterEvent, which inserts a row when the ContactID lookup finds none and updates the
' existing row otherwise. getRegisteredEvent reads the row back into the ValidFrom and ValidTo
' fields. DeleteRegisterEvent removes the contact's rows, and ModifyMonth, which touches no state,
' shortens a month name inside a date string.
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.IO.Compression
Imports System.Xml.XPath
Imports ClosedXML.Excel
Imports System.Web.UI
Imports System.ComponentModel
Public Class CtcEventRegistration
#Region "Declarations"

    Private _CtcEventRegID As Integer
    Private _ContactID As Integer
    Private _ValidFrom As DateTime
    Private _ValidTo As DateTime
    ''' <summary>
    ''' Day counts written to the DaysBefore and DaysAfter columns; a value below 1 is stored as 0.
    ''' </summary>
    Private _DaysBefore As Integer
    Private _DaysAfter As Integer


#End Region

#Region "Properties"

    Public ReadOnly Property CtcEventRegId As Integer
        Get
            Return _CtcEventRegID
        End Get
    End Property

    Public Property ContactID() As Integer
        Get
            Return _ContactID
        End Get
        Set(ByVal value As Integer)
            _ContactID = value
        End Set
    End Property

    Public Property ValidFrom() As DateTime
        Get
            Return _ValidFrom
        End Get
        Set(ByVal value As DateTime)
            _ValidFrom = value
        End Set
    End Property

    Public Property ValidTo() As DateTime
        Get
            Return _ValidTo
        End Get
        Set(ByVal value As DateTime)
            _ValidTo = value
        End Set
    End Property

    Public Property DaysBefore() As Integer
        Get
            Return _DaysBefore
        End Get
        Set(ByVal value As Integer)
            _DaysBefore = value
        End Set
    End Property

    Public Property DaysAfter() As Integer
        Get
            Return _DaysAfter
        End Get
        Set(ByVal value As Integer)
            _DaysAfter = value
        End Set
    End Property

#End Region

#Region "Methods"


    ''' <summary>
    ''' Passes all five fields as they stand, so any property left unset is written from its default
    ''' (0, or the zero Date, which becomes NULL).
    ''' </summary>
    Public Sub setRegisterEvent()
        _setRegisterEvent(_ContactID, _ValidFrom, _ValidTo, _DaysBefore, _DaysAfter)
    End Sub

    Public Sub DeleteRegisterEvent()
        ' Removes every row for the contact, not just one.
        Dim strSQL As String = "DELETE FROM tblCtcEventReg WHERE ContactID=" & SQLQuotes(_ContactID, DBType.DBStringN)

        ExecSQLScalar(strSQL, 240, False, "")
    End Sub

    Private Function _setRegisterEvent(ContactID As Integer, ValidFrom As Date, Optional ValidTo As Date = Nothing, Optional DaysBefore As Integer = 0, Optional DaysAfter As Integer = 0) As Integer
        On Error GoTo Err_Handler
        Dim strSQL As String = Nothing
        ' Chooses between INSERT and UPDATE by whether a row already exists for this contact.
        If Not isExistingContactID(ContactID) Then
            ' A ValidFrom or ValidTo equal to the zero Date (midnight, which an unset Date holds)
            ' is written as NULL; a day count below 1 is written as 0. For example, DaysBefore -3
            ' writes 0 and DaysAfter 5 writes 5.
            strSQL = " INSERT INTO tblCtcEventReg (ContactID, ValidFrom, ValidTo,DaysBefore,DaysAfter) " &
                       " VALUES (" & SQLQuotes(ContactID, DBType.DBStringN) & "," &
                                     IIf(ValidFrom <> #12:00:00 AM#, SQLQuotes(ValidFrom, DBType.DBDateTime), "NULL") & "," &
                                     IIf(Len(ValidTo) > 0, IIf(ValidTo <> #12:00:00 AM#, SQLQuotes(ValidTo, DBType.DBDateTime), "NULL"), "NULL") & "," &
                                     IIf(DaysBefore > 0, DaysBefore, 0) & "," &
                                     IIf(DaysAfter > 0, DaysAfter, 0) & ")"
        Else
            ' Applies the same NULL and zero rules as the insert and overwrites all four columns,
            ' so values cannot be updated one at a time.
            strSQL = " UPDATE tblCtcEventReg SET ValidFrom=" & IIf(ValidFrom <> #12:00:00 AM#, SQLQuotes(ValidFrom, DBType.DBDateTime), "NULL") & ", ValidTo=" & IIf(Len(ValidTo) > 0, IIf(ValidTo <> #12:00:00 AM#, SQLQuotes(ValidTo, DBType.DBDateTime), "NULL"), "NULL") & ", DaysBefore=" & IIf(DaysBefore > 0, DaysBefore, 0) & ", DaysAfter=" & IIf(DaysAfter > 0, DaysAfter, 0) & " WHERE ContactID=" & ContactID
        End If
        ' Returns ExecSQLNonQuery's result passed through NZInt with 0 as the fallback.
        Return NZInt(ExecSQLNonQuery(strSQL), 0)
        Exit Function
        ' Errors are logged and not rethrown; control then reaches End Function, so the caller
        ' gets the default return of 0.
        Err_Handler:
        ModuleLog("Module.Calendar Class CtcEventRegistration (Function._setRegisterEvent)" & CStr(Err.Number) & " " & Err.Description, SeverityLvl.ErrorLogOnly)
     End Function

    Private Function isExistingContactID(ContactID As Integer) As Boolean
        Dim strSQL As String = "SELECT ContactID FROM tblCtcEventReg  WHERE ContactID=" & ContactID
        ' The scalar is the ContactID found, and its Integer value is converted to the Boolean
        ' result; a lookup that yields 0 reads as no existing row.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
    End Function
    Public Sub getRegisteredEvent()
        _getRegisteredEvent(_ContactID)
    End Sub
    Private Function _getRegisteredEvent(ContactID As Integer) As Integer
        Dim strSQL As String = "SELECT * FROM tblCtcEventReg WHERE ContactID=" & ContactID
        Dim dt As New DataTable
        ' Reads only the first matching row. ValidFrom falls back to the current time when its
        ' column has no value, and ValidTo becomes the zero Date when its column is empty.
        ' DaysBefore and DaysAfter are left as they were.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            With dt
                _ValidFrom = NZDate(.Rows(0)("ValidFrom"), Now)
                _ValidTo = IIf(Len(NZStr(.Rows(0)("ValidTo"), "")) > 0, NZDate(.Rows(0)("ValidTo"), Now), Nothing)
            End With

        End If

    End Function
    ''' <summary>
    ''' Finds the month number by parsing MyDate as a date, then replaces the first occurrence of
    ''' that month's full uppercase name with its three-letter form. For example, a string parsed as
    ''' month 3 has its first "MARCH" replaced by "MAR". Replace compares binary by default, so
    ''' "March" in mixed case is left unchanged.
    ''' </summary>
    Public Function ModifyMonth(MyDate As String) As String
        On Error GoTo Err_Handler
        ' If MyDate does not parse as a date, Month raises an error, the handler logs it, and the
        ' function returns Nothing.
        Dim mnth As Integer = DateAndTime.Month(MyDate)
        Select Case mnth
            Case 1
                MyDate = Replace(MyDate, "JANUARY", "JAN", 1)
            Case 2
                MyDate = Replace(MyDate, "FEBRUARY", "FEB", 1)
            Case 3
                MyDate = Replace(MyDate, "MARCH", "MAR", 1)
            Case 4
                MyDate = Replace(MyDate, "APRIL", "APR", 1)
            Case 5
                ' May's name is already three letters, so the string comes back as it was.
                MyDate = Replace(MyDate, "MAY", "MAY", 1)
            Case 6
                MyDate = Replace(MyDate, "JUNE", "JUN", 1)
            Case 7
                MyDate = Replace(MyDate, "JULY", "JUL", 1)
            Case 8
                MyDate = Replace(MyDate, "AUGUST", "AUG", 1)
            Case 9
                MyDate = Replace(MyDate, "SEPTEMBER", "SEP", 1)
            Case 10
                MyDate = Replace(MyDate, "OCTOBER", "OCT", 1)
            Case 11
                MyDate = Replace(MyDate, "NOVEMBER", "NOV", 1)
            Case 12
                MyDate = Replace(MyDate, "DECEMBER", "DEC", 1)
            Case Else
                MyDate = Nothing
        End Select
        Return MyDate
        Exit Function
        Err_Handler:
        ModuleLog("ModifyMonth" & CStr(Err.Number) & " " & Err.Description, SeverityLvl.ErrorLogOnly)
    End Function

#End Region

End Class
