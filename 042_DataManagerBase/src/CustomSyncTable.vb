''' <summary>
''' Serializable holder that pairs a LISTS value with a partial flag and a list of string arguments,
''' all set once in the constructor and read through read-only properties.
''' </summary>
<Serializable>
Public Class CustomSyncTable
    Private _iDMTable As LISTS
    Private _bPartial As Boolean
    Private _lstArgs As List(Of String)
    Public Sub New(iTable As LISTS, bIsPartial As Boolean, lArgs As List(Of String))
        Me._iDMTable = iTable
        Me._bPartial = bIsPartial
        Me._lstArgs = lArgs
    End Sub

    Public ReadOnly Property iDMTable() As LISTS
        Get
            Return _iDMTable
        End Get
    End Property

    Public ReadOnly Property bPartial() As Boolean
        Get
            Return _bPartial
        End Get
    End Property

    ''' <summary>
    ''' Returns the same list object given to the constructor, so a caller that edits it changes
    ''' this object's arguments too.
    ''' </summary>
    Public ReadOnly Property lstArgs() As List(Of String)
        Get
            Return _lstArgs
        End Get
    End Property

End Class
