' Turns a CQL command string into a Command object that adds, updates, deletes or adds a version
' of an item. Parse tokenizes the text and hands the token stream to AnalyseCommand.
' AnalyseCommand reads the command keyword and the item reference, then calls ProcessFieldOrLink
' repeatedly to collect raw field and link parameters. Those raw parameters are resolved against
' the fields, display items and valid links held in Cache, while existing items are looked up by a
' query through the global session. All methods read one shared token stream left to right, and
' each helper leaves the stream on the token after what it read.
Imports ZalvaRen.Cimera.Common

Public Class CommandParser
    ''' <summary>
    ''' Source of item types and valid links used to resolve references; set once through its
    ''' backing field in the constructor.
    ''' </summary>
    Public ReadOnly Property Cache As CacheBase

    Public Sub New(ByVal rCache As CacheBase)
        _Cache = rCache
    End Sub
    ''' <summary>
    ''' Tokenizer failures and parser failures both come out as CQLParserException. The "structure"
    ''' prefix means the text could not be split into tokens, and the "syntax" prefix means the
    ''' token sequence is not a valid command.
    ''' </summary>
    Public Function Parse(ByVal rstrCQL As String) As Command

        Dim lzTokenizer As New CQLTokenizer(rstrCQL)
        Dim lzTokenStream As ParserTokenStream
        ' The whole string is tokenized before any analysis, so lexical errors surface before any
        ' command check runs.
        Try
            lzTokenStream = lzTokenizer.GetTokens
        Catch ex As CQLTokenizer.TokenizerException
            Throw New CQLParserException("Invalid CQL structure: " + ex.Message)
        End Try
        Try
            Return AnalyseCommand(lzTokenStream)
        Catch ex As ParserException
            Throw New CQLParserException("Invalid CQL syntax: " + ex.Message)
        Catch ex As ParserTokenStream.NoMoreTokensException
            ' Reached when a read asks the stream for a token past its end instead of testing EOF
            ' first; the full exception text is appended to help locate that read.
            Throw New CQLParserException("Invalid CQL structure: This is an unusual error - please report to ZalvaRen Support if you encounter it and include a screenshot of this message." + vbNewLine + ex.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Grammar: a command keyword, an item reference string, then zero or more "ref = value" fields
    ''' or "ref(...)" link lists. DELETE must stop after the item, and every other command needs at
    ''' least one more token. Returns Nothing for an empty token stream.
    ''' </summary>
    Public Function AnalyseCommand(ByVal rzTokens As ParserTokenStream) As Command
        If rzTokens.EOF = True Then Return Nothing

        Dim lenCmd As CommandType
        Select Case True
            Case TypeOf rzTokens.GetCurrentToken Is parserToken_ADD
                lenCmd = CommandType.Add
            Case TypeOf rzTokens.GetCurrentToken Is parserToken_UPDATE
                lenCmd = CommandType.Update
            Case TypeOf rzTokens.GetCurrentToken Is parserToken_DELETE
                lenCmd = CommandType.Delete
            Case TypeOf rzTokens.GetCurrentToken Is parserToken_ADDVERSION
                lenCmd = CommandType.AddVersion
            Case Else
                Throw New ParserException("Invalid command at position " & rzTokens.InitialPos.ToString)
        End Select

        ' Steps past the keyword; the item reference must be the next token and must be a string.
        rzTokens.ConsumeToken()

        If rzTokens.EOF = True Then
            Throw New ParserException("No Item specified. Position " & rzTokens.GetEOFPos.ToString)
        End If

        If TypeOf rzTokens.GetCurrentToken IsNot ParserToken_String Then
            Throw New ParserException("No Item specified. Position " & rzTokens.GetCurrentToken.Pos.ToString)
        End If

        Dim lstrCmdItem As String = rzTokens.ConsumeToken.Value

        If lenCmd = CommandType.Delete Then
            If rzTokens.EOF = False Then
                Throw New ParserException("Unexpected text after item. Position " & rzTokens.GetCurrentToken.Pos.ToString)
            End If
        Else
            If rzTokens.EOF = True Then
                Throw New ParserException("No field or link data specified")
            End If
        End If

        Dim lCmd As New Command(lenCmd)

        ' For ADD the item does not exist yet, so the reference becomes the new name and is stored
        ' as an already resolved name field. For the other commands it must match exactly one
        ' stored item (see FindItem).
        If lenCmd = CommandType.Add Then
            lCmd.FieldParameters.Add(New ResolvedFieldParm("FLD:A$CINAME", lstrCmdItem))
        Else
            lCmd.ExistingItem = FindItem(lstrCmdItem)
        End If

        ' Parameters are collected unresolved first, because resolving them needs the item type,
        ' and for ADD that type comes from one of these same parameters. A DELETE never reaches
        ' here, so its ItemType stays unset.
        If rzTokens.EOF = False Then
            Dim lparms As New List(Of CommandParameter)
            While rzTokens.EOF = False
                lparms.Add(ProcessFieldOrLink(lCmd, rzTokens))
            End While
            ResolveParameterReferences(lCmd, lparms)
        End If

        Return lCmd

    End Function

    ''' <summary>
    ''' Settles rCmd.ItemType first, either from the existing item or, for ADD, from the item type
    ''' field among the parameters. It then resolves each remaining parameter, in the order given,
    ''' against the fields, display items and valid links of that type, adding the results to rCmd.
    ''' </summary>
    Private Sub ResolveParameterReferences(ByVal rCmd As Command, ByVal rParms As List(Of CommandParameter))
        Dim lError As New ErrorInfo
        Dim lErrLvl As Integer

        If rCmd.ExistingItem Is Nothing Then
            'we are adding an item, so try to resolve the item type from the parms and then set up the defs and display items
            'from the item type. We can then add validlinks

            Dim lrootItemType As ItemType = Cache.CITypes("TYP:$ROOT") 'overall root type
            Dim ltypeDef As FieldDef = lrootItemType.CIFields("FLD:O$CITYPE") 'FieldDef of fld:o$citype (used to specify item type)
            Dim ltypeDI As FormDisplayItem = lrootItemType.CIDisplayItems("FLD:O$CITYPE")
            For Each lparm As CommandParameter In rParms
                If TypeOf lparm Is FieldParm Then
                    Dim lfieldParm As FieldParm = lparm
                    ' The type field may be named by its ID, its field name or its display label,
                    ' each compared ignoring case. Only the first matching parameter is taken
                    ' here; any later one stays in the list for the second pass.
                    If lfieldParm.Ref.Equals(ltypeDef.ID, StringComparison.OrdinalIgnoreCase) _
                          OrElse lfieldParm.Ref.Equals(ltypeDef.Name, StringComparison.OrdinalIgnoreCase) _
                          OrElse lfieldParm.Ref.Equals(ltypeDI.DisplayItemLabelTextOrLabelText, StringComparison.OrdinalIgnoreCase) Then

                        'we found the item type in the parms, so set it up as a resolved parm and remove it from the list of parms to be processed later
                        rCmd.ItemType = Cache.CITypes(Cache.CITypes.RawItemTypes.FindByNameOrId(lfieldParm.Value)?.ObjectID)

                        If rCmd.ItemType Is Nothing Then
                            Throw New Exception(String.Format("Item Type '{0}' not found", lfieldParm.Value))
                        End If
                        rCmd.FieldParameters.Add(New ResolvedFieldParm("FLD:O$CITYPE", rCmd.ItemType.ObjectID))
                        ' The For Each exits right after the removal, so the enumerator never
                        ' advances over the changed list. The removal keeps the type parameter out
                        ' of the second pass.
                        rParms.Remove(lparm)
                        Exit For
                    End If
                End If
            Next

            ' Thrown as a plain Exception rather than ParserException, so Parse passes it to its
            ' caller without the CQLParserException wrapper.
            If rCmd.ItemType Is Nothing Then
                Throw New Exception("No Item Type supplied")
            End If

        Else
            rCmd.ItemType = Cache.CITypes(rCmd.ExistingItem.CIType)
        End If

        'work out valid fields and links for command type (either normal fields for ADD and UPDATE, or Validity group fields & user-entered links for ADDVERSION (the link to the associated CI is handled automatically)
        ' For ADDVERSION commands we want the user-entered links from the immediate parent of the item type being added to the existing item,
        ' not from the immediate parent of the existing item. The link from the existing item to the Validity group is handled automatically

        Dim lDataloadCols As DataLoadColBaseCollection = Nothing
        Dim ldataloadDI As FormDisplayItemCollection = Nothing
        Dim lValidLinks As KeyList = Nothing
        ' Existing validity groups and ADDVERSION commands resolve against the type's validity
        ' fields and display items. Their valid links are looked up by link type across the type
        ' and its ancestors; every other command uses the normal fields and item links.
        If (rCmd.ExistingItem IsNot Nothing AndAlso rCmd.ExistingItem.ObjType = CIObject.CIObjectType.ValidityGroup) _
        OrElse rCmd.CommandType = CommandType.AddVersion Then
            lDataloadCols = rCmd.ItemType.CIVFields
            ldataloadDI = rCmd.ItemType.CIVDisplayItems
            lValidLinks = Cache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(Cache.CITypes.GetAncestors(rCmd.ItemType.ObjectID), ge_BasicObjectType.LinkType, Cache, False)
        Else
            lDataloadCols = rCmd.ItemType.CIFields
            ldataloadDI = rCmd.ItemType.CIDisplayItems
            lValidLinks = Cache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(Cache.CITypes.GetAncestors(rCmd.ItemType.ObjectID), ge_BasicObjectType.Item, Cache, False)
        End If

        Dim lGroupUserList As KeyList = Nothing
        ' The group and user list is fetched once and shared by every field value conversion and
        ' link resolver in the loop below.
        lErrLvl = Helper.GetGroupsAndUsersList(lGroupUserList, lError)

        For Each lparm As CommandParameter In rParms
            If TypeOf lparm Is FieldParm Then
                Dim lFieldParm As FieldParm = lparm
                Dim lDataloadColId As String = ""
                Try
                    ' Any failure to map the reference, whatever its cause, is reported as an
                    ' invalid field.
                    lDataloadColId = DataloadCol.GetDataCol(lFieldParm.Ref, lDataloadCols, lValidLinks, ldataloadDI).Id
                Catch ex As Exception
                    Throw New ParserException(String.Format("Invalid Field '{0}' specified", lFieldParm.Ref))
                End Try
                ' The lookup can also return a link column; only IDs starting with FLD are fields.
                ' A link written with "=" syntax is therefore rejected here and must use
                ' parentheses.
                If Not lDataloadColId.StartsWith("FLD") Then Throw New ParserException(String.Format("'{0}' is a link, not a field. Use format link-name(links)", lFieldParm.Ref))
                If lDataloadCols(lDataloadColId).Type = FieldDef.FieldType.Attachment Then
                    Throw New ParserException(String.Format("Cannot process field '{0} ({1})' as Attachments are not supported", lFieldParm.Ref, lDataloadColId))
                End If
                ' Checked against everything already resolved, including the name and type fields
                ' added earlier for ADD. Repeating a field, or naming one field by two aliases,
                ' therefore fails.
                If rCmd.FieldParameters.Find(Function(f As ResolvedFieldParm) f.Id = lDataloadColId) IsNot Nothing Then
                    Throw New ParserException(String.Format("Duplicate field '{0} ({1})' specified", lFieldParm.Ref, lDataloadColId))
                End If
                ' The raw value text is converted for the column using the group/user list and the
                ' item type before it is stored.
                rCmd.FieldParameters.Add(New ResolvedFieldParm(lDataloadColId, DataloadRowValueFieldNEW.GetFieldValue(lDataloadCols(lDataloadColId), lFieldParm.Value, Cache, lGroupUserList, rCmd.ItemType)))
            Else
                'parm is a link parm
                Dim lvlkParm As ValidLinkParm = CType(lparm, ValidLinkParm)
                ' The reference becomes a valid-link key, and a new resolver for each link
                ' parameter turns its link items into a resolved link parameter.
                Dim lvlkRef As String = ResolveLinkRef(lvlkParm.Ref, lValidLinks, ldataloadDI)

                Dim llinkResolver As New CommandLinkResolver(Cache, lGroupUserList, rCmd.ItemType)
                rCmd.ValidLinkParameters.Add(llinkResolver.ParseAndResolveLinks(lvlkRef, lvlkParm))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Finds exactly one existing item from a reference that is an object ID, a "[type]\item" form
    ''' or an "item-version" form. It builds an AND query, runs it through the global session rather
    ''' than Cache, and throws unless exactly one object comes back.
    ''' </summary>
    Private Function FindItem(ByVal rItemRef As String) As ObjectSpec

        'item refernece can either be an id, or a name-version pair or a type 
        'get type (if any), name and version
        Dim lQuery As New QueryAND
        ' An object ID is recognised by GetCIObjType on the upper-cased text and matched directly,
        ' bypassing all type and version syntax.
        If CIObject.GetCIObjType(rItemRef.ToUpper) <> CIObject.CIObjectType.Unknown Then
            lQuery.QueryBlocks.Add(New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equals, rItemRef))
        Else
            Dim lstrType As String = ""
            Dim lstrItem As String = ""
            Dim lstrVersion As String = ""

            If rItemRef.Contains("\") Then
                Dim larr() As String = Split(rItemRef, "\", 2)
                ' Only the first backslash splits. The type part drops surrounding spaces and
                ' square brackets, so "[Server] \ web01" gives type "Server" and item "web01".
                lstrType = larr(0).Trim(" "c, "["c, "]"c)
                lstrItem = larr(1).Trim
            Else
                lstrItem = rItemRef.Trim
            End If

            If lstrType <> "" Then
                Dim lItemType As ItemType = Cache.CITypes.BuiltItemTypes.FindByNameOrId(lstrType)
                If lItemType Is Nothing Then
                    Throw New ParserException("Invalid Item Type specified")
                End If
                lQuery.QueryBlocks.Add(New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Equals, lItemType.ObjectID))
            End If

            Dim lstrName As String = ""
            ' Only the first hyphen splits, so "app-1-b" gives name "app" and version "1-b". A
            ' trailing hyphen, as in "app-", leaves the version empty and clears the name, so the
            ' whole text is handled as unversioned.
            If lstrItem.Contains("-") Then
                Dim larr() As String = Split(lstrItem, "-", 2)
                lstrName = larr(0).Trim
                lstrVersion = larr(1).Trim
                If lstrVersion = "" Then
                    lstrName = ""
                End If
            End If
            ' Without a version, the whole item text must equal the name or UID of an item whose
            ' version name equals the empty string.
            If lstrVersion = "" Then
                lQuery.QueryBlocks.Add(New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, ""))
                lQuery.QueryBlocks.Add(New QueryOR(New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, lstrItem),
                                           New QueryCondition("FLD:A$CIUID", QueryCondition.QueryOperator.Equals, lstrItem)))
            Else
                ' With a version, the whole text may still match a name or UID on its own, or the
                ' split parts may match name and version together. "app-1" thus matches an item
                ' named "app-1" and also item "app" at version "1"; if both exist, the lookup
                ' reports multiple matches.
                lQuery.QueryBlocks.Add(New QueryOR(New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, lstrItem),
                                           New QueryCondition("FLD:A$CIUID", QueryCondition.QueryOperator.Equals, lstrItem),
                                           New QueryAND(New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, lstrName),
                                                            New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, lstrVersion))))
            End If
        End If

        Dim lCIQuery As New CIQuery(CIObject.CIObjectType.CIObject, ge_CIDetail.Header, ge_CIDetail.Header, ge_CIDetail.None, lQuery, False, False)
        Dim lError As New ErrorInfo
        Dim lErrLvl As Integer
        Dim lResults As New LiveObjects
        lErrLvl = ZalvaRen.Cimera.Controls.CimeraGlobal.gzSession.Query(lCIQuery, lResults, lError)
        ' Only an error level above CIError.Error aborts the lookup; lower levels are ignored.
        If lErrLvl > CIError.Error Then
            Throw New ParserException(String.Format("Error searching for linkable items:{0}{1}", vbNewLine, lError.ToString(True, False)))
        End If
        Select Case lResults.Count
            Case 0
                Throw New ParserException(String.Format("No item found '{0}'", rItemRef))
            Case 1
                ' The single result is fetched with index 1, so the list is read 1-based here.
                Return lResults.GetLiveObject(1)
            Case Else
                Throw New ParserException(String.Format("Multiple matches found for '{0}'", rItemRef))
        End Select

    End Function
    ''' <summary>
    ''' Maps a link reference to a key. A "VLK:" key that is already in the allowed list is returned
    ''' upper-cased. Otherwise the reference must equal, ignoring case, the label of exactly one
    ''' display item that is not a custom action, and that display item's ObjectID is returned.
    ''' </summary>
    Private Function ResolveLinkRef(ByVal rLinkRef As String, ByVal rValidLinkKeys As KeyList,
                                    ByVal rDisplayItems As FormDisplayItemCollection) As String
        If rLinkRef.StartsWith("VLK:", StringComparison.OrdinalIgnoreCase) AndAlso rValidLinkKeys.Contains(rLinkRef) Then
            Return rLinkRef.ToUpper
        End If
        If rDisplayItems Is Nothing Then
            Throw New ParserException(String.Format("No match found for reference '{0}'", rLinkRef))
        End If

        'try to resolve free form name / alias to validlink
        'we will start by resolving into display items - resolution at second level should ideally have gone
        'through links, but since this link can have different resolutions on different item types,
        'this is a more back-door but most useful approach
        Dim lValidLinkKeys As New KeyList
        For Each lDispItem As FormDisplayItem In rDisplayItems
            If lDispItem.DisplaysACustomAction = False Then
                If rLinkRef.Equals(lDispItem.LabelText, StringComparison.OrdinalIgnoreCase) Then
                    lValidLinkKeys.Add(lDispItem.ObjectID)
                End If
            End If
        Next

        ' Two display items sharing the label make the reference ambiguous; only the VLK: key form
        ' gets past this.
        Select Case lValidLinkKeys.Count
            Case 0
                Throw New ParserException(String.Format("No match found for reference '{0}'", rLinkRef))
            Case 1
                Return lValidLinkKeys(0)
            Case Else
                Throw New ParserException(String.Format("Multiple matches for reference '{0}' found. Be more specific", rLinkRef))
        End Select

    End Function

    ''' <summary>
    ''' Reads one top-level parameter: a string reference, then "=" for a field or "(" for a link
    ''' list. The separator is consumed before the matching helper runs.
    ''' </summary>
    Private Shared Function ProcessFieldOrLink(ByVal rCmd As Command, ByVal rzTokens As ParserTokenStream) As CommandParameter
        If TypeOf rzTokens.GetCurrentToken IsNot ParserToken_String Then
            Throw New ParserException("Expected Field or Link reference. Position " & rzTokens.GetCurrentToken.Pos.ToString)
        End If
        Dim lstrRef As String = rzTokens.ConsumeToken.Value
        If rzTokens.EOF Then
            Throw New ParserException("Unexpected end of statement. Position " & rzTokens.GetEOFPos.ToString)
        End If

        Dim lsep As ParserToken = rzTokens.ConsumeToken
        Select Case True
            Case TypeOf lsep Is ParserToken_EQ
                'we have a field
                Return ProcessField(lstrRef, rzTokens)
            Case TypeOf lsep Is parserToken_OpenParenthesis
                Return ProcessValidLink(rCmd, lstrRef, rzTokens)
            Case Else
                Throw New ParserException("Expected = or (. Position " & lsep.Pos.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Expects the value token that follows "="; returns the reference and raw value text for later
    ''' resolution.
    ''' </summary>
    Private Shared Function ProcessField(ByVal rFieldRef As String, ByVal rzTokens As ParserTokenStream) As FieldParm
        If rzTokens.EOF Then
            Throw New ParserException(String.Format("Value for '{0}' expected. Position ", rFieldRef) & rzTokens.GetEOFPos.ToString)
        End If
        If TypeOf rzTokens.GetCurrentToken IsNot ParserToken_String Then
            Throw New ParserException(String.Format("Value for '{0}' expected. Position ", rFieldRef) & rzTokens.GetCurrentToken.Pos.ToString)
        End If
        Return New FieldParm(rFieldRef, rzTokens.ConsumeToken.Value)
    End Function

    ''' <summary>
    ''' Parses the comma-separated link items inside the parentheses, up to and including ")". Each
    ''' item is an optional SYNC, an optional action prefix, a target string and any "field = value"
    ''' pairs. For example, "Hosts(+srv1 role=primary, ~srv2)" gives two items, with actions Add and
    ''' AddIfExists.
    ''' </summary>
    Private Shared Function ProcessValidLink(ByVal rCmd As Command, ByVal rLinkRef As String, ByVal rzTokens As ParserTokenStream) As ValidLinkParm
        Dim lvkparm As New ValidLinkParm(rLinkRef)
        Dim lbEndOfItems As Boolean = False
        While lbEndOfItems = False
            If rzTokens.EOF Then
                Throw New ParserException("Unexpected end of statement. Position " & rzTokens.GetEOFPos.ToString)
            End If
            ' SYNC sets a flag on the whole link parameter, not on one item. Once it is set, an
            ' action prefix on this or any later item in the same list is rejected.
            If TypeOf rzTokens.GetCurrentToken Is parserToken_SYNC Then
                lvkparm.SyncLinks = True
                rzTokens.ConsumeToken()
            End If

            Dim lLinkAction As CommandLinkAction = CommandLinkAction.Unspecified
            If TypeOf rzTokens.GetCurrentToken Is ParserToken_Plus Then
                If lvkparm.SyncLinks Then
                    Throw New ParserException("Cannot specify link action when using SYNC option. Position " & rzTokens.GetCurrentToken.Pos.ToString)
                End If
                lLinkAction = CommandLinkAction.Add
                rzTokens.ConsumeToken()
            ElseIf TypeOf rzTokens.GetCurrentToken Is ParserToken_Tilde Then
                If lvkparm.SyncLinks Then
                    Throw New ParserException("Cannot specify link action when using SYNC option. Position " & rzTokens.GetCurrentToken.Pos.ToString)
                End If
                lLinkAction = CommandLinkAction.AddIfExists
                rzTokens.ConsumeToken()
            ElseIf TypeOf rzTokens.GetCurrentToken Is ParserToken_Minus Then
                If lvkparm.SyncLinks Then
                    Throw New ParserException("Cannot specify link action when using SYNC option. Position " & rzTokens.GetCurrentToken.Pos.ToString)
                End If
                ' Remove is accepted only when the command is neither ADD nor ADDVERSION. Since
                ' DELETE takes no parameters, that leaves UPDATE.
                If rCmd.CommandType = CommandType.Add OrElse rCmd.CommandType = CommandType.AddVersion Then
                    Throw New ParserException("Cannot remove a link when adding item. Position " & rzTokens.GetCurrentToken.Pos.ToString)
                End If
                lLinkAction = CommandLinkAction.Remove
                rzTokens.ConsumeToken()
            End If


            If rzTokens.EOF Then
                Throw New ParserException("Unexpected end of statement. Position " & rzTokens.GetEOFPos.ToString)
            End If

            If TypeOf rzTokens.GetCurrentToken IsNot ParserToken_String Then
                Throw New ParserException("No target item specified. Position " & rzTokens.GetCurrentToken.Pos.ToString)
            End If

            ' An item without a prefix keeps the Unspecified action.
            Dim llnkitem As New LinkItem(lLinkAction, rzTokens.ConsumeToken.Value)

            ' Field pairs follow the target directly with no separator between them; a comma ends
            ' this item and ")" ends the list.
            While rzTokens.EOF = False AndAlso TypeOf rzTokens.GetCurrentToken IsNot ParserToken_Comma AndAlso TypeOf rzTokens.GetCurrentToken IsNot ParserToken_CloseParenthesis
                If TypeOf rzTokens.GetCurrentToken IsNot ParserToken_String Then
                    Throw New ParserException("Expected Field reference. Position " & rzTokens.GetCurrentToken.Pos.ToString)
                End If
                Dim lstrRef As String = rzTokens.ConsumeToken.Value
                If rzTokens.EOF Then
                    Throw New ParserException("Unexpected end of statement. Position " & rzTokens.GetEOFPos.ToString)
                End If
                If TypeOf rzTokens.GetCurrentToken IsNot ParserToken_EQ Then
                    Throw New ParserException("Expected =. Position " & rzTokens.GetCurrentToken.Pos.ToString)
                End If
                rzTokens.ConsumeToken()
                llnkitem.FieldValues.Add(ProcessField(lstrRef, rzTokens))
            End While

            If rzTokens.EOF Then
                Throw New ParserException("Unexpected end of statement. Position " & rzTokens.GetEOFPos.ToString)
            End If
            lvkparm.LinkItems.Add(llnkitem)

            If TypeOf rzTokens.GetCurrentToken Is ParserToken_CloseParenthesis Then
                lbEndOfItems = True
            End If
            ' Consumes the comma or ")" that ended the item.
            rzTokens.ConsumeToken()

        End While

        Return lvkparm

    End Function

    ''' <summary>
    ''' Stack whose Peek and Pop cast the stored object to parserToken_LogicalOperator, so any other
    ''' stored object would fail that cast with InvalidCastException.
    ''' </summary>
    Private Class OperatorStack
        Inherits Stack

        Private Overloads Sub Push(ByVal obj As Object)
        End Sub

        Public Shadows Function Peek() As parserToken_LogicalOperator
            Return CType(MyBase.Peek, parserToken_LogicalOperator)
        End Function
        Public Shadows Function Pop() As parserToken_LogicalOperator
            Return CType(MyBase.Pop, parserToken_LogicalOperator)
        End Function

        ''' <summary>
        ''' The public Push overload takes only logical operator tokens.
        ''' </summary>
        Public Overloads Sub Push(ByVal rzToken As parserToken_LogicalOperator)
            MyBase.Push(rzToken)
        End Sub
    End Class

    ''' <summary>
    ''' Raised for parsing and resolution failures; callers of Parse receive it converted to
    ''' CQLParserException.
    ''' </summary>
    Private Class ParserException
        Inherits Exception

        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub
    End Class
End Class
