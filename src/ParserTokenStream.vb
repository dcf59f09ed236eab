''' <summary>
''' Holds the tokens produced by the tokenizer and walks them with one forward cursor. The parser
''' peeks with GetCurrentToken, advances with ConsumeToken, and looks back one step with
''' GetPreviousToken. Every read past either end throws NoMoreTokensException, so callers test EOF
''' or TokensRemaining first. GetEOFPos gives the position just after the last token for
''' end-of-input messages.
''' </summary>
Public Class ParserTokenStream
    Inherits ArrayList

    ''' <summary>
    ''' Index of the next token ConsumeToken will return; it runs from 0 to Count and equals Count
    ''' exactly when EOF is true.
    ''' </summary>
    Private mintCurrentToken As Integer = 0
    Public InitialPos as TextPos = New TextPos

#Region " Constructors "

	Public Sub New()
		MyBase.New()
    End Sub

    Public Sub New(zInitialPos As TextPos)
        MyBase.new()
        InitialPos = zInitialPos
    End Sub

#End Region

#Region " Hide base object's list-modification routines "

    Private Shadows Sub Add(obj As Object)
    End Sub

    Private Shadows Sub AddRange(ByVal c As System.Collections.ICollection)
    End Sub

    Private Shadows Sub Insert(index As Integer, obj As Object)
    End Sub

    Private Shadows Sub InsertRange(index As Integer, c As System.Collections.ICollection)
    End Sub

#End Region

#Region "Exceptions"

    Public Class NoMoreTokensException
        Inherits System.Exception
    End Class

#End Region

    ''' <summary>
    ''' Appends at the end without moving the cursor, so a token added after reading began is still
    ''' reached in order.
    ''' </summary>
    Public Shadows Sub Add(rzToken As ParserToken)
        MyBase.Add(rzToken)
    End Sub

    Public Function GetCurrentToken() As ParserToken
        If EOF Then Throw New NoMoreTokensException
        Return CType(MyBase.Item(mintCurrentToken), ParserToken)
    End Function

    Public ReadOnly Property CurrentTokenIndex As Integer
        Get
            Return mintCurrentToken
        End Get
    End Property

    Public Function GetPreviousToken() As ParserToken
        If mintCurrentToken = 0 Then Throw New NoMoreTokensException
        Return CType(MyBase.Item(mintCurrentToken - 1), ParserToken)
    End Function

    Public Function ConsumeToken() As ParserToken
        If EOF Then Throw New NoMoreTokensException
        ' The cursor moves before the read, so the returned token is the one GetCurrentToken
        ' showed, and GetPreviousToken returns it afterwards.
        mintCurrentToken += 1
        Return CType(MyBase.Item(mintCurrentToken - 1), ParserToken)
    End Function

    Public Function GetEOFPos() As TextPos
        If Count = 0 Then
            Return New TextPos
        Else
            Dim zLastToken As ParserToken = CType(MyBase.Item(Count - 1), ParserToken)
            Dim zPos As New TextPos(zLastToken.Pos)
            zPos.Char += zLastToken.Value.Length
            Return zPos
        End If
    End Function

    Public ReadOnly Property EOF As Boolean
        Get
            Return Not (mintCurrentToken < MyBase.Count)
        End Get
    End Property

    Public ReadOnly Property TokensRemaining As Integer
        Get
            Return Count - mintCurrentToken
        End Get
    End Property

    Public Default Overloads ReadOnly Property Item(rintIndex As Integer) As ParserToken
        Get
            Return CType(MyBase.Item(rintIndex), ParserToken)
        End Get
    End Property

End Class
