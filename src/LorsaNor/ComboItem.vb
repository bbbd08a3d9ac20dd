' Pairs a display name with a string value, set at construction or through the two properties.
Namespace LorsaNor
Public Class ComboItem

    Public Sub New()

    End Sub
    Public Sub New(ByRef sName As String, ByRef sValue As String)
        Me.Name = sName
        Me.Value = sValue
    End Sub
    Public Property Name() As String
    Public Property Value() As String

End Class
End Namespace
