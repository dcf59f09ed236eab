''' <summary>
''' Pairs a field reference, passed to CommandParameter, with the value text for that field.
''' </summary>
Public Class FieldParm
    Inherits CommandParameter

    Property Value As String

    Public Sub New(rFieldRef As String, rValue As String)
        MyBase.New(rFieldRef)

        Me.Value = rValue

    End Sub

End Class
