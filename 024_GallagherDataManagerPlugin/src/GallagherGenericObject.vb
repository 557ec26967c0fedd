''' <summary>
''' Plain data shapes for event and cardholder-location records, whose linked items are nested
''' objects holding only an href string.
''' </summary>
Public Class GallagherEventPostData
    Inherits GallagherGenericPostData

    Public Property [type] As genereicHref
    Public priority As Integer
    Public Property source As genereicHref
    Public Property cardholder As genereicHref
    Public Property entryAccessZone As genereicHref
    Public message As String
    Public time As String

End Class

Public Class GallagherCardholderLocationPostData
    Inherits GallagherGenericPostData

    Public Property accessZone As genereicHref

End Class

Public Class GallagherGenericPostData
    ''' <summary>
    ''' Nesting this in the base class lets both derived record types name it unqualified.
    ''' </summary>
    Public Class genereicHref
        Public href As String

    End Class

End Class
