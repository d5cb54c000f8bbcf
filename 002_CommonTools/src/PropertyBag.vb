Imports System.ComponentModel

''' <summary>
''' One entry of a PropertyBag: the name, type, category and description the grid shows.
''' </summary>
Public Class PropertySpec
    Public Property Name As String
    Public Property TypeName As Type
    Public Property Category As String
    Public Property Description As String

    Public Sub New(ByVal name As String, ByVal type As Type, ByVal category As String, ByVal description As String)
        Me.Name = name
        Me.TypeName = type
        Me.Category = category
        Me.Description = description
    End Sub
End Class

''' <summary>
''' The property a grid reads or writes, and the value that goes with it.
''' </summary>
Public Class PropertySpecEventArgs
    Inherits EventArgs
    Public Property [Property] As PropertySpec
    Public Property Value As Object

    Public Sub New(ByVal spec As PropertySpec, ByVal value As Object)
        Me.Property = spec
        Me.Value = value
    End Sub
End Class

''' <summary>
''' An object whose properties are the specs in Properties: a PropertyGrid shows them, and reads
''' and writes their values through the GetValue and SetValue events.
''' </summary>
Public Class PropertyBag
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' GetProperties builds descriptors from this list on every call, so specs added or removed
    ''' here appear the next time the grid asks for properties.
    ''' </summary>
    Public ReadOnly Property Properties As New List(Of PropertySpec)

    ''' <summary>
    ''' Handlers answer by setting e.Value. With no handler attached, the grid reads Nothing.
    ''' </summary>
    Public Event GetValue As PropertySpecEventHandler
    Public Event SetValue As PropertySpecEventHandler

    ''' <summary>
    ''' These are Overridable, so a subclass can supply or store values without events. The nested
    ''' descriptor calls them, which is why they are Protected rather than Private.
    ''' </summary>
    Protected Overridable Sub OnGetValue(ByVal e As PropertySpecEventArgs)
        RaiseEvent GetValue(Me, e)
    End Sub

    Protected Overridable Sub OnSetValue(ByVal e As PropertySpecEventArgs)
        RaiseEvent SetValue(Me, e)
    End Sub

    ''' <summary>
    ''' Each spec becomes a descriptor that holds no value itself. Every read and write is forwarded
    ''' to the bag that created it, and from there to its events.
    ''' </summary>
    Private Class PropertySpecDescriptor
        Inherits PropertyDescriptor
        Private ReadOnly mBag As PropertyBag
        Private ReadOnly mSpec As PropertySpec

        Public Sub New(ByVal spec As PropertySpec, ByVal bag As PropertyBag, ByVal attributes As Attribute())
            MyBase.New(spec.Name, attributes)
            mSpec = spec
            mBag = bag
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return mBag.GetType()
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                ' Every property can be edited. What the grid shows after a change is whatever the
                ' GetValue handlers return next, so a SetValue handler that ignores the value
                ' makes the edit appear undone.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                ' The spec's Type decides which editor and converter the grid uses for the value.
                Return mSpec.TypeName
            End Get
        End Property

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Function GetValue(ByVal component As Object) As Object
            ' The args start with Value Nothing and are shared by all handlers, so the last
            ' handler to set Value decides the result.
            Dim e As New PropertySpecEventArgs(mSpec, Nothing)
            mBag.OnGetValue(e)
            Return e.Value
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            ' The component argument is ignored; the value always goes to the bag that built this
            ' descriptor.
            mBag.OnSetValue(New PropertySpecEventArgs(mSpec, value))
        End Sub

        ''' <summary>
        ''' Together with CanResetValue returning False, this means the grid shows no value as
        ''' changed from its default and offers no Reset.
        ''' </summary>
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' The attributes filter is not applied, so every spec is returned. Category and Description
    ''' attributes are added only when the text is not empty; for example, a spec with Category ""
    ''' goes into the grid's default group.
    ''' </summary>
    Public Function GetProperties(ByVal attributes As Attribute()) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim list As New List(Of PropertyDescriptor)
        For Each spec As PropertySpec In Properties
            Dim attrs As New List(Of Attribute)
            If spec.Category <> "" Then attrs.Add(New CategoryAttribute(spec.Category))
            If spec.Description <> "" Then attrs.Add(New DescriptionAttribute(spec.Description))
            list.Add(New PropertySpecDescriptor(spec, Me, attrs.ToArray()))
        Next
        Return New PropertyDescriptorCollection(list.ToArray())
    End Function

    Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetProperties(New Attribute() {})
    End Function

    Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        ' Passing True makes TypeDescriptor read the class's own metadata instead of calling back
        ' into this ICustomTypeDescriptor, which would recurse.
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        ' With no default property, the grid starts with no property selected.
        Return Nothing
    End Function

    Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Public Function GetEvents(ByVal attributes As Attribute()) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' The bag itself owns every descriptor, so the grid hands the bag back as the component on
        ' each read and write.
        Return Me
    End Function
End Class
