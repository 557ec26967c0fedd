Imports Ralvaria.Utilities

Public Module modXPressEntryConstants

    Public Const APP_FUNCTIONS_ENTRY_EXIT = "Entry / Exit"
    Public Const APP_FUNCTIONS_MUSTER = "Muster"
    Public Const APP_FUNCTIONS_EVENTS = "Events"
    Public Const APP_FUNCTIONS_QUESTIONNAIRE = "Questionnaire"
    Public Const APP_FUNCTIONS_ALARMS = "Alarms"

    ''' <summary>
    ''' Stored as packed ARGB Integers, not as Const, because Color.FromArgb is not a constant
    ''' expression. Alpha is always 255, so (255, 255, 153) becomes &amp;HFFFFFF99, which is -103 as
    ''' a signed Integer.
    ''' </summary>
    Public OCCUPANT_HIGHLIGHT_1 As Integer = Color.FromArgb(255, 255, 153).ToArgb()
    Public OCCUPANT_HIGHLIGHT_2 As Integer = Color.FromArgb(255, 215, 118).ToArgb()
    Public OCCUPANT_HIGHLIGHT_3 As Integer = Color.FromArgb(255, 99, 99).ToArgb()

    ''' <summary>
    ''' Reads WF.INI again on every call. The file name is appended with no separator, so the
    ''' returned folder must end in one.
    ''' </summary>
    Public Function DEFAULT_WIEGAND() As String
        Dim strFile = GetApplicationExecutablePath() & "WF.INI"
        Dim strWiegand = ""
        Return GetFileContents(strFile, strWiegand)
    End Function
    ''' <summary>
    ''' Starts at 1, so an unset PolyTable (0) matches no table kind.
    ''' </summary>
    Public Enum PolyTable

        DOOR = 1
        READER = 2
        ZONE = 3

    End Enum
    ''' <summary>
    ''' Shares names with StartupMode but not numbers, e.g. MODE_AUTO_ENTRY_EXIT is 12 here and 2
    ''' there. Convert between the two by name, never by casting the value.
    ''' </summary>
    Public Enum EntryMode
        MODE_NOTSET = -1
        MODE_EXIT = 0                        ' Takes in an identity and logs an EXIT transaction
        MODE_ENTRY = 1                       ' Takes in an identity and logs an ENTRY transaction
        MODE_LOGIN = 2                       ' Takes in an identity and opens the settings page
        MODE_MUSTER = 3                      ' Takes in an identity and logs a MUSTER transaction
        MODE_MUSTER_ONLY = 4                 ' Displays all muster points and muster for that point only
        MODE_SETTINGS = 5                    ' Default mode will show a login page
        MODE_ENROLLMENT = 6                  ' Takes in an identity and launches the enrollment page  
        MODE_CERTIFICATES = 7                ' This will show a login page then a page that searches for compliant certificates
        MODE_VERIFICATION = 8                ' Used for accrediation
        MODE_FREEDOM_ENTRY = 9                  ' This mode allows anonymous entry into the program
        MODE_FREEDOM_EXIT = 10               ' This mode allows anonymous exit into the program
        MODE_AUTO_ENTRY_EXIT = 12
        MODE_DOOR_CHANGE = 13
        MODE_ZONE_CHANGE = 14
    End Enum

    Public Enum StartupMode
        MODE_EXIT = 0                        ' Takes in an identity and logs an EXIT transaction
        MODE_ENTRY = 1                       ' Takes in an identity and logs an ENTRY transaction
        MODE_AUTO_ENTRY_EXIT = 2             ' This is a server side automated mode
        MODE_SETTINGS = 3                    ' Default mode will show a login page
        MODE_ENROLLMENT = 4                  ' Takes in an identity and launches the enrollment page  
        MODE_MUSTER = 6                      ' Takes in an identity and logs a MUSTER transaction
        MODE_VERIFICATION = 7                ' Used for accreditation
        MODE_EVENTS = 8                      ' Takes in an identity and logs an EVENT transaction
        MODE_FREEDOM_ENTRY = 9               ' This mode allows anonymous entry into the program
        MODE_FREEDOM_EXIT = 10               ' This mode allows anonymous exit into the program
        MODE_MULTI_USER = 12                 ' This is for a company user to log into their company
        MODE_ENTRY_EXIT_ITEM = 13            ' This is to log in and out items
        MODE_LIVE_VALIDATION = 14
    End Enum


End Module
