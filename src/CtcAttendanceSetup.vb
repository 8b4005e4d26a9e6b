''' <summary>
''' Holds one contact's attendance settings and stores them in tblCtcAttendanceSetUp, keyed by
''' ContactID. Callers set ContactID, then call getRegisteredAttendanceEvent to load the stored
''' flags and type into the private fields. To save, they set the properties and call
''' setAttendanceEvent to write them back. Saving first checks for an existing row and then chooses
''' between INSERT and UPDATE, so repeated saves for a contact update its row. getAttendanceSubject
''' reads a view and does not use the instance fields.
''' </summary>
Public Class CtcAttendanceSetup
    Private _CtcEventAttID As Integer
    Private _ContactID As Integer
    Private _ShowAsEventAttendance As Boolean
    Private _AttendanceEventDateLock As Boolean
    Private _AttendanceType As String

    Public ReadOnly Property CtcEventAttID As Integer
        Get
            Return _CtcEventAttID
        End Get
    End Property

    Public Property ContactID As Integer
        Get
            Return _ContactID
        End Get
        Set(value As Integer)
            _ContactID = value
        End Set
    End Property

    Public Property ShowAsEventAttendance As Boolean
        Get
            Return _ShowAsEventAttendance
        End Get
        Set(value As Boolean)
            _ShowAsEventAttendance = value
        End Set
    End Property

    Public Property AttendanceEventDateLock As Boolean
        Get
            Return _AttendanceEventDateLock
        End Get
        Set(value As Boolean)
            _AttendanceEventDateLock = value
        End Set
    End Property
    Public Property AttendanceType As String
        Get
            Return _AttendanceType
        End Get
        Set(value As String)
            _AttendanceType = value
        End Set
    End Property

    Public Sub setAttendanceEvent()
        ' Passes the current field values, so the properties must be assigned before this call;
        ' the integer result of the save is not kept.
        Call _setAttendanceEvent(_ContactID, _ShowAsEventAttendance, _AttendanceEventDateLock, _AttendanceType)
    End Sub

    ''' <summary>
    ''' An omitted optional Boolean defaults to False, since Nothing for a Boolean is False, and an
    ''' omitted AttendanceType defaults to Nothing.
    ''' </summary>
    Private Function _setAttendanceEvent(ContactID As Integer, Optional ShowAsAttendance As Boolean = Nothing, Optional AttendanceEventDateLock As Boolean = Nothing,
                                        Optional AttendanceType As String = Nothing) _
                                        As Integer
        ' Any runtime error jumps to L0, is logged, and the function then returns 0.
        On Error GoTo L0
        Dim strSQL As String
        strSQL = Nothing


        ' If no row exists for the contact, an INSERT writes all four columns; otherwise only the
        ' three setting columns are updated for that ContactID.
        If isExistingContactID(ContactID) = False Then
            strSQL = " INSERT INTO tblCtcAttendanceSetUp (ContactID, AttendanceEvent, AttendanceDateLock,AttendanceType) " & _
          " VALUES (" & SQLQuotes(ContactID, DBType.DBStringN) & "," & SQLQuotes(ShowAsAttendance, DBType.DBStringN) & "," & SQLQuotes(AttendanceEventDateLock, DBType.DBStringN) & "," & SQLQuotes(AttendanceType, DBType.DBStringN) & ")"

        Else
            strSQL = " UPDATE tblCtcAttendanceSetUp SET " & _
                "AttendanceEvent=" & SQLQuotes(ShowAsAttendance, DBType.DBStringN) & ", " & _
                "AttendanceDateLock=" & SQLQuotes(AttendanceEventDateLock, DBType.DBStringN) & ", " & _
                "AttendanceType=" & SQLQuotes(AttendanceType, DBType.DBStringN) & _
                " WHERE ContactID=" & ContactID
        End If

        ' Return leaves the function before L0, so the logging below runs only after an error.
        Return NZInt(ExecSQLNonQuery(strSQL, 240, False, ""), False)

L0:
        Call ModuleLog("Module.Calendar Class CtcAttendanceSetup (Function._setAttendanceEvent)" & Err.Number & " " & Err.Description, SeverityLvl.ErrorLogOnly, False, False)

    End Function

    Private Function isExistingContactID(ContactID As Integer) As Boolean
        Dim strSQL As String
        strSQL = Nothing
        strSQL = "SELECT ContactID FROM tblCtcAttendanceSetUp " & _
                 "WHERE ContactID=" & ContactID
        ' CBool of the integer is true only when the fetched ContactID is nonzero, so a stored
        ' ContactID of 0 reads as absent and leads to an INSERT.
        isExistingContactID = CBool(NZInt(ExecSQLScalar(strSQL, 240, False, ""), False))
    End Function
    Public Sub getRegisteredAttendanceEvent()
        Call _getRegisteredAttendanceEvent(_ContactID)
    End Sub
    Private Function _getRegisteredAttendanceEvent(ContactID As Integer) As Integer
        Dim strSQL As String
        Dim dr As DataTable
        strSQL = Nothing
        strSQL = "SELECT * FROM tblCtcAttendanceSetUp " & _
                 "WHERE ContactID=" & ContactID
        dr = New DataTable
        ' The fields change only when rows come back, and only the first row is read; otherwise
        ' the earlier values stay.
        If ExecSQLDR(strSQL, dr, 240, False, "") > 0 Then
            With dr
                ' Null columns fall back to False, or to an empty string for the type.
                _ShowAsEventAttendance = CBool(NZBool(.Rows(0).Item("AttendanceEvent"), False))
                _AttendanceEventDateLock = CBool(NZBool(.Rows(0).Item("AttendanceDateLock"), False))
                _AttendanceType = NZStr(.Rows(0).Item("AttendanceType"), "")
            End With

        End If
    End Function

    Public Function getAttendanceSubject(ByRef dt As DataTable, Optional ContactID As Integer = Nothing) As Integer
        Dim strSQL As String
        ' ContactID defaults to 0, and any value of 0 or below drops the WHERE clause. For
        ' example, 0 gives "SELECT * FROM vwAttendanceSubject ", which returns every row of the
        ' view.
        strSQL = "SELECT * FROM vwAttendanceSubject " & _
                 IIf(ContactID > 0, " WHERE ContactID=" & ContactID, Nothing)
        ' ExecSQLDR fills the caller's dt, and its return value is passed straight back.
        getAttendanceSubject = ExecSQLDR(strSQL, dt, 240, False, "")

    End Function
End Class
