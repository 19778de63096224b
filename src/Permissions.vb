Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports System.Text

''' <summary>
''' Permission and session logic built on the CCProxy base. It authenticates users and keeps license
''' slots in Application state, and it builds the comma-separated, single-quoted identity id list
''' that the permission checks use. It evaluates item and property rights through SQL, edits Access
''' rows and Permission items, and switches the acting user through a run-as stack.
''' </summary>
Public Class Permissions
    Inherits CCProxy

    '/// <summary>
    '/// This has to be the only constructor; it is used by CCO.NewProxyInstance, and all CCProxy derived
    '/// class instances are created by CCO.NewProxyInstance.
    '/// </summary>
    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    '/// <summary>
    '/// Perform authenticate user by name and password.
    '/// Stops process on failure.
    '/// </summary>
    '/// <param name="loginName">user name to authenticate.</param>
    '/// <param name="password">user password to authenticate.</param>
    Sub Authenticate(ByVal loginName As String, ByVal password As String)
        ' Authenticate has two paths. When there is no arasSESSID in the session, the credentials
        ' are checked and a new session is filled; non-root logins also take a license slot. When
        ' a session id already exists, the call is checked against the stored password and the
        ' Application record, and that record's last-activity time is refreshed.
        Dim userKey As String
        Dim licenceUp As Boolean
        Dim timenow As System.DateTime
        Dim dbLoginName, dbPassword As String
        Dim uservalues() As Object

        If IsNothing(CCO.Session("arasSESSID")) Then
            ' The third argument True goes into the same slot that StartRunAs fills from its
            ' logonEnabled parameter.
            If Not CCO.Variables.SetUserInfo(loginName, password, True) Then
                SendErrorAndStop("Alert", 1, "Authentication failed for " & loginName)
            End If

            CCO.Variables.SetAuthUserID(CCO.Variables.GetUserID) 'for knowing user id who is executing query

            ' The root login, whose name comes from GetVAdminName ('vadmin' unless Application
            ' holds another name), neither takes a license nor needs an identity. Every other
            ' login does both. Example: loginName 'vadmin' gives licenceUp False, so both checks
            ' and the license decrement are skipped.
            licenceUp = (loginName <> GetVAdminName())

            ' lic_count holds the number of free slots, and 0 means none are left. The identity
            ' check calls GetIdentityListForUser, which also stores the list in
            ' ArasUserIndentityDict for later permission checks in the same variables object.
            If licenceUp Then
                ' check licence available
                If CInt(CCO.Application("lic_count")) = 0 Then SendErrorAndStop("Alert", 2, "No more licenses available")

                ' check that this user has identity
                If GetIdentityListForUser(GetUserID()) = "" Then
                    SendErrorAndStop("Alert", 3, loginName & " does not belong to any Identity")
                End If
            End If

            ' The session values written here are what the revalidation branch and Logoff read
            ' later. arasSESSID is also the suffix of the Application key that holds this user's
            ' license record.
            CCO.Session("arasSESSID") = permissionsincNewID()
            CCO.Session("arasUSERID") = GetUserID()
            CCO.Session("arasUSER") = CCO.Variables.GetLoginName
            CCO.Session("arasPWD") = CCO.Variables.GetUserPassword
            CCO.Session("arasIP") = CCO.Variables.GetUserIPAddr
            ' For a non-root login this call is served from ArasUserIndentityDict, which was
            ' filled by the check above. For the root login this is the first time the list is
            ' computed.
            CCO.Session("identityList") = GetIdentityListForUser(GetUserID)

            If licenceUp Then
                ' The key format 'aras_user_' plus the session id must match the format rebuilt in
                ' the else branch and in Logoff, or those lookups would not find the record.
                userKey = "aras_user_" & CCO.Session("arasSESSID")
                timenow = Now

                ' Lock and UnLock bracket the read, decrement and write of lic_count together with
                ' the insert of the user record, so both changes are made as one step against
                ' Application state.
                CCO.Application.Lock()

                CCO.Application("lic_count") = CInt(CCO.Application("lic_count")) - 1
                ' User record layout: index 0 is the login name, 1 the login time, 2 the
                ' last-activity time (both times start as the same Now), 3 a fixed 'comments'
                ' string, and 4 the database name. The revalidation branch rewrites only index 2.
                CCO.Application(userKey) = New Object() {loginName, timenow, timenow, "comments", CCO.DB.DatabaseName}

                CCO.Application.UnLock()
            End If
        Else
            ' check if we already connected with given user
            dbLoginName = CCO.Variables.GetLoginName
            ' SetUserInfo runs again only when the login differs from the one already held, so a
            ' repeat call by the same user skips the credential check here. The password
            ' comparison below still applies in every case.
            If dbLoginName <> loginName Then
                If Not CCO.Variables.SetUserInfo(loginName, password, True) Then
                    SendErrorAndStop("Alert", 2, "Authentication failed for " & loginName)
                End If
            End If

            dbPassword = CCO.Variables.GetUserPassword

            'if session id is correct, but password was changed
            userKey = "aras_user_" & CCO.Session("arasSESSID")
            ' Either of two conditions disconnects the caller. One is that the password passed in
            ' differs from the one GetUserPassword returns. The other is that the Application
            ' record for this session is gone, which is what Logoff's Remove causes. Because Or is
            ' used, both sides are evaluated.
            If dbPassword <> password Or IsNothing(CCO.Application(userKey)) Then
                SendErrorAndStop("Alert", 7, "You are disconnected")
            End If

            ' The record is read as an array, its index 2 (last activity) is set to Now, and it is
            ' stored back under the lock. The index layout is the one built in the first-login
            ' branch.
            uservalues = CType(CCO.Application(userKey), Object())
            uservalues(2) = Now
            CCO.Application.Lock()
            CCO.Application(userKey) = uservalues
            CCO.Application.UnLock()
        End If
    End Sub

    '/// <summary>
    '/// Get root login name.
    '/// </summary>
    '/// <returns>vadmin is default root login name.</returns>
    Function GetVAdminName() As String
        ' Returns the root login name kept in Application state. If no entry exists, 'vadmin' is
        ' stored under the lock, so later calls and other requests read the same value.
        Dim VAdminName As String

        VAdminName = CStr(CCO.Application("VAdminName"))
        ' CStr of a missing Application entry gives Nothing, and that is the only case that
        ' installs the default. An entry that already holds a string, even an empty one, is
        ' returned unchanged.
        If IsNothing(VAdminName) Then
            CCO.Application.Lock()
            VAdminName = "vadmin"
            CCO.Application("VAdminName") = VAdminName
            CCO.Application.UnLock()
        End If

        GetVAdminName = VAdminName
    End Function


    '/// <summary>
    '/// Get all identities directly assigned to the user as string separated by comma.
    '/// </summary>
    '/// <param name="userID">user ID or any ID.</param>
    '/// <returns>Identity ids separated by comma.</returns>
    'call this function only from GetIdentityListForUser
    Function GetUserNativeIdentities(ByRef userID As String) As String
        ' Returns the identities that the given id is directly aliased to, as a comma-joined list
        ' of single-quoted ids ready to be placed inside an SQL IN (...). It returns an empty
        ' string when there are none. GetIdentityListForUser builds on this list.
        Dim rs As InnovatorDataSet
        Dim tmp_id As String
        Dim ID_List As String

        ID_List = ""

        With InnDatabase
            ' A row counts when from_date is null or not after now, and end_date is null or not
            ' before now, so alias rows open-ended on either side are included. DISTINCT keeps the
            ' same identity from appearing twice.
            rs = .ExecuteSelect(" SELECT DISTINCT related_id " & _
                  " FROM " & CCO.DB.tblAlias & _
                  " WHERE  related_id IS NOT NULL " & _
                  " AND    source_id='" & userID & "'" & _
                  " AND    (from_date is null or from_date<=" & sqlNow() & ")" & _
                  " AND    (end_date is null or end_date>=" & sqlNow() & ")")

            Do While Not rs.Eof()
                tmp_id = rs("related_id")
                ' The comma goes before every id except the first. Example: rows A then B give
                ' 'A','B', with no leading comma.
                If ID_List <> "" Then
                    ID_List = ID_List + ","
                End If
                ID_List = ID_List + "'" + tmp_id + "'"
                rs.MoveNext()
            Loop
            rs.Close()
            rs = Nothing
        End With
        GetUserNativeIdentities = ID_List
    End Function

    '/// <summary>
    '/// Get all identities of the user as string separated by comma.
    '/// </summary>
    '/// <param name="userID">user ID or any ID.</param>
    '/// <returns>Identity ids separated by comma.</returns>
    Function GetIdentityListForUser(ByRef userID As String) As String
        ' Builds the user's full identity list. It starts with the direct aliases, adds the
        ' identity named World, and then repeatedly adds every identity that has any listed
        ' identity as a member, until a pass adds nothing. The result is stored per id in
        ' ArasUserIndentityDict, and later calls return it from there.
        Dim rs As InnovatorDataSet
        Dim ID_List As String
        Dim not_stop As Boolean
        ' On a cache hit the stored string is returned unchanged. Nothing in this class removes
        ' entries, so the first list computed for an id is the one returned for the lifetime of
        ' that dictionary.
        If CCO.Variables.ArasUserIndentityDict.Contains(userID) Then
            GetIdentityListForUser = CType(CCO.Variables.ArasUserIndentityDict.Item(userID), String)
            Exit Function
        End If

        ID_List = GetUserNativeIdentities(userID)

        With InnDatabase
            rs = .ExecuteSelect(" SELECT id " & _
                " FROM " & CCO.DB.tblIdentity & _
                " WHERE name='World'")
            ' World is appended whenever it exists. So a user with no alias rows still gets a
            ' non-empty list, and Authenticate's "does not belong to any Identity" check then
            ' passes.
            If Not rs.Eof Then
                If ID_List <> "" Then
                    ID_List = ID_List + ","
                End If
                ID_List = ID_List & "'" & rs("id") & "'"
            End If
            rs.Close()
            rs = Nothing


            ' This is a fixed-point expansion over membership rows. Each pass selects identities
            ' (source_id) that contain any listed identity and are not yet listed, and appends
            ' them. Example: the list 'U','W'; pass 1 finds G containing U, giving 'U','W','G';
            ' pass 2 finds D containing G; pass 3 finds nothing and the loop ends. NOT IN keeps
            ' ids from being added twice, so the loop stops once no new ids are found.
            If ID_List <> "" Then
                Do
                    rs = .ExecuteSelect(" SELECT DISTINCT source_id " & _
                        " FROM " & CCO.DB.tblMember & _
                        " WHERE (from_date is null or from_date<=" & sqlNow() & ")" & _
                        "   AND (end_date is null or end_date>=" & sqlNow() & ")" & _
                        "   AND related_id in (" + ID_List + ")" & _
                        "   AND NOT source_id IN (" + ID_List + ")")
                    ' not_stop is captured before the rows are read. A pass that returns no rows
                    ' ends the Do...Loop While after this iteration.
                    not_stop = Not rs.Eof()
                    Do While Not rs.Eof()
                        ID_List = ID_List & ",'" & rs("source_id") & "'"
                        rs.MoveNext()
                    Loop
                    rs.Close()
                    rs = Nothing
                Loop While (not_stop)
            End If
            ' Contains was checked at the top, so this id is not yet a key when Add runs. When
            ' there are no aliases and no World identity, the empty string is both cached and
            ' returned.
            CCO.Variables.ArasUserIndentityDict.Add(userID, ID_List)
            GetIdentityListForUser = ID_List
        End With
    End Function

    '/// <summary>
    '/// impersonate by given user and password.
    '/// </summary>
    '/// <param name="loginName">user name to impersonate by.</param>
    '/// <param name="password">user password to impersonate by.</param>
    '/// <returns>True is success, otherwise false. In all errors false.</returns>
    Function StartRunAs(ByRef loginName As String, ByRef password As String, ByRef logonEnabled As Boolean, ByVal impersonate As String) As Boolean
        ' Pushes an impersonation frame. It grows ArasRunAsArray by one slot, switches the current
        ' user through SetUserInfo, and on success stores {login, password, impersonate flag} in
        ' the new last slot. On failure the array is shrunk back, so its length only grows after a
        ' successful switch. StopRunAs pops frames from the same array.
        Dim runAsDepth As Integer
        Dim ret As Boolean
        ret = False

        ' UBound gives the last index, so the new frame goes at runAsDepth + 1. Example: an array
        ' holding only slot 0 has UBound 0, and the new frame goes into slot 1.
        runAsDepth = UBound(CCO.Variables.ArasRunAsArray)

        'increase size for 1
        ReDim Preserve CCO.Variables.ArasRunAsArray(runAsDepth + 1)

        ' Normalises the flag to exactly '0' or '1'. Any value other than '0', including an empty
        ' string, becomes '1'.
        If impersonate <> "0" Then impersonate = "1"

        ' The array is grown before the switch is attempted. If the switch fails, the ReDim
        ' Preserve in the else branch restores the previous upper bound and drops the unused slot.
        If CCO.Variables.SetUserInfo(loginName, password, logonEnabled) Then
            CCO.Variables.ArasRunAsArray(runAsDepth + 1) = New String() {loginName, password, impersonate}
            ret = True
        Else
            'reset the size
            ReDim Preserve CCO.Variables.ArasRunAsArray(runAsDepth)
        End If

        StartRunAs = ret
    End Function

    '/// <summary>
    '/// stop runned as. reset user.
    '/// eg: whether user runned as loged in user or void.
    '/// </summary>
    '/// <returns>True if success, not impersonate state is success. False only while on changing user.</returns>
    Function StopRunAs() As Boolean
        ' Pops one frame. When the depth is above 0, it switches back to the login and password in
        ' the frame just below the top. The array is shrunk by one whether or not that switch
        ' succeeds. Depth 0 means no run-as is active, and True is returned without touching the
        ' user. Example: at depth 2, frame 1's user is restored and UBound becomes 1.
        Dim runAsDepth As Integer
        Dim ret As Boolean
        ret = False
        runAsDepth = UBound(CCO.Variables.ArasRunAsArray)

        If runAsDepth > 0 Then
            ' Frame fields are index 0 login and index 1 password, as StartRunAs stores them. The
            ' third argument is False here. When the depth is 1 this reads slot 0, so that bottom
            ' slot must already hold a {login, password} array.
            If CCO.Variables.SetUserInfo(CCO.Variables.ArasRunAsArray(runAsDepth - 1)(0), CCO.Variables.ArasRunAsArray(runAsDepth - 1)(1), False) Then
                ret = True
            End If
            'reset the size
            ReDim Preserve CCO.Variables.ArasRunAsArray(runAsDepth - 1)
        Else 'already original user
            ret = True
        End If

        StopRunAs = ret
    End Function


    '/// <summary>
    '/// Gets logon_enabled field.
    '/// </summary>
    '/// <param name="loginName">user's login name.</param>
    '/// <returns>login_name, logon_enabled</returns>
    Function GetLoginInfoByUserLoginName(ByVal loginName As String) As String()
        ' Looks up logon_enabled for a login name, with the sqlNull() function turning a NULL into
        ' '0'. It returns three slots because ReDim retStrArr(2) gives indexes 0 to 2: slot 0 is
        ' the login name, slot 1 is logon_enabled, and slot 2 stays Nothing. When no user matches,
        ' every slot is Nothing.
        Dim retStrArr() As String
        Dim sql As String
        Dim rs As InnovatorDataSet

        With InnDatabase
            sql = " SELECT " + sqlNull() + "(logon_enabled,'0') logon_enabled " + _
                  " FROM " + CCO.DB.tblUser + _
                  " WHERE login_name='" + Replace(loginName, "'", "''") + "'"
            rs = .ExecuteSelect(sql)

            ' Upper bound 2 gives three elements, one more than the two that are filled. Callers
            ' that read only indexes 0 and 1 see the same fields as GetLoginInfoByUserID returns.
            ReDim retStrArr(2)
            If Not rs.Eof Then
                retStrArr(0) = loginName
                retStrArr(1) = rs("logon_enabled")
            End If

            ' The function result is assigned before the recordset is closed. The array already
            ' holds the values read from the row.
            GetLoginInfoByUserLoginName = retStrArr

            rs.Close()
            rs = Nothing
        End With
    End Function

    '/// <summary>
    '/// Gets dependent user info which are required for impersonate proccess.
    '/// </summary>
    '/// <param name="userID">user id to compare.</param>
    '/// <returns>login_name, logon_enabled</returns>
    Function GetLoginInfoByUserID(ByRef userID As String) As String()
        ' Same lookup keyed by user id, returning a two-element array {login_name, logon_enabled}
        ' with NULL logon_enabled read as '0'. When no user row matches, both elements are
        ' vbNullString, so a caller can test element 0 to detect a missing user.
        Dim rs As InnovatorDataSet
        Dim tmpSArr As String()

        With InnDatabase
            rs = .ExecuteSelect(" SELECT login_name, " + sqlNull() + "(logon_enabled,'0') logon_enabled " + _
                  " FROM " + CCO.DB.tblUser + _
                  " WHERE id='" + Replace(userID, "'", "''") + "'")

            If rs.Eof Then
                ReDim tmpSArr(1)
                tmpSArr(0) = vbNullString
                tmpSArr(1) = vbNullString
                GetLoginInfoByUserID = tmpSArr
            Else
                ReDim tmpSArr(1)
                tmpSArr(0) = rs("login_name")
                tmpSArr(1) = rs("logon_enabled")
                GetLoginInfoByUserID = tmpSArr
            End If
            rs.Close()
            rs = Nothing
        End With
    End Function

    '/// <summary>
    '/// Logs off the current user: unlocks the items locked by the user,
    '/// returns the license and abandons the session.
    '/// </summary>
    '/// <param name="inDom">Xml Request.</param>
    '/// <param name="outDom">Response Xml.</param>
    Sub Logoff(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Logoff runs three steps in order. First it unlocks every item for which the user has a
        ' LockedItems row, unless the request asks to skip this. Then it returns the license slot
        ' recorded under this session's Application key. Finally it abandons the session and
        ' replies 'ok'. The abandon comes after arasSESSID has been read to build the license key.
        Dim userKey As String
        Dim itemTypeTable As String
        Dim tmprs As InnovatorDataSet
        Dim tmpItemDom As XmlDocument
        Dim tmpResultDom As XmlDocument
        Dim tmpItemID As String
        Dim tmpItemTypeName As String
        Dim tmpBody As XmlElement
        Dim tmpItem As XmlElement

        ' A logoff element with skip_unlock='1' anywhere in the request skips the unlock pass. Any
        ' other value, or no attribute, runs it.
        If IsNothing(inDom.SelectSingleNode("//logoff[@skip_unlock='1']")) Then
            tmpItemDom = CreateXMLDocument()
            tmpResultDom = CreateXMLDocument()

            ' get list of locked items
            itemTypeTable = InnDatabase.GetTableName("ITEMTYPE")

            ' Joins the user's LockedItems rows to the ITEMTYPE table. In those rows, source_id is
            ' the locked item and source_type is its ItemType id. The join yields the type name
            ' that each unlock request needs.
            tmprs = InnDatabase.ExecuteSelect(" SELECT a.source_id itemID, " & itemTypeTable & ".name itemTypeName" & _
                    " FROM " & itemTypeTable & _
                    ", (SELECT source_id, source_type " & _
                             " FROM " & InnDatabase.GetTableName("LockedItems") & _
                                            " WHERE related_id='" & GetUserID() & "')" & _
                                            " a WHERE " & itemTypeTable & ".id=a.source_type")

            While Not tmprs.Eof
                ' The two-argument reads supply '' as a default. Rows with a missing id or type
                ' name are then skipped by the check below instead of being sent to UnlockItem.
                tmpItemID = tmprs("itemID", "")
                tmpItemTypeName = tmprs("itemTypeName", "")

                If (tmpItemID <> "" And tmpItemTypeName <> "") Then
                    ' and unlock item
                    tmpBody = CCO.XML.MakeBody(tmpItemDom)
                    tmpItem = tmpItemDom.CreateElement("Item")
                    tmpItem.SetAttribute("id", tmpItemID)
                    tmpItem.SetAttribute("type", tmpItemTypeName)
                    tmpBody.AppendChild(tmpItem)

                    CCO.ItemMethods.UnlockItem(tmpItemDom, tmpResultDom)
                End If
                tmprs.MoveNext()
            End While
            tmprs.Close()
            tmprs = Nothing

            tmpItemDom = Nothing
            tmpResultDom = Nothing
        End If

        ' return back license
        userKey = "aras_user_" & CCO.Session("arasSESSID")
        If Not IsNothing(CCO.Application(userKey)) Then

            ' The slot is returned only for license types other than 'Unlimited', and only while
            ' lic_count is below lic_max, so the free count never rises above the maximum.
            ' Example: with lic_max 10 and lic_count 10, neither the entry nor the count changes,
            ' because Remove is inside this condition too.
            If CStr(CCO.Application("lic_type")) <> "Unlimited" AndAlso _
            CInt(CCO.Application("lic_count")) < CInt(CCO.Application("lic_max")) Then
                ' add licence count after removing user
                CCO.Application.Lock()

                ' After the entry is removed, a later Authenticate call with this session id fails
                ' its IsNothing check and reports "You are disconnected".
                CCO.Application.Contents.Remove(userKey)
                CCO.Application("lic_count") = CInt(CCO.Application("lic_count")) + 1

                CCO.Application.UnLock()
            End If
        End If

        'AbandonSession with another process of aras components on server
        'will cause the Session("oSERVER") of aras components on server lost .
        CCO.Startup.session_abandon()
        CCO.XML.MakeResponseMessage(outDom, "ok")
    End Sub

    '/// <summary>
    '/// Insert data into ACCESS table under significant SOURCE_ID, RELATED_ID.
    '/// </summary>
    '/// <param name="itemID">related ID as significant SOURCE_ID.</param>
    '/// <param name="typeID">Type which for searching for triggers by ITEMTYPE field.</param>
    '/// <param name="identityID">related ID as significant RELATED_ID.</param>
    '/// <param name="lIP">related ZONE.</param>
    '/// <param name="pAdd">Allow right.</param>
    '/// <param name="pUpdate">Update right.</param>
    '/// <param name="pDelete">Delete right.</param>
    '/// <param name="pGet">Read right.</param>
    Sub setPerms(ByRef itemID As String, ByRef typeID As String, ByRef identityID As String, ByRef lIP As String, _
                 ByRef pAdd As String, ByRef pUpdate As String, ByRef pDelete As String, ByRef pGet As String, _
                 ByRef fromDate As String, ByRef toDate As String)
        ' Inserts one Access row for an item and an identity, with the four rights flags, a zone
        ' and a date window. When the item's type uses its source's access (use_src_access '1'),
        ' nothing is written. The row id comes from permissionsincNewID.
        Dim ItemType As XmlElement
        Dim TypeName As String
        Dim insertSql As String
        Dim tmpID As String
        Dim instance_data As String
        Dim use_src_access As String
        ' Get type info
        ItemType = GetItemTypeFromCache(typeID, "id")
        ' The type is looked up by id, and GetAttribute is called on the result directly. So
        ' typeID must name an ItemType that GetItemTypeFromCache can return.
        TypeName = ItemType.GetAttribute("name")
        instance_data = ItemType.GetAttribute("instance_data")
        use_src_access = ItemType.GetAttribute("use_src_access")

        If use_src_access = "1" Then Exit Sub

        With InnDatabase
            tmpID = permissionsincNewID()
            ' The column order matters. The values follow can_add, can_update, can_delete,
            ' can_get, id, source_id, related_id and zone, and then from_date and end_date are
            ' appended below. The string is left open after zone so the date branches can finish
            ' it.
            insertSql = "INSERT INTO " & CCO.DB.tblAccess & " (can_add, " & _
                "can_update, can_delete, can_get, id , " & _
                "source_id, related_id, zone, from_date, end_date) " & _
                "VALUES ('" & pAdd & "','" & pUpdate & _
                "','" & pDelete & "','" & pGet & _
                "','" & tmpID & _
                "','" & itemID & "','" & identityID & _
                "','" & lIP & "'"


            ' An empty fromDate means the window starts now. sqlNow() is inserted, followed by a
            ' comma for end_date.
            If fromDate = "" Then
                insertSql = insertSql & "," & sqlNow() & ","
            Else
                ' A date that contains a dot is read as day.month.year. The day and month are
                ' swapped and only the last two characters of the year are kept. Example:
                ' 'DD.MM.YYYY' becomes 'MM/DD/YY'.
                If InStr(fromDate, ".") > 0 Then
                    ' convert euro format to us
                    fromDate = Mid(fromDate, 4, 2) & "/" & Left(fromDate, 2) & "/" & Right(fromDate, 2)
                End If
                ' sqlCast wraps the quoted string in a cast to the date type. Because fromDate is
                ' ByRef, the caller's variable is replaced by this cast expression as well.
                fromDate = CCO.DB.sqlCast("'" & fromDate & "'", "date")
                insertSql = insertSql & "," & fromDate & ","
            End If

            ' An empty toDate stores a NULL end_date, which gives an open-ended window. Otherwise
            ' the cast date closes the VALUES list. The comma before it was already written by the
            ' from_date branch.
            If toDate = "" Then
                insertSql = insertSql & "NULL)"
            Else
                If InStr(toDate, ".") > 0 Then
                    ' convert euro format to us
                    toDate = Mid(toDate, 4, 2) & "/" & Left(toDate, 2) & "/" & Right(toDate, 2)
                End If
                toDate = CCO.DB.sqlCast("'" & toDate & "'", "date")
                insertSql = insertSql & toDate & ")"
            End If

            .ExecuteSQL(insertSql)
        End With
    End Sub

    '/// <summary>
    '/// Gets permissions for user. Get permissions for client usage.
    '/// </summary>
    '/// <param name="inDom">Xml Request.</param>
    '/// <param name="outDom">Response Xml.</param>
    '/// <remarks>Response Xml contains "1" if all requested access types are allowed, otherwise "0".</remarks>
    Sub GetPermissionsForClient(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
        ' Answers a client with '1' only when every access type in the Item's access_type
        ' attribute is granted. The types are separated by '|'. The answer is '0' on the first
        ' denial, or when the Item, its id, or a needed ItemType cannot be found. can_add is
        ' checked against an ItemType, and every other type against the item itself.
        Dim itemNode As XmlElement
        Dim access_types() As String
        Dim j As Integer
        Dim ItemID As String
        Dim ItemTypeID As String
        Dim ItemTypeName As String
        Dim access_type As String
        Dim allowed_access As Boolean
        Dim itemtype As XmlElement
        Dim resStr As String

        itemNode = CType(inDom.SelectSingleNode("//Item"), XmlElement)
        ' Without an Item element, or below without an id, '0' is sent and no permission query
        ' runs.
        If IsNothing(itemNode) Then
            CCO.XML.MakeResponseMessage(outDom, "0")
            Exit Sub
        End If

        ItemID = itemNode.GetAttribute("id")
        ItemTypeID = itemNode.GetAttribute("typeId")
        ItemTypeName = itemNode.GetAttribute("type")

        If ItemID = "" Then
            CCO.XML.MakeResponseMessage(outDom, "0")
            Exit Sub
        End If

        resStr = "1"

        ' Splitting an empty attribute yields one empty-string element, so the loop still runs
        ' once with access_type ''. Example: 'can_get|can_update' checks two types in that order.
        access_types = Split(itemNode.GetAttribute("access_type"), "|")

        For j = 0 To UBound(access_types)
            access_type = access_types(j)
            ' Only types other than can_add need an ItemType id. When typeId is missing, it is
            ' resolved once from the type name. The resolved id then stays in ItemTypeID for the
            ' remaining access types.
            If (ItemTypeID = "") AndAlso (access_type <> "can_add") Then
                If (ItemTypeName = "") Then
                    CCO.XML.MakeResponseMessage(outDom, "0")
                    Exit Sub
                Else
                    itemtype = GetItemTypeFromCache(ItemTypeName, "name")
                    If IsNothing(itemtype) Then
                        CCO.XML.MakeResponseMessage(outDom, "0")
                        Exit Sub
                    Else
                        ItemTypeID = itemtype.GetAttribute("id")
                    End If
                End If
            End If
            ' For can_add, GetPermissions reads its first argument as an ItemType id. It gets the
            ' typeId when known, otherwise the item id itself.
            If access_type = "can_add" Then
                If ItemTypeID <> "" Then
                    ' Passing Nothing as the second argument makes TopID Nothing inside
                    ' GetPermissions. Its relationship source-access branch is then skipped, and
                    ' the plain ItemType can_add check runs.
                    allowed_access = GetPermissions(ItemTypeID, Nothing, access_type, outDom)
                Else
                    allowed_access = GetPermissions(ItemID, Nothing, access_type, outDom)
                End If
            Else
                allowed_access = GetPermissions(ItemID, ItemTypeID, access_type, outDom)
            End If
            ' One denial ends the loop. resStr stays '1' only if every listed type passed.
            If Not allowed_access Then
                resStr = "0"
                Exit For
            End If
        Next
        CCO.XML.MakeResponseMessage(outDom, resStr)
    End Sub

    '/// <summary>
    '/// Checks permission on item and returns true/false.
    '/// </summary>
    '/// <param name="itemID">item id.</param>
    '/// <param name="ItemTypeID">type id.</param>
    '/// <param name="permissionType">Item Type permission.</param>
    '/// <param name="outDom">ByRef out message.</param>
    '/// <returns>True if success, else false.</returns>
    '/// <remarks>Set out message fault.</remarks>
    Function GetPermissions(ByVal itemID As String, ByVal ItemTypeID As String, ByVal permissionType As String, ByRef outDom As XmlDocument) As Boolean
        ' Decides one permission for the current user. Members of the root identity are allowed at
        ' once. can_add is checked on an ItemType, or as can_update on the source item for
        ' relationships that use source access. Other types walk from a relationship item up
        ' through its source items until a non-relationship item decides, or a relationship's own
        ' permission grants or denies access.
        Dim ItemType As XmlElement
        Dim Cnt As Long
        Dim ItemTypeName As String
        Dim ItemTypeIsRelationship As String
        Dim InstanceDataTable As String
        Dim UseSourceAccess As String
        Dim PermissionsEnabled As Boolean
        Dim ItemList As String
        Dim TopID As String
        Dim targetDb As InnovatorDatabase = InnDatabase
        Dim tmpSource_id As String
        Dim errstr As String
        Dim res As Boolean
        Dim rel As XmlElement
        Dim rrs As InnovatorDataSet
        Dim sqlstr As String
        Dim ParentItemTypeName As String
        ' outDom is reset first. The error branches below write a numbered fault into it while the
        ' result stays False, so callers get both the answer and a reason.
        outDom.LoadXml("<empty />")

        '-- for identity root bypass
        ItemList = GetIdentityListForUser(GetUserID())

        ' The root bypass is a substring search in the quoted list done by IdentityListHasId. It
        ' relies on GetIdentityIDbyName returning the root identity's id.
        If IdentityListHasId(ItemList, GetIdentityIDbyName(Constants.root_identity_name)) Then
            GetPermissions = True
            Exit Function
        End If

        GetPermissions = False

        ' In this branch itemID is an ItemType id. ItemTypeID, kept as TopID, is the id of the
        ' source item whose can_update is checked, or Nothing.
        If permissionType = "can_add" Then
            TopID = ItemTypeID
            ' GetAttribute is called on the lookup result directly, so itemID must be an existing
            ' ItemType id here.
            ItemType = GetItemTypeFromCache(itemID, "id")
            ItemTypeName = ItemType.GetAttribute("name")
            ItemTypeIsRelationship = ItemType.GetAttribute("is_relationship")
            InstanceDataTable = ItemType.GetAttribute("instance_data")
            UseSourceAccess = ItemType.GetAttribute("use_src_access")
            If ItemTypeIsRelationship = "1" And ItemTypeName <> "RelationshipType" Then 'relationship
                If Not IsNothing(TopID) And UseSourceAccess = "1" Then

                    'the second argument of GetRelTypeFromCache must be "relationship_id"
                    rel = CCO.Cache.GetRelTypeFromCache(itemID, "relationship_id")
                    ' A relationship whose RelationshipType has no source_id may always be added.
                    If rel.GetAttribute("source_id") = "" Then
                        GetPermissions = True
                        Exit Function
                    Else
                        tmpSource_id = rel.GetAttribute("source_id")
                        ItemType = GetItemTypeFromCache(tmpSource_id, "id")
                        If Not IsNothing(ItemType) Then
                            ' Adding a relationship under source access requires can_update on the
                            ' source item TopID, evaluated with the source ItemType.
                            GetPermissions = GetPermissionsEx(ItemType, TopID, ItemList, "can_update")
                            Exit Function
                        End If
                    End If
                End If
            End If
            ' Plain case: the 'ItemType' ItemType is passed with the target ItemType id as itemID,
            ' so GetPermissionsEx counts CAN_ADD rows on that ItemType. This line is also reached
            ' when the source ItemType lookup above returns Nothing.
            GetPermissions = GetPermissionsEx(GetItemTypeFromCache("ItemType", "name"), itemID, ItemList, "can_add")
        Else
            ' ACCESS
            ItemType = GetItemTypeFromCache(ItemTypeID, "id")

            ' When the ItemType is missing, fault 2 is written and the False set above is
            ' returned.
            If IsNothing(ItemType) Then
                errstr = CCO.ErrorLookup.Lookup("GetPermissions_FailedGetItemTypeWithID", ItemTypeID)
                SetErrorMessage(outDom, 2, errstr, "Permissions: GetPermissions: GetItemTypeFromCache of ID " & ItemTypeID & " return Nothing.")
            Else
                ItemTypeName = ItemType.GetAttribute("name")
                ItemTypeIsRelationship = ItemType.GetAttribute("is_relationship")
                UseSourceAccess = ItemType.GetAttribute("use_src_access")
                ' Cnt counts the source hops taken. At 0 the requested type is checked, and after
                ' any hop every type except can_get is asked as can_update. TopID collects the
                ' visited item ids. Example: A with source S gives 'A' then 'A,S'; if S led back
                ' to A, InStr would find A, the loop would end, and the result would stay False.
                Cnt = 0
                TopID = ""
                Do Until InStr(TopID, itemID) > 0
                    If TopID <> "" Then
                        TopID = TopID + ","
                    End If
                    TopID = TopID + itemID
                    ' Reaching a non-relationship type ends the walk, and that item's permission
                    ' is the answer. Example: can_delete on a relationship with use_src_access '1'
                    ' can reach the parent, which is then asked for can_update.
                    If ItemTypeIsRelationship = "0" Then
                        If (Not Cnt = 0) And permissionType <> "can_get" Then
                            permissionType = "can_update"
                        End If
                        GetPermissions = GetPermissionsEx(ItemType, itemID, ItemList, permissionType)
                        Exit Function
                    Else
                        ' if relationship then get source item id
                        ItemType = GetItemTypeFromCache(ItemTypeID, "id")
                        If ItemType Is Nothing Then
                            errstr = CCO.ErrorLookup.Lookup("GetPermissions_FailedGetItemTypeWithID", ItemTypeID)
                            SetErrorMessage(outDom, 3, errstr, "Permissions: GetPermissions: GetItemTypeFromCache of ID " & ItemTypeID & " return Nothing.")
                            Exit Do
                        End If
                        ItemTypeName = ItemType.GetAttribute("name")
                        ItemTypeIsRelationship = ItemType.GetAttribute("is_relationship")
                        UseSourceAccess = ItemType.GetAttribute("use_src_access")
                        InstanceDataTable = ItemType.GetAttribute("instance_data")
                        ' A relationship's own permission applies only when use_src_access is '0'.
                        PermissionsEnabled = (UseSourceAccess = "0")
                        ' For a RelationshipType item that uses source access, access is granted
                        ' when the relationship type cached under this item id has no source_id.
                        If Not (PermissionsEnabled) And ItemTypeName = "RelationshipType" Then
                            rel = CCO.Cache.GetRelTypeFromCache(itemID, "id")
                            If Not IsNothing(rel) Then
                                PermissionsEnabled = (rel.GetAttribute("source_id") = "")
                                If PermissionsEnabled Then
                                    GetPermissions = True
                                    Exit Function
                                End If
                            End If

                        End If
                        ' Within the relationship walk, items of these four types are allowed
                        ' whatever their permission says.
                        If ItemTypeName = "Access" Or ItemTypeName = "Desktop" Or ItemTypeName = "LockedItems" Or ItemTypeName = "Workflow" Then
                            GetPermissions = True
                            Exit Function
                        End If
                        If PermissionsEnabled Then
                            'gettig Itemtype permission
                            Dim strtemp As String
                            strtemp = permissionType
                            If (Not Cnt = 0) And permissionType <> "can_get" Then
                                strtemp = "can_update"
                            End If
                            ' Cnt above 0 means this relationship was reached from a child, so
                            ' anything except can_get is asked as can_update.
                            res = GetPermissionsEx(ItemType, itemID, ItemList, strtemp)
                            If res Then
                                GetPermissions = True
                                Exit Function
                            End If
                            ' Inside this If, use_src_access is '0', so a denial from the
                            ' relationship's own permission is final and no source item is
                            ' consulted.
                            If UseSourceAccess = "0" Then
                                GetPermissions = False
                                Exit Function
                            End If
                        End If

                        ' get source item
                        rel = CCO.Cache.GetRelTypeFromCache(ItemTypeID, "relationship_id")
                        If Not rel Is Nothing Then
                            ItemTypeID = rel.GetAttribute("source_id")
                            ParentItemTypeName = rel.GetAttribute("parent_itemtype_name")
                        Else
                            errstr = CCO.ErrorLookup.Lookup("GetPermissions_GetRelTypeFailed", ItemTypeName)
                            SetErrorMessage(outDom, 4, errstr, "Permissions: GetPermissions: relationshipType for " & ItemTypeName & " not found.")
                            Exit Do
                        End If
                        ' Step 2: the relationship row's source_id becomes the next item id.
                        ' InstanceDataTable was set above from the current type's instance_data.
                        sqlstr = " SELECT source_id " & _
                                    " FROM " & InnDatabase.GetTableName(InstanceDataTable) & _
                                    " WHERE id='" & Replace(itemID, "'", "''") & "'"
                        rrs = targetDb.ExecuteSelect(sqlstr)

                        Dim bEof As Boolean
                        bEof = rrs.Eof
                        ' bEof ends up True both when there is no row and when source_id is NULL.
                        ' Either case writes fault 5 and leaves the loop with False.
                        If Not bEof Then
                            bEof = rrs.IsNull(0)
                            If bEof Then
                                tmpSource_id = ""
                            Else
                                tmpSource_id = rrs(0)
                            End If
                        End If
                        rrs.Close()
                        If bEof Then
                            errstr = CCO.ErrorLookup.Lookup("GetPermissions_FailedGetSourceItem", ItemTypeName)
                            SetErrorMessage(outDom, 5, errstr, "Permissions: GetPermissions: source item for " & ItemTypeName & " not found.")
                            Exit Do
                        End If

                        ' Stops with False when the item id equals the source ItemType id, or when
                        ' the type's name equals the parent type name, so a relationship does not
                        ' resolve to itself.
                        If itemID = ItemTypeID Or ItemTypeName = ParentItemTypeName Then
                            GetPermissions = False
                            Exit Function
                        End If
                        ' Step 3: move to the source item and its type, and raise Cnt so later
                        ' checks use can_update. The loop condition then tests the new id against
                        ' TopID.
                        itemID = tmpSource_id
                        ItemType = GetItemTypeFromCache(ItemTypeID, "id")
                        If ItemType Is Nothing Then
                            errstr = CCO.ErrorLookup.Lookup("GetPermissions_FailedGetSourceItem", ItemTypeName)
                            SetErrorMessage(outDom, 6, errstr, "Permissions: GetPermissions: source item for " & ItemTypeName & " not found.")
                            Exit Do
                        Else
                            ItemTypeName = ItemType.GetAttribute("name")
                            ItemTypeIsRelationship = ItemType.GetAttribute("is_relationship")
                            Cnt = Cnt + 1
                        End If
                    End If
                Loop
            End If
        End If
    End Function

    '/// <summary>
    '/// Checks permissionType for given ItemType and id
    '/// </summary>
    '/// <param name="ItemType">item type.</param>
    '/// <param name="itemID">item id.</param>
    '/// <param name="identityList">Has to be full ids list.</param>
    '/// <param name="permissionType">Item Type permission.</param>
    '/// <returns>True if the permission is granted.</returns>
    Function GetPermissionsEx(ByRef ItemType As XmlElement, ByRef itemID As String, ByRef identityList As String, ByRef permissionType As String) As Boolean
        ' Returns True when the chosen query yields a value above 0. For can_add it counts CAN_ADD
        ' rows for itemID that are allowed to any identity in the list. For other types it calls
        ' the database permissions function on the item's row. For can_update on a Permission item
        ' by an admin-identity user, a private Permission adds 1 to the function's value.
        Dim PermissionValue As Long
        Dim readOnly_tmp As Boolean
        Dim sql As String
        Dim instanceDataTable As String
        Dim tmprs As InnovatorDataSet

        GetPermissionsEx = False
        PermissionValue = 0
        readOnly_tmp = True
        ' readOnly_tmp marks that sql still holds a query to run at the end: either the can_add
        ' count or the private-Permission query. It is cleared when the function value alone
        ' decides.
        If permissionType = "can_add" Then
            sql = " SELECT COUNT(*) " & _
                " FROM " & InnDatabase.GetTableName("CAN_ADD") & _
                " WHERE source_id='" & Replace(itemID, "'", "''") & "' " & _
                " AND can_add='1'" & _
                "   AND related_id IN (" & identityList & ")"
        Else
            Dim getPermissionSql As String = "SELECT {0}('{1}',id,permission_id,created_by_id,managed_by_id,owned_by_id,'{2}', '{3}', '{4}') c FROM {5} WHERE id='{6}'"
            ' The function takes identities without quotes, so the quotes are stripped and the
            ' list is cut to MAX_IDENTITY_LIST_LENGTH characters. Example: 'A','B' (with quotes)
            ' becomes A,B.
            Dim modifiedidentityList As String = identityList.Replace("'", "")
            If (modifiedidentityList.Length > InnovatorDatabase.PermissionsFunction.MAX_IDENTITY_LIST_LENGTH) Then
                modifiedidentityList = modifiedidentityList.Substring(0, InnovatorDatabase.PermissionsFunction.MAX_IDENTITY_LIST_LENGTH)
            End If

            instanceDataTable = InnDatabase.GetTableName(ItemType.GetAttribute("instance_data"))
            ' Format slots: {0} function name, {1} permission type, {2} identity list, {3} user
            ' IP, {4} user id, {5} instance table, {6} item id. When no row is found,
            ' PermissionValue stays 0, which means denied.
            sql = String.Format(getPermissionSql, InnovatorDatabase.PermissionsFunction.FullName, Replace(permissionType, "'", "''"), modifiedidentityList, CCO.Variables.GetUserIPAddr(), GetUserID(), instanceDataTable, Replace(itemID, "'", "''"))
            tmprs = InnDatabase.ExecuteSelect(sql)
            If Not tmprs.Eof() Then
                PermissionValue = tmprs.Item(0)
            End If
            tmprs.Close()
            ' For an admin updating a Permission item, the count of that item being private (0 or
            ' 1) is added to the function value. Example: function value 0 and is_private '1' give
            ' 1, so the result is True.
            If permissionType = "can_update" AndAlso ItemType.GetAttribute("name") = "Permission" AndAlso UserHasAdminIdentity() Then
                sql = " SELECT " & _
                 " (SELECT COUNT(*) " & _
                 " FROM " & instanceDataTable & _
                 " WHERE id='" & Replace(itemID, "'", "''") & "'" & _
                 " AND is_private='1')" & _
                 " + " & PermissionValue & CCO.DB.sqlSelectFromNothing()
            Else
                readOnly_tmp = False
            End If
        End If
        If readOnly_tmp Then
            tmprs = InnDatabase.ExecuteSelect(sql)
            If Not tmprs.Eof() Then
                PermissionValue = tmprs.Item(0)
            End If
            tmprs.Close()
        End If
        tmprs = Nothing

        ' Any positive count or function value grants the permission, so several matching rows
        ' still give True.
        GetPermissionsEx = (PermissionValue > 0)
    End Function

    '/// <summary>
    '/// Makes part of the SQL statement for the permission check in the specified query.
    '/// The result statement checks whether a specified identity has given permissions for specified items.
    '/// The result EXISTS() will be translated as a boolean value (1 or 0) by SQL server.
    '/// </summary>
    '/// <param name="targetTblNameOrAlias">Name or alias of the table or query that will will be checked for the permissions.</param>
    '/// <param name="permType">Permission type: can_add, can_get, can_update, can_delete.</param>
    '/// <param name="identityList">Current identity in the aras_authentication context.</param> 
    '/// <remarks>
    '///    This function must be used for the permissions checking in the API. The function includes checking of the ACL for the final object.
    '///    Use getPermissionsSQL for partial permission checks (i.e. for case when should be checked ACL of the parent object)
    '///    The parameters are assumed as already escaped for a direct inserting into the SQL statement. If some of them were (or might be) be build
    '///    from the end-user data then it's escaping must be done by the caller of this function.
    '///    ACCESS table alias in a result expression is 'a'. Be sure not to use this alias in your SQL statement where this expression is included.
    '/// </remarks>
    Friend Function getExistsPermissionSQL(ByVal targetTblNameOrAlias As String, ByVal permType As String, ByVal identityList As String, ByVal ownedByIdClause As String, ByVal managedByIdClause As String) As String

        ' Builds an EXISTS predicate over the Access table aliased a, joined through the target's
        ' permission_id. A row matches when its permType column is '1' and its zone is null or a
        ' prefix of the user's IP. Its identity must then be in the list, or be Creator when the
        ' target was created by this user, or be Owner or Manager when the owned-by or managed-by
        ' clause is in the list. Example: zone 'X' matches any IP that starts with 'X'.
        Return String.Format( _
               " EXISTS (SELECT id " & _
               " FROM {0} a " & _
               " WHERE a.source_id={1}.permission_id " & _
               "   AND a.{2}='1' " & _
               "   AND (a.zone IS NULL or a.zone = SUBSTRING('{3}',1,LEN(a.zone))) " & _
               "  AND (a.related_id IN ({4}) " & _
               "         OR ({1}.created_by_id='{5}' AND a.related_id=(SELECT id FROM {6} WHERE name='Creator')) " & _
               "        OR ({7} IN ({4}) AND a.related_id=(SELECT id FROM {6} WHERE name='Owner')) " & _
               "        OR ({8} IN ({4}) AND a.related_id=(SELECT id FROM {6} WHERE name='Manager'))" & _
               "))", CCO.DB.tblAccess, targetTblNameOrAlias, permType, CCO.Variables.GetUserIPAddr(), identityList, GetUserID(), CCO.DB.tblIdentity, ownedByIdClause, managedByIdClause)
    End Function

    '/// <summary>
    '/// Update item can_get, can_update, can_delete permission for identity.
    '/// </summary>
    '/// <param name="itemID">ID of item who's permission will be changed in system.</param>
    '/// <param name="ctName">Name of type with which current identity can access to item.</param>
    '/// <param name="identityName">Identity name for which will be wriiten right.</param>
    '/// <param name="can_get">Read right.</param>
    '/// <param name="can_update">Update right.</param>
    '/// <param name="can_delete">Delete right.</param>
    Function updateItemAccess(ByRef itemID As String, ByRef ctName As String, ByRef identityName As String, _
                     ByRef can_get As String, ByRef can_update As String, ByRef can_delete As String) As Boolean
        ' Sets can_get, can_update and can_delete for one identity on one Access source. It
        ' resolves the identity and ItemType by name. Then it purges the existing Access row when
        ' all three values are '0', updates the row otherwise, or inserts a new row through
        ' setPerms when none exists. It returns False when a lookup fails or the purge or update
        ' reports a fault.
        Dim rs As InnovatorDataSet
        Dim sqlstr As String
        Dim identityID As String
        Dim typeID As String
        Dim outDom As XmlDocument
        Dim itemType As XmlElement
        Dim resultDom As XmlDocument
        Dim retValue As Boolean = True

        With InnDatabase
            outDom = CreateXMLDocument()
            resultDom = CreateXMLDocument()

            ' Get identity id by name
            sqlstr = " SELECT id " & _
                    " FROM " & CCO.DB.tblIdentity & _
                    " WHERE  name='" & Replace(identityName, "'", "''") & "'"
            rs = .ExecuteSelect(sqlstr)

            If Not rs.Eof Then
                identityID = rs(0)
            Else
                retValue = False
                ' GoTo ExitImm jumps straight to the return with retValue False, so nothing is
                ' written.
                GoTo ExitImm
            End If

            ' Get item type id by name
            itemType = GetItemTypeFromCache(ctName, "name")

            If Not (itemType Is Nothing) Then
                typeID = itemType.GetAttribute("id")
            Else
                retValue = False
                GoTo ExitImm
            End If

            ' Get access item id
            sqlstr = " SELECT id " & _
                " FROM " & CCO.DB.tblAccess & _
                " WHERE  source_id='" & Replace(itemID, "'", "''") & "' AND    related_id=( SELECT id " & _
                " FROM " & CCO.DB.tblIdentity & _
                " WHERE name='" & Replace(identityName, "'", "''") & "')"
            rs = .ExecuteSelect(sqlstr)

            ' Only the first matching Access row is changed.
            If Not (rs.Eof) Then 'update or delete access item
                If (can_get = "0") And (can_update = "0") And _
                   (can_delete = "0") Then 'delete access
                    outDom.LoadXml("<Item type='Access' id='" & rs(0) & "' action='purge' />")
                    CCO.ItemMethods.PurgeItem(outDom, resultDom)
                    ' A Fault element whose faultcode is not '0' counts as a failure.
                    If Not (resultDom.SelectSingleNode("/Envelope/Body/Fault[faultcode!='0']") Is Nothing) Then
                        retValue = False
                    End If
                Else
                    outDom.LoadXml("<Item type='Access' id='" & rs(0) & "' action='update' >" + _
                                   "  <can_get>" + can_get + "</can_get>" + _
                                   "  <can_update>" + can_update + "</can_update>" + _
                                   "  <can_delete>" + can_delete + "</can_delete>" + _
                                   "</Item>")
                    CCO.UpdateItem.UpdateItem(outDom, resultDom)

                    If Not (resultDom.SelectSingleNode("/Envelope/Body/Fault[faultcode!='0']") Is Nothing) Then
                        retValue = False
                    End If
                End If
            Else 'insert access item
                ' Insert path: zone '' and no dates, so setPerms writes sqlNow() as from_date and
                ' a NULL end_date, with can_add '0'. The argument order maps can_update,
                ' can_delete and can_get onto pUpdate, pDelete and pGet. This path runs even when
                ' all three values are '0', and it reports True.
                setPerms(itemID, typeID, identityID, "", "0", can_update, can_delete, can_get, "", "")
            End If
        End With

ExitImm:
        updateItemAccess = retValue
    End Function

    '/// <summary>
    '/// Checks can_get, can_update, can_delete permission on a property.
    '/// </summary>
    '/// <param name="propertyName">Name of property who's permission will be checked.</param>
    '/// <param name="ItemTypeID">ID of type which owns the property.</param>
    '/// <param name="permissionType">Checked permission can_get or can_update or can_delete</param> 
    '/// <param name="outDom">Xml with errors if they occure.</param>
    '/// <returns>True if has permission. For can_get also true when no access is defined for the property.</returns>
    Function getPermissionForProperty(ByVal propertyName As String, ByVal ItemTypeID As String, ByVal permissionType As String, ByRef outDom As XmlDocument) As Boolean
        ' Counts Access rows on the Property row (propertyName under the ItemType) that grant
        ' permissionType to any of the user's identities from a matching zone. One or more rows
        ' give True. Zero gives False, except for can_get, where a property with no Access rows at
        ' all is readable by default.
        Dim rs As InnovatorDataSet
        Dim itemlist As String
        Dim targetDB As InnovatorDatabase = InnDatabase
        Dim sqlstr As String
        Dim DB_Prop As Integer


        getPermissionForProperty = False
        ' permissionType is placed in the SQL as a column name, so it must contain only letters,
        ' digits and underscores. Anything else returns False before any query runs.
        If Not IsColumnName(permissionType) Then
            Exit Function
        End If
        itemlist = GetIdentityListForUser(GetUserID)
        sqlstr = " SELECT Count(*) " & _
                       " FROM " & CCO.DB.tblAccess & _
                       " WHERE source_id=(" & _
                       "   SELECT id " & _
                       "   FROM " & InnDatabase.GetTableName("PROPERTY") & _
                       "   WHERE  name='" & Replace(propertyName, "'", "''") & "' " & _
                       "   AND    source_id='" & Replace(ItemTypeID, "'", "''") & "')" & _
                       "   AND  related_id IN (" & itemlist & ") " & _
                       "   AND " & permissionType & "='1'"

        ' zone check
        sqlstr = sqlstr & " and (zone=Left('" & CCO.Variables.GetUserIPAddr & "',Len(zone))" & _
                 " or zone is null)"

        rs = targetDB.ExecuteSelect(sqlstr)
        ' COUNT(*) always returns one row, so rs(0) is read without an Eof check.
        DB_Prop = CInt(rs(0))
        If DB_Prop = 0 Then
            getPermissionForProperty = False

            'by default must be able to get information regarding all properties
            If permissionType = "can_get" Then
                sqlstr = " SELECT count(*) " & _
                       " FROM " & CCO.DB.tblAccess & _
                       " WHERE  source_id=(" & _
                       "   SELECT id " & _
                       "   FROM " & InnDatabase.GetTableName("PROPERTY") & _
                       "   WHERE  name='" & Replace(propertyName, "'", "''") & "' " & _
                       "   AND    source_id='" & Replace(ItemTypeID, "'", "''") & "')"
                DB_Prop = CInt(targetDB.ExecuteSelect(sqlstr)(0))
                ' Example: a property with no Access rows gives a count of 0, so can_get is True.
                ' One Access row for some other identity gives 1, so can_get is False.
                getPermissionForProperty = (DB_Prop = 0)
            End If
        Else
            getPermissionForProperty = True
        End If

        rs = Nothing
    End Function

    Private Function IsColumnName(ByVal name As String) As Boolean
        Dim ch As Char
        ' Nothing or an empty string fails. Char.IsLetterOrDigit accepts Unicode letters and
        ' digits as well as ASCII ones.
        If name Is Nothing OrElse name.Length = 0 Then Return False
        For Each ch In name
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then Return False
        Next
        Return True
    End Function

    Public Sub Invoke_GetIdentityList(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

        ' Public entry point that passes both documents straight to GetIdentityList.
        GetIdentityList(itemDom, responseDom)

    End Sub

    '/// <summary>
    '/// get identity list for user
    '/// </summary>
    '/// <param name="itemDom">request xml.</param>
    '/// <param name="responseDom">response xml.</param>
    Sub GetIdentityList(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Writes the user's identity list, with all quotes removed, as the text of the element
        ' that MakeBorders creates in responseDom. Example: 'A','B' (with quotes) becomes A,B.
        ' itemDom is not read.
        Dim tmpEl As XmlElement
        Dim tmpStr As String
        tmpStr = GetIdentityListForUser(GetUserID)
        tmpStr = Replace(tmpStr, "'", "")
        tmpEl = MakeBorders(responseDom)
        tmpEl.InnerText = tmpStr
        tmpEl = Nothing
    End Sub

    Public Sub Invoke_ResetItemAccess(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

        ' Public entry point that passes both documents straight to ResetItemAccess.
        ResetItemAccess(itemDom, responseDom)

    End Sub

    '/// <summary>
    '/// Reset item permission id to default permission.
    '/// </summary>
    '/// <param name="itemDom">Xml with Item element that repress item for which will be deleted permissions.</param>
    '/// <param name="responseDom">Xml with errors if they occure, by ref.</param>
    Sub ResetItemAccess(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim sqlstr As String
        Dim itemNode As XmlElement
        Dim itemID As String
        Dim itemTypeName As String
        Dim itemType As XmlElement
        Dim itemTypeID As String
        Dim default_permission_id As String
        Dim instanceDataTable As String
        Dim currentPermissionID As String
        Dim errString As String

        ' Checks the request's Item, id and type, then sets the item's permission_id to its
        ' ItemType's default_permission_id. It clears the cached item and removes the old
        ' permission if that permission was private. Each validation failure writes a numbered
        ' fault (1 to 4) and returns before any change.
        itemNode = CType(itemDom.SelectSingleNode("//Item"), XmlElement)

        If IsNothing(itemNode) Then
            errString = CCO.ErrorLookup.Lookup("ResetItemAccess_itemNotInDom")
            SetErrorMessage(responseDom, 1, errString, "Permissions: ResetItemAccess: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        itemID = itemNode.GetAttribute("id")

        If itemID = "" Then
            errString = CCO.ErrorLookup.Lookup("ResetItemAccess_itemNotInDom")
            SetErrorMessage(responseDom, 2, errString, "Permissions: ResetItemAccess: GetAttribute of id returned an empty string.")
            Exit Sub
        End If

        itemTypeName = itemNode.GetAttribute("type")

        If itemTypeName = "" Then
            errString = CCO.ErrorLookup.Lookup("ResetItemAccess_itemNotInDom")
            SetErrorMessage(responseDom, 3, errString, "Permissions: ResetItemAccess: GetAttribute of id returned an empty string.")
            Exit Sub
        End If

        itemType = GetItemTypeFromCache(itemTypeName, "name")

        If IsNothing(itemType) Then
            errString = CCO.ErrorLookup.Lookup("ResetItemAccess_FailedGetItemType", itemTypeName)
            SetErrorMessage(responseDom, 4, errString, "Permissions: ResetItemAccess: GetItemTypeFromCache of " & itemTypeName & " returned Nothing.")
            Exit Sub
        End If

        itemTypeID = itemType.GetAttribute("id")
        default_permission_id = itemType.GetAttribute("default_permission_id")
        instanceDataTable = InnDatabase.GetTableName(itemType.GetAttribute("instance_data"))

        ' The old permission id is read before the UPDATE, because afterwards the row already
        ' holds the default.
        currentPermissionID = GetItemPermissionID(itemTypeName, itemID)

        sqlstr = " UPDATE " & instanceDataTable & _
                " SET permission_id='" & default_permission_id & "' " & _
                " WHERE id='" & Replace(itemID, "'", "''") & "'"

        InnDatabase.ExecuteSQL(sqlstr)
        ' The cache is cleared right after the update, so later reads of this item return the new
        ' permission_id.
        CCO.Cache.ClearCachedItem(itemTypeName, itemID)
        If Not (currentPermissionID = "") Then
            ' RemovePrivatePermission writes either 'ok' or a fault into responseDom, and HasFault
            ' tells them apart. On success the final 'ok' below is written.
            RemovePrivatePermission(currentPermissionID, responseDom)
            If HasFault(responseDom, False) Then
                SetErrorMessage(responseDom, 4, "Permissions: ResetItemAccess: could not remove old private permission.(" & GetFaultDetails(responseDom) & ")")
                Exit Sub
            End If
        End If

        CCO.XML.MakeResponseMessage(responseDom, "ok")
    End Sub

    '/// <summary>
    '/// Get item's permission id.
    '/// </summary>
    '/// <param name="itemType">Type name of specified item.</param>
    '/// <param name="itemID">Item id.</param>
    '/// <returns>Permission id of item.</returns>
    Function GetItemPermissionID(ByRef itemType As String, ByRef itemID As String) As String
        ' Returns an item's permission_id, found through the ItemType name. It returns
        ' String.Empty when the type or the row is missing. ResetItemAccess and RemoveItemAccesses
        ' call it before they overwrite the row.
        Dim rs As InnovatorDataSet
        Dim sqlstr As String
        With InnDatabase

            Dim instaceDataTable As XmlElement = GetItemTypeFromCache(itemType, "name")
            If instaceDataTable Is Nothing Then
                Return String.Empty
            End If

            sqlstr = " SELECT permission_id FROM " & InnDatabase.GetTableName(instaceDataTable.GetAttribute("instance_data")) & "  WHERE id='" & Replace(itemID, "'", "''") & "'"
            rs = .ExecuteSelect(sqlstr)
            If rs.Eof() Then
                Return String.Empty
            End If
            Return rs(0)
        End With
    End Function

    '/// <summary>
    '/// Remove Permission with private permission_id.
    '/// </summary>
    '/// <param name="permissionID">Id of permission which is pivate.</param>
    '/// <param name="responseDom">Xml with errors if they occure, by ref.</param>
    Sub RemovePrivatePermission(ByRef permissionID As String, ByRef responseDom As XmlDocument)
        ' Deletes a Permission item only when its is_private is not 0. A missing row, or
        ' is_private 0, replies 'ok' and deletes nothing.
        Dim rs As InnovatorDataSet
        Dim sqlstr As String
        Dim outDom As XmlDocument

        With InnDatabase

            sqlstr = " SELECT is_private FROM " & _
                InnDatabase.GetTableName("Permission") & _
                "  WHERE id='" & permissionID & "'"

            rs = .ExecuteSelect(sqlstr)

            If rs.Eof Then
                CCO.XML.MakeResponseMessage(responseDom, "ok")
                Exit Sub
            Else
                If CInt(rs(0)) = 0 Then
                    CCO.XML.MakeResponseMessage(responseDom, "ok")
                    Exit Sub
                End If
            End If

            outDom = CreateXMLDocument()
            outDom.LoadXml("<Item type='Permission' id='" & permissionID & "'></Item>")
            CCO.ItemMethods.DeleteItem(outDom, responseDom)

            ' On a fault, responseDom keeps DeleteItem's fault as the answer. Otherwise 'ok' is
            ' written.
            If Not (responseDom.SelectSingleNode("/Envelope/Body/Fault[faultcode!='0']") Is Nothing) Then
                Exit Sub
            End If

            CCO.XML.MakeResponseMessage(responseDom, "ok")
        End With
    End Sub


    '/// <summary>
    '/// Sets the item's permission to 'Empty Permission' and removes its old private permission.
    '/// </summary>
    '/// <param name="itemID">Permissions of this item should be deleted.</param>
    Sub RemoveItemAccesses(ByRef itemID As String, ByRef itemTypeName As String)
        ' Points the item's permission_id at the Permission named 'Empty Permission' and clears
        ' the cached item. The previous permission is then deleted through RemovePrivatePermission
        ' when it is private. That call's result document is discarded, so its outcome is not
        ' reported. The ItemType must exist, because GetAttribute is called on the lookup result
        ' directly.
        Dim instanceDataTable As String
        Dim itemType As XmlElement
        Dim sqlstr As String
        Dim currentPermissionID As String
        Dim outDom As XmlDocument

        itemType = GetItemTypeFromCache(itemTypeName, "name")
        instanceDataTable = itemType.GetAttribute("instance_data")
        currentPermissionID = GetItemPermissionID(itemTypeName, itemID)

        ' When no Permission is named 'Empty Permission', the subquery gives no row and
        ' permission_id becomes NULL.
        sqlstr = " UPDATE " & InnDatabase.GetTableName(instanceDataTable) & _
                 " SET permission_id=(" & _
                 "   SELECT id FROM " & InnDatabase.GetTableName("PERMISSION") & _
                 "   WHERE name='Empty Permission')" & _
                 " WHERE id='" & itemID & "'"

        InnDatabase.ExecuteSQL(sqlstr)
        CCO.Cache.ClearCachedItem(itemTypeName, itemID)

        If Not (currentPermissionID = "") Then
            outDom = CreateXMLDocument()
            RemovePrivatePermission(currentPermissionID, outDom)
        End If
    End Sub

    '/// <summary>
    '/// Remove ACCESS items which SOURCE_ID = itemID if their identity exists in stateAccesses nodelist.
    '/// </summary>
    '/// <param name="itemID">item id.</param>
    '/// <param name="stateAccesses">state access nodelist.</param>
    '/// <param name="outDom">out dom.</param>
    Function RemoveOverriddenItemAccesses(ByRef itemID As String, ByRef stateAccesses As XmlNodeList, ByRef outDom As XmlDocument) As Boolean
        ' Purges every Access row on itemID whose related_id equals the related_id of any element
        ' in stateAccesses. It returns False as soon as one purge faults and leaves the remaining
        ' rows. Otherwise it returns True, including when the item has no Access rows.
        Dim sql As String
        Dim rs As InnovatorDataSet
        Dim tmpDom As XmlDocument
        Dim isOverridden As Boolean
        Dim maccess As XmlElement
        Dim macc_rel_id As String

        With InnDatabase
            sql = " SELECT id, related_id " & _
                " FROM " & CCO.DB.tblAccess & _
                " WHERE source_id='" & itemID & "'"

            rs = .ExecuteSelect(sql)

            If Not rs.Eof Then
                tmpDom = CreateXMLDocument()

                Do While Not rs.Eof
                    isOverridden = False

                    ' The inner loop keeps scanning after a match, but one match is enough to mark
                    ' the row as overridden.
                    For Each maccess In stateAccesses
                        macc_rel_id = GetItemProperty(maccess, "related_id")

                        If (macc_rel_id = CStr(rs("related_id"))) Then isOverridden = True
                    Next

                    If isOverridden Then

                        tmpDom.LoadXml("<Item type='Access' id='" & rs("id") & "' action='purge' />")
                        CCO.ItemMethods.PurgeItem(tmpDom, outDom)

                        If HasFault(outDom, False) Then
                            RemoveOverriddenItemAccesses = False
                            Exit Function
                        End If
                    End If

                    rs.MoveNext()
                Loop
            End If

            rs.Close()
            rs = Nothing

            RemoveOverriddenItemAccesses = True
        End With
    End Function

    '/// <summary>
    '/// Get does permission is used.
    '/// </summary>
    '/// <param name="permission_id">permission id.</param>
    '/// <param name="only_permission_id">does not check "allowed permission" value if value is true.</param>
    '/// <param name="skip_ids">List the ids (comma delimited) of the items to skip for the specified ItemType.</param>
    '/// <param name="skip_ItemTypes">List the names (comma delimited) of the ItemTypes to skip.</param>
    Function IsPermissionUsed(ByRef permission_id As String, ByRef only_permission_id As Boolean, ByRef skip_ids As String, ByRef skip_ItemTypes As String) As Boolean
        ' Returns True when permission_id is referenced by an allowed_permission row (unless
        ' only_permission_id is True) or by the permission_id column of any ItemType's instance
        ' table. Listed ItemTypes and listed ids are skipped. skip_ids and skip_ItemTypes must be
        ' comma lists already quoted for SQL. The base query selects a constant, so it returns a
        ' row only when the appended WHERE holds.
        Dim sql As String = "SELECT 1 " & CCO.DB.sqlSelectFromNothing()
        Dim rs As InnovatorDataSet
        Dim add As String
        Dim sqlstr As String
        Dim lenght As Integer
        Dim rs1 As InnovatorDataSet

        If (Not only_permission_id) Then
            sqlstr = sql & "WHERE EXISTS(SELECT id FROM " & InnDatabase.GetTableName("allowed_permission") _
                & " WHERE related_id='" & permission_id & "')"
            rs = InnDatabase.ExecuteSelect(sqlstr)

            If Not rs.Eof() Then
                rs.Close()
                Return True
            Else
                rs.Close()
                rs = Nothing
            End If
        End If

        If skip_ItemTypes = "" Then
            sqlstr = "SELECT instance_data FROM " & InnDatabase.GetTableName("itemtype")
        Else
            sqlstr = "SELECT instance_data FROM " & InnDatabase.GetTableName("itemtype") & " WHERE name NOT IN (" & skip_ItemTypes & ")"
        End If

        rs = InnDatabase.ExecuteSelect(sqlstr)
        sqlstr = sql & "WHERE "
        ' lenght tracks the length of the query built so far, starting from the base query plus
        ' 'WHERE '.
        lenght = Len(sqlstr)
        Do While Not rs.Eof()
            If skip_ids = "" Then
                add = "EXISTS(SELECT id FROM " & InnDatabase.GetTableName(CStr(rs(0))) _
                    & " WHERE permission_id='" & permission_id & "' ) OR "
            Else
                add = "EXISTS(SELECT id FROM " & InnDatabase.GetTableName(CStr(rs(0))) _
                    & " WHERE permission_id='" & permission_id & "' AND id NOT IN (" & skip_ids & ")) OR "
            End If
            lenght = lenght + Len(add)
            ' When the next clause would push the query past 60000 characters, the batch is run
            ' without it. The Left cut drops the pending clause length and the trailing ' OR ' (4
            ' characters). A new batch then starts with this clause. Example: 59990 plus a
            ' 50-character clause gives 60040, so the earlier clauses run first.
            If lenght > 60000 Then
                rs1 = InnDatabase.ExecuteSelect(Left(sqlstr, lenght - Len(add) - 4))

                If Not rs1.Eof() Then
                    rs1.Close()
                    Return True
                Else
                    rs1.Close()
                    sqlstr = sql & "WHERE " & add
                    lenght = Len(sqlstr)
                End If
            Else
                sqlstr = sqlstr & add
            End If
            rs.MoveNext()
        Loop

        rs.Close()
        rs = Nothing
        ' The last batch drops its trailing ' OR ' in the same way. A row from any batch means the
        ' permission is in use.
        rs = InnDatabase.ExecuteSelect(Left(sqlstr, lenght - 4))

        If Not rs.Eof() Then
            rs.Close()
            Return True
        Else
            rs.Close()
            rs = Nothing
            Return False
        End If
    End Function

    '/// <summary>
    '/// Reset all item's permission to default one.
    '/// </summary>
    '/// <param name="itemDom">Request Xml data.</param>
    '/// <param name="responseDom">Response Xml data.</param>
    Sub ResetAllItemsAccess(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Works on one ItemType. It gathers the ids of its items whose permission is not the
        ' default. For each distinct non-default permission that IsPermissionUsed finds unused
        ' outside this ItemType, it moves the items to the default and deletes the Permission
        ' item. It then clears the cache for every gathered item and replies 'ok'. A failed delete
        ' writes fault 4 and returns before the cache is cleared.
        Dim itemNode As XmlElement
        Dim itemTypeName As String
        Dim itemType As XmlElement
        Dim default_permission_id As String
        Dim instance_data As String
        Dim errString As String
        Dim all_permissions As String
        Dim itemTypePermissionsArr() As String
        Dim iter As Integer
        Dim sql As String
        Dim ItemTypeTable As String
        Dim permissionTable As String
        Dim inDom_purge_permissions As XmlDocument
        Dim outDom_purge_permissions As XmlDocument
        Dim rs As InnovatorDataSet
        Dim permission_id As String
        Dim errstr As String

        itemNode = CType(itemDom.SelectSingleNode("//Item"), XmlElement)
        If IsNothing(itemNode) Then
            errString = CCO.ErrorLookup.Lookup("ResetAllItemAccess_itemNotInDom")
            SetErrorMessage(responseDom, 1, errString, "Permissions: ResetAllItemAccess: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If
        itemTypeName = itemNode.GetAttribute("type")
        If itemTypeName = "" Then
            errString = CCO.ErrorLookup.Lookup("ResetAllItemAccess_itemNotInDom")
            SetErrorMessage(responseDom, 2, errString, "Permissions: ResetAllItemAccess: GetAttribute of type returned an empty string.")
            Exit Sub
        End If
        itemType = GetItemTypeFromCache(itemTypeName, "name")
        If IsNothing(itemType) Then
            errString = CCO.ErrorLookup.Lookup("ResetItemAccess_FailedGetItemType", itemTypeName)
            SetErrorMessage(responseDom, 3, errString, "Permissions: ResetAllItemAccess: GetItemTypeFromCache of " & itemTypeName & " returned Nothing.")
            Exit Sub
        End If
        default_permission_id = itemType.GetAttribute("default_permission_id")
        instance_data = itemType.GetAttribute("instance_data")

        ItemTypeTable = InnDatabase.GetTableName(instance_data)
        permissionTable = InnDatabase.GetTableName("permission")
        inDom_purge_permissions = CreateXMLDocument()
        outDom_purge_permissions = CreateXMLDocument()
        'first step delete all unused permissions
        With InnDatabase
            ' The first query only gathers item ids for the cache clearing at the end. The join
            ' keeps only items whose permission row exists, and items already on the default are
            ' left out.
            sql = " SELECT " & ItemTypeTable & ".id FROM " & ItemTypeTable & ", " & permissionTable & _
            " WHERE " & permissionTable & ".id = " & ItemTypeTable & ".permission_id "
            If Not IsNothing(default_permission_id) Then
                sql = sql + " AND " & ItemTypeTable & ".permission_id != '" & default_permission_id & "'"
            End If
            all_permissions = ""
            rs = .ExecuteSelect(sql)
            Do While Not (rs.Eof)
                If all_permissions = "" Then
                    all_permissions = rs(0)
                Else
                    all_permissions = all_permissions & "," & rs(0)
                End If
                rs.MoveNext()
            Loop
            rs.Close()
            rs = Nothing

            sql = " SELECT DISTINCT " & ItemTypeTable & ".permission_id " & _
            " FROM " & ItemTypeTable & ", " & permissionTable & _
            " WHERE " & permissionTable & ".id = " & ItemTypeTable & ".permission_id "
            If Not IsNothing(default_permission_id) Then
                sql = sql + " AND " & ItemTypeTable & ".permission_id != '" & default_permission_id & "'"
            End If
            rs = .ExecuteSelect(sql)
            Do While Not rs.Eof()
                permission_id = rs(0)
                ' skip_ItemTypes is this ItemType's name in quotes, with any apostrophes doubled,
                ' so only use in allowed_permission or in other ItemTypes' tables counts. Nothing
                ' is changed when default_permission_id is empty.
                If Not IsPermissionUsed(permission_id, False, "", "'" & Replace(itemTypeName, "'", "''") & "'") And Not default_permission_id = "" Then
                    sql = " UPDATE " & InnDatabase.GetTableName(instance_data) & _
                        " SET permission_id='" & default_permission_id & "' " & _
                        " WHERE permission_id='" & permission_id & "' "
                    ' The items are moved off the permission before DeleteItem runs, so no row in
                    ' this table still points at it when it is deleted.
                    .ExecuteSQL(sql)
                    inDom_purge_permissions.LoadXml("<Item type='Permission' id='" + permission_id + "'></Item>")
                    CCO.ItemMethods.DeleteItem(inDom_purge_permissions, outDom_purge_permissions)

                    If HasFault(outDom_purge_permissions, False) Then
                        errstr = CCO.ErrorLookup.Lookup("ResetAllItemAccess_FailedDeletePermission", GetFaultDetails(outDom_purge_permissions))
                        SetErrorMessage(responseDom, 4, errstr, "Permissions: ResetAllItemAccess: " & GetFaultString(outDom_purge_permissions))
                        Exit Sub
                    End If
                End If
                rs.MoveNext()
            Loop
            rs.Close()
            rs = Nothing
        End With

        ' Splitting an empty string gives one '' element, so ClearCachedItem runs once with an
        ' empty id when no items were gathered.
        itemTypePermissionsArr = Split(all_permissions, ",")
        For iter = 0 To UBound(itemTypePermissionsArr)
            CCO.Cache.ClearCachedItem(itemTypeName, itemTypePermissionsArr(iter))
        Next

        CCO.XML.MakeResponseMessage(responseDom, "ok")

    End Sub

    '/// <summary>
    '/// Gets whether relationship level access control is on or off.
    '/// </summary>
    '/// <returns>"on" or "off".</returns>
    Function GetRelationshipLevelAccessControl() As String
        ' Keeps the setting in Session. The first call reads the 'Relationship Access Control'
        ' variable and stores 'on' only when its name attribute is exactly 'on', and 'off'
        ' otherwise. A missing Session entry gives Nothing from CStr, which compares equal to ''
        ' in VB, so it triggers the lookup. The result is always 'on' or 'off'.
        Dim rValue As XmlElement

        If CStr(CCO.Session("relationshipLevelAccessControl")) = "" Then

            rValue = CCO.Cache.GetVarFromCache("Relationship Access Control")

            If IsNothing(rValue) Then
                CCO.Session("relationshipLevelAccessControl") = "off"
            Else
                Select Case rValue.GetAttribute("name")
                    Case "on" : CCO.Session("relationshipLevelAccessControl") = "on"
                    Case Else : CCO.Session("relationshipLevelAccessControl") = "off"
                End Select
            End If
        End If

        GetRelationshipLevelAccessControl = CStr(CCO.Session("relationshipLevelAccessControl"))
    End Function

    '/// <summary>
    '/// Get new item/permission id. 
    '/// </summary>
    '/// <returns>New id.</returns>
    'This function called from only permissions code
    Function permissionsincNewID() As String
        ' Returns CCO.Utilities.NewID. Authenticate uses it for the session id and setPerms for
        ' Access row ids.
        permissionsincNewID = CCO.Utilities.NewID
    End Function


    '/// <summary>
    '/// Get default permission id.
    '/// </summary>
    '/// <param name="itemID">item id.</param>
    '/// <param name="item_TypeName">item type name.</param>
    '/// <param name="source_id">source id.</param>
    '/// <returns>permission id.</returns>
    Function GetDefaultPermission(ByRef itemID As String, ByRef item_TypeName As String, ByRef source_id As String) As String
        ' Plain items, RelationshipType, and relationships that do not use source access get the
        ' ItemType's default_permission_id. Relationships that use source access take the source
        ' item's current permission_id. If the RelationshipType names a source ItemType, that
        ' table is read. Otherwise every ItemType table is probed for the source id. Missing types
        ' or rows stop with numbered alerts.
        Dim it As XmlElement
        Dim tSQL As String
        Dim instanceDataTable As String
        Dim sourceDataTable As String
        Dim tRS As InnovatorDataSet
        Dim itemTypesRS As InnovatorDataSet
        Dim isRelationship, useSourceAccess As Boolean
        Dim tmp_ItemID As String
        Dim tmpItemType As XmlElement
        Dim id_table_name As New StringBuilder()
        Dim tmp_table_name As New StringBuilder()
        Dim pos_from As Integer
        Dim permission_id As String = Nothing

        With InnDatabase
            it = GetItemTypeFromCache(item_TypeName, "name")

            'Be sure that ItemType exists for specified type name
            If IsNothing(it) Then
                SendErrorAndStop("Alert", 1, "Cannot find ItemType """ + item_TypeName + """")
                Return Nothing
            End If

            isRelationship = (it.GetAttribute("is_relationship") = "1")
            useSourceAccess = (it.GetAttribute("use_src_access") = "1")

            ' If item is a relationship,
            'then we have to find default permission of the source item
            If (isRelationship And useSourceAccess) And (item_TypeName <> "RelationshipType") Then
                tmpItemType = CCO.Cache.GetRelTypeFromCache(it.GetAttribute("id"), "relationship_id")
                If IsNothing(tmpItemType) Then
                    SendErrorAndStop("Alert", 2, "Cannot find RelationshipType for ItemType """ + item_TypeName + """")
                    Return Nothing
                Else
                    tmp_ItemID = ""
                    If tmpItemType.HasAttribute("source_id") Then
                        tmp_ItemID = tmpItemType.GetAttribute("source_id")
                    End If

                    instanceDataTable = .GetTableName(it.GetAttribute("instance_data"))

                    If tmp_ItemID <> "" Then
                        it = GetItemTypeFromCache(tmp_ItemID, "id")
                        If IsNothing(it) Then
                            SendErrorAndStop("Alert", 4, "Cannot find source ItemType for RelationshipType """ + item_TypeName + """")
                            Return Nothing
                        Else
                            sourceDataTable = .GetTableName(it.GetAttribute("instance_data"))
                            ' When source_id is given, the source row is read directly. Otherwise
                            ' a subquery takes source_id from the relationship row.
                            If Not IsNothing(source_id) Then
                                tSQL = " SELECT permission_id " & _
                                       " FROM " & sourceDataTable & _
                                       " WHERE id='" & source_id & "'"
                            Else
                                tSQL = " SELECT permission_id " & _
                                       " FROM " & sourceDataTable & _
                                       " WHERE id=(SELECT source_id " & _
                                       "           FROM " & instanceDataTable & _
                                       "           WHERE id='" & itemID & "')"
                            End If

                            tRS = .ExecuteSelect(tSQL)

                            If Not tRS.Eof() Then
                                permission_id = tRS("permission_id")
                            End If

                            tRS.Close()
                            tRS = Nothing
                        End If
                    Else
                        ' With no fixed source ItemType, source_id is read from the relationship
                        ' row when it was not given. A missing row stops with alert 5, and a NULL
                        ' source_id with alert 6.
                        If IsNothing(source_id) Then
                            tSQL = " SELECT source_id " & _
                                   " FROM " & instanceDataTable & _
                                   " WHERE id='" & itemID & "'"

                            tRS = .ExecuteSelect(tSQL)
                            If tRS.Eof() Then
                                SendErrorAndStop("Alert", 5, item_TypeName + " with id " + itemID + " not found in DB")
                                Return Nothing
                            End If
                            If (tRS.IsNull("source_id")) Then
                                SendErrorAndStop("Alert", 6, item_TypeName + " with id " + itemID + " has no source_id specified")
                                Return Nothing
                            End If
                            source_id = tRS("source_id")
                            tRS.Close()
                            tRS = Nothing
                        End If

                        ' Builds one 'SELECT permission_id ... WHERE id=... UNION ALL' piece per
                        ' ItemType table, and the first row of the union gives the permission.
                        ' Batches are run once they pass 60000 characters, and the first hit is
                        ' returned without querying later tables.
                        tSQL = " SELECT instance_data FROM " & .GetTableName("ItemType")
                        itemTypesRS = .ExecuteSelect(tSQL)
                        tmp_table_name.Remove(0, tmp_table_name.Length)
                        pos_from = 0
                        Do While Not itemTypesRS.Eof
                            sourceDataTable = .GetTableName(CStr(itemTypesRS("instance_data")))
                            id_table_name.Length = 0
                            id_table_name.Append(" SELECT permission_id FROM ")
                            id_table_name.Append(sourceDataTable)
                            id_table_name.Append(" WHERE id='")
                            id_table_name.Append(source_id)
                            id_table_name.Append("' UNION ALL")

                            tmp_table_name.Append(id_table_name.ToString())
                            pos_from = pos_from + id_table_name.Length

                            If pos_from > 60000 Then

                                ' pos_from equals the batch length, so Remove(pos_from - 10, 10)
                                ' drops the trailing ' UNION ALL', which is 10 characters, before
                                ' the batch runs.
                                tmp_table_name.Remove(pos_from - 10, 10)
                                tRS = .ExecuteSelect(tmp_table_name.ToString())
                                If Not tRS.Eof() Then
                                    permission_id = tRS("permission_id")
                                    Return permission_id
                                End If
                                tRS.Close()
                                tRS = Nothing
                                tmp_table_name.Remove(0, tmp_table_name.Length)
                                pos_from = 0
                            End If
                            itemTypesRS.MoveNext()
                        Loop
                        itemTypesRS.Close()
                        itemTypesRS = Nothing

                        ' Runs the last partial batch. When no table holds the source id,
                        ' permission_id stays Nothing and Nothing is returned.
                        If pos_from > 0 Then

                            tmp_table_name.Remove(pos_from - 10, 10)
                            tRS = .ExecuteSelect(tmp_table_name.ToString())
                            If Not tRS.Eof() Then
                                permission_id = tRS("permission_id")
                                Return permission_id
                            End If
                            tRS.Close()
                            tRS = Nothing
                        End If
                    End If
                End If
            Else
                permission_id = it.GetAttribute("default_permission_id")
            End If
        End With
        Return permission_id

    End Function

    '/// <summary>
    '/// Set named (e.g. ReadOnly, Writable) permission for existing Item
    '/// </summary>
    '/// <param name="item">Reference to the XML DOM element representing the updated item. 
    '/// After the function call this element will contain the <b>permission_id</b> property with value of actual permissions ID.
    '/// </param>
    '/// <param name="PermissionName">Predefined name of the Permission</param>
    Sub SetNamedPermission(ByRef item As XmlElement, ByVal PermissionName As String)
        ' Switches an item to a Permission chosen by name from its ItemType's Allowed_Permission
        ' list, after GetPermissions confirms can_change_access. The old permission is deleted
        ' when it was private. The item element receives the new permission_id even when no change
        ' was needed.
        Dim item_type As String, item_id As String, it_data_tbl As String
        Dim it As XmlElement
        Dim it_id As String
        Dim sqlstr As String
        Dim permission_tbl As String
        Dim permission_id As String
        Dim new_permission_id As String
        Dim rs As InnovatorDataSet
        Dim is_tmp As Boolean
        Dim inDom As XmlDocument
        Dim outDom As XmlDocument
        Dim res As Boolean
        Dim targetDb As InnovatorDatabase

        item_type = item.GetAttribute("type")
        item_id = item.GetAttribute("id")

        If item_type = "" Or item_id = "" Then
            SendErrorAndStop("Alert", 1, "Both type and id attributes must be specified on item")
            Exit Sub
        End If
        it = GetItemTypeFromCache(item_type, "name")

        If IsNothing(it) Then
            SendErrorAndStop("Alert", 2, "ItemType " + item_type + " not found")
            Exit Sub
        End If

        it_id = it.GetAttribute("id")
        it_data_tbl = InnDatabase.GetTableName(it.GetAttribute("instance_data"))
        it = Nothing

        inDom = CreateXMLDocument()
        ' GetPermissions resets inDom to '<empty />'. The same document is reused below for the
        ' delete request.
        res = GetPermissions(item_id, it_id, "can_change_access", inDom)

        If Not res Then
            SendErrorAndStop("Alert", 3, "You have no enough rights to change permissions on " + item_type)
            Exit Sub
        End If

        targetDb = InnDatabase
        permission_tbl = InnDatabase.GetTableName("Permission")

        ' Only a permission linked to this ItemType by an Allowed_Permission row and named
        ' PermissionName qualifies. The first matching row is used.
        sqlstr = " SELECT pt.id id " + _
            " FROM " & InnDatabase.GetTableName("Allowed_Permission") & " apt, " & permission_tbl & " pt" + _
            " WHERE apt.source_id='" & it_id + _
            "' AND apt.related_id=pt.id" + _
            "    AND pt.name='" & Replace(PermissionName, "'", "''") & "'"

        rs = targetDb.ExecuteSelect(sqlstr)

        If rs.Eof Then
            SendErrorAndStop("Alert", 4, "Permission """ + PermissionName + """ is not allowed for " + item_type)
            Exit Sub
        End If

        new_permission_id = rs("id")
        rs.Close()
        rs = Nothing

        sqlstr = " SELECT it.permission_id permission_id, " + sqlNull() + "(pt.is_private,'0') is_private " + _
            " FROM " + it_data_tbl + " it, " + permission_tbl + " pt" + _
            " WHERE it.id='" + Replace(item_id, "'", "''") + "' AND it.permission_id=pt.id"
        rs = targetDb.ExecuteSelect(sqlstr)

        ' Reads the current permission and whether it is private, with a NULL is_private read as
        ' '0'.
        is_tmp = ("1" = CStr(rs("is_private")))
        permission_id = rs("permission_id")
        rs.Close()
        rs = Nothing

        ' When the named permission is already assigned, nothing is updated or deleted.
        If permission_id <> new_permission_id Then
            sqlstr = " UPDATE " & it_data_tbl & " SET permission_id='" + new_permission_id + "' " + _
                " WHERE id='" & Replace(item_id, "'", "''") & "'"
            targetDb.ExecuteSQL(sqlstr)
            If is_tmp Then '-- Delete old temporary permission as it is not used anymore
                outDom = CreateXMLDocument()
                inDom.LoadXml("<Item type='Permission' id='" + permission_id + "' action='delete' />")
                CCO.ItemMethods.DeleteItem(inDom, outDom)
                If HasFault(outDom, False) Then
                    SendErrorAndStop("Alert", 5, GetFaultDetails(outDom))
                    Exit Sub
                End If
                outDom = Nothing
            End If
        End If
        SetItemProperty(item, "permission_id", new_permission_id)
        inDom = Nothing
        targetDb = Nothing
    End Sub

    '/// <summary>
    '/// Set access right on a single item (Read, Update, Delete, Change Access) for a single Identity.
    '/// If the item permission is not private, a private copy is made and assigned to the item.
    '/// </summary>
    '/// <param name="item">XML element of the updated item. After the procedure returns it has the permission_id property.</param>
    '/// <param name="IdentityName">Identity name</param>
    '/// <param name="access_type">Access type: "get" (Read), "update" (Update), "delete" (Delete), "change_access" (Change Access)</param>
    '/// <param name="access_value">True to allow, false to deny.</param>
    Sub SetIdentityAccess(ByRef item As XmlElement, ByVal IdentityName As String, ByVal access_type As String, ByVal access_value As Boolean)
        ' Grants or revokes one right for one identity on an item's permission. A shared
        ' permission is first copied into a new private Permission named by its own id and
        ' assigned to the item, so the change reaches only this item. The Access row for that
        ' permission and identity is then deleted, updated, or added as needed.
        Dim New_Access_Value As String
        Dim item_type As String, item_id As String, it_data_tbl As String
        Dim it As XmlElement
        Dim it_id As String
        Dim is_priv As Boolean
        Dim sqlstr As String
        Dim permission_tbl As String
        Dim permission_id As String
        Dim identity_id As String
        Dim rs As InnovatorDataSet
        Dim is_tmp As Boolean
        Dim perm_inDom As XmlDocument
        Dim perm_outDom As XmlDocument
        Dim res As Boolean, mConfirmationItem As XmlElement
        Dim targetDB As InnovatorDatabase
        Dim curr_value As Long, total_sum As Long
        Dim has_access As Boolean

        ' Only these four short forms are accepted. Prefixing 'can_' turns them into column names,
        ' for example 'update' becomes can_update, and that column name is placed in the SQL
        ' below.
        If (access_type <> "get") And _
           (access_type <> "update") And _
           (access_type <> "delete") And _
           (access_type <> "change_access") Then

            SendErrorAndStop("Alert", 1, """" + access_type + """ is not a supported access type")
            Exit Sub
        End If

        access_type = "can_" + access_type

        item_type = item.GetAttribute("type")
        item_id = item.GetAttribute("id")

        If item_type = "" Or item_id = "" Then
            SendErrorAndStop("Alert", 2, "Both type and id attributes must be specified on item")
            Exit Sub
        End If
        it = GetItemTypeFromCache(item_type, "name")

        If IsNothing(it) Then
            SendErrorAndStop("Alert", 3, "ItemType " + item_type + " not found")
            Exit Sub
        End If

        it_id = it.GetAttribute("id")
        it_data_tbl = InnDatabase.GetTableName(it.GetAttribute("instance_data"))
        ' Any value other than '0', including a missing attribute, allows private permissions.
        is_priv = (it.GetAttribute("allow_private_permission") <> "0")

        If Not is_priv Then
            SendErrorAndStop("Alert", 4, "ItemType " + item_type + " does not allow private permissions for isntances")
            Exit Sub
        End If

        it = Nothing

        perm_inDom = CreateXMLDocument()
        res = GetPermissions(item_id, it_id, "can_change_access", perm_inDom)

        If Not res Then
            SendErrorAndStop("Alert", 5, "You have no enough rights to change permissions on " + item_type)
            Exit Sub
        End If

        targetDB = InnDatabase
        '-- Get id of the Identity with name IdentityName
        sqlstr = " SELECT id " & _
            " FROM " + CCO.DB.tblIdentity & _
            " WHERE name='" & Replace(IdentityName, "'", "''") & "'"
        rs = targetDB.ExecuteSelect(sqlstr)

        If rs.Eof Then
            SendErrorAndStop("Alert", 6, "Identity """ + IdentityName + """ not found")
            Exit Sub
        End If

        identity_id = rs("id")
        rs.Close()
        rs = Nothing

        '-- Get id of the Item permission, convert it to private if it is not
        '   Previosly applied to other items exitsting permission can be not private

        permission_tbl = InnDatabase.GetTableName("Permission")
        sqlstr = " SELECT it.permission_id permission_id, " + sqlNull() + "(pt.is_private,'0') is_private " + _
            " FROM " & it_data_tbl & " it, " & permission_tbl + " pt" + _
            " WHERE it.id='" & Replace(item_id, "'", "''") + "' AND it.permission_id=pt.id"
        rs = targetDB.ExecuteSelect(sqlstr)

        If rs.Eof Then
            SendErrorAndStop("Alert", 7, item_type + " with id """ + item_id + """ not found")
            Exit Sub
        End If


        permission_id = rs("permission_id")
        is_tmp = ("1" = CStr(rs("is_private")))
        rs.Close()
        rs = Nothing

        perm_outDom = CreateXMLDocument()

        ' CopyItem returns the new Permission's id in its response. The copy is marked private,
        ' renamed to its own id, and assigned to the item before any Access row is touched, so the
        ' original shared Permission keeps its Access rows.
        If Not is_tmp Then
            perm_inDom.LoadXml("<Item type='Permission' id='" + permission_id + "' />")
            CCO.ExportImport.CopyItem(perm_inDom, perm_outDom)
            If HasFault(perm_outDom, False) Then
                SendErrorAndStop("Alert", 8, GetFaultDetails(perm_outDom))
                Exit Sub
            End If
            mConfirmationItem = GetResponseItem(perm_outDom)
            permission_id = mConfirmationItem.GetAttribute("id")
            sqlstr = " UPDATE " & permission_tbl + _
                "    SET is_private='1', name='" + permission_id + "', keyed_name='" + permission_id + "' " + _
                "  WHERE id='" & permission_id & "'"
            targetDB.ExecuteSQL(sqlstr)

            sqlstr = " UPDATE " & it_data_tbl + " SET permission_id='" + permission_id + "' " + _
                " WHERE id='" & Replace(item_id, "'", "''") & "'"
            targetDB.ExecuteSQL(sqlstr)
        End If

        '-- Get Access record with the same Permission ID and Identity who should get this right
        sqlstr = " SELECT SUM(CAST(" + sqlNull() + "(" + access_type + ",'0') AS INTEGER)) curr_value, " + _
            "   SUM(CAST(" + sqlNull() + "(can_change_access,'0') AS INTEGER) +" + _
            "       CAST(" + sqlNull() + "(can_get,'0') AS INTEGER) +" + _
            "       CAST(" + sqlNull() + "(can_update,'0') AS INTEGER) +" + _
            "       CAST(" + sqlNull() + "(can_delete,'0') AS INTEGER)) total_sum " + _
            " FROM " + CCO.DB.tblAccess + " WHERE source_id='" & permission_id & "'" + _
            "   AND related_id='" & identity_id & "'"
        rs = targetDB.ExecuteSelect(sqlstr)

        has_access = Not rs.Eof
        If has_access Then
            has_access = Not IsDBNull(rs("curr_value"))
        End If
        If has_access Then
            curr_value = rs("curr_value")
            total_sum = rs("total_sum")
        End If

        rs.Close()
        rs = Nothing

        If access_value Then
            New_Access_Value = "1"
        Else
            New_Access_Value = "0"
        End If

        If has_access Then
            '-- Update Access record
            '-- If it's elimination of permision (setting access right to "0") then delete Access reocrd
            '-- when there is no other permissions assosiated with this record
            If ((New_Access_Value = "0") And (curr_value > 0)) Or _
                ((New_Access_Value = "1") And (curr_value = 0)) Then

                If (New_Access_Value = "0") And (total_sum = curr_value) Then

                    sqlstr = " DELETE FROM " & CCO.DB.tblAccess + _
                        " WHERE source_id='" & permission_id & "' AND related_id='" & identity_id + "'"

                Else

                    sqlstr = " UPDATE " & CCO.DB.tblAccess + _
                        " SET " & access_type & "='" & New_Access_Value & "' " + _
                        " WHERE source_id='" & permission_id & "' AND related_id='" & identity_id + "'"
                End If
                targetDB.ExecuteSQL(sqlstr)
            End If
        ElseIf New_Access_Value = "1" Then
            perm_inDom.LoadXml( _
                "<Item type='Access' action='add'>" + _
                "<source_id>" + permission_id + "</source_id>" + _
                "<related_id>" + identity_id + "</related_id>" + _
                "<can_get>0</can_get>" + _
                "<can_update>0</can_update>" + _
                "<can_change_access>0</can_change_access>" + _
                "<can_delete>0</can_delete>" + _
                "</Item>")

            SetItemProperty(perm_inDom.DocumentElement, access_type, "1")
            AddItem(perm_inDom, perm_outDom)
            If HasFault(perm_outDom, False) Then
                SendErrorAndStop("Alert", 9, GetFaultDetails(perm_outDom))
                Exit Sub
            End If
        End If

        ' set prop in item
        perm_inDom = Nothing
        perm_outDom = Nothing
        targetDB = Nothing
        SetItemProperty(item, "permission_id", permission_id)
    End Sub

    '/// <summary>
    '/// Gets the Permission item of the given item together with its Access relationships.
    '/// </summary>
    '/// <param name="item">Item element with type and id attributes.</param>
    '/// <returns>Permission item from the response.</returns>
    Function GetPermission(ByVal item As XmlElement) As XmlElement
        ' Reads the item's permission_id from its ItemType's table. It then fetches that
        ' Permission with one level of Access relationships through ProcessGetItem and returns the
        ' response item. Missing type, row or fetch fault stop with alerts 2 to 4.
        Dim item_type As String, item_id As String, it_data_tbl As String
        Dim it As XmlElement
        Dim it_id As String
        Dim perm_inDom As XmlDocument, perm_outDom As XmlDocument
        Dim sqlstr As String
        Dim permission_tbl As String
        Dim permission_id As String
        Dim rs As InnovatorDataSet
        Dim targetDb As InnovatorDatabase

        item_type = item.GetAttribute("type")
        item_id = item.GetAttribute("id")

        If item_type = "" Or item_id = "" Then
            SendErrorAndStop("Alert", 1, "Both type and id attributes must be specified on item")
            Exit Function
        End If
        it = GetItemTypeFromCache(item_type, "name")

        If IsNothing(it) Then
            SendErrorAndStop("Alert", 2, "ItemType " + item_type + " not found")
            Exit Function
        End If

        it_id = it.GetAttribute("id")
        it_data_tbl = InnDatabase.GetTableName(it.GetAttribute("instance_data"))
        it = Nothing

        targetDb = InnDatabase
        permission_tbl = InnDatabase.GetTableName("Permission")

        sqlstr = " SELECT permission_id " + _
            " FROM " + it_data_tbl + " it" + _
            " WHERE id='" & Replace(item_id, "'", "''") & "'"
        rs = targetDb.ExecuteSelect(sqlstr)

        If rs.Eof Then
            SendErrorAndStop("Alert", 3, item_type + " not found")
            Exit Function
        End If

        permission_id = rs("permission_id")
        rs.Close()
        rs = Nothing
        targetDb = Nothing

        perm_inDom = CreateXMLDocument()
        perm_outDom = CreateXMLDocument()
        perm_inDom.LoadXml("<Item type='Permission' id='" + permission_id + "' levels='1' config_path='Access' />")
        CCO.GetItem.ProcessGetItem(perm_inDom, perm_outDom)

        If HasFault(perm_outDom, False) Then
            SendErrorAndStop("Alert", 4, GetFaultDetails(perm_outDom))
            Exit Function
        End If

        GetPermission = GetResponseItem(perm_outDom)
    End Function

    '/// <summary>
    '/// Writes the current user id and user type (admin or user) into the response dom
    '/// </summary>
    Sub ValidateUser(ByVal validateDom As XmlDocument, ByVal responseDom As XmlDocument)
        ' user_type is appended under the //Result node found after MakeResponseId, so responseDom
        ' must hold a Result element at that point. 'admin' means the root or the admin identity.
        CCO.XML.MakeResponseId(responseDom, GetUserID)
        Dim result As XmlNode = responseDom.SelectSingleNode("//Result")
        Dim userType As XmlNode = result.AppendChild(responseDom.CreateElement("user_type"))
        If UserHasRootOrAdminIdentity() Then
            userType.InnerText = "admin"
        Else
            userType.InnerText = "user"
        End If
        debuglog_user_info()
    End Sub

    '/// <summary>
    '/// Writes information about the current user and request into the debug log
    '/// </summary>
    Sub debuglog_user_info()
        ' Everything is logged only when debuglogp() returns true. Server variables are read from
        ' the current request using the fixed list below.
        If CCO.Startup.debuglogp() Then
            CCO.Startup.debuglog("GetUserID", CCO.Variables.GetUserID())
            CCO.Startup.debuglog("GetLoginName", CCO.Variables.GetLoginName())
            CCO.Startup.debuglog("GetUserIPAddr", CCO.Variables.GetUserIPAddr())
            CCO.Startup.debuglog("DatabaseName", CCO.DB.DatabaseName)
            CCO.Startup.debuglog("arasSESSID", CCO.Session("arasSESSID"))
            CCO.Startup.debuglog("ExecutingAssembly", System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName)
            CCO.Startup.debuglog("MachineName", CCO.Context.Server.MachineName)
            Dim varName As String
            Dim serverVariables() As String
            serverVariables = New String() {"LOCAL_ADDR", "APPL_MD_PATH", "PATH_TRANSLATED", "HTTP_HOST", "URL", _
                                            "SERVER_NAME", "SERVER_PORT", "SERVER_PORT_SECURE", "SERVER_PROTOCOL", _
                                            "SERVER_SOFTWARE", "HTTP_USER_AGENT", "AUTH_TYPE", "AUTH_USER", _
                                            "LOGON_USER", "REMOTE_USER"}
            For Each varName In serverVariables
                CCO.Startup.debuglog(varName, CCO.Request.ServerVariables(varName))
            Next
        End If
    End Sub

    '/// <summary>
    '/// Throw exception if user has no root or admin rights for given operation
    '/// </summary>
    '/// <param name="operation">Name of the privileged operation</param>
    Sub error_if_not_superuser(ByVal operation As String)
        ' Root or admin identity is enough here, unlike set_error_if_not_superuser called with
        ' admin_ok False.
        If Not UserHasRootOrAdminIdentity() Then
            SendErrorAndStop("Alert", 9, "Privileged [" + operation + "] not allowed for user")
        End If
    End Sub

    '/// <summary>
    '/// Check that current user has root (or, if admin_ok, admin) rights.
    '/// If true then does nothing and returns false.
    '/// Otherwise sets error message in outdom and returns true.
    '/// </summary>
    '/// <param name="outdom">Xml for response message.</param> 
    '/// <param name="operation">operation name.</param>
    '/// <returns>True if error message was set, else false.</returns>
    Function set_error_if_not_superuser(ByVal outdom As XmlDocument, ByVal operation As String, ByVal admin_ok As Boolean) As Boolean
        Dim errorstr As String
        Dim methodName As String

        ' admin_ok True accepts root or admin, and False accepts root only. Either failure writes
        ' error code 9 with a message looked up by key, then returns True.
        If admin_ok Then
            If Not UserHasRootOrAdminIdentity() Then
                errorstr = CCO.ErrorLookup.Lookup("not_root_or_admin_error", operation)
                methodName = "set_error_if_not_superuser"
                CCO.XML.SetErrorMessage(outdom, 9, errorstr, methodName)
                Return True
            End If
            Return False
        End If
        If Not UserHasRootIdentity() Then
            errorstr = CCO.ErrorLookup.Lookup("not_root_error", operation)
            methodName = "set_error_if_not_superuser"
            CCO.XML.SetErrorMessage(outdom, 9, errorstr, methodName)
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' This function return "Identity ID" from TableName by Pased "Identity Name"
    ''' </summary>
    Function GetIdentityIDbyNameFromDB(ByVal name As String) As Object
        ' Returns the identity id as a String inside Object, or Nothing when no identity has that
        ' name. GetIdentityIDbyName uses it as the loader for its cached lookup.
        Dim tmpResult As InnovatorDataSet
        Dim strSQL As String
        Dim returnValue As String
        strSQL = "Select id from " & CCO.DB.tblIdentity & " where name='" & DB.EscapeString(name) & "'"
        tmpResult = InnDatabase.ExecuteSelect(strSQL)
        returnValue = Nothing
        If Not tmpResult.Eof() Then
            returnValue = tmpResult("id")
        End If
        tmpResult.Close()
        Return returnValue
    End Function

    '//////////////////////////////////////////////////////////////////////////////
    ' get Identity ID from DB or Cache by IDentity Name
    '/////////////////////////////////////////////////////////////////////////////
    Function GetIdentityIDbyName(ByVal name As String) As String
        ' Goes through cachedriver1 with the key 'GetIdentityIDbyName' and
        ' GetIdentityIDbyNameFromDB as the loader. A Nothing result makes IdentityListHasId return
        ' False.
        Return CType(CCO.Cache.cachedriver1("GetIdentityIDbyName", AddressOf GetIdentityIDbyNameFromDB, name), String)
    End Function

    '/// <summary>
    '/// Returns true if identity_list contains id
    '/// </summary>
    '/// <param name="identity_list">Current user identities.</param> 
    '/// <param name="id1">Id to check.</param> 
    Function IdentityListHasId(ByVal identity_list As String, ByVal id1 As String) As Boolean
        ' This is a substring test on the quoted list, so the id matches wherever it appears in
        ' the string. A Nothing id returns False.
        If IsNothing(id1) Then
            Return False
        ElseIf (identity_list.IndexOf(id1) > -1) Then
            Return True
        End If
        Return False
    End Function

    '/// <summary>
    '/// Returns true if identity_list contains one of the ids
    '/// </summary>
    '/// <param name="identity_list">Current user identities.</param> 
    '/// <param name="id1">First id to check.</param> 
    '/// <param name="id2">Second id to check.</param> 
    Function IdentityListHasId(ByVal identity_list As String, ByVal id1 As String, ByVal id2 As String) As Boolean
        ' A Nothing first id returns False without checking the second. The second id is checked
        ' only when the first is not found.
        If IsNothing(id1) Then
            Return False
        ElseIf (identity_list.IndexOf(id1) > -1) Then
            Return True
        ElseIf IsNothing(id2) Then
            Return False
        ElseIf (identity_list.IndexOf(id2) > -1) Then
            Return True
        End If
        Return False
    End Function

    '/// <summary>
    '/// Return true if user has identity root
    '/// </summary>
    Function UserHasRootIdentity() As Boolean
        ' Root membership is checked against the current user's cached identity list.
        Return IdentityListHasId(GetIdentityListForUser(CCO.Variables.GetUserID), GetIdentityIDbyName(Constants.root_identity_name))
    End Function

    '/// <summary>
    '/// Return true if user has identity admin
    '/// </summary>
    Function UserHasAdminIdentity() As Boolean
        ' Admin membership is checked against the same cached list. GetPermissionsEx uses it for
        ' the private-Permission rule.
        Return IdentityListHasId(GetIdentityListForUser(CCO.Variables.GetUserID), GetIdentityIDbyName(Constants.admin_identity_name))
    End Function

    '/// <summary>
    '/// Return true if user has identity root or admin
    '/// </summary>
    Function UserHasRootOrAdminIdentity() As Boolean
        ' True when either the root or the admin identity id occurs in the list. ValidateUser and
        ' both superuser checks rely on this.
        Return IdentityListHasId(GetIdentityListForUser(CCO.Variables.GetUserID), _
                                 GetIdentityIDbyName(Constants.root_identity_name), _
                                 GetIdentityIDbyName(Constants.admin_identity_name))
    End Function

End Class
