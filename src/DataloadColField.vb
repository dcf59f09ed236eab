''' <summary>
''' A load column bound to a field, with an optional default row value that callers read through
''' GetDefaultValue.
''' </summary>
Public Class DataloadColField
    Inherits DataloadCol

    Public Property DefaultValue As DataloadRowValueField

    Sub New(ByVal rId As String, Optional ByVal rDefaultValue As DataloadRowValueField = Nothing)
        MyBase.New(rId)
        Me.DefaultValue = rDefaultValue
    End Sub

    ''' <summary>
    ''' Returns an empty string when no default was given, so callers need no null check.
    ''' </summary>
    Function GetDefaultValue() As String
        If Me.DefaultValue Is Nothing Then
            Return ""
        Else : Return Me.DefaultValue.Value
        End If
    End Function

    Public Overrides Function ToString() As String
        If Me.DefaultValue Is Nothing Then
            Return String.Format("id: {0}", Me.Id)
        Else
            Return String.Format("Id: {0}, Default: {1}", Me.Id, Me.DefaultValue.Value)
        End If
    End Function
End Class
