' Defines the token classes the tokenizer emits: each token keeps its start position and its text,
' and the parser tells kinds apart by type rather than by text. Keywords, punctuation and strings
' derive directly from ParserToken. Comparison operators are grouped under three abstract bases
' and map to QueryOperator through ToQueryOperator. Logical operators, together with the open
' parenthesis, carry a Precedence. A new comparison operator class also needs a case in
' ToQueryOperator, or that method throws.
Imports ZalvaRen.Cimera

''' ----------------------------------------------------------------------------
''' <summary>
''' Represents a range of text in the original text
''' </summary>
''' ----------------------------------------------------------------------------
Public MustInherit Class ParserToken
    
    ''' <summary>
    ''' Line and character of the token's first character, such as the '[' or quote that opens a
    ''' string. The tokenizer passes in a fresh copy, so its later movement does not alter this
    ''' value.
    ''' </summary>
    Public Pos As TextPos
    ''' <summary>
    ''' For keyword and operator tokens this is the fixed uppercase spelling set by the subclass,
    ''' not the text as typed, so "where" yields "WHERE". For strings and comments it is the
    ''' extracted content.
    ''' </summary>
    Public Value As String

    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New
        Me.Pos = rzPos
        Me.Value = rstrValue
    End Sub

End Class

Public Class parserToken_Comment
    Inherits ParserToken
    
    Public Sub New(rzPos As TextPos, rstrComment As String)
        MyBase.New(rzPos, rstrComment)
    End Sub

End Class

''' <summary>
''' Each keyword class below only fixes its Value; the tokenizer picks one when a whole word matches
''' the keyword in any letter case.
''' </summary>
Public Class parserToken_FIND
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "FIND")
    End Sub

End Class

Public Class parserToken_SYNC
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "SYNC")
    End Sub

End Class

Public Class parserToken_ITEM
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ITEM")
    End Sub

End Class

Public Class parserToken_VERSION
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "VERSION")
    End Sub

End Class

Public Class parserToken_WHERE
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "WHERE")
    End Sub

End Class


Public Class parserToken_ADD
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ADD")
    End Sub

End Class

Public Class parserToken_UPDATE
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "UPDATE")
    End Sub

End Class

Public Class parserToken_DELETE
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "DELETE")
    End Sub

End Class
Public Class parserToken_ADDVERSION
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ADDVERSION")
    End Sub

End Class


Public Class ParserToken_CloseParenthesis
    Inherits ParserToken
    
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ")")
    End Sub

End Class

Public Class ParserToken_Comma
    Inherits ParserToken
    
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ",")
    End Sub

End Class

Public Class ParserToken_Plus
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "+")
    End Sub

End Class

''' <summary>
''' The tokenizer reads a leading '-' as this token on its own, so "-5" becomes Minus followed by
''' the word "5", while a '-' inside a word, as in "a-b", stays part of that word.
''' </summary>
Public Class ParserToken_Minus
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "-")
    End Sub

End Class

Public Class ParserToken_Tilde
    Inherits ParserToken

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "~")
    End Sub

End Class

''' <summary>
''' Base for comparison operators. Its three abstract subclasses split them into IN, NOTIN and
''' INLIKE; the six symbol comparisons plus LIKE; and ISNULL and ISNOTNULL.
''' </summary>
Public MustInherit Class ParserToken_Operator
    Inherits ParserToken

    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub

    ''' <summary>
    ''' Maps the concrete subclass to its QueryOperator through TypeOf checks in Select Case True,
    ''' where the first true case wins. Every operator subclass in this file has a case; any other
    ''' subclass falls to Case Else and throws InvalidObjectStateException naming its type.
    ''' </summary>
    Public Function ToQueryOperator() As Common.QueryCondition.QueryOperator
        Select Case True
            Case TypeOf Me Is ParserToken_EQ : Return Common.QueryCondition.QueryOperator.EQ
            Case TypeOf Me Is ParserToken_GE : Return Common.QueryCondition.QueryOperator.GE
            Case TypeOf Me Is ParserToken_GT : Return Common.QueryCondition.QueryOperator.GT
            Case TypeOf Me Is ParserToken_LE : Return Common.QueryCondition.QueryOperator.LE
            Case TypeOf Me Is ParserToken_LT : Return Common.QueryCondition.QueryOperator.LT
            Case TypeOf Me Is ParserToken_NE : Return Common.QueryCondition.QueryOperator.NE
            Case TypeOf Me Is parserToken_IN : Return Common.QueryCondition.QueryOperator.IN
            Case TypeOf Me Is parserToken_NOTIN : Return Common.QueryCondition.QueryOperator.NOTIN
            Case TypeOf Me Is ParserToken_ISNULL : Return Common.QueryCondition.QueryOperator.ISNULL
            Case TypeOf Me Is ParserToken_ISNOTNULL : Return Common.QueryCondition.QueryOperator.ISNOTNULL
            Case TypeOf Me Is parserToken_LIKE : Return Common.QueryCondition.QueryOperator.LIKE
            Case TypeOf Me Is parserToken_INLIKE : Return Common.QueryCondition.QueryOperator.INLIKE

            Case Else : Throw New Common.InvalidObjectStateException("TypeOf Me", Me.GetType.Name)
        End Select
    End Function

