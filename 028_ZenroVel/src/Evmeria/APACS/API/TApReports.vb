' Describes a paged, filtered and sorted query: SimpleFilter carries the window (Start, Count), a
' list of expressions that each compare a named property with a value through a named operation,
' and a list of sort orders.
Namespace Evmeria.APACS.API

    Public Class TApExpression
        Inherits TApBaseObject

        Public Property [Property] As String
        'EqualTo        
        'MinorThan
        'GreaterThan 
        'LessOrEqualsThan 
        'GreaterOrEqualsThan 
        'IsNull 
        'NotNull 
        'Like 
        'In 
        'Between
        'LikeIgnoreCase
        Public Property Operation As String
        ''' <summary>
        ''' Typed Object so one expression can carry whatever value its operation needs.
        ''' </summary>
        Public Property Value As Object

    End Class

    Public Class TApSortProperty
        Inherits TApBaseObject

        Public Property [Property] As String
        Public Property Asc As Boolean

    End Class


    Public Class SimpleFilter
        Inherits TApBaseObject
        Public Property Start As UInteger

        Public Property Count As UInteger

        ''' <summary>
        ''' Nothing until assigned, like Orders below.
        ''' </summary>
        Public Property Expressions As List(Of TApExpression)

        Public Property Orders As List(Of TApSortProperty)


    End Class
End Namespace
