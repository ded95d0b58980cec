' Serves as a XAML markup extension that turns an enum type, or a Nullable of one, into an array
' of EnumerationMember items. Each item pairs an enum value with its DescriptionAttribute text, or
' with the value's name when that attribute is absent. The constructor validates the type once,
' and ProvideValue then reads values and descriptions from the underlying enum.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Markup

Public Class EnumerationExtension
    Inherits System.Windows.Markup.MarkupExtension
    Private _enumType As Type

    Public Sub New(ByVal enumType As Type)
        If enumType Is Nothing Then
            Throw New ArgumentNullException("enumType")
        End If
        Me.EnumType = enumType
    End Sub

    Public Property EnumType() As Type
        Get
            Return Me._enumType
        End Get
        Private Set(ByVal value As Type)
            ' On the first set _enumType is Nothing, so validation runs. Setting the same type
            ' again returns early.
            If Me._enumType = value Then
                Return
            End If

            ' For a Nullable of an enum this yields the enum. For a plain type GetUnderlyingType
            ' returns Nothing, so If falls back to value.
            Dim underlyingType As Type = If(Nullable.GetUnderlyingType(value), value)

            If Not underlyingType.IsEnum Then
                Throw New ArgumentException("Type must be an Enum.")
            End If

            Me._enumType = value
        End Set
    End Property

    ' The enum itself, also when EnumType is a Nullable of it.
    Private ReadOnly Property UnderlyingEnumType As Type
        Get
            Return If(Nullable.GetUnderlyingType(EnumType), EnumType)
        End Get
    End Property

    Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
        Dim enumValues As Array = [Enum].GetValues(UnderlyingEnumType)

        Return (From enumValue As Object In enumValues
                Select New EnumerationMember With {.Value = enumValue, .Description = GetDescription(enumValue)}).ToArray()
    End Function

    Private Function GetDescription(ByVal enumValue As Object) As String
        ' Looks up the field named by the value's ToString and takes its first
        ' DescriptionAttribute, ignoring inherited ones.
        Dim descriptionAttribute As DescriptionAttribute = TryCast(UnderlyingEnumType.GetField(enumValue.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False).FirstOrDefault(), DescriptionAttribute)
        Return If(descriptionAttribute IsNot Nothing, descriptionAttribute.Description, enumValue.ToString())
    End Function

    ''' <summary>
    ''' Value holds the boxed enum value and Description its display text.
    ''' </summary>
    Public Class EnumerationMember
        Public Property Description() As String
            Get
                Return m_Description
            End Get
            Set(ByVal value As String)
                m_Description = value
            End Set
        End Property
        Private m_Description As String

        Public Property Value() As Object
            Get
                Return m_Value
            End Get
            Set(ByVal value As Object)
                m_Value = value
            End Set
        End Property
        Private m_Value As Object
    End Class
End Class
