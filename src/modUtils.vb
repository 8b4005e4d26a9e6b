' Small shared values of draraVel pages: the calendar tab numbers and the
' follow-up/repeat intervals (in days) carried in the "intvl" query-string key.
Public Module modUtils

    ''' <summary>Tabs of the calendar entry page, as kept in hSTabLink (toggleTab index).</summary>
    Public Enum TabLink As Integer
        Main = 0
        AppointmentDetails = 1
        Files = 2
        Registration = 3
        Repeat = 4
        Security = 5
    End Enum

    ''' <summary>Repeat intervals: the number is the interval's length in days (28 days per month).</summary>
    Public Enum DayInterval As Integer
        Daily = 1
        Weekly = 7
        Monthly = 28
        Bimonthly = 56
        Quadarly = 84
        SemiAnnually = 168
        Yearly = 365
    End Enum

End Module
