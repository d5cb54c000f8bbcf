' Shows an arbitrary object's readable properties and public fields in a PropertyGrid. Reflection
' builds a PropertyBag holding one spec per member. The grid is bound to that bag, not to the
' object. The bag's GetValue and SetValue events are routed back to the object by member name, so
' edits in the grid write straight into it. Assigning MyObject triggers the whole rebuild. The
' Save button only sets SaveToFile before closing, leaving the caller to act on it. Read errors
' are collected in warnings instead of being raised.
Imports System.ComponentModel
Imports System.Reflection


Public Class frmConfigVisualizer
    Private Const MAXITEMS As Integer = 60
    Private MyOwnClassBag As New PropertyBag      'class objet associé au property grid
    ''' <summary>
    ''' Always assigned together with mMyObject in the MyObject setter; both event handlers resolve
    ''' members against this reference.
    ''' </summary>
    Private PropGridObj As Object
    Private mMyObject As Object
    Private mSaveToFile As Boolean = False

    Public warnings As New System.Collections.Generic.List(Of String)

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Property MyObject() As Object
        Get
            Return mMyObject
        End Get
        Set(ByVal value As Object)
            ' Each assignment clears and rebuilds the bag and refreshes the grid. A Nothing value
            ' fails in initbag at GetType.
            mMyObject = value
            PropGridObj = mMyObject
            initbag(mMyObject)
            PropertyGrid1.Refresh()
        End Set
    End Property

    Public Property SaveToFile As Boolean
        Get
            Return mSaveToFile
        End Get
        Set(ByVal value As Boolean)
            mSaveToFile = value
        End Set
    End Property


    ''' <summary>
    ''' Looks the member up by the spec's name, trying a property first and then a field. Any
    ''' exception is stored in warnings, so one failing getter leaves that cell empty instead of
    ''' breaking the whole grid.
    ''' </summary>
    Private Sub MyOwnClassBag_GetValue(ByVal sender As Object, ByVal e As PropertySpecEventArgs)
        Try
            Dim t As Type = PropGridObj.GetType
            Dim pi As System.Reflection.PropertyInfo = t.GetProperty(e.Property.Name)
            If Not pi Is Nothing Then
                Dim obj As Object = pi.GetValue(PropGridObj, Nothing)
                e.Value = obj
            End If
            Dim fi As System.Reflection.FieldInfo = t.GetField(e.Property.Name)
            If Not fi Is Nothing Then
                Dim obj As Object = fi.GetValue(PropGridObj)
                e.Value = obj
            End If
        Catch ex As Exception
            warnings.Add("Property " + e.Property.Name + " in " + PropGridObj.GetType.FullName + " : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same name lookup as the getter but has no Try. A failing setter, or a value the
    ''' member cannot accept, raises back into the grid.
    ''' </summary>
    Private Sub MyOwnClassBag_SetValue(ByVal sender As Object, ByVal e As PropertySpecEventArgs)
        Dim t As Type = PropGridObj.GetType
        Dim pi As System.Reflection.PropertyInfo = t.GetProperty(e.Property.Name)
        If Not pi Is Nothing Then
            pi.SetValue(PropGridObj, e.Value, Nothing)
        End If
        Dim fi As System.Reflection.FieldInfo = t.GetField(e.Property.Name)
        If Not fi Is Nothing Then
            fi.SetValue(PropGridObj, e.Value)
        End If
    End Sub

    Private Sub initbag(ByRef mObject As Object)
        'Initails the custom class bag for the property grid
        MyOwnClassBag.Properties.Clear()
        ' Removing before adding keeps exactly one subscription per event, even though initbag
        ' runs on every MyObject assignment. Without it, each reassignment would make every read
        ' and write fire once more.
        RemoveHandler MyOwnClassBag.GetValue, AddressOf MyOwnClassBag_GetValue
        RemoveHandler MyOwnClassBag.SetValue, AddressOf MyOwnClassBag_SetValue
        AddHandler MyOwnClassBag.GetValue, AddressOf MyOwnClassBag_GetValue
        AddHandler MyOwnClassBag.SetValue, AddressOf MyOwnClassBag_SetValue

        Dim t As Type = mObject.GetType
        Dim piArray() As System.Reflection.PropertyInfo = t.GetProperties()

        For Each pi As Reflection.PropertyInfo In piArray
            ' Skips properties whose declaring module name contains "System", such as members
            ' inherited from framework base classes.
            If pi.Module.Name.Contains("System") Then
                Continue For
            End If
            If Not pi.CanRead Then
                Continue For
            End If
            Try
                ' A BraviNo.DataBase property is dropped by throwing into the empty Catch. That
                ' same Catch silently discards any other failure to add a spec.
                If pi.PropertyType.ToString = "BraviNo.DataBase" Then
                    Throw New Exception("")
                End If
                MyOwnClassBag.Properties.Add(New PropertySpec(pi.Name, pi.PropertyType, "", ""))
            Catch ex As Exception
            End Try
        Next

        Dim fiArray() As System.Reflection.FieldInfo = t.GetFields()
        For Each fi As Reflection.FieldInfo In fiArray
            If Not fi.IsPublic Then
                Continue For
            End If
            Try
                MyOwnClassBag.Properties.Add(New PropertySpec(fi.Name, fi.FieldType, "", ""))
            Catch ex As Exception
            End Try
        Next

        Me.PropertyGrid1.SelectedObject = MyOwnClassBag
    End Sub

    Private Sub btnDone_Click(sender As System.Object, e As System.EventArgs) Handles btnDone.Click
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        ' SaveToFile remains True after the form closes; nothing here writes a file.
        Me.SaveToFile = True
        Me.Close()
    End Sub
End Class
