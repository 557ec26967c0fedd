''' <summary>
''' Supported Api's for comm types
''' </summary>
Public Enum commType
    ''' <summary>
    ''' Values start at 1, so the default 0 matches no type.
    ''' </summary>
    api = 1
    od = 2
    logos = 3
End Enum

''' <summary>
''' Types of Login
''' </summary>
Public Enum LoginType

    ''' <summary>
    ''' Likewise, 0 matches no login type.
    ''' </summary>
    dealer = 1
    virtual_keypad = 2

End Enum
