' Stand-in for the configuration database's client library (ZalvaRen.Cimera.Common): stored objects, their
' fields and links, stored value forms, error codes and small lists. Only the members the console calls.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ZalvaRen.Cimera.Common

    ''' <summary>
    ''' An item ("CI:n") or a version of one ("CIV:n"), with its fields and link sets.
    ''' </summary>
    Public Class CIObject
        Public Enum CIObjectType
            Unknown
            CIObject
            ValidityGroup
            Version
            LiveObject
            LinkableItem
        End Enum

        ''' <summary>
        ''' Given by the server when the object is stored.
        ''' </summary>
        Public Property ObjectID As String = ""
        ''' <summary>
        ''' For a version, the item it belongs to; set by the server.
        ''' </summary>
        Public Property ItemID As String = ""
        Public ReadOnly Property Fields As New FieldDataCollection
        Public ReadOnly Property LinkSets As New LinkSetCollection

        Public Shared Function GetCIObjType(rId As String) As CIObjectType
            If IsCI(rId) Then Return CIObjectType.CIObject
            If IsVersion(rId) Then Return CIObjectType.ValidityGroup
            Return CIObjectType.Unknown
        End Function

        Public Shared Function IsCI(rId As String) As Boolean
            Return Regex.IsMatch(rId, "^CI:\d+$", RegexOptions.IgnoreCase)
        End Function

        Public Shared Function IsVersion(rId As String) As Boolean
            Return Regex.IsMatch(rId, "^CIV:\d+$", RegexOptions.IgnoreCase)
        End Function
    End Class

    Public Class FieldData : Inherits NamedObject
        Public Property Value As String

        Public Sub New(rId As String, rName As String, rAccess As ge_AccessLevel, rValue As String)
            ObjectID = rId
            Name = rName
            Value = rValue
        End Sub
    End Class

    Public Class FieldDataCollection : Inherits CimeraCollection(Of FieldData) : End Class

    Public Class ValidLinkKey
        Private ReadOnly mKey As String

        Public Sub New(rKey As String)
            mKey = rKey
        End Sub

        Public Overrides Function ToString() As String
            Return mKey
        End Function
    End Class

    ''' <summary>
    ''' An object's links of one valid link key; the key is its id.
    ''' </summary>
    Public Class LinkSet : Inherits NamedObject
        Public ReadOnly Property ValidLinkKey As ValidLinkKey
        Public ReadOnly Property CILinks As New CILinks

        Public Sub New(rKey As ValidLinkKey, rAccess As ge_AccessLevel, rbFlag As Boolean)
            ValidLinkKey = rKey
            ObjectID = rKey.ToString
        End Sub
    End Class

    Public Class LinkSetCollection : Inherits CimeraCollection(Of LinkSet) : End Class

    Public Class CILink
        Public ReadOnly Property TargetObjectID As String
        Public ReadOnly Property Fields As New FieldDataCollection

        Public Sub New(rId As String, rDetail As ge_CILinkDetail, rKey As ValidLinkKey, rSourceId As String, rTargetId As String, rText1 As String, rText2 As String)
            TargetObjectID = rTargetId
        End Sub
    End Class

    Public Class CILinkData
        Public ReadOnly Property ObjectID As String
        Public ReadOnly Property CILink As CILink

        Public Sub New(rId As String, rLink As CILink)
            ObjectID = rId
            CILink = rLink
        End Sub
    End Class

    ''' <summary>
    ''' A link set's links, each given an id when added. A copy is enumerated, so a link may be deleted inside
    ''' the loop.
    ''' </summary>
    Public Class CILinks
        Implements IEnumerable(Of CILinkData)

        Private Shared mLastId As Integer
        Private ReadOnly mLinks As New List(Of CILinkData)

        Public Sub Add(rLink As CILink)
            mLastId += 1
            mLinks.Add(New CILinkData("CIL:" & mLastId, rLink))
        End Sub

        Public Sub Delete(rId As String)
            mLinks.RemoveAll(Function(l) l.ObjectID = rId)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of CILinkData) Implements IEnumerable(Of CILinkData).GetEnumerator
            Return mLinks.ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ObjectSpec
        Public Property ObjectID As String
        Public Property ObjType As CIObject.CIObjectType
        Public Property CIType As String
    End Class

    ''' <summary>
    ''' A query's results, read from 1.
    ''' </summary>
    Public Class LiveObjects : Inherits List(Of ObjectSpec)
        Public Function GetLiveObject(rIndex As Integer) As ObjectSpec
            Return Me(rIndex - 1)
        End Function
    End Class

    ''' <summary>
    ''' A condition or a block of them, met or not by one object. rValueOf gives a field's value by its name
    ''' without "FLD:".
    ''' </summary>
    Public MustInherit Class QueryBlock
        Public MustOverride Function Matches(rValueOf As Func(Of String, String)) As Boolean
    End Class

    Public Class QueryCondition : Inherits QueryBlock
        Public Enum QueryOperator
            Equals
            IsAValueNoOverride
            EQ
            GE
            GT
            LE
            LT
            NE
            [IN]
            NOTIN
            ISNULL
            ISNOTNULL
            [LIKE]
            INLIKE
            InList = IsAValueNoOverride
        End Enum

        Private ReadOnly mField As String
        Private ReadOnly mOperator As QueryOperator
        Private ReadOnly mValue As Object

        ''' <summary>
        ''' "FLD:O$CITYPE" and "O$CITYPE" name the same field. The value is a String, or a KeyList for the list
        ''' operator.
        ''' </summary>
        Public Sub New(rField As String, rOperator As QueryOperator, rValue As Object)
            mField = If(rField.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase), rField.Substring(4), rField)
            mOperator = rOperator
            mValue = rValue
        End Sub

        ''' <summary>
        ''' Only the operators the console builds are evaluated; both compare without case.
        ''' </summary>
        Public Overrides Function Matches(rValueOf As Func(Of String, String)) As Boolean
            Select Case mOperator
                Case QueryOperator.Equals : Return rValueOf(mField).Equals(CStr(mValue), StringComparison.OrdinalIgnoreCase)
                Case QueryOperator.IsAValueNoOverride : Return DirectCast(mValue, KeyList).Contains(rValueOf(mField))
                Case Else : Throw New NotSupportedException("Query operator " & mOperator.ToString)
            End Select
        End Function
    End Class

    Public MustInherit Class QueryLogicBlock : Inherits QueryBlock
        Public ReadOnly Property QueryBlocks As New List(Of QueryBlock)

        Protected Sub New(rBlocks As QueryBlock())
            QueryBlocks.AddRange(rBlocks)
        End Sub
    End Class

    Public Class QueryAND : Inherits QueryLogicBlock
        Public Sub New(ParamArray rBlocks As QueryBlock())
            MyBase.New(rBlocks)
        End Sub

        Public Overrides Function Matches(rValueOf As Func(Of String, String)) As Boolean
            Return QueryBlocks.All(Function(b) b.Matches(rValueOf))
        End Function
    End Class

    Public Class QueryOR : Inherits QueryLogicBlock
        Public Sub New(ParamArray rBlocks As QueryBlock())
            MyBase.New(rBlocks)
        End Sub

        Public Overrides Function Matches(rValueOf As Func(Of String, String)) As Boolean
            Return QueryBlocks.Any(Function(b) b.Matches(rValueOf))
        End Function
    End Class

    ''' <summary>
    ''' The server searches all its objects, items and versions, with the block; the kind and detail
    ''' arguments only shape what a real server sends back.
    ''' </summary>
    Public Class CIQuery
        Public ReadOnly Property Block As QueryLogicBlock

        Public Sub New(rObjType As CIObject.CIObjectType, rDetail1 As ge_CIDetail, rDetail2 As ge_CIDetail, rDetail3 As ge_CIDetail, rBlock As QueryLogicBlock, rbFlag1 As Boolean, rbFlag2 As Boolean, Optional rContext As Object = Nothing, Optional rbFlag3 As Boolean = False)
            Block = rBlock
        End Sub
    End Class

    ''' <summary>
    ''' Keys compared without case.
    ''' </summary>
    Public Class KeyList : Inherits List(Of String)
        Public Overloads Function Exists(rKey As String) As Boolean
            Return Me.Any(Function(k) k.Equals(rKey, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shadows Function Contains(rKey As String) As Boolean
            Return Exists(rKey)
        End Function
    End Class

    Public Class StringCollection
        Private ReadOnly mValues As New Dictionary(Of String, String)

        Public Sub Add(rValue As String, rKey As String)
            mValues.Add(rKey, rValue)
        End Sub

        Public Function Exists(rKey As String) As Boolean
            Return mValues.ContainsKey(rKey)
        End Function

        Default Public ReadOnly Property Item(rKey As String) As String
            Get
                Return mValues(rKey)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Carries the server's text for a failing call.
    ''' </summary>
    Public Class ErrorInfo
        Public Property Text As String = ""

        Public Overrides Function ToString() As String
            Return Text
        End Function

        Public Overloads Function ToString(rbFlag1 As Boolean, rbFlag2 As Boolean) As String
            Return Text
        End Function
    End Class

    Public Enum ge_ErrorCodes
        None = 0
        Warning = 4
        [Error] = 8
    End Enum

    Public Class CIError
        Public Const [Error] As Integer = ge_ErrorCodes.Error
    End Class

    Public Enum OSERVER_RESPONSE
        ''' <summary>
        ''' A query that found nothing.
        ''' </summary>
        OS_NoMatch = 1
    End Enum

    Public Enum ge_CIDetail
        None
        Header
        ObjectID
        Latest
        SelectedContext
    End Enum

    Public Enum ge_BasicObjectType
        Item
        LinkType
    End Enum

    Public Enum ge_AccessLevel
        Can_View
        FullAccess
    End Enum

    Public Enum ge_CILinkDetail
        SourceAndTarget
    End Enum

    Public Class InvalidObjectStateException : Inherits Exception
        Public Sub New(rWhat As String, rState As String)
            MyBase.New(String.Format("Invalid object state: {0} is {1}", rWhat, rState))
        End Sub
    End Class

    ''' <summary>
    ''' A date in its stored form, yyyy-MM-dd.
    ''' </summary>
    Public Class CimeraDate
        Private ReadOnly mDate As Date

        Public Sub New(rDate As Date)
            mDate = rDate
        End Sub

        Public Overrides Function ToString() As String
            Return mDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' A time of day in its stored form, HH:mm:ss.
    ''' </summary>
    Public Class CimeraTime
        Private ReadOnly mTime As Date

        Public Sub New(rTime As Date)
            mTime = rTime
        End Sub

        Public Overrides Function ToString() As String
            Return mTime.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' A date and time in its stored form; LocalToUTC converts a local time and marks it with Z.
    ''' </summary>
    Public Class CimeraDateTime
        Public Enum TimeZoneMode
            Local
            LocalToUTC
        End Enum

        Private ReadOnly mDateTime As Date
        Private ReadOnly mMode As TimeZoneMode

        Public Sub New(rDateTime As Date, rMode As TimeZoneMode)
            mMode = rMode
            mDateTime = If(rMode = TimeZoneMode.LocalToUTC, rDateTime.ToUniversalTime, rDateTime)
        End Sub

        Public Overrides Function ToString() As String
            Return mDateTime.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & If(mMode = TimeZoneMode.LocalToUTC, "Z", "")
        End Function
    End Class

    Public Class HistoryEntry
        Public Property Text As String
        Public ReadOnly Property TimeZoneName As String
        Public ReadOnly Property Time As Date = Date.Now

        Public Sub New(rTimeZoneName As String)
            TimeZoneName = rTimeZoneName
        End Sub
    End Class

    ''' <summary>
    ''' History entries to store; serialised one a line as "yyyy-MM-dd HH:mm:ss (time zone) text".
    ''' </summary>
    Public Class HistoryEntryListChanges : Inherits List(Of HistoryEntry)
        Public Function SerializeData() As Text.StringBuilder
            Dim lData As New Text.StringBuilder
            For Each lEntry As HistoryEntry In Me
                lData.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss} ({1}) {2}", lEntry.Time, lEntry.TimeZoneName, lEntry.Text))
            Next
            Return lData
        End Function
    End Class

End Namespace
