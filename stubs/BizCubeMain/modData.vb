' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' modData: null-safe conversions.

Namespace BizCubeMain

    Public Module modData

        ''' <summary>Value as Integer, or Def when it is null, empty or not a number.</summary>
        Public Function NZInt(ByVal Value As Object, Optional ByVal Def As Integer = 0) As Integer
            If Value Is Nothing OrElse Value Is DBNull.Value OrElse Not IsNumeric(Value) Then Return Def
            Return CInt(Value)
        End Function

        ''' <summary>Value as Date, or Def when it is null, empty or not a date.</summary>
        Public Function NZDate(ByVal Value As Object, ByVal Def As Date) As Date
            If Value Is Nothing OrElse Value Is DBNull.Value OrElse Not IsDate(Value) Then Return Def
            Return CDate(Value)
        End Function

    End Module

End Namespace
