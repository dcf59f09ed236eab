' Turns CQL text into a ParserTokenStream in one left-to-right pass. The constructor stores the
' text with one extra trailing space, so lookahead reads one character past the last real one stay
' inside the array. GetTokens then calls GetNextToken until it returns Nothing, checking
' parenthesis balance and dropping comments. GetNextToken advances the array index mintCurrentPos
' and the 1-based line and character position mzPos together. Neither cursor is ever reset, so a
' second GetTokens call on the same instance returns an empty stream.
Imports System.Text
Imports ZalvaRen.Cimera.Common

Public Class CQLTokenizer

    Public Class TokenizerException
        Inherits System.Exception

        Public Sub New(rzPos As TextPos, rstrMessage As String)
            MyBase.new(rstrMessage & ". Position: " & rzPos.ToString)
        End Sub
    End Class

    Dim mstrCQL As String = ""
	Dim mintCurrentPos As Integer = 0
    Dim mchrCQL As Char()
    ''' <summary>
    ''' Index of the last real character, or -1 for empty text; the sentinel space sits at
    ''' mintLastChar + 1.
    ''' </summary>
    Dim mintLastChar As Integer = 0
    Dim mzPos As New TextPos

	Public Sub New(rstrCQL As String)
        MyBase.New()
        ' Taken before the space is appended, so it excludes the sentinel; a Nothing argument
        ' fails here on Length.
        mintLastChar = rstrCQL.Length - 1

        mstrCQL = rstrCQL & " "
        mchrCQL = mstrCQL.toCharArray
    End Sub

    Public Function GetTokens() As ParserTokenStream

        Dim zTokenStream As New ParserTokenStream
        Dim intParenthesesLevel As Integer = 0

        Dim zToken As ParserToken = GetNextToken()

        Do Until zToken Is Nothing
            ' The balance is checked after every token, so a ')' before its '(' fails at once even
            ' when the totals would match, as in "a ) (". The error reports mzPos, the position
            ' just after the offending token.
            If TypeOf zToken Is ParserToken_OpenParenthesis Then intParenthesesLevel += 1
            If TypeOf zToken Is ParserToken_CloseParenthesis Then intParenthesesLevel -= 1
            If intParenthesesLevel < 0 Then Throw New TokenizerException(mzPos, "Mismatched parentheses")

            If Not TypeOf zToken Is parserToken_Comment Then
                zTokenStream.Add(zToken)
            End If
            zToken = GetNextToken()
        Loop

        ' Catches an unclosed '(' at the end, e.g. "(a = 1" finishes with a balance of 1.
        If intParenthesesLevel <> 0 Then Throw New TokenizerException(mzPos, "Mismatched parentheses")

		Return zTokenStream

	End Function


    ''' <summary>
    ''' Skips spaces and CR LF pairs, then reads one token from the next character and returns it
    ''' with a copy of its start position. Only a space or a CR LF pair counts as whitespace, so a
    ''' tab or a lone line feed reaches Case Else and raises Invalid character.
    ''' </summary>
    Private Function GetNextToken() As ParserToken

        ' Identify tokens

        ' Whitespace
        Do While mchrCQL(mintCurrentPos) = " " OrElse mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf
            ' The sentinel space always enters this loop, so passing mintLastChar here is how the
            ' end of input is found; empty text returns Nothing on the first call.
            If mintCurrentPos > mintLastChar Then
                Return Nothing
            End If
            If mchrCQL(mintCurrentPos) = " " Then
                mintCurrentPos += 1
                mzPos.Char += 1
            Else
                mintCurrentPos += 2
                mzPos.NewLine()
            End If
        Loop
        ' Snapshot of the start, so advancing mzPos while the token is read leaves the token's Pos
        ' unchanged.
        Dim zTokenPos As New TextPos(mzPos)

        Select Case mchrCQL(mintCurrentPos)

            ' Tokens
            Case "~"c           ' Used to indicate the current element
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_Tilde(zTokenPos)

            Case "+"c           ' Used to add one value to another
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_Plus(zTokenPos)

            Case "-"c           ' Used to subtract one value from another
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_Minus(zTokenPos)

            Case ","c
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_Comma(zTokenPos)

            Case "("c
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_OpenParenthesis(zTokenPos)

            Case ")"c
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_CloseParenthesis(zTokenPos)

            Case "="c
                mintCurrentPos += 1 : mzPos.Char += 1
                Return New ParserToken_EQ(zTokenPos)

            Case ">"c

                ' One-character lookahead. At the last real character it reads the sentinel space,
                ' so a final ">" still gives GT.
                If mchrCQL(mintCurrentPos + 1) = "=" Then
                    mintCurrentPos += 2 : mzPos.Char += 2
                    Return New ParserToken_GE(zTokenPos)
                Else
                    mintCurrentPos += 1 : mzPos.Char += 1
                    Return New ParserToken_GT(zTokenPos)
                End If

            Case "<"c

                ' Checks "<=" then "<>"; e.g. "a<>1" yields String, NE, String.
                If mchrCQL(mintCurrentPos + 1) = "=" Then
                    mintCurrentPos += 2 : mzPos.Char += 2
                    Return New ParserToken_LE(zTokenPos)
                ElseIf mchrCQL(mintCurrentPos + 1) = ">" Then
                    mintCurrentPos += 2 : mzPos.Char += 2
                    Return New ParserToken_NE(zTokenPos)
                Else
                    mintCurrentPos += 1 : mzPos.Char += 1
                    Return New ParserToken_LT(zTokenPos)
                End If

            Case "["c
                ' Quoted String
                mintCurrentPos += 1 : mzPos.Char += 1
                Dim zQuotedText As New StringBuilder
                ' Stops at ']' or once the index passes the last real character onto the sentinel;
                ' nothing escapes a ']' inside brackets. The text is trimmed on return, so "[ New
                ' York ]" yields "New York".
                Do While mchrCQL(mintCurrentPos) <> "]"c AndAlso mintCurrentPos <= mintLastChar
                    If mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf Then
                        Throw New TokenizerException(mzPos, "Unexpected line break found")
                    Else
                        zQuotedText.Append(mchrCQL(mintCurrentPos))
                        mintCurrentPos += 1 : mzPos.Char += 1
                    End If

                Loop

                If mchrCQL(mintCurrentPos) = "]"c Then
                    mintCurrentPos += 1 : mzPos.Char += 1
                    Return New ParserToken_String(zTokenPos, zQuotedText.ToString.Trim)
                Else
                    Throw New TokenizerException(mzPos, "No closing ']' found")
                End If

                'Comment
            Case "/"c
                If mchrCQL(mintCurrentPos + 1) = "*" Then
                    mintCurrentPos += 2 : mzPos.Char += 2
                    ' Comment
                    Dim zComment As New StringBuilder
                    Do While mintCurrentPos < mintLastChar AndAlso mstrCQL.Substring(mintCurrentPos, 2) <> "*/"
                        If mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf Then
                            zComment.Append(vbCrLf)
                            mintCurrentPos += 2
                            mzPos.NewLine()
                        Else
                            zComment.Append(mchrCQL(mintCurrentPos))
                            mintCurrentPos += 1 : mzPos.Char += 1
                        End If
                    Loop
                    If mintCurrentPos >= mintLastChar Then Throw New TokenizerException(zTokenPos, "Comment not terminated with */")
                    mintCurrentPos += 2 : mzPos.Char += 2
                    Return New parserToken_Comment(zTokenPos, zComment.ToString)
                Else
                    Throw New TokenizerException(mzPos, "Invalid character '" & mchrCQL(mintCurrentPos) & "' found")
                End If

            Case "'"c
                mintCurrentPos += 1 : mzPos.Char += 1
                Dim zQuotedText As New StringBuilder
                ' A doubled quote stands for one quote and does not end the string: the inner If
                ' skips the first quote of the pair and appends the second, so 'it''s' yields
                ' it's. A quote followed by anything else ends the loop and is consumed as the
                ' closing quote. Reaching the sentinel without one throws.
                Do While (mchrCQL(mintCurrentPos) <> "'"c OrElse mchrCQL(mintCurrentPos + 1) = "'"c) AndAlso mintCurrentPos <= mintLastChar
                    If mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf Then
                        Throw New TokenizerException(mzPos, "Unexpected line break found")
                    Else
                        If mchrCQL(mintCurrentPos) = "'"c AndAlso mchrCQL(mintCurrentPos + 1) = "'"c Then
                            mintCurrentPos += 1 : mzPos.Char += 1
                        End If
                        zQuotedText.Append(mchrCQL(mintCurrentPos))
                        mintCurrentPos += 1 : mzPos.Char += 1
                    End If
                Loop

                If mchrCQL(mintCurrentPos) = "'"c Then
                    mintCurrentPos += 1 : mzPos.Char += 1
                    Return New ParserToken_String(zTokenPos, zQuotedText.ToString)
                Else
                    Throw New TokenizerException(mzPos, "No closing quote found")
                End If

            Case Else

                ' Words start with a letter or digit and may continue with letters, digits and . :
                ' $ @ _ -, so "Name.First", "a-b" and 3.5 are each read as one word.
                If Char.IsLetterOrDigit(mchrCQL(mintCurrentPos)) OrElse mchrCQL(mintCurrentPos) = "-"c Then

                    ' A word or number.  This may be a single-word string without quotes
                    ' Alternatively it may be a keyword or a function

                    Dim zWord As New StringBuilder
                    Do While Char.IsLetterOrDigit(mchrCQL(mintCurrentPos)) _
                    OrElse mchrCQL(mintCurrentPos) = "."c OrElse mchrCQL(mintCurrentPos) = ":"c OrElse mchrCQL(mintCurrentPos) = "$"c _
                    OrElse mchrCQL(mintCurrentPos) = "@"c OrElse mchrCQL(mintCurrentPos) = "_"c OrElse mchrCQL(mintCurrentPos) = "-"c
                        zWord.Append(mchrCQL(mintCurrentPos))
                        mintCurrentPos += 1 : mzPos.Char += 1
                    Loop

                    Dim strWord As String = zWord.ToString
                    ' Keywords match in any letter case, so "Where" gives parserToken_WHERE. "NOT
                    ' IN" gives NOT then IN, while "NOTIN" is the single NOTIN token. Any other
                    ' word becomes a ParserToken_String with its text as typed.
                    Select Case strWord.ToUpper
                        Case "ADD" : Return New parserToken_ADD(zTokenPos)
                        Case "ADDVERSION" : Return New parserToken_ADDVERSION(zTokenPos)
                        Case "UPDATE" : Return New parserToken_UPDATE(zTokenPos)
                        Case "DELETE" : Return New parserToken_DELETE(zTokenPos)

                        Case "FIND" : Return New parserToken_FIND(zTokenPos)
                        Case "SYNC" : Return New parserToken_SYNC(zTokenPos)
                        Case "WHERE" : Return New parserToken_WHERE(zTokenPos)
                        Case "ITEM" : Return New parserToken_ITEM(zTokenPos)
                        Case "VERSION" : Return New parserToken_VERSION(zTokenPos)

                        Case "AND" : Return New parserToken_AND(zTokenPos)
                        Case "OR" : Return New parserToken_OR(zTokenPos)
                        Case "NOT" : Return New parsertoken_NOT(zTokenPos)
                        Case "IN" : Return New parserToken_IN(zTokenPos)
                        Case "NOTIN" : Return New parserToken_NOTIN(zTokenPos)
                        Case "LIKE" : Return New parserToken_LIKE(zTokenPos)
                        Case "INLIKE" : Return New parserToken_INLIKE(zTokenPos)
                        Case "ISNULL" : Return New ParserToken_ISNULL(zTokenPos)
                        Case "ISNOTNULL" : Return New ParserToken_ISNOTNULL(zTokenPos)
                        Case Else : Return New ParserToken_String(zTokenPos, strWord)
                    End Select

                Else
                    Throw New TokenizerException(mzPos, "Invalid character '" & mchrCQL(mintCurrentPos) & "' found")
                End If

        End Select

    End Function

End Class

Public Class TextPos

    ''' <summary>
    ''' Both start at 1; NewLine moves to the next line and resets Char to 1.
    ''' </summary>
    Public Line As Integer = 1
    Public [Char] As Integer = 1

    Public Sub New()
        MyBase.new
    End Sub

    ''' <summary>
    ''' Copy constructor, used by the tokenizer so that a token's position is never the same object
    ''' as its running position.
    ''' </summary>
    Public Sub New(rzPos As TextPos)
        MyBase.new
        Me.Line = rzPos.Line
        Me.Char = rzPos.Char
    End Sub

    Public Sub New(rintLine As Integer, rintChar As Integer)
        MyBase.new
        Me.Line = rintLine
        Me.Char = rintChar
    End Sub

    Public Sub NewLine()
        Me.Line += 1 : Me.Char = 1
    End Sub

    Public Overrides Function ToString() As String
        Return "Line " & Me.Line & ",Character " & Me.[Char]
    End Function

End Class
