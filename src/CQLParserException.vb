''' <summary>
''' Thrown by CommandParser.Parse with the structure or syntax error's text.
''' </summary>
Public Class CQLParserException
    Inherits Exception

    Public Sub New(ByVal rstrMessage As String)
        MyBase.New(rstrMessage)
    End Sub
End Class
