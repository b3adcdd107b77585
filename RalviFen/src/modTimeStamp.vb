''' <summary>
''' A calendar day, as the SMART and NVMe history files keep it. Year 0 means never set.
''' </summary>
Module modTimeStamp

    Public Structure TimeStamp
        Public Year As Integer
        Public Month As Integer
        Public Day As Integer
    End Structure

    Public Function MakeDateTimeStamp(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer) As TimeStamp
        Return New TimeStamp With {.Year = iYear, .Month = iMonth, .Day = iDay}
    End Function

    Public Function GetCurrentTimeStamp() As TimeStamp
        Dim dToday As Date = Today
        Return MakeDateTimeStamp(dToday.Year, dToday.Month, dToday.Day)
    End Function

    ''' <summary>
    ''' True when tsLast is an earlier day than tsCurrent, so a stamp never set (Year 0) counts as
    ''' older and a history snapshot is saved at most once a day.
    ''' </summary>
    Public Function IsLastDateOlder(ByVal tsLast As TimeStamp, ByVal tsCurrent As TimeStamp) As Boolean
        Return (tsLast.Year * 10000 + tsLast.Month * 100 + tsLast.Day) < (tsCurrent.Year * 10000 + tsCurrent.Month * 100 + tsCurrent.Day)
    End Function

End Module
