Public Module modAMAGDataManagerEnums

    ' Day numbers of the time-code intervals, numbered as System.DayOfWeek.
    Public Enum DayOfWeeks
        SUNDAY = DayOfWeek.Sunday
        MONDAY = DayOfWeek.Monday
        TUESDAY = DayOfWeek.Tuesday
        WEDNESDAY = DayOfWeek.Wednesday
        THURSDAY = DayOfWeek.Thursday
        FRIDAY = DayOfWeek.Friday
        SATURDAY = DayOfWeek.Saturday
    End Enum

    ' Device types of the AMAG device views (readers are DeviceType 82, as GetAmagReaders selects them).
    Public Enum AMAGIONetDeviceTypes
        READER = 82
    End Enum

End Module
