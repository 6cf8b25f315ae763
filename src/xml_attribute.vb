' Holds one named attribute and normalizes each assigned value into a stored form, mostly text;
' Value reads it back through GetValue, while GetStrValue returns the stored form unchanged.
Imports System.Runtime.CompilerServices
<Serializable()> Public Class xml_attribute
    Public Sub New(ByVal name As String, Optional ByVal value As Object = Nothing)
        Me.Name = name : Me.Value = value
    End Sub
    Public Function Clone() As xml_attribute
        ' Shallow copy: an object value is shared with the clone.
        Return MemberwiseClone()
    End Function
    Public Name As String : Private mValue As Object
    Public Property Value() As Object
        Get
            Return GetValue(mValue)
        End Get
        Set(ByVal value As Object)
            ' Strings are trimmed and Booleans become lowercase text; infinities and NaN become
            ' 0.0; whole floats become text, e.g. 3 becomes 3.0; other floats are stored as a
            ' Double through Val; integers become text; anything else is kept as it is.
            If TypeOf value Is String Then
                mValue = value.trim
            ElseIf TypeOf value Is Boolean Then
                mValue = value.ToString.ToLower
            ElseIf TypeOf value Is Single Or TypeOf value Is Double Then
                If value.ToString = "Infinity" Or value.ToString = "∞" Or value.ToString = "NaN" Then mValue = "0.0" : Return
                If CLng(value) = value Then
                    mValue = Format(CLng(value), "0.0") : Return
                Else
                    mValue = Val(value)
                End If
            ElseIf TypeOf value Is Integer Or TypeOf value Is Long Then
                mValue = value.ToString
            Else
                mValue = value
            End If
        End Set
    End Property
    Public ReadOnly Property GetStrValue As Object
        Get
            Return mValue
        End Get
    End Property
    Public Sub Dispose()
        mValue = Nothing
    End Sub
End Class
