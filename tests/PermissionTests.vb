Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports Xunit

''' <summary>Permissions, identities and the session user, through the request flow.</summary>
Public Class PermissionTests
    ''' <summary>
    ''' TestType, TestTypeId and DefaultPermission describe one item type; the reset tests compare
    ''' an item's permission_id with DefaultPermission after a reset, so the three constants have to
    ''' stay consistent with each other.
    ''' </summary>
    Private Const TestType As String = "Permission Test"
    Private Const TestTypeId As String = "C5000000000000000000000000000001"
    Private Const DefaultPermission As String = "C5800000000000000000000000000001"
    Private Const WorldId As String = "A4000000000000000000000000000003"

    ''' <summary>
    ''' Ids are the "N" form of a new Guid, upper-cased: 32 hex characters with no hyphens, the same
    ''' shape as the constant ids above, so they can be written straight into AML id attributes.
    ''' </summary>
    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString("N").ToUpper()
    End Function

    ''' <summary>A plain user with an alias identity; returns {login, user id, identity id}.</summary>
    Private Shared Function NewUser(Optional ByVal aliasXml As String = "") As String()
        ' A fresh login per call keeps tests independent of users left behind by earlier runs.
        Dim login As String = "u_" & Uniq()
        Dim userId As String = NewId(), identityId As String = NewId()
        ' The Identity is added before the User in the same request, so the Alias related_id
        ' points at an identity that already exists. aliasXml is appended inside the same
        ' Relationships element, which lets a caller add extra Alias rows, as the GetIdentityList
        ' test does with a future-dated one.
        Dim result As XmlDocument = TestServer.Aml(
            "<Item type='Identity' action='add' id='" & identityId & "'><name>" & login & "</name><is_alias>1</is_alias></Item>" &
            "<Item type='User' action='add' id='" & userId & "'><login_name>" & login & "</login_name><password>" & TestServer.AdminPassword &
            "</password><logon_enabled>1</logon_enabled><Relationships><Item type='Alias' action='add'><related_id>" & identityId &
            "</related_id></Item>" & aliasXml & "</Relationships></Item>")
        Assert.Null(TestServer.Fault(result))
        ' Callers rely on this order: u(0) is the login, u(1) the user id and u(2) the alias
        ' identity id.
        Return New String() {login, userId, identityId}
    End Function

    ''' <summary>
    ''' The id is chosen here rather than read from the response, so the caller knows it at once.
    ''' The name is "n" plus the first 8 characters of the id, and extra is inserted as further
    ''' property elements.
    ''' </summary>
    Private Shared Function AddTestItem(Optional ByVal login As String = TestServer.Admin, Optional ByVal extra As String = "") As String
        Dim id As String = NewId()
        Dim result As XmlDocument = TestServer.Aml("<Item type='" & TestType & "' action='add' id='" & id & "'><name>n" & id.Substring(0, 8) & "</name>" & extra & "</Item>", login)
        Assert.Null(TestServer.Fault(result))
        Return id
    End Function

    Private Shared Function ResultText(ByVal dom As XmlDocument) As String
        ' Asserting there is no fault first makes a faulted response fail as a clear assertion
        ' rather than as a null node.
        Assert.Null(TestServer.Fault(dom))
        Return dom.SelectSingleNode("//Result").InnerText
    End Function

    Private Shared Function Detail(ByVal dom As XmlDocument) As String
        ' Expects a fault to be present; on a fault-free response the node is missing.
        Return dom.SelectSingleNode("//Fault/detail").InnerText
    End Function

    Private Shared Function CanAccess(ByVal itemXml As String, ByVal login As String) As String
        ' The answer comes back as "1" or "0" text, as the asserts below compare it.
        Return ResultText(TestServer.Serve("GetPermissionsForClient", itemXml, login))
    End Function

    Private Shared Function PermissionOf(ByVal id As String) As String
        ' This runs without a login, so it reads as the admin whatever user created the item.
        Return TestServer.Aml("<Item type='" & TestType & "' action='get' id='" & id & "' select='permission_id'/>").SelectSingleNode("//Item/permission_id").InnerText
    End Function

    <Fact>
    Public Sub GetPermissionsForClient_and_getPermissions_answer_per_user()
        Dim u As String() = NewUser()
        Dim adminItem As String = AddTestItem()
        Dim ownItem As String = AddTestItem(u(0))
        ' {0} takes the item id, and access_type asks for two rights joined by "|" in one request.
        Dim q As String = "<Item type='" & TestType & "' id='{0}' access_type='can_get|can_update'/>"
        Assert.Equal("1", CanAccess(String.Format(q, adminItem), TestServer.Admin))
        ' The same admin-created item answers "0" for the plain user, while the item it created
        ' itself (next line) answers "1".
        Assert.Equal("0", CanAccess(String.Format(q, adminItem), u(0)))
        Assert.Equal("1", CanAccess(String.Format(q, ownItem), u(0)))
        ' can_delete is given to Creator, can_change_access is not
        Assert.Equal("0", CanAccess("<Item typeId='" & TestTypeId & "' id='" & ownItem & "' access_type='can_delete|can_change_access'/>", u(0)))
        ' the item action getPermissions is the same
        Assert.Equal("1", ResultText(TestServer.Serve("ApplyItem", "<Item type='" & TestType & "' id='" & ownItem & "' action='getPermissions' access_type='can_get'/>", u(0))))
        ' no id, or a type that does not exist: "0"
        Assert.Equal("0", CanAccess("<Item type='" & TestType & "' access_type='can_get'/>", TestServer.Admin))
        ' A type that does not exist gives "0" rather than a fault, because CanAccess would fail
        ' the test through ResultText on a fault.
        Assert.Equal("0", CanAccess("<Item type='No Such Type' id='" & ownItem & "' access_type='can_get'/>", u(0)))
    End Sub

    <Fact>
    Public Sub Can_add_for_non_root_users_follows_the_Can_Add_rows()
        Dim u As String() = NewUser()
        ' World may add 'Permission Test', only Administrators may add a Method
        Assert.Equal("1", CanAccess("<Item id='" & TestTypeId & "' access_type='can_add'/>", u(0)))
        ' The same can_add question for a different type id is answered "0" for the same user.
        Assert.Equal("0", CanAccess("<Item id='A1000000000000000000000000000012' access_type='can_add'/>", u(0)))
        ' The add succeeding, since AddTestItem asserts no fault, confirms the "1" above matches
        ' what the server actually allows.
        AddTestItem(u(0))
        Dim denied As XmlDocument = TestServer.Aml("<Item type='Method' action='add'><name>m" & NewId().Substring(0, 8) & "</name></Item>", u(0))
        Assert.NotNull(TestServer.Fault(denied))
        ' A refused add is reported with faultcode "10".
        Assert.Equal("10", denied.SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub ResetItemAccess_restores_the_default_and_drops_the_private_permission()
        Dim permId As String = NewId()
        ' The Permission is private so that the reset can be seen to delete it.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Permission' action='add' id='" & permId & "'><name>p" & permId.Substring(0, 8) & "</name><is_private>1</is_private></Item>")))
        Dim id As String = AddTestItem()
        ' permission_id is written directly with ApplySQL, which points the item at the private
        ' permission without any item action.
        TestServer.Serve("ApplySQL", "<sql>UPDATE permission_test SET permission_id='" & permId & "' WHERE id='" & id & "'</sql>")
        Assert.Equal(permId, PermissionOf(id))

        Dim result As XmlDocument = TestServer.Serve("ResetItemAccess", "<Item type='" & TestType & "' id='" & id & "'/>")
        Assert.Equal("ok", ResultText(result))
        Assert.Equal(DefaultPermission, PermissionOf(id))
        ' No Result/Item for the permission id means the reset deleted it.
        Assert.Null(TestServer.Aml("<Item type='Permission' action='get' id='" & permId & "'/>").SelectSingleNode("//Result/Item"))

        ' the item action resetItemAccess does the same; the error paths the code checks
        Assert.Equal("ok", ResultText(TestServer.Serve("ApplyItem", "<Item type='" & TestType & "' id='" & id & "' action='resetItemAccess'/>")))
        ' Without an id the fault code is "2", without a type it is "3", and for an unknown type
        ' it is "4". ResetAllItemsAccess numbers its own checks differently.
        Assert.Equal("2", TestServer.Serve("ResetItemAccess", "<Item type='" & TestType & "'/>").SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("3", TestServer.Serve("ResetItemAccess", "<Item id='" & id & "'/>").SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("4", TestServer.Serve("ResetItemAccess", "<Item type='No Such Type' id='" & id & "'/>").SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub ResetAllItemsAccess_resets_every_item_and_deletes_unused_permissions()
        Dim permId As String = NewId()
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Permission' action='add' id='" & permId & "'><name>p" & permId.Substring(0, 8) & "</name><is_private>1</is_private></Item>")))
        Dim a As String = AddTestItem(), b As String = AddTestItem()
        ' Both items share one private permission, so it becomes unused only once both are reset.
        TestServer.Serve("ApplySQL", "<sql>UPDATE permission_test SET permission_id='" & permId & "' WHERE id IN ('" & a & "','" & b & "')</sql>")

        Assert.Equal("ok", ResultText(TestServer.Serve("ResetAllItemsAccess", "<Item type='" & TestType & "'/>")))
        Assert.Equal(DefaultPermission, PermissionOf(a))
        Assert.Equal(DefaultPermission, PermissionOf(b))
        Assert.Null(TestServer.Aml("<Item type='Permission' action='get' id='" & permId & "'/>").SelectSingleNode("//Result/Item"))

        Assert.Equal("ok", ResultText(TestServer.Serve("ApplyItem", "<Item type='" & TestType & "' action='resetAllItemsAccess'/>")))
        ' Here a missing type gives "2" and an unknown type "3".
        Assert.Equal("2", TestServer.Serve("ResetAllItemsAccess", "<Item/>").SelectSingleNode("//faultcode").InnerText)
        Assert.Equal("3", TestServer.Serve("ResetAllItemsAccess", "<Item type='No Such Type'/>").SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub ValidateUser_and_GetCurrentUserID_report_the_session_user()
        Dim u As String() = NewUser()
        ' With no login passed, Serve answers as the admin, as the user_type check below shows.
        Dim admin As XmlDocument = TestServer.Serve("ValidateUser", "<Item/>")
        ' The admin's user id is compared with a fixed id.
        Assert.Equal("A5000000000000000000000000000001", admin.SelectSingleNode("//Result/id").InnerText)
        Assert.Equal("admin", admin.SelectSingleNode("//Result/user_type").InnerText)
        Dim plain As XmlDocument = TestServer.Serve("ValidateUser", "<Item/>", u(0))
        Assert.Equal(u(1), plain.SelectSingleNode("//Result/id").InnerText)
        Assert.Equal("user", plain.SelectSingleNode("//Result/user_type").InnerText)
        ' GetCurrentUserID returns the same id that ValidateUser reported for this session.
        Assert.Equal(u(1), ResultText(TestServer.Serve("GetCurrentUserID", "<Item/>", u(0))))
        ' a wrong password is refused at login
        Assert.Contains("Authentication failed", Detail(TestServer.Serve("ValidateUser", "<Item/>", u(0), "00")))
        Dim lonely As String = "u_" & Uniq()
        ' The user is added with no Relationships at all, unlike NewUser.
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='User' action='add'><login_name>" & lonely & "</login_name><password>" & TestServer.AdminPassword & "</password><logon_enabled>1</logon_enabled></Item>")))
        ' a user added without an alias gets one (AddAliasIdentity on onBeforeAdd); World is in every list
        Dim list As String() = ResultText(TestServer.Serve("GetIdentityList", "<Item/>", lonely)).Split(","c)
        ' Two entries with WorldId among them leaves exactly one other identity for a user with no
        ' Member rows.
        Assert.Equal(2, list.Length)
        Assert.Contains(WorldId, list)
    End Sub

    <Fact>
    Public Sub GetIdentityList_follows_aliases_members_World_and_dates()
        Dim suffix As String = Uniq()
        ' There are four identities: an alias not yet valid, a group, an outer group containing
        ' that group, and a group whose membership has ended.
        Dim futureAlias As String = NewId(), group As String = NewId(), outer As String = NewId(), expired As String = NewId()
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Identity' action='add' id='" & futureAlias & "'><name>fa" & suffix & "</name></Item>")))
        ' from_date lies far in the future, so this second alias is not active yet.
        Dim u As String() = NewUser("<Item type='Alias' action='add'><related_id>" & futureAlias & "</related_id><from_date>2999-01-01T00:00:00</from_date></Item>")
        ' group holds the user's alias identity, outer holds group (one level of nesting), and
        ' expired holds the alias through a Member whose end_date has passed.
        Assert.Null(TestServer.Fault(TestServer.Aml(
            "<Item type='Identity' action='add' id='" & group & "'><name>g" & suffix & "</name><Relationships><Item type='Member' action='add'><related_id>" & u(2) & "</related_id></Item></Relationships></Item>" &
            "<Item type='Identity' action='add' id='" & outer & "'><name>o" & suffix & "</name><Relationships><Item type='Member' action='add'><related_id>" & group & "</related_id></Item></Relationships></Item>" &
            "<Item type='Identity' action='add' id='" & expired & "'><name>e" & suffix & "</name><Relationships><Item type='Member' action='add'><related_id>" & u(2) & "</related_id><end_date>2000-01-01T00:00:00</end_date></Item></Relationships></Item>")))

        Dim ids As String() = ResultText(TestServer.Serve("GetIdentityList", "<Item/>", u(0))).Split(","c)
        Assert.Contains(u(2), ids)
        Assert.Contains(WorldId, ids)
        Assert.Contains(group, ids)
        Assert.Contains(outer, ids)
        ' The Member row's end_date in the past excludes expired.
        Assert.DoesNotContain(expired, ids)
        Assert.DoesNotContain(futureAlias, ids)
        ' The count is 4: the alias u(2), WorldId, group, and outer reached through group. The
        ' expired group and the future alias add nothing.
        Assert.Equal(4, ids.Length)
    End Sub

    <Fact>
    Public Sub User_working_directory_is_set_and_read()
        Dim u As String() = NewUser()
        ' This action answers "Ok" with a capital O, unlike the "ok" of the reset and log-off
        ' actions.
        Assert.Equal("Ok", ResultText(TestServer.Serve("SetUserWorkingDirectory", "<Item workingDir='/tmp/w1'/>", u(0))))
        Assert.Equal("/tmp/w1", ResultText(TestServer.Serve("GetUserWorkingDirectory", "<Item/>", u(0))))
        ' admin sets and reads it for another user by id
        Assert.Equal("Ok", ResultText(TestServer.Serve("SetUserWorkingDirectory", "<Item id='" & u(1) & "' workingDir='/tmp/w2'/>")))
        Assert.Equal("/tmp/w2", ResultText(TestServer.Serve("GetUserWorkingDirectory", "<Item id='" & u(1) & "'/>")))
        ' A request without a workingDir attribute faults with code "-1".
        Assert.Equal("-1", TestServer.Serve("SetUserWorkingDirectory", "<Item/>", u(0)).SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub LogOff_unlocks_LockedItems_gives_the_licence_back_and_abandons_the_session()
        Dim u As String() = NewUser()
        Dim id As String = AddTestItem(u(0))
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='" & TestType & "' id='" & id & "' action='lock'/>", u(0))))
        ' The Application state comes from a new context and is read before and after the log-off
        ' to compare lic_count.
        Dim app As HttpApplicationState = TestServer.NewContext().Application
        Dim before As Integer = CInt(app("lic_count"))
        Assert.Equal("ok", ResultText(TestServer.Serve("LogOff", "<logoff/>", u(0))))
        ' the login of this request took a licence, the log off gave it back
        Assert.Equal(before, CInt(app("lic_count")))
        ' The session of the log-off request itself is checked, through TestServer.LastContext.
        Assert.True(CType(SessionStateUtility.GetHttpSessionStateFromContext(TestServer.LastContext), HttpSessionStateContainer).IsAbandoned)
        ' The application entry keyed by this session's id is removed.
        Assert.Null(app("aras_user_" & TestServer.LastContext.Session("arasSESSID")))
        Dim got As XmlDocument = TestServer.Aml("<Item type='" & TestType & "' action='get' id='" & id & "' select='locked_by_id'/>")
        ' The ?. operator and & "" turn a missing node into "", so the test passes whether the
        ' property is absent or empty.
        Assert.Equal("", got.SelectSingleNode("//Item/locked_by_id")?.InnerText & "")

        ' skip_unlock keeps the lock
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='" & TestType & "' id='" & id & "' action='lock'/>", u(0))))
        ' With skip_unlock='1' the lock taken just above survives the log-off.
        Assert.Equal("ok", ResultText(TestServer.Serve("LogOff", "<logoff skip_unlock='1'/>", u(0))))
        got = TestServer.Aml("<Item type='" & TestType & "' action='get' id='" & id & "' select='locked_by_id'/>")
        Assert.Equal(u(1), got.SelectSingleNode("//Item/locked_by_id").InnerText)
    End Sub

    <Fact>
    Public Sub GetUsersList_and_DeleteUsers_are_for_administrators()
        Dim u As String() = NewUser()
        Dim list As XmlDocument = TestServer.Serve("GetUsersList", "<Item/>")
        Assert.Null(TestServer.Fault(list))
        ' self='true' marks the entry of the calling admin session among the listed users.
        Dim self As XmlElement = list.SelectSingleNode("//aras_user[@self='true']")
        Assert.Equal("admin", self.SelectSingleNode("login").InnerText)
        ' The entry's id is the session id, the suffix of the application key checked below.
        Dim sessId As String = self.GetAttribute("id")
        ' A plain user is refused with faultcode "9".
        Assert.Equal("9", TestServer.Serve("GetUsersList", "<Item/>", u(0)).SelectSingleNode("//faultcode").InnerText)

        Dim app As HttpApplicationState = TestServer.NewContext().Application
        Assert.NotNull(app("aras_user_" & sessId))
        Assert.Equal("9", TestServer.Serve("DeleteUsers", "<aras_user id='" & sessId & "' action='delete'/>", u(0)).SelectSingleNode("//faultcode").InnerText)
        ' The refused delete leaves the application entry in place.
        Assert.NotNull(app("aras_user_" & sessId))
        Assert.Equal("ok", ResultText(TestServer.Serve("DeleteUsers", "<aras_user id='" & sessId & "' action='delete'/>")))
        ' Only the admin's delete removes the entry.
        Assert.Null(app("aras_user_" & sessId))
        ' A body that is not an aras_user element gives faultcode "1".
        Assert.Equal("1", TestServer.Serve("DeleteUsers", "<Item/>").SelectSingleNode("//faultcode").InnerText)
    End Sub

    <Fact>
    Public Sub Deleting_a_user_purges_every_Preference_of_its_identity()
        Dim u As String() = NewUser()
        For i As Integer = 1 To 2
            ' Two Preferences are added, so the check below covers more than a single row.
            Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='Preference' action='add'><identity_id>" & u(2) & "</identity_id></Item>")))
        Next
        Assert.Null(TestServer.Fault(TestServer.Aml("<Item type='User' action='delete' id='" & u(1) & "'/>")))
        ' Zero rows for the identity in the table means both Preferences were removed with the
        ' user.
        Assert.Equal(0, Sql("<sql>SELECT id FROM [PREFERENCE] WHERE identity_id='" & u(2) & "'</sql>").Count)
    End Sub

    <Fact>
    Public Sub Superuser_SOAP_actions_refuse_a_plain_user()
        Dim u As String() = NewUser()
        ' The refusal detail names the action that was refused.
        Assert.Contains("Privileged [ClearCache] not allowed", Detail(TestServer.Serve("ClearCache", "<Item/>", u(0))))
        ' The admin runs the same action without a fault.
        Assert.Null(TestServer.Fault(TestServer.Serve("ClearCache", "<Item/>")))
    End Sub

    <Fact>
    Public Sub Relationship_level_access_control_is_resolved_from_the_Variable()
        ' The request's result is unused; only its effect on the session, read on the next line,
        ' matters.
        TestServer.Aml("<Item type='User' action='get' select='login_name'/>")
        Assert.Equal("off", TestServer.LastContext.Session("relationshipLevelAccessControl"))
    End Sub
End Class
