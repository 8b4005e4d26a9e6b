' Stand-in for the maker's modTimeSheet module (shipped with its project library), written for draraVel to run here.
' TimesheetReport compares organisation names with StrComp(..., vbText): a case-insensitive comparison.

Public Module modTimeSheet

    Public Const vbText As CompareMethod = CompareMethod.Text

End Module
