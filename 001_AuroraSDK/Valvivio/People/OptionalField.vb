''' <summary>
''' The definition of an optional (custom) field of people (a row of optional_field): a common
''' field when it has no site, else a field of its site. ValueType is the type its values take.
''' </summary>
Public Class OptionalField
    Inherits UniqueBase

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "optional_field"
        End Get
    End Property

    Private Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>The fields that match a condition on optional_field, by name.</summary>
    Friend Shared Function LoadFields(condition As String, ParamArray args() As Object) As List(Of OptionalField)
        Return (From r As DataRow In Db.Table("SELECT * FROM optional_field WHERE " & condition & " ORDER BY name", args).Rows Select New OptionalField(r)).ToList()
    End Function

    Public ReadOnly Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
    End Property

    Public ReadOnly Property ValueType As Type
        Get
            Return If(Type.GetType(GetValue(Of String)("value_type"), False), GetType(String))
        End Get
    End Property

    ''' <summary>The field's site, or Nothing for a common field.</summary>
    Friend ReadOnly Property SiteID As Guid?
        Get
            Return GetValue(Of Guid?)("site_id")
        End Get
    End Property

    ''' <summary>Nothing when value suits the field's type, else the message that tells why not.</summary>
    Friend Function CheckValue(value As String) As String
        If String.IsNullOrEmpty(value) OrElse ValueType Is GetType(String) Then Return Nothing
        Try
            Convert.ChangeType(value, ValueType, Globalization.CultureInfo.InvariantCulture)
            Return Nothing
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            Return String.Format("The value of {0} must be a {1}.", Name, ValueType.Name)
        End Try
    End Function

    ''' <summary>A stored value as the field's type.</summary>
    Friend Function ToTypedValue(value As String) As Object
        If value Is Nothing OrElse CheckValue(value) IsNot Nothing Then Return value
        Return Convert.ChangeType(value, ValueType, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
