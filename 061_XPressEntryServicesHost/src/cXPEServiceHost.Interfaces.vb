Imports XPressEntry

Partial Public Class cXPEServiceHost

    Implements IXPressEntryAPI
    Implements IXPressEntryAPICallbacks
    Implements IXPressEntryCommonAPI

End Class
