Imports System.Xml
Imports Xunit

Public Class DatabaseTests
    <Fact>
    Public Sub Admin_and_a_user_made_through_AML_log_in()
        ' Uniq gives the login a unique suffix, so repeated runs against the same database do not
        ' collide on login_name; the user's password is the admin password string.
        Dim login As String = "u_" & Uniq()
        ' One nested AML request adds the user, an Alias relationship and a new alias Identity
        ' with the same name as the login.
        Dim added As XmlDocument = TestServer.Aml("<Item type='User' action='add'><login_name>" & login & "</login_name><password>" & TestServer.AdminPassword &
            "</password><logon_enabled>1</logon_enabled><Relationships><Item type='Alias' action='add'><related_id><Item type='Identity' action='add'><name>" & login &
            "</name><is_alias>1</is_alias></Item></related_id></Item></Relationships></Item>")
        Assert.Null(TestServer.Fault(added))

        ' This get runs as the new user, so a result with no fault shows the user can log in;
        ' filtering on login_name limits the result to that one row.
        Dim result As XmlDocument = TestServer.Aml("<Item type='User' action='get' select='login_name'><login_name>" & login & "</login_name></Item>", login)
        Assert.Null(TestServer.Fault(result))
        Assert.Equal(login, result.SelectSingleNode("//Result/Item/login_name").InnerText)

        ' With the same login and the password "wrong", the request must come back as a Fault
        ' whose detail contains "Authentication failed".
        Assert.Contains("Authentication failed", TestServer.Aml("<Item type='User' action='get'/>", login, "wrong").SelectSingleNode("//Fault/detail").InnerText)
    End Sub

    <Fact>
    Public Sub Metadata_cache_reads_the_system_types()
        Dim CCO As CallContext = TestServer.NewCallContext()
        ' Each test opens its own connections on a fresh CallContext, and the Finally block closes
        ' them even when an assertion throws.
        TestServer.OpenDatabase(CCO)
        Try
            ' The User item type is looked up by name, and its instance_data is expected to be
            ' "USER".
            Dim itemType As XmlElement = CCO.Cache.GetItemTypeFromCache("User", "name")
            Assert.Equal("USER", itemType.GetAttribute("instance_data"))
            Dim names As New List(Of String)
            ' Properties are fetched by the item type's id attribute, so they can only be read
            ' after the lookup above has succeeded.
            For Each prop As XmlElement In CCO.Cache.GetPropertiesFromCache(itemType.GetAttribute("id"))
                names.Add(prop.GetAttribute("name"))
            Next
            Assert.Contains("login_name", names)
        Finally
            CCO.DB.CloseDBConnections()
        End Try
    End Sub

    <Fact>
    Public Sub Adding_an_ItemType_creates_its_table()
        Dim name As String = "T_" & Uniq()
        ' The new ItemType gets a string property title, stored_length 32, and one default Allowed
        ' Permission; the add and get below only work if its table was created.
        Dim added As XmlDocument = TestServer.Aml("<Item type='ItemType' action='add'><name>" & name & "</name><Relationships><Item type='Property' action='add'><name>title</name><data_type>string</data_type><stored_length>32</stored_length></Item>" &
            "<Item type='Allowed Permission' action='add'><related_id>A8000000000000000000000000000001</related_id><is_default>1</is_default></Item></Relationships></Item>")
        Assert.Null(TestServer.Fault(added))
        Dim item As XmlDocument = TestServer.Aml("<Item type='" & name & "' action='add'><title>first</title></Item>")
        Assert.Null(TestServer.Fault(item))
        Dim got As XmlDocument = TestServer.Aml("<Item type='" & name & "' action='get' select='title'/>")
        Assert.Equal("first", got.SelectSingleNode("//Result/Item/title").InnerText)
    End Sub

    <Fact>
    Public Sub Every_message_name_src_looks_up_has_a_UserMessage_row()
        Dim names As New SortedSet(Of String)
        ' GetFiles without a SearchOption reads only the top level of src; the pattern takes the
        ' first string literal passed to ErrorLookup.Lookup, and allows spaces or underscore line
        ' continuations before it.
        For Each file As String In System.IO.Directory.GetFiles(System.IO.Path.Combine(TestServer.RepoDir(), "src"), "*.vb")
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(System.IO.File.ReadAllText(file), "ErrorLookup\.Lookup\([\s_]*""([^""]+)""")
                names.Add(m.Groups(1).Value)
            Next
        Next
        ' Each UserMessage name removes its entry from the set, so whatever remains has no row;
        ' the SortedSet lists each missing name once, in order.
        For Each name As XmlNode In Ok(TestServer.Aml("<Item type='UserMessage' action='get' select='name'/>")).SelectNodes("//Result/Item/name")
            names.Remove(name.InnerText)
        Next
        Assert.True(names.Count = 0, "No UserMessage row for: " & String.Join(", ", names))
    End Sub
End Class
