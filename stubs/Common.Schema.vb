' Stand-in for the configuration database's client library (ZalvaRen.Cimera.Common): the schema cache.
' Only the members the console calls, written from its callers.
Imports System.Collections.ObjectModel

Namespace ZalvaRen.Cimera.Common

    ''' <summary>
    ''' Anything the cache and the stored objects keep by id, with a name to find it by.
    ''' </summary>
    Public Class NamedObject
        Public Property ObjectID As String
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Objects keyed by id without case. An unknown id reads as Nothing.
    ''' </summary>
    Public Class CimeraCollection(Of T As NamedObject)
        Inherits KeyedCollection(Of String, T)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Protected Overrides Function GetKeyForItem(rItem As T) As String
            Return rItem.ObjectID
        End Function

        Public Function Exists(rId As String) As Boolean
            Return rId IsNot Nothing AndAlso Contains(rId)
        End Function

        Default Public Overloads ReadOnly Property Item(rId As String) As T
            Get
                If Exists(rId) Then Return MyBase.Item(rId)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The id first, then the trimmed name without case.
        ''' </summary>
        Public Function FindByNameOrId(rNameOrId As String) As T
            rNameOrId = rNameOrId.Trim
            If Exists(rNameOrId) Then Return Me(rNameOrId)
            Return Me.FirstOrDefault(Function(x) rNameOrId.Equals(x.Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class CacheBase
        Public ReadOnly Property CITypes As New ItemTypeCollection
        Public ReadOnly Property ValidLinks As New ValidLinkCollection
        Public ReadOnly Property Links As New LinkCollection
        Public ReadOnly Property Buckets As New BucketCollection
        Public ReadOnly Property LifeCycles As New LifeCycleCollection
        Public ReadOnly Property Groups As New GroupCollection
        Public ReadOnly Property Users As New UserCollection
    End Class

    Public Class ItemType : Inherits NamedObject
        ''' <summary>
        ''' The type this one derives from; empty for the root type.
        ''' </summary>
        Public Property ParentID As String = ""
        Public Property LifeCycleObjectId As String = ""
        Public ReadOnly Property CIFields As New FieldDefCollection
        Public ReadOnly Property CIVFields As New FieldDefCollection
        Public ReadOnly Property CIDisplayItems As New FormDisplayItemCollection
        Public ReadOnly Property CIVDisplayItems As New FormDisplayItemCollection
    End Class

    ''' <summary>
    ''' Types are kept built, each holding its ancestors' fields and display items, so the built and the raw
    ''' lookups are the same collection here.
    ''' </summary>
    Public Class ItemTypeCollection : Inherits CimeraCollection(Of ItemType)
        Public ReadOnly Property BuiltItemTypes As ItemTypeCollection
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property RawItemTypes As ItemTypeCollection
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The type itself, then its parent and so on up to the root.
        ''' </summary>
        Public Function GetAncestors(rTypeId As String) As KeyList
            Dim lTypes As New KeyList
            Dim lType As ItemType = Me(rTypeId)
            While lType IsNot Nothing
                lTypes.Add(lType.ObjectID)
                lType = Me(lType.ParentID)
            End While
            Return lTypes
        End Function

        ''' <summary>
        ''' The type itself and every type below it.
        ''' </summary>
        Public Function GetDescendents(rTypeId As String) As KeyList
            Dim lTypes As New KeyList
            lTypes.AddRange(From lType In Me Where GetAncestors(lType.ObjectID).Contains(rTypeId) Select lType.ObjectID)
            Return lTypes
        End Function
    End Class

    Public Class FieldDef : Inherits NamedObject
        Public Enum FieldType
            Unknown
            ShortText
            HistoryText
            Integer_
            Decimal_
            Currency_
            Boolean_
            Date_
            Time_
            DateTime_
            Bucket
            Status
            RBA_Groups
            RBA_Users
            RBA_GroupUsers
            RBA_GroupOptionalUser
            Attachment
            Set_
            SBA_Link
            List
            ListMulti
            RichText
            DirectoryUserName
            Guid
            IsComplex
            LinkBOM
            LinkFolder
            UserLookup
            ' Older names of the same types.
            [String] = ShortText
            Time = Time_
            [DateTime] = DateTime_
            LinkBucket = Bucket
            LinkLifecycleTransition = Status
            LinkUserGroup = RBA_Groups
            LinkUser = RBA_Users
            LinkGroupAndUserInGroup = RBA_GroupUsers
            LinkGroupAndMemberOfGroup = RBA_GroupOptionalUser
            FileAttachment = Attachment
        End Enum

        Public ReadOnly Property ID As String
            Get
                Return ObjectID
            End Get
        End Property

        Public Property Type As FieldType
    End Class

    ''' <summary>
    ''' The base the console holds an item type's field set in (CIFields or CIVFields).
    ''' </summary>
    Public Class DataLoadColBaseCollection : Inherits CimeraCollection(Of FieldDef) : End Class
    Public Class FieldDefCollection : Inherits DataLoadColBaseCollection : End Class

    ''' <summary>
    ''' A field's or a link's place on the item form, keyed by the field id or the valid link key; a custom
    ''' action has an id of its own.
    ''' </summary>
    Public Class FormDisplayItem : Inherits NamedObject
        Public Property LabelText As String
        Public Property DisplaysACustomAction As Boolean

        Public ReadOnly Property DisplayItemLabelTextOrLabelText As String
            Get
                Return LabelText
            End Get
        End Property
    End Class

    Public Class FormDisplayItemCollection : Inherits CimeraCollection(Of FormDisplayItem) : End Class

    Public Class Link : Inherits NamedObject
        Public ReadOnly Property Fields As New FieldDefCollection
    End Class

    Public Class LinkCollection : Inherits CimeraCollection(Of Link) : End Class

    Public Class ValidTypeCriteria
        Public Property CITypeID As String
        Public Property CIObjType As CIObject.CIObjectType
    End Class

    ''' <summary>
    ''' The ValidTypeCriteria one end of a valid link allows.
    ''' </summary>
    Public Class ValidLinkTypes : Inherits ArrayList : End Class

    Public Class ValidLinkPart
        Public ReadOnly Property ValidLinkTypes As New ValidLinkTypes
    End Class

    Public Class ValidLink : Inherits NamedObject
        Public Enum Direction
            Forward
            Reverse
            Part1ToPart2 = Forward
        End Enum

        Public Property LinkObjectID As String
        Public ReadOnly Property Part1 As New ValidLinkPart
        Public ReadOnly Property Part2 As New ValidLinkPart
    End Class

    ''' <summary>
    ''' A valid link seen from one end. Its key is the valid link's id with ":F" (from Part1) or ":R" (from
    ''' Part2).
    ''' </summary>
    Public Class ValidLinkAndDirection
        Public ReadOnly Property ValidLink As ValidLink
        Public ReadOnly Property Direction As ValidLink.Direction

        Public Sub New(rValidLink As ValidLink, rDirection As ValidLink.Direction)
            ValidLink = rValidLink
            Direction = rDirection
        End Sub

        Public Overrides Function ToString() As String
            Return ValidLink.ObjectID & If(Direction = ValidLink.Direction.Forward, ":F", ":R")
        End Function
    End Class

    Public Class ValidLinkCollection : Inherits CimeraCollection(Of ValidLink)

        ''' <summary>
        ''' Keys of the valid links whose one end allows any of rTypes: as items (Item) or as versions
        ''' (LinkType).
        ''' </summary>
        Public Function GetAllValidLinksKeysReferencingItemTypes(rTypes As KeyList, rObjectType As ge_BasicObjectType, rCache As CacheBase, rbFlag As Boolean) As KeyList
            Dim lObjType As CIObject.CIObjectType = If(rObjectType = ge_BasicObjectType.LinkType, CIObject.CIObjectType.Version, CIObject.CIObjectType.CIObject)
            Dim lKeys As New KeyList
            For Each lValidLink As ValidLink In Me
                If References(lValidLink.Part1, rTypes, lObjType) Then lKeys.Add(New ValidLinkAndDirection(lValidLink, ValidLink.Direction.Forward).ToString)
                If References(lValidLink.Part2, rTypes, lObjType) Then lKeys.Add(New ValidLinkAndDirection(lValidLink, ValidLink.Direction.Reverse).ToString)
            Next
            Return lKeys
        End Function

        Private Shared Function References(rPart As ValidLinkPart, rTypes As KeyList, rObjType As CIObject.CIObjectType) As Boolean
            Return rPart.ValidLinkTypes.Cast(Of ValidTypeCriteria).Any(Function(c) c.CIObjType = rObjType AndAlso rTypes.Contains(c.CITypeID))
        End Function

        Public Function GetValidLinkFromKey(rKey As String) As ValidLinkAndDirection
            Dim lSplit As Integer = rKey.LastIndexOf(":"c)
            Dim lDirection As ValidLink.Direction = If(rKey.Substring(lSplit + 1).ToUpper = "R", ValidLink.Direction.Reverse, ValidLink.Direction.Forward)
            Return New ValidLinkAndDirection(Me(rKey.Substring(0, lSplit)), lDirection)
        End Function
    End Class

    Public Class Bucket : Inherits NamedObject : End Class
    Public Class BucketCollection : Inherits CimeraCollection(Of Bucket) : End Class

    Public Class Status : Inherits NamedObject : End Class
    Public Class StatusCollection : Inherits CimeraCollection(Of Status) : End Class

    Public Class LifeCycle : Inherits NamedObject
        Public ReadOnly Property Statuses As New StatusCollection

        Public Function GetAllStatuses(rCache As CacheBase) As StatusCollection
            Return Statuses
        End Function
    End Class

    Public Class LifeCycleCollection : Inherits CimeraCollection(Of LifeCycle) : End Class

    Public Class Group : Inherits NamedObject
        Public Property IsWorkflow As Boolean
        ''' <summary>
        ''' Ids of the users with a role on the group.
        ''' </summary>
        Public Property Members As New KeyList
    End Class

    Public Class GroupCollection : Inherits CimeraCollection(Of Group) : End Class

    ''' <summary>
    ''' The name is the user's full name.
    ''' </summary>
    Public Class User : Inherits NamedObject
        Public Property Userid As String

        Public ReadOnly Property FullName As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Public Class UserCollection : Inherits CimeraCollection(Of User)
        Public Function FindByNameOrUseridOrId(rNameUseridOrId As String) As User
            Dim lRef As String = rNameUseridOrId.Trim
            Return If(FindByNameOrId(lRef), Me.FirstOrDefault(Function(u) lRef.Equals(u.Userid, StringComparison.OrdinalIgnoreCase)))
        End Function
    End Class

End Namespace