End Class

Public MustInherit Class ParserToken_Operator_MultipleValues
    Inherits ParserToken_Operator

    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub

End Class

Public Class parserToken_IN
    Inherits ParserToken_Operator_MultipleValues

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "IN")
    End Sub

End Class

Public Class parserToken_NOTIN
    Inherits ParserToken_Operator_MultipleValues

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "NOTIN")
    End Sub

End Class


Public Class parserToken_INLIKE
    Inherits ParserToken_Operator_MultipleValues

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "INLIKE")
    End Sub

End Class

Public MustInherit Class ParserToken_Operator_SingleValue
    Inherits ParserToken_Operator

    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub

End Class


Public Class ParserToken_EQ
    Inherits ParserToken_Operator_SingleValue
    
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "=")
    End Sub

End Class

Public Class ParserToken_LT
    Inherits ParserToken_Operator_SingleValue

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "<")
    End Sub

End Class

Public Class ParserToken_GT
    Inherits ParserToken_Operator_SingleValue
    
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ">")
    End Sub

End Class

Public Class ParserToken_LE
    Inherits ParserToken_Operator_SingleValue

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "<=")
    End Sub

End Class

Public Class ParserToken_GE
    Inherits ParserToken_Operator_SingleValue

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ">=")
    End Sub

End Class

Public Class ParserToken_NE
    Inherits ParserToken_Operator_SingleValue

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "<>")
    End Sub

End Class

Public Class parserToken_LIKE
    Inherits ParserToken_Operator_SingleValue

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "LIKE")
    End Sub

End Class

Public MustInherit Class ParserToken_Operator_NoValues
    Inherits ParserToken_Operator

    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub

End Class

Public Class ParserToken_ISNULL
    Inherits ParserToken_Operator_NoValues

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ISNULL")
    End Sub

End Class

Public Class ParserToken_ISNOTNULL
    Inherits ParserToken_Operator_NoValues

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ISNOTNULL")
    End Sub

End Class

''' <summary>
''' Base for AND, OR, NOT and the open parenthesis. Precedence ranks them NOT 3, AND 2, OR 1 and '('
''' -1.
''' </summary>
Public MustInherit Class parserToken_LogicalOperator
    Inherits ParserToken

    Public MustOverride ReadOnly Property Precedence As Integer

    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub

End Class

Public Class ParserToken_OpenParenthesis
    Inherits parserToken_LogicalOperator

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "(")
    End Sub

    ''' <summary>
    ''' At -1 it is below every other Precedence here, so in any precedence comparison an open
    ''' parenthesis ranks under every logical operator.
    ''' </summary>
    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return -1
        End Get
    End Property

End Class

Public Class parserToken_AND
    Inherits parserToken_LogicalOperator

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "AND")
    End Sub

    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return 2
        End Get
    End Property


End Class

Public Class parserToken_OR
    Inherits parserToken_LogicalOperator

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "OR")
    End Sub

    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return 1
        End Get
    End Property

End Class

Public Class parsertoken_NOT
    Inherits parserToken_LogicalOperator

    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "NOT")
    End Sub

    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return 3
        End Get
    End Property

End Class

''' <summary>
''' Used both for quoted text, from [..] or '..', and for any bare word that matches no keyword,
''' such as Name.First.
''' </summary>
Public Class ParserToken_String
    Inherits ParserToken

    Public Sub New(rzPos As TextPos, rstrText As String)
        MyBase.New(rzPos, rstrText)
    End Sub

End Class
