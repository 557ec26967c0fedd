' Stands in for the PropertyGridEx control library (a PropertyGrid that shows a list of custom properties):
' the members the parts use, over the framework's PropertyGrid.
Imports System.ComponentModel

Namespace Global.PropertyGridEx

    ''' <summary>The values offered in a property's drop-down list.</summary>
    Public Class CustomChoices
        Inherits List(Of String)

        Public Sub New(ByVal aChoices As IEnumerable(Of String), ByVal bSorted As Boolean)
            MyBase.New(If(bSorted, aChoices.OrderBy(Function(s) s), aChoices))
        End Sub
    End Class

    Public Class CustomProperty
        Public Name As String
        Public Value As Object
        Public IsReadOnly As Boolean
        Public Category As String
        Public Description As String
        Public Visible As Boolean
        Public DefaultValue As Object
        Public DefaultType As Type
        Public Choices As CustomChoices

        Public ReadOnly Property ValueType As Type
            Get
                Return If(Value IsNot Nothing, Value.GetType(), If(DefaultType, GetType(String)))
            End Get
        End Property
    End Class

    Public Class CustomPropertyCollection
        Inherits List(Of CustomProperty)
        Implements ICustomTypeDescriptor

        Public Overloads Sub Add(ByVal sName As String, ByVal oValue As Object, ByVal bReadOnly As Boolean, ByVal sCategory As String, ByVal sDescription As String, ByVal bVisible As Boolean)
            Add(New CustomProperty With {.Name = sName, .Value = oValue, .IsReadOnly = bReadOnly, .Category = sCategory, .Description = sDescription, .Visible = bVisible})
        End Sub

        Public Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return New PropertyDescriptorCollection(Me.Where(Function(p) p.Visible).Select(Function(p) New CustomPropertyDescriptor(p)).ToArray())
        End Function
        Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return GetProperties(Nothing)
        End Function
        Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function
        Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return AttributeCollection.Empty
        End Function
        Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return Nothing
        End Function
        Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return Nothing
        End Function
        Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return Nothing
        End Function
        Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return Nothing
        End Function
        Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return Nothing
        End Function
        Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return Nothing
        End Function
        Public Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return EventDescriptorCollection.Empty
        End Function
        Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return EventDescriptorCollection.Empty
        End Function
    End Class

    Friend Class CustomPropertyDescriptor
        Inherits PropertyDescriptor
        Private ReadOnly m_p As CustomProperty

        Public Sub New(ByVal p As CustomProperty)
            MyBase.New(p.Name, {New CategoryAttribute(p.Category), New DescriptionAttribute(p.Description)})
            m_p = p
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(CustomPropertyCollection)
            End Get
        End Property
        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return m_p.IsReadOnly
            End Get
        End Property
        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return m_p.ValueType
            End Get
        End Property
        Public Overrides ReadOnly Property Converter As TypeConverter
            Get
                Return If(m_p.Choices Is Nothing, MyBase.Converter, New ChoicesConverter(m_p.Choices))
            End Get
        End Property
        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return m_p.Value
        End Function
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            m_p.Value = value
            OnValueChanged(component, EventArgs.Empty)
        End Sub
        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return m_p.DefaultValue IsNot Nothing
        End Function
        Public Overrides Sub ResetValue(ByVal component As Object)
            m_p.Value = m_p.DefaultValue
        End Sub
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function
    End Class

    Friend Class ChoicesConverter
        Inherits StringConverter
        Private ReadOnly m_lst As CustomChoices

        Public Sub New(ByVal lst As CustomChoices)
            m_lst = lst
        End Sub
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(m_lst)
        End Function
    End Class

    ''' <summary>A PropertyGrid that shows the properties in Item once ShowCustomProperties is set.</summary>
    Public Class PropertyGridEx
        Inherits PropertyGrid

        Public ReadOnly Property Item As New CustomPropertyCollection()
        ''' <summary>
        ''' In this stub the image is only stored and is never drawn, whereas the PropertyGridEx
        ''' library shows it in the grid's help pane beside the title and description.
        ''' </summary>
        Public Property DocCommentImage As Image

        Public Property ShowCustomProperties As Boolean
            Get
                Return SelectedObject Is Item
            End Get
            Set(ByVal value As Boolean)
                SelectedObject = If(value, Item, Nothing)
            End Set
        End Property

        Public Overrides Sub Refresh()
            If ShowCustomProperties Then SelectedObject = Item
            MyBase.Refresh()
        End Sub

        Public Shadows ReadOnly Property ToolStrip As ToolStrip
            Get
                Return Controls.OfType(Of ToolStrip)().First()
            End Get
        End Property

        ''' <summary>The labels of the grid's help pane: the first shows the title, the second the description.</summary>
        Private Function HelpLabel(ByVal iIndex As Integer) As Label
            Dim pane = Controls.Cast(Of Control)().First(Function(c) c.Controls.OfType(Of Label)().Count() >= 2)
            Return pane.Controls.OfType(Of Label)().OrderBy(Function(l) l.Top).ElementAt(iIndex)
        End Function
        Public ReadOnly Property DocCommentTitle As Label
            Get
                Return HelpLabel(0)
            End Get
        End Property
        Public ReadOnly Property DocCommentDescription As Label
            Get
                Return HelpLabel(1)
            End Get
        End Property
    End Class
End Namespace
