''' <summary>
''' Defines the purposes a form can be opened for, with two lookups that convert between each
''' purpose and its name text.
''' </summary>
Public Module modViewEnums

    Public Enum FORM_PURPOSE As Integer
        EDITING_RECORD = 0
        ADDING_RECORD = 1
        LISTING_RECORD = 2
        SELECTING_RECORD = 3
        ADDING_FIRST_USER = 4
        CLOSE_FORM = 5
    End Enum

    ''' <summary>
    ''' Names sit in value order, so indexing by a purpose's integer, e.g. 1, gives "ADDING_RECORD";
    ''' new members must keep this position match.
    ''' </summary>
    Public g_asFormPurpose() As String = {FORM_PURPOSE.EDITING_RECORD.ToString, _
                                            FORM_PURPOSE.ADDING_RECORD.ToString, _
                                            FORM_PURPOSE.LISTING_RECORD.ToString, _
                                            FORM_PURPOSE.SELECTING_RECORD.ToString, _
                                          FORM_PURPOSE.ADDING_FIRST_USER.ToString, _
                                            FORM_PURPOSE.CLOSE_FORM.ToString}
    ''' <summary>
    ''' Maps an exact, case-sensitive name back to its purpose; results come back as Object needing
    ''' a cast, and unknown names give Nothing.
    ''' </summary>
    Public g_htFormPurpose As New Hashtable _
         From {{FORM_PURPOSE.EDITING_RECORD.ToString, FORM_PURPOSE.EDITING_RECORD}, _
               {FORM_PURPOSE.ADDING_RECORD.ToString, FORM_PURPOSE.ADDING_RECORD}, _
               {FORM_PURPOSE.LISTING_RECORD.ToString, FORM_PURPOSE.LISTING_RECORD}, _
               {FORM_PURPOSE.SELECTING_RECORD.ToString, FORM_PURPOSE.SELECTING_RECORD}, _
             {FORM_PURPOSE.ADDING_FIRST_USER.ToString, FORM_PURPOSE.ADDING_FIRST_USER}, _
               {FORM_PURPOSE.CLOSE_FORM.ToString, FORM_PURPOSE.CLOSE_FORM}}

End Module
