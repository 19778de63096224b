' Keeps a per-database, in-memory table of metadata lookups such as item types, properties,
' lifecycle states, variables, lists, server events, methods and relationship types. Each entry's
' key is an ArrayList whose first element is a tag string and whose other elements are the lookup
' arguments. Public lookups build the key and go through cachedriver or Ncachedriver, which return
' a stored value or call a *_DB loader and store its result. Each store is also recorded in
' keys_added so RollBackAllServerCaches can undo it. Any store or removal that changes the table
' calls invalidate_saved_cache, which marks saved CONFIGURATION snapshots as stale; saveCache
' writes the table as XML into a new CONFIGURATION row, and loadCache rebuilds the table from such
' a row.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Collections
Imports System.Text.RegularExpressions
Imports System.Reflection

Public Class Cache
       Inherits CCProxy

       ''' <summary>
       ''' Reads the AutoLoadCache operating parameter, defaulting to "true". GetDatabaseCache1
       ''' compares it case-insensitively with "true" to decide whether to auto-load.
       ''' invalidate_saved_cache compares it exactly with "none" to decide whether saved snapshots
       ''' are left alone.
       ''' </summary>
       Public Function AutoLoadCache_val() As String
           Return InnovatorApplication.GetOperatingParameter("AutoLoadCache", "true")
       End Function

       ''' <summary>
       ''' Three-state flag: -1 means not yet checked, 1 means the implementation_type column exists
       ''' and 0 means it does not. polymorphic_patch_applied sets it on its first call, so the
       ''' catalog query runs at most once per Cache instance.
       ''' </summary>
       Private IsPolymorphicPatchApplied As Integer = -1

       Public Sub New(ByRef callContext As CallContext)
           MyBase.New(callContext)
       End Sub

#Region "Identity Cache"

       ''' <summary>
       ''' Holds every key this instance has stored through the cachedriver variants and
       ''' storeitem_cached, in the order they were stored. RollBackAllServerCaches walks this list
       ''' to remove those entries again. A key can appear more than once if it was removed and
       ''' loaded again.
       ''' </summary>
       Private keys_added As ArrayList = New ArrayList()
       ''' <summary>
       ''' Used as a set of item ids: ClearCacheByID writes the value 1 under each id it clears, and
       ''' add_cache_messages joins the keys into one message.
       ''' </summary>
       Private ids_modified As Hashtable = New Hashtable()
       ''' <summary>
       ''' Passed as the fault text to every SetErrorMessage call in this class; the specific detail
       ''' goes in the last argument.
       ''' </summary>
       Private Const LoadAllServerCaches_InternalError As String = "An internal error has occured."

       ''' <summary>
       ''' Loader signature for cachedriver and Ncachedriver: the loader receives the whole key and
       ''' reads its arguments from key(1) onward, because key(0) is the tag.
       ''' </summary>
       Public Delegate Function getdatafcn(ByVal key As ArrayList) As Object
       ''' <summary>
       ''' Loader signatures for cachedriver1 to cachedriver3, which pass the loader only the
       ''' argument strings and not the tag.
       ''' </summary>
       Public Delegate Function getdatafcn1(ByVal arg1 As String) As Object
       Public Delegate Function getdatafcn2(ByVal arg1 As String, ByVal arg2 As String) As Object
       Public Delegate Function getdatafcn3(ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String) As Object

       ''' <summary>
       ''' Doubles each single quote so the value can sit inside a '...' SQL literal; for example
       ''' O'Neil becomes O''Neil. Nothing is returned unchanged.
       ''' </summary>
       Private Shared Function QuoteSqlValue(ByVal value As String) As String
           If IsNothing(value) Then Return value
           Return value.Replace("'", "''")
       End Function

       ''' <summary>
       ''' The normal way to reach the shared table; it passes True so that a first-time creation
       ''' may trigger auto-loading.
       ''' </summary>
       Private Function GetDatabaseCache() As IOME.itemtable
           Return GetDatabaseCache1(True)
       End Function

       ''' <summary>
       ''' Double-checked creation: an unlocked read serves the common case, and only when it finds
       ''' nothing does the code lock the application, read again and create the table. The second
       ''' read stops two requests from each creating and storing their own table.
       ''' </summary>
       Private Function GetDatabaseCache1(ByVal autoload As Boolean) As IOME.itemtable
           Dim first_time As Boolean = False

           Dim dbCache As IOME.itemtable
           ' The table lives in the context cache under the database name, so every request that
           ' shares that cache and database shares one table.
           dbCache = CType(CCO.Context.Cache(CCO.DB.DatabaseName), IOME.itemtable)

           If Not IsNothing(dbCache) Then
               Return dbCache
           End If

           ' The Finally releases the application lock even if constructing or storing the table
           ' throws, so other requests are not left blocked.
           Try
               CCO.Application.Lock()
               dbCache = CType(CCO.Context.Cache(CCO.DB.DatabaseName), IOME.itemtable)
               If IsNothing(dbCache) Then
                   dbCache = New IOME.itemtable()
                   first_time = True
                   CCO.Context.Cache(CCO.DB.DatabaseName) = dbCache
               End If
           Finally
               CCO.Application.UnLock()
           End Try

           CCO.Startup.debuglog("DatabaseName", CCO.DB.DatabaseName)

           ' Auto-loading runs after the lock is released and only when the fast path found no
           ' table. loadCache calls GetDatabaseCache1(False), so auto-loading cannot re-enter
           ' itself.
           If autoload = True Then

               If LCase(AutoLoadCache_val()) = "true" Then
                   CCO.Startup.debuglog("GetDatabaseCache1", "auto loading")
                   autoloadCache()
               Else
                   CCO.Startup.debuglog("GetDatabaseCache1", "AutoLoadCache is false")
               End If
           End If

           Return dbCache
       End Function

       ''' <summary>
       ''' On a hit this returns whatever is stored, including Nothing, because the check is
       ''' ContainsKey and not a null test. A loader result of Nothing is therefore stored and
       ''' served on later calls without another database query.
       ''' </summary>
       Private Function cachedriver(ByVal key As ArrayList, ByVal fcn As getdatafcn) As Object
           Dim dbCache As IOME.itemtable = GetDatabaseCache()

           If dbCache.ContainsKey(key) Then
               Return dbCache.GetItem(key)
           End If

           ' The loader receives the full key, so a key of ["GetLCSFromCache", "abc"] makes
           ' GetLCSFromCache_DB read "abc" from key(1).
           Dim value As Object = fcn(key)

           If (CCO.Startup.debuglogp()) Then
               CCO.Startup.debuglog("cachedriver-key", dbCache.DescribeKey(key))
               CCO.Startup.debuglog("cachedriver-value", value)
           End If

           Dim b As Boolean

           ' SetItem's Boolean result is passed as the flag to invalidate_saved_cache, so saved
           ' snapshots are marked stale only when SetItem reports a change.
           b = dbCache.SetItem(key, value)
           ' Recording the key here is what lets RollBackAllServerCaches remove this entry later.
           keys_added.Add(key)

           invalidate_saved_cache("cachedriver", b)

           Return value
       End Function

       ' Callers must be prepared for cache.GetItem(key) to return null.
       Public Function Ncachedriver(ByVal key As ArrayList, ByVal fcn As getdatafcn) As Object
           ' Unlike cachedriver, a stored Nothing counts as a miss, and a Nothing result from the
           ' loader is returned without being stored. A lookup that finds nothing therefore
           ' queries again on every call, and a row created later is picked up the next time.
           Dim dbCache As IOME.itemtable = GetDatabaseCache()

           If dbCache.ContainsKey(key) Then
               Dim o As Object
               o = dbCache.GetItem(key)
               If Not IsNothing(o) Then Return o
           End If

           Dim value As Object = fcn(key)
           ' The early return skips logging, storing and keys_added, so nothing about a failed
           ' lookup stays in the table.
           If IsNothing(value) Then Return value

           If (CCO.Startup.debuglogp()) Then
               CCO.Startup.debuglog("Ncachedriver-key", dbCache.DescribeKey(key))
               CCO.Startup.debuglog("Ncachedriver-value", value)
           End If

           Dim b As Boolean

           b = dbCache.SetItem(key, value)
           keys_added.Add(key)

           invalidate_saved_cache("Ncachedriver", b)


           Return value
       End Function

       ''' <summary>
       ''' Builds the key itself from the tag and one argument; for example name "X" and arg1 "a1"
       ''' give the key ["X", "a1"]. Nothing is handled as in Ncachedriver: it is neither served
       ''' from the table nor stored.
       ''' </summary>
       Public Function cachedriver1(ByVal name As String, ByVal fcn As getdatafcn1, ByVal arg1 As String) As Object
           Dim key As ArrayList = New ArrayList(2)
           Dim dbCache As IOME.itemtable
           dbCache = GetDatabaseCache()
           key.Add(name)
           key.Add(arg1)

           If dbCache.ContainsKey(key) Then
               Dim o As Object
               o = dbCache.GetItem(key)
               If Not IsNothing(o) Then Return o
           End If

           Dim value As Object = fcn(arg1)
           If IsNothing(value) Then Return value

           If (CCO.Startup.debuglogp()) Then
               CCO.Startup.debuglog("cachedriver1-key", dbCache.DescribeKey(key))
               CCO.Startup.debuglog("cachedriver1-value", value)
           End If

           Dim b As Boolean

           b = dbCache.SetItem(key, value)
           keys_added.Add(key)

           invalidate_saved_cache("cachedriver1", b)

           Return value
       End Function


       ''' <summary>
       ''' Same pattern as cachedriver1, with the key [name, arg1, arg2]; the loader receives the
       ''' two arguments and not the tag.
       ''' </summary>
       Public Function cachedriver2(ByVal name As String, ByVal fcn As getdatafcn2, ByVal arg1 As String, ByVal arg2 As String) As Object
           Dim key As ArrayList = New ArrayList(3)
           Dim dbCache As IOME.itemtable
           dbCache = GetDatabaseCache()
           key.Add(name)
           key.Add(arg1)
           key.Add(arg2)

           If dbCache.ContainsKey(key) Then
               Dim o As Object
               o = dbCache.GetItem(key)
               If Not IsNothing(o) Then Return o
           End If

           Dim value As Object = fcn(arg1, arg2)
           If IsNothing(value) Then Return value

           If (CCO.Startup.debuglogp()) Then
               CCO.Startup.debuglog("cachedriver2-key", dbCache.DescribeKey(key))
               CCO.Startup.debuglog("cachedriver2-value", value)
           End If
           Dim b As Boolean

           b = dbCache.SetItem(key, value)
           keys_added.Add(key)

           invalidate_saved_cache("cachedriver2", b)

           Return value
       End Function

       ''' <summary>
       ''' Same pattern as cachedriver1, with the key [name, arg1, arg2, arg3]; a Nothing result is
       ''' returned uncached.
       ''' </summary>
       Public Function cachedriver3(ByVal name As String, ByVal fcn As getdatafcn3, ByVal arg1 As String, ByVal arg2 As String, ByVal arg3 As String) As Object
           Dim key As ArrayList = New ArrayList(4)
           Dim dbCache As IOME.itemtable
           dbCache = GetDatabaseCache()
           key.Add(name)
           key.Add(arg1)
           key.Add(arg2)
           key.Add(arg3)

           If dbCache.ContainsKey(key) Then
               Dim o As Object
               o = dbCache.GetItem(key)
               If Not IsNothing(o) Then Return o
           End If

           Dim value As Object = fcn(arg1, arg2, arg3)
           If IsNothing(value) Then Return value

           If (CCO.Startup.debuglogp()) Then
               CCO.Startup.debuglog("cachedriver3-key", dbCache.DescribeKey(key))
               CCO.Startup.debuglog("cachedriver3-value", value)
           End If
           Dim b As Boolean

           b = dbCache.SetItem(key, value)
           keys_added.Add(key)

           invalidate_saved_cache("cachedriver3", b)

           Return value
       End Function

       ''' <summary>
       ''' Goes through cachedriver, so a missing item type is cached too. In that case the loader
       ''' returns the Integer 0, which CType turns into False.
       ''' </summary>
       Public Function itemtype_is_cached(ByVal ctName As String) As Boolean
           Dim key As ArrayList = New ArrayList(2)

           key.Add("itemtype_is_cached")
           key.Add(ctName)

           Return CType(cachedriver(key, AddressOf itemtype_is_cached_DB), Boolean)

       End Function

       ''' <summary>
       ''' Cached per item type name; the stored Integer comes from itemtype_cache_levels_DB.
       ''' </summary>
       Public Function itemtype_cache_levels(ByVal ctName As String) As Integer
           Dim key As ArrayList = New ArrayList(2)

           key.Add("itemtype_cache_levels")
           key.Add(ctName)

           Return CType(cachedriver(key, AddressOf itemtype_cache_levels_DB), Integer)

       End Function

       ''' <summary>
       ''' Looks up is_cached by item type name. A stored "0" gives False, and any other stored
       ''' value gives True.
       ''' </summary>
       Private Function itemtype_is_cached_DB(ByVal key As ArrayList) As Object
           Dim ctName As String = CType(key(1), String)

           Dim bCached As Boolean

           Dim sCommand As String
           sCommand = "select is_cached " & " FROM " & InnDatabase.GetTableName("ItemType") & " where name='" & QuoteSqlValue(ctName) & "'"
           Dim rs As InnovatorDataSet
           rs = InnDatabase.ExecuteSelect(sCommand)

           ' When no item type has this name the loader returns the Integer 0 instead of a
           ' Boolean. The callers convert it with CType, so it reads as False.
           If rs.Eof Then
               rs.Close()
               Return 0
           End If
           If CType(rs.Item("is_cached"), String) = "0" Then
               bCached = False
           Else
               bCached = True
           End If
           rs.Close()

           Return bCached

       End Function

       ''' <summary>
       ''' The first query checks whether the ItemType item type has a property called cache_query,
       ''' which tells whether that column exists in this schema. Without it, the level is fixed: 3
       ''' for "Form" and 1 for every other name. With it, the level is read from the levels
       ''' attribute on the root of the item type's cache_query XML.
       ''' </summary>
       Private Function itemtype_cache_levels_DB(ByVal key As ArrayList) As Object
           Dim ctName As String = CType(key(1), String)

           Dim rs As InnovatorDataSet
           rs = InnDatabase.ExecuteSelect("select i.name," & "p.name from " & InnDatabase.GetTableName("PROPERTY") & " p," & InnDatabase.GetTableName("ITEMTYPE") & " i  where i.name = 'ItemType' and p.source_id = i.id and p.name = 'cache_query'")
           If rs.Eof Then
               rs.Close()
               'building block.

               If ctName = "Form" Then
                   Return 3
               End If

               Return 1
           Else
               rs.Close()
               ' Reads the cache_query text of the requested item type; its root element's levels
               ' attribute is the number returned below.
               rs = InnDatabase.ExecuteSelect("select cache_query " & "from " & InnDatabase.GetTableName("ITEMTYPE") & " i  where i.name = '" & QuoteSqlValue(ctName) & "'")
           End If

           Dim cacheQuery As String

           If rs.IsNull("cache_query") Then
               cacheQuery = ""
           Else
               cacheQuery = CType(rs.Item("cache_query"), String)
           End If
           rs.Close()

           Dim cacheQueryDoc As XmlDocument
           cacheQueryDoc = CreateXMLDocument()
           ' For example, a cache_query of <query levels='2'/> makes this function return 2.
           cacheQueryDoc.LoadXml(cacheQuery)

           Dim parent As XmlElement
           parent = cacheQueryDoc.DocumentElement

           Dim sLevels As String
           sLevels = parent.GetAttribute("levels")
           Return CInt(sLevels)
       End Function


       ''' <summary>
       ''' True only when the item type is cached and its cache level equals maxLevel exactly. For
       ''' example, a stored level of 3 with maxLevel 3 gives True, while maxLevel 2 gives False.
       ''' The level lookup is skipped for item types that are not cached.
       ''' </summary>
       Public Function itemtype_is_cached_m(ByVal ctName As String, ByVal maxLevel As Integer) As Boolean

           Dim bCached As Boolean
           bCached = itemtype_is_cached(ctName)
           If Not bCached Then Return False

           Dim il As Integer
           il = itemtype_cache_levels(ctName)
           If (maxLevel <> il) Then Return False

           Return True
       End Function

       ' Callers must be prepared for this to return null.
       Public Function getitem_cached(ByVal ctName As String, ByVal itemID As String) As XmlElement
           ' The key ["GetItem", type, id] matches the one storeitem_cached builds. No loader is
           ' involved, so a miss just returns what the table's GetItem returns for an absent key.
           Dim key As ArrayList = New ArrayList(3)
           key.Add("GetItem")
           key.Add(ctName)
           key.Add(itemID)
           Dim dbCache As IOME.itemtable = GetDatabaseCache()

           Return dbCache.GetItem(key)
       End Function

       Public Sub storeitem_cached(ByVal result As XmlElement)
           ' Reloading OuterXml into a new document gives the table its own copy, so later changes
           ' to the caller's element do not reach the cached one.
           Dim copy_result_doc As XmlDocument = CreateXMLDocument()
           copy_result_doc.LoadXml(result.OuterXml)
           Dim key As ArrayList = New ArrayList(3)
           key.Add("GetItem")
           ' The key is taken from the element's type and id attributes; an element without them
           ' is stored under empty strings.
           key.Add(result.GetAttribute("type"))
           key.Add(result.GetAttribute("id"))

           Dim dbCache As IOME.itemtable = GetDatabaseCache()
           If (CCO.Startup.debuglogp()) Then
               CCO.Startup.debuglog("storeitem_cached", dbCache.DescribeKey(key))
           End If
           Dim b As Boolean
           b = dbCache.SetItem(key, copy_result_doc.DocumentElement)

           invalidate_saved_cache("storeitem_cached", b)

           keys_added.Add(key)
       End Sub

       ''' <summary>
       ''' Hashes the ASCII bytes of the input with MD5 and returns the 16-byte digest as Base64, a
       ''' 24-character string. ASCIIEncoding replaces non-ASCII characters with '?', so inputs that
       ''' differ only in such characters hash the same.
       ''' </summary>
       Public Shared Function md5string64(ByVal input As String) As String
           Dim md5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
           Dim ASCII As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()
           Dim encodedInput As Byte() = ASCII.GetBytes(input)
           Dim result As Byte() = md5.ComputeHash(encodedInput)
           Return System.Convert.ToBase64String(result)
       End Function

       ''' <summary>
       ''' Hashes like md5string64 but writes each of the 16 digest bytes as two upper-case hex
       ''' digits, giving 32 characters; for example the byte 0x0A becomes "0A". This is the
       ''' checksum used for method code and for saved cache rows.
       ''' </summary>
       Public Shared Function md5string16(ByVal input As String) As String
           Dim md5 As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
           Dim ASCII As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()
           Dim encodedInput As Byte() = ASCII.GetBytes(input)
           Dim result As Byte() = md5.ComputeHash(encodedInput)

           Dim resultOutput As System.Text.StringBuilder = New System.Text.StringBuilder(16)
           Dim counter As Integer
           For counter = 0 To 15
               resultOutput.AppendFormat("{0:X2}", result(counter))
           Next
           Return resultOutput.ToString()

       End Function

       ''' <summary>
       ''' Returns a read-only empty list, so a caller that gets it back from the cache cannot add
       ''' items to the shared entry.
       ''' </summary>
       Private Function ReturnUnexistentEntries() As Collections.IList
           Return ArrayList.ReadOnly(New ArrayList(0))
       End Function

       Public Sub add_cache_messages()
           ' Nothing is sent when no ids were cleared.
           If ids_modified.Count = 0 Then Return
           Dim r As New System.Text.StringBuilder()

           Dim first_time As Boolean
           first_time = False
           Dim id As String
           ' first_time starts False and becomes True after the first id, so the separator goes
           ' only between ids; ids a and b give "a|b". The order follows Hashtable enumeration,
           ' which is not defined.
           For Each id In ids_modified.Keys
               If first_time Then
                   r.Append("|")
               End If
               r.Append(id)
               first_time = True
           Next
           CCO.Startup.add_message("ids_modified", r.ToString())
       End Sub

       Public Sub ClearCacheByID(ByVal comment As String, ByVal itemID As String)

           ' The comment argument serves as both the debug label and the invalidation reason.
           CCO.Startup.debuglog(comment, itemID)
           Dim b As Boolean
           Dim dbCache As IOME.itemtable = GetDatabaseCache()
           ' RemoveAllItems removes the entries the table associates with itemID, and its result
           ' decides whether saved snapshots are marked stale.
           b = dbCache.RemoveAllItems(itemID)

           invalidate_saved_cache(comment, b)

           ' The id is recorded even when nothing was removed, so add_cache_messages reports every
           ' id cleared by this instance.
           ids_modified(itemID) = 1
       End Sub

       Public Sub ClearCachedItem(ByRef itemTypeName As String, ByRef itemID As String)
           ' Adds the item type name to the log label; the removal depends only on the id.
           ClearCacheByID("ClearCachedItem:" & itemTypeName, itemID)
       End Sub

       'PropertyType.source_id is a foreign key for Property.id
       Public Sub ClearPropertiesInCache(ByVal source_id As String)
           ' Clears by the given id like ClearCachedItem; only the log label differs.
           ClearCacheByID("ClearPropertiesInCache", source_id)
       End Sub

       ' source_id = ItemType.ID
       Public Sub ClearServerCache(ByVal ctName As String, ByRef Id As String)
           ' The item type name only becomes part of the log label; the removal uses Id alone.
           ClearCacheByID("ClearServerCache:" & ctName, Id)
       End Sub

       Public Sub ClearAllServerCaches()
           ' Unlike the per-id clears, this empties the whole shared table and always marks saved
           ' snapshots stale, because it passes True.
           CCO.Startup.debuglog("ClearAllServerCaches", "")
           Dim dbCache As IOME.itemtable = GetDatabaseCache()
           dbCache.Clear()
           invalidate_saved_cache("ClearAllServerCaches", True)
       End Sub

       ''' <summary>
       ''' Removes every key this instance recorded in keys_added, whether or not another request
       ''' has replaced that entry since. It does not call invalidate_saved_cache, and it leaves
       ''' keys_added as it is.
       ''' </summary>
       Public Sub RollBackAllServerCaches()
           Dim nkeys_added As Integer
           nkeys_added = keys_added.Count
           Dim dbCache As IOME.itemtable = GetDatabaseCache()
           CCO.Startup.debuglog("RollBackAllServerCaches", CStr(nkeys_added) & " keys")
           Dim did_something As Boolean
           did_something = False

           Dim ik As Integer
           Dim key As ArrayList
           For ik = 0 To nkeys_added - 1
               key = CType(keys_added.Item(ik), ArrayList)
               If dbCache.Remove(key) Then
                   did_something = True
               End If
           Next
       End Sub

       ''' <summary>
       ''' Warms the table by fetching every row of every item type with IS_CACHED = '1'. Names and
       ''' instance tables are read into lists first and the record set is closed before the nested
       ''' queries, so only one record set is open at a time. Each id is then requested through
       ''' GetItem with a minimal Item request.
       ''' </summary>
       Private Sub LoadAllServerCaches()

           Dim ivalue, nvalues As Integer

           Dim itemTypeNames As ArrayList = New ArrayList
           Dim itemTypeInstances As ArrayList = New ArrayList

           Dim value As String
           Dim itemTypeName As String
           Dim instanceData As String
           Dim innRecords As InnovatorDataSet
           Dim ms0 As Integer
           Dim ms1 As Integer
           Dim msDiff As Integer

           Dim cacheXML As XmlDocument = CreateXMLDocument()

           ' LoadAllServerCaches raises errors
           Dim getItemResult As XmlDocument = CreateXMLDocument()

           ' TickCount is sampled here and at the end so the log can show how long loading took.
           ms0 = Environment.TickCount

           CCO.Startup.debuglog("Enter", "LoadAllServerCaches")
           innRecords = InnDatabase.ExecuteSelect("SELECT NAME,INSTANCE_DATA" & " FROM ITEMTYPE" & " WHERE IS_CACHED = '1'")
           Do While Not innRecords.Eof
               itemTypeNames.Add(innRecords.Item("name"))
               itemTypeInstances.Add(innRecords.Item("instance_data"))
               innRecords.MoveNext()
           Loop
           innRecords.Close()

           nvalues = itemTypeNames.Count
           Dim ivalue0 As Integer, nvalues0 As Integer
           Dim ids As ArrayList

           For ivalue0 = 0 To nvalues - 1

               itemTypeName = CType(itemTypeNames(ivalue0), String)
               instanceData = CType(itemTypeInstances(ivalue0), String)

               CCO.Startup.debuglog("Loading item type", itemTypeName)

               ' instance_data names the item type's table, and GetTableName turns it into the
               ' name used in SQL.
               innRecords = InnDatabase.ExecuteSelect("SELECT ID" & " FROM " & InnDatabase.GetTableName(instanceData))
               ids = New ArrayList()
               Do While Not innRecords.Eof
                   ids.Add(innRecords.Item("id"))
                   innRecords.MoveNext()
               Loop
               innRecords.Close()
               nvalues0 = ids.Count

               For ivalue = 0 To nvalues0 - 1

                   value = CType(ids(ivalue), String)

                   CCO.Startup.debuglog("Loading", CStr(ivalue + 1) & " of " & CStr(nvalues0) & ". " & value)


                   ' An error is written into the result before each call, and the same two
                   ' documents are reused across all ids.
                   SetErrorMessage(getItemResult, 1, LoadAllServerCaches_InternalError, "ERROR")
                   ' The request carries only type and id, which is enough for GetItem to locate
                   ' the item.
                   cacheXML.LoadXml("<Item type='" & itemTypeName & "' id='" & value & "' />")
                   GetItem(cacheXML, getItemResult)
               Next ivalue
           Next ivalue0

           ms1 = Environment.TickCount
           msDiff = Utilities.tick_diff(ms1, ms0)
           CCO.Startup.debuglog("LoadAllServerCaches", "took " & msDiff & " ms")
           CCO.Startup.debuglog("Exit", "LoadAllServerCaches")
       End Sub

       ''' <summary>
       ''' With an empty or Nothing event name, every entry tied to source_id is removed. Otherwise
       ''' only the single key that GetEventFromCache builds for that source and event is removed.
       ''' </summary>
       Public Sub ClearServerEventsCache(ByVal source_id As String, ByVal event_name As String)

           CCO.Startup.debuglog("ClearServerEventsCache", source_id & "," & event_name)
           Dim dbCache As IOME.itemtable = GetDatabaseCache()

           ' Nothing is turned into "" so the blank test below covers both cases.
           If IsNothing(event_name) Then event_name = ""

           Dim b As Boolean

           If event_name = "" Then
               b = dbCache.RemoveAllItems(source_id)
               invalidate_saved_cache("ClearServerEventsCache", b)
               Return
           End If

           ' The key must match GetEventFromCache's ["GetEventFromCache", id, name] exactly, or
           ' the entry is not found.
           Dim key As ArrayList = New ArrayList(3)
           key.Add("GetEventFromCache")
           key.Add(source_id)
           key.Add(event_name)
           b = dbCache.Remove(key)
           invalidate_saved_cache("ClearServerEventsCache", b)
       End Sub

       ''' <summary>
       ''' Scans the cached property list of the item type and returns the first property whose id
       ''' attribute matches, or Nothing.
       ''' </summary>
       Public Function GetPropertyByIdFromCache(ByVal source_id As String, ByVal propId As String) As XmlElement

           For Each prop As XmlElement In GetPropertiesFromCache(source_id)
               If prop.GetAttribute("id") = propId Then Return prop
           Next

           Return Nothing

       End Function

       ''' <summary>
       ''' Same scan as GetPropertyByIdFromCache but matching the name attribute. The list is
       ''' ordered by keyed_name_order, so that order decides which element wins if names repeat.
       ''' </summary>
       Public Function GetPropertyFromCache(ByVal source_id As String, ByVal propName As String) As XmlElement

           For Each prop As XmlElement In GetPropertiesFromCache(source_id)
               If prop.GetAttribute("name") = propName Then Return prop
           Next
           Return Nothing


       End Function

       ' Callers must be prepared to this return null.
       Public Function GetPropertiesFromCache(ByVal source_id As String) As Collections.IList
           ' Uses cachedriver, so an item type with no properties stores and returns an empty list
           ' rather than Nothing.
           Dim key As ArrayList = New ArrayList(2)
           key.Add("GetPropertiesFromCache")
           key.Add(source_id)
           Return CType(cachedriver(key, AddressOf GetPropertiesFromCache_DB), Collections.IList)
       End Function

       ''' <summary>
       ''' Each call creates a new document whose root is an empty Item element. Elements built from
       ''' it therefore never share an owner document with one another.
       ''' </summary>
       Private Function CreateMyItem() As XmlElement
           Dim doc As XmlDocument = CreateXMLDocument()
           doc.LoadXml("" & "<Item />")
           Return doc.DocumentElement
       End Function


       Private Function GetPropertiesFromCache_DB(ByVal key As ArrayList) As Object


           Dim value As XmlNode
           Dim source_id As String
           Dim xnl As XmlNodeList
           source_id = CType(key(1), String)

           Dim sql As String
           ' FOR XML AUTO with the table alias Item turns each property row into an <Item .../>
           ' element with one attribute per non-null column, so columns that are NULL leave no
           ' attribute.
           sql = " SELECT behavior,category_by,class_path,classification,column_alignment,column_width," & _
           "         config_id,created_by_id,created_on,css,current_state,data_source,data_type," & _
           "         default_search,default_value,foreign_property,generation,help_text," & _
           "         help_tooltip,history_id,id,is_current,is_hidden,is_hidden2,is_indexed," & _
           "         is_keyed,is_multi_valued,is_released,is_required,item_behavior,keyed_name," & _
           "         keyed_name_order,label,locked_by_id,major_rev,managed_by_id,max_range," & _
           "         min_range,minor_rev,modified_by_id,modified_on,name,new_version," & _
           "         not_lockable,order_by,owned_by_id,pattern,permission_id,prec," & _
           "         range_inclusive,readonly,related_id,scale,sort_order,source_id,state,stored_length " & _
           " FROM " & InnDatabase.GetTableName("PROPERTY") & " Item " & _
           " WHERE source_id = '" & QuoteSqlValue(source_id) & "'" & _
           " ORDER BY keyed_name_order " & _
           " FOR XML AUTO"

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)
           ' SQL Server may split FOR XML output across several rows, so the rows are joined in
           ' order and wrapped in one <root> element to form a single well-formed document.
           Dim s As New Text.StringBuilder("<root>")
           Do While Not innRecords.Eof
               s.Append(CType(innRecords.Item(0), String))
               innRecords.MoveNext()
           Loop
           innRecords.Close()
           s.Append("</root>")

           Dim clone As XmlDocument
           clone = CCO.XML.CreateXMLDocument()
           Dim stringReader As System.IO.StringReader
           stringReader = New System.IO.StringReader(s.ToString())
           clone.Load(stringReader)

           ' Each entry of the returned list is an Item node owned by the clone document; callers
           ' that want to insert one into another document need ImportNode.
           xnl = clone.SelectNodes("/root/Item")

           Dim returnList As ArrayList
           returnList = New ArrayList()
           For Each value In xnl
               returnList.Add(value)
           Next
           Return returnList
       End Function

       ''' <summary>
       ''' accessType "name" turns the name into an id through GetItemTypeIdFromCache, "id" uses the
       ''' value as given, and any other value returns Nothing. The entry is always keyed by id, so
       ''' a name lookup and an id lookup of the same type share one cached element.
       ''' </summary>
       Public Function GetItemTypeFromCache(ByRef typeID As String, ByRef accessType As String) As XmlElement
           If typeID = "" Then Return Nothing
           Dim key As ArrayList = New ArrayList(2)
           Dim ctId As String
           If accessType = "name" Then
               ctId = GetItemTypeIdFromCache(typeID)
               If IsNothing(ctId) Then
                   Return Nothing
               End If
           ElseIf accessType = "id" Then
               ctId = typeID
           Else
               Return Nothing
           End If
           key.Add("GetItemTypeFromCache")
           key.Add(ctId)
           Return CType(cachedriver(key, AddressOf GetItemTypeFromCache_DB), XmlElement)

       End Function

       ' NOTE: in tranlog, these values actually get written as GetItemTypeIDFromCache
       Private Function GetItemTypeIdFromCache(ByVal name As String) As String
           ' Uses Ncachedriver, so a name with no item type is queried again on the next call
           ' instead of being remembered as missing.
           Dim key As ArrayList = New ArrayList(2)
           key.Add("GetItemTypeIdFromCache")
           key.Add(name)
           Return CType(Ncachedriver(key, AddressOf GetItemTypeIdFromCache_DB), String) ' Never cache Nothing.
       End Function

       Private Function GetItemTypeIdFromCache_DB(ByVal key As ArrayList) As Object
           Dim name As String
           name = CType(key(1), String)
           Dim innRecords As InnovatorDataSet
           ' The first matching row's id is returned, or Nothing when no item type has this name.
           innRecords = InnDatabase.ExecuteSelect("SELECT id FROM " & "ITEMTYPE" & " WHERE name = '" & QuoteSqlValue(name) & "'")
           Dim retval As String
           Dim ok As Boolean

           If innRecords.Eof Then
               retval = Nothing
               ok = False
           Else
               retval = innRecords.Item("id")
               ok = True
           End If
           innRecords.Close()

           Return retval
       End Function

       ' Experimental feature to detect self-configuration item patches.
       Private Function polymorphic_patch_applied() As Boolean
           ' Checks the SQL Server catalog for a column implementation_type on the user table
           ' ITEMTYPE, where xtype 'U ' marks user tables, and remembers the answer in
           ' IsPolymorphicPatchApplied.
           If IsPolymorphicPatchApplied = -1 Then
               Dim hasColumn As Boolean
               Dim sql As String
               sql = "select sysobjects.name as table_name,syscolumns.name as column_name" & _
               " from syscolumns,sysobjects" & _
               " where sysobjects.id = syscolumns.id and sysobjects.xtype = 'U '" & _
               " and sysobjects.name = 'ITEMTYPE' and syscolumns.name = 'implementation_type'"
               Dim ds As InnovatorDataSet
               ds = InnDatabase.ExecuteSelect(sql)
               hasColumn = Not ds.Eof
               ds.Close()
               If hasColumn Then
                   IsPolymorphicPatchApplied = 1
               Else
                   IsPolymorphicPatchApplied = 0
               End If
           End If
           Return (IsPolymorphicPatchApplied <> 0)
       End Function

       ''' <summary>
       ''' Builds one Item element for an item type from its ItemType row, adds an order_by list
       ''' built from its properties, and adds default_permission_id. Returns Nothing when no row
       ''' has this id.
       ''' </summary>
       Private Function GetItemTypeFromCache_DB(ByVal key As ArrayList) As Object
           Dim tableName As String
           Dim ct As XmlElement
           Dim ictrow As Integer
           Dim its As String

           Dim temp_string As String

           Dim ct_id_orig As String = CType(key(1), String)

           Dim implementation_type As String = ""
           ' The implementation_type column is selected only when it exists, so the same query
           ' works whether or not the column is present.
           If polymorphic_patch_applied() Then
               implementation_type = ", it.implementation_type implementation_type"
           End If

           Dim sql As String
           ' sqlNull() names the null-replacement function, so the flag columns come back as '0'
           ' and default_page_size as 0 instead of NULL.
           sql = " SELECT it.id id, it.name name, it.label label, it.label_plural label_plural, it.open_icon open_icon, " & _
           " it.close_icon close_icon, it.large_icon large_icon, it.revisions revisions, " & _
           " it.instance_data instance_data, it.permission_id permission_id, it.default_lifecycle default_lifecycle, " & _
           " it.class_structure class_structure, it.structure_view structure_view, " & _
           " it.keyed_name keyed_name, " & _
           sqlNull() & "(it.save_history,'0') save_history, " & _
           sqlNull() & "(it.is_versionable,'0') is_versionable, " & _
           sqlNull() & "(it.is_dependent,'0') is_dependent, " & _
           sqlNull() & "(it.core,'0') core, " & _
           sqlNull() & "(it.is_relationship,'0') is_relationship, " & _
           sqlNull() & "(it.hide_where_used,'0') hide_where_used, " & _
           sqlNull() & "(it.manual_versioning,'0') manual_versioning, " & _
           sqlNull() & "(it.unlock_on_logout,'0') unlock_on_logout, " & _
           sqlNull() & "(it.use_src_access,'0') use_src_access, " & _
           sqlNull() & "(it.default_page_size,0) default_page_size, " & _
           sqlNull() & "(it.allow_private_permission,'0') allow_private_permission " & _
           implementation_type & _
           " FROM " & InnDatabase.GetTableName("ItemType") & " it " & _
           " WHERE it.id='" & QuoteSqlValue(ct_id_orig) & "'"

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)
           If innRecords.Eof Then
               innRecords.Close()

               Return Nothing
           End If

           ct = CreateMyItem()
           Dim ct_id As String
           ct_id = CType(innRecords.Item("id"), String)
           ct.SetAttribute("id", ct_id)

           ' The element is stored before its attributes are filled. A nested GetItemTypeFromCache
           ' for the same id during this load, such as the parent lookup below, then finds this
           ' element instead of starting another load. cachedriver stores the same object again
           ' when this function returns.
           GetDatabaseCache.SetItem(key, ct)

           ' Every non-null column becomes an attribute with a lower-case name, so NULL columns
           ' such as open_icon simply have no attribute and GetAttribute returns "".
           For ictrow = 0 To innRecords.FieldCount - 1
               temp_string = LCase(innRecords.GetName(ictrow))
               If Not innRecords.IsNull(ictrow) Then
                   ct.SetAttribute(temp_string, CType(innRecords.Item(ictrow), String))
               End If
           Next

           innRecords.Close()
           innRecords = Nothing

           ' Selects properties that have order_by set, leaving out text, formatted text, HTML and
           ' language types, in order_by order.
           sql = " SELECT name " & " FROM " & InnDatabase.GetTableName("Property") & " WHERE source_id='" & ct_id & "'" & _
           "    AND order_by IS NOT NULL" & _
           "    AND data_type!='text' AND data_type!='formatted text' AND data_type!='HTML' AND data_type!='language'" & _
           " ORDER BY order_by"

           innRecords = InnDatabase.ExecuteSelect(sql)
           its = ""
           tableName = InnDatabase.GetTableName(ct.GetAttribute("instance_data"))
           ' The names are joined as table.column pairs; for example, with table T and properties
           ' name and major_rev the result is "T.name,T.major_rev". When no property qualifies the
           ' attribute is set to "".
           Do While Not innRecords.Eof
               temp_string = CType(innRecords.Item("name"), String)
               If its <> "" Then
                   its = its & ","
               End If
               its = its & tableName & "." & temp_string
               innRecords.MoveNext()
           Loop
           innRecords.Close()
           innRecords = Nothing

           ct.SetAttribute("order_by", its)

           'get default permssion for current item type or relationshiptype.

           If ct.GetAttribute("use_src_access") = "1" And ct.GetAttribute("is_relationship") = "1" Then
               ' get reltype's parent 
               Dim _parent_RelationshipType As XmlElement
               ' When use_src_access and is_relationship are both "1", the default permission
               ' comes from the relationship type whose relationship_id is this item type. If that
               ' relationship type has a source item type, the source's default_permission_id is
               ' copied. If it has no source, the item type's own default Allowed_Permission row
               ' is used. When no relationship type is found, the attribute is not set at all.
               Dim relTypeId As String
               relTypeId = ct.GetAttribute("id")
               _parent_RelationshipType = GetRelTypeFromCache(relTypeId, "relationship_id")
               If Not IsNothing(_parent_RelationshipType) Then
                   If _parent_RelationshipType.GetAttribute("source_id") <> "" Then
                       Dim parentItemtypeID As String
                       parentItemtypeID = _parent_RelationshipType.GetAttribute("source_id")
                       Dim _parent_itemtype As XmlElement
                       _parent_itemtype = GetItemTypeFromCache(parentItemtypeID, "id")
                       If _parent_itemtype.GetAttribute("default_permission_id") <> "" Then
                           ct.SetAttribute("default_permission_id", _parent_itemtype.GetAttribute("default_permission_id"))
                       End If
                   Else ' for all 
                       ' Reached when the relationship type has no source_id; only the first
                       ' default row found is used.
                       sql = " SELECT related_id " & " FROM " & InnDatabase.GetTableName("Allowed_Permission") & " WHERE source_id='" & ct_id & "' AND is_default='1' AND related_id IS NOT NULL"
                       innRecords = InnDatabase.ExecuteSelect(sql)
                       If Not innRecords.Eof Then
                           ct.SetAttribute("default_permission_id", CType(innRecords.Item("related_id"), String))
                       End If
                       innRecords.Close()
                       innRecords = Nothing
                   End If
               End If
           Else
               ' Read default permissions for all other item types.
               sql = " SELECT related_id " & " FROM " & InnDatabase.GetTableName("Allowed_Permission") & " WHERE source_id='" & ct_id & "' AND is_default='1' AND related_id IS NOT NULL"
               ' Takes the related_id of the first Allowed_Permission row marked is_default = '1'
               ' for this item type; the attribute stays unset when there is none.
               innRecords = InnDatabase.ExecuteSelect(sql)
               If Not innRecords.Eof Then
                   ct.SetAttribute("default_permission_id", CType(innRecords.Item("related_id"), String))
               End If
               innRecords.Close()
               innRecords = Nothing
           End If

           Return ct
       End Function

       ''' <summary>
       ''' Returns the source_id of every MORPHAE row whose related_id is ctid, or Nothing when
       ''' there are none. The result is not cached, so each call queries the database.
       ''' </summary>
       Public Function getPolyTypeIds(ByVal ctid As String) As ArrayList
           Dim rtn As ArrayList
           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect("select source_id from " & InnDatabase.GetTableName("MORPHAE") & " where related_id = '" & QuoteSqlValue(ctid) & "'")
           If innRecords.Eof Then
               innRecords.Close()
               Return Nothing
           End If
           rtn = New ArrayList()
           Do While Not innRecords.Eof
               rtn.Add(innRecords.Item("source_id"))
               innRecords.MoveNext()
           Loop
           innRecords.Close()
           Return rtn
       End Function

       ''' <summary>
       ''' A blank id returns Nothing without touching the table. Otherwise the lookup goes through
       ''' cachedriver, so a missing state is stored as Nothing.
       ''' </summary>
       Public Function GetLCSFromCache(ByVal id As String) As XmlElement
           Dim lcsElement As XmlElement = Nothing
           If Not (id = "") Then
               Dim key As ArrayList = New ArrayList(2)
               key.Add("GetLCSFromCache")
               key.Add(id)
               Return CType(cachedriver(key, AddressOf GetLCSFromCache_DB), XmlElement)

           End If
           Return lcsElement
       End Function

       Private Function GetLCSFromCache_DB(ByVal key As ArrayList) As Object

           Dim lcid As String
           lcid = CType(key(1), String)

           Dim lcsElement As XmlElement

           Dim sql As String
           ' NULLIF turns an empty item_behavior into NULL so that it leaves no attribute, and the
           ' two set_* flags default to '0'.
           sql = " SELECT id, name, state_permission_id, " & sqlNull() & "(set_is_released,'0') set_is_released, " & _
                                    sqlNull() & "(set_not_lockable,'0') set_not_lockable, " & _
                                    " NULLIF(item_behavior,'') item_behavior " & _
                                    " FROM " & InnDatabase.GetTableName("LIFE_CYCLE_STATE") & _
                                    " WHERE id = '" & QuoteSqlValue(lcid) & "'"

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)
           lcsElement = Nothing
           If Not innRecords.Eof Then
               lcsElement = CreateMyItem()

               ' Only non-null columns become attributes, with lower-case names.
               For i As Integer = 0 To innRecords.FieldCount - 1
                   If Not innRecords.IsNull(i) Then
                       lcsElement.SetAttribute(LCase(innRecords.GetName(i)), CType(innRecords.Item(i), String))
                   End If
               Next

           End If
           innRecords.Close()

           Return lcsElement
       End Function

       ''' <summary>
       ''' The argument is used as the variable's name, both in the key and in the query's WHERE
       ''' clause.
       ''' </summary>
       Public Function GetVarFromCache(ByVal id As String) As XmlElement
           Dim varElement As XmlElement = Nothing
           If Not (id = "") Then
               Dim key As ArrayList = New ArrayList(2)
               key.Add("GetVarFromCache")
               key.Add(id)
               Return CType(cachedriver(key, AddressOf GetVarFromCache_DB), XmlElement)

           End If
           Return varElement
       End Function

       Private Function GetVarFromCache_DB(ByVal key As ArrayList) As Object
           Dim varName As String
           varName = CType(key(1), String)
           Dim varElement As XmlElement = Nothing

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect("select id, name, value from " & InnDatabase.GetTableName("VARIABLE") & " where name = '" & QuoteSqlValue(varName) & "'")
           If Not innRecords.Eof Then
               varElement = CreateMyItem()
               Dim ifield As Integer
               For ifield = 0 To innRecords.FieldCount - 1
                   ' All three columns are copied without a null check, unlike the other loaders
                   ' in this class.
                   varElement.SetAttribute(LCase(innRecords.GetName(ifield)), CStr(innRecords.Item(ifield)))
               Next
           End If
           innRecords.Close()

           Return varElement
       End Function

       ''' <summary>
       ''' The tag "GetAllowedWorkflowFromCache" differs from the method name, so any code that
       ''' builds this key directly must use that tag. The loader returns "" when there is no
       ''' default, and cachedriver stores it, so the cached result is never Nothing.
       ''' </summary>
       Public Function GetDefaultWorkflowFromCache(ByVal id As String) As String
           Dim defWorkflowId As String = Nothing
           If Not (id.Equals("")) Then
               Dim key As ArrayList = New ArrayList(2)
               key.Add("GetAllowedWorkflowFromCache")
               key.Add(id)
               Return CType(cachedriver(key, AddressOf GetDefaultWorkflowFromCache_DB), String)
           End If
           Return defWorkflowId
       End Function

       Private Function GetDefaultWorkflowFromCache_DB(ByVal key As ArrayList) As Object
           Dim id As String = CType(key(1), String)
           Dim returnValue As String
           returnValue = String.Empty
           Dim sql As String
           ' Returns the related_id of the first ALLOWED_WORKFLOW row marked is_default = '1' for
           ' the given source.
           sql = "SELECT related_id FROM " & InnDatabase.GetTableName("ALLOWED_WORKFLOW") & " WHERE source_id='" & QuoteSqlValue(id) & "' AND is_default='1'"
           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)
           If Not innRecords.Eof Then
               returnValue = CType(innRecords.Item("related_id"), String)
           End If
           innRecords.Close()
           Return returnValue
       End Function

       ''' <summary>
       ''' accessType is part of the key, so looking up one list by id and by name creates two
       ''' separate cached elements.
       ''' </summary>
       Public Function GetListFromCache(ByVal id As String, ByVal accessType As String) As XmlElement
           Dim lsElement As XmlElement = Nothing
           If Not (id = "") Then
               Dim key As ArrayList = New ArrayList(3)
               key.Add("GetListFromCache")
               key.Add(id)
               key.Add(accessType)
               Return CType(cachedriver(key, AddressOf GetListFromCache_DB), XmlElement)

           End If
           Return lsElement

       End Function

       ' NOTE: in tranlog, this entry is called GetListFromCache
       Private Function GetListFromCache_DB(ByVal key As ArrayList) As Object

           ' key(1) holds the id or name depending on accessType, and whereclause matches the
           ' corresponding column of LIST.
           Dim lsName As String, lsID As String, accessType As String
           lsName = CType(key(1), String)
           accessType = CType(key(2), String)
           Dim returnList As XmlElement

           Dim sql As String
           sql = "SELECT id, name FROM " & InnDatabase.GetTableName("LIST")

           Dim whereclause As String


           If accessType = "id" Then
               whereclause = " WHERE id ='" & QuoteSqlValue(lsName) & "'"
           ElseIf accessType = "name" Then
               whereclause = " WHERE name ='" & QuoteSqlValue(lsName) & "'"
           End If

           sql = sql & whereclause

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)

           ' An unknown list gives Nothing, which cachedriver stores.
           If innRecords.Eof Then
               innRecords.Close()

               Return Nothing
           End If

           Dim myDoc As XmlDocument
           ' The result is an Item element with id and name attributes and one Value child per
           ' entry. FILTER_VALUE rows come first and carry a filter attribute; VALUE rows follow
           ' without one. Each group is ordered by sort_order and then label.
           returnList = CreateMyItem()
           myDoc = returnList.OwnerDocument
           lsID = CType(innRecords.Item("id"), String)
           Call returnList.SetAttribute("id", lsID)
           lsName = CType(innRecords.Item("name"), String)
           Call returnList.SetAttribute("name", lsName)
           innRecords.Close()
           Dim subelement As XmlElement

               ' The subquery reuses whereclause, so the values are fetched for the same list
               ' matched above.
               sql = " SELECT id,value, label, filter, sort_order " & _
                     " FROM " & InnDatabase.GetTableName("FILTER_VALUE") & " WHERE source_id=(" & _
                     "   SELECT id FROM " & InnDatabase.GetTableName("LIST") & _
                     "   " & whereclause & _
                     ") ORDER BY sort_order, label "

               innRecords = InnDatabase.ExecuteSelect(sql)

               Do While Not innRecords.Eof
                   subelement = myDoc.CreateElement("Value")

                   If Not innRecords.IsNull("id") Then
                       subelement.SetAttribute("id", CType(innRecords.Item("id"), String))
                   End If

                   If Not innRecords.IsNull("value") Then
                       subelement.SetAttribute("value", CType(innRecords.Item("value"), String))
                   End If

                   If Not innRecords.IsNull("label") Then
                       subelement.SetAttribute("label", CType(innRecords.Item("label"), String))
                   End If

                   If Not innRecords.IsNull("filter") Then
                       subelement.SetAttribute("filter", CType(innRecords.Item("filter"), String))
                   End If

                   If Not innRecords.IsNull("sort_order") Then
                       subelement.SetAttribute("sort_order", CType(innRecords.Item("sort_order"), String))
                   End If

                   returnList.AppendChild(subelement)
                   innRecords.MoveNext()
               Loop
               innRecords.Close()


           'select values and add filter and filterVals under them
           sql = "SELECT id,value, label, sort_order " & _
               " FROM " & InnDatabase.GetTableName("VALUE") & " WHERE source_id=(" & _
               "   SELECT id FROM " & InnDatabase.GetTableName("LIST") & _
               "   " & whereclause & _
               ") ORDER BY sort_order, label "
           ' Plain list values; these Value elements carry no filter attribute, which is how they
           ' differ from the filter values added above.
           innRecords = InnDatabase.ExecuteSelect(sql)

           Do While Not innRecords.Eof
               subelement = myDoc.CreateElement("Value")

               If Not innRecords.IsNull("id") Then
                   subelement.SetAttribute("id", CType(innRecords.Item("id"), String))
               End If


               If Not innRecords.IsNull("value") Then
                   subelement.SetAttribute("value", CType(innRecords.Item("value"), String))
               End If

               If Not innRecords.IsNull("label") Then
                   subelement.SetAttribute("label", CType(innRecords.Item("label"), String))
               End If

               If Not innRecords.IsNull("sort_order") Then
                   subelement.SetAttribute("sort_order", CType(innRecords.Item("sort_order"), String))
               End If

               returnList.AppendChild(subelement)
               innRecords.MoveNext()
           Loop
           innRecords.Close()

           Return returnList
       End Function

       ''' <summary>
       ''' Returns the list of server-event elements for a source id and event name. The key matches
       ''' the one ClearServerEventsCache removes for a single event.
       ''' </summary>
       Public Function GetEventFromCache(ByRef id As String, ByRef name As String) As Collections.IList
           ' NOTE: in tranlog, this entry is called GetEventFromCache
           Dim key As ArrayList = New ArrayList(3)
           key.Add("GetEventFromCache")
           key.Add(id)
           key.Add(name)
           Return CType(cachedriver(key, AddressOf GetEventFromCache_DB), Collections.IList)
       End Function

       Private Function GetEventFromCache_DB(ByVal key As ArrayList) As Object
           Dim source_id As String, ev_name As String
           Dim serverevents As ArrayList
           Dim serverevent As XmlElement

           source_id = CType(key(1), String)
           ev_name = CType(key(2), String)

           ' A blank source or event name returns the shared read-only empty list without a query;
           ' cachedriver stores that list too.
           If source_id = "" Or ev_name = "" Then

               Return Me.ReturnUnexistentEntries()
           End If
           serverevents = New ArrayList()

           Dim sql As String
           sql = " SELECT id, source_id, related_id, server_event " & _
           " FROM " & InnDatabase.GetTableName("SERVER_EVENT") & _
           " WHERE source_id='" & QuoteSqlValue(source_id) & "' AND server_event='" & QuoteSqlValue(ev_name) & "'"

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)
           ' Each matching row becomes an Item with server_event, id, source_id and related_id
           ' attributes; no rows give an empty list.
           Do While Not innRecords.Eof
               serverevent = CreateMyItem()
               serverevent.SetAttribute("server_event", ev_name)
               serverevent.SetAttribute("id", CType(innRecords.Item("id"), String))
               serverevent.SetAttribute("source_id", CType(innRecords.Item("source_id"), String))
               serverevent.SetAttribute("related_id", CType(innRecords.Item("related_id"), String))
               serverevents.Add(serverevent)
               innRecords.MoveNext()
           Loop
           innRecords.Close()
           innRecords = Nothing

           Return serverevents
       End Function

       ''' <summary>
       ''' A Nothing or empty methodID returns Nothing without a cache lookup.
       ''' </summary>
       Public Function GetMethodFromCache(ByRef methodID As String) As XmlElement
           Dim methodElement As XmlElement = Nothing
           If Not (IsNothing(methodID) Or methodID = "") Then
               Dim key As ArrayList = New ArrayList(2)
               key.Add("GetMethodFromCache")
               key.Add(methodID)
               Return CType(cachedriver(key, AddressOf GetMethodFromCache_DB), XmlElement)

           End If
           Return methodElement
       End Function

       ''' <summary>
       ''' Builds a method element with its code as inner text, a checksum of that code, and a
       ''' datetimestamp. The timestamp comes from modified_on, or from created_on when modified_on
       ''' is null, or from the current time when both are null. In that last case the stamp is the
       ''' moment the method was loaded into the table.
       ''' </summary>
       Private Function GetMethodFromCache_DB(ByVal key As ArrayList) As Object
           Dim id As String
           id = CType(key(1), String)
           Dim innRecords As InnovatorDataSet
           Dim methodElement As XmlElement = Nothing

           Dim sql As String
           sql = " SELECT id, name, method_type, method_code, runas_user, runas_pwd, modified_on, created_on  " & _
               " FROM " & InnDatabase.GetTableName("Method") & " mt " & _
               " WHERE id = '" & QuoteSqlValue(id) & "'"
           innRecords = InnDatabase.ExecuteSelect(sql)

           If Not innRecords.Eof Then
               Dim sDateTime As String
               Dim primarydatetime As Date

               methodElement = CreateMyItem()
               Call methodElement.SetAttribute("id", CType(innRecords.Item("id"), String))
               Call methodElement.SetAttribute("name", CType(innRecords.Item("name"), String))
               If Not innRecords.IsNull("modified_on") Then
                   primarydatetime = CType(innRecords.Item("modified_on"), DateTime)
               ElseIf Not innRecords.IsNull("created_on") Then
                   primarydatetime = CType(innRecords.Item("created_on"), DateTime)
               Else
                   primarydatetime = Date.Now
               End If

               ' The chosen date is formatted with DateTimeFormat, so stamps from this loader and
               ' from MethodAsIfFromCache use the same format.
               sDateTime = ModuleParseToDate.parseFromDate(primarydatetime, DateTimeFormat)
               Call methodElement.SetAttribute("datetimestamp", sDateTime)

               If Not innRecords.IsNull("method_type") Then
                   Call methodElement.SetAttribute("method_type", CType(innRecords.Item("method_type"), String))
               End If
               If Not innRecords.IsNull("runas_user") Then
                   Call methodElement.SetAttribute("runas_user", CType(innRecords.Item("runas_user"), String))
               End If
               If Not innRecords.IsNull("runas_pwd") Then
                   Call methodElement.SetAttribute("runas_pwd", CType(innRecords.Item("runas_pwd"), String))
               End If
               If Not innRecords.IsNull("method_code") Then
                   methodElement.InnerText = CType(innRecords.Item("method_code"), String)
                   ' The checksum is md5string16 of the method code, so two elements carry the
                   ' same checksum exactly when their code strings hash the same.
                   methodElement.SetAttribute("checksum", md5string16(CType(innRecords.Item("method_code"), String)))
               End If

           End If
           innRecords.Close()
           innRecords = Nothing
           Return methodElement
       End Function

       ''' <summary>
       ''' Builds the same element shape as GetMethodFromCache_DB from the properties of a method
       ''' item, without storing it. The Method item type and its created_on and modified_on
       ''' properties are looked up first to get the date patterns used for parsing.
       ''' </summary>
       Public Function MethodAsIfFromCache(ByVal item As XmlElement) As XmlElement
           Dim id As String = item.GetAttribute("id")
           Dim name As String = CCO.XML.GetItemProperty(item, "name")
           Dim modified_on As String = CCO.XML.GetItemProperty(item, "modified_on")
           Dim created_on As String = CCO.XML.GetItemProperty(item, "created_on")
           Dim method_type As String = CCO.XML.GetItemProperty(item, "method_type")
           Dim runas_user As String = CCO.XML.GetItemProperty(item, "runas_user")
           Dim runas_pwd As String = CCO.XML.GetItemProperty(item, "runas_pwd")
           Dim method_code As String = CCO.XML.GetItemProperty(item, "method_code")
           Dim methodElement As XmlElement

           Dim methodTypeItem As XmlElement
           Dim methodTypeId As String
           methodTypeItem = GetItemTypeFromCache("Method", "name")
           methodTypeId = methodTypeItem.GetAttribute("id")

           Dim propCreatedOnItem As XmlElement
           propCreatedOnItem = GetPropertyFromCache(methodTypeId, "created_on")
           Dim createdOnPattern As String
           createdOnPattern = propCreatedOnItem.GetAttribute("pattern")

           Dim propModifiedOnItem As XmlElement
           propModifiedOnItem = GetPropertyFromCache(methodTypeId, "modified_on")
           Dim modifiedpattern As String
           modifiedpattern = propCreatedOnItem.GetAttribute("pattern")

           ' These checks come after the pattern lookups, so a call with an empty id still
           ' performs them.
           If IsNothing(id) Or id = "" Then
               Return Nothing
           End If

           ' Do not cache the code since it might 
           ' come from another database.
           If IsNothing(method_code) Then
               ' With no method code on the item, the database version is returned through
               ' GetMethodFromCache.
               Return GetMethodFromCache(id)
           End If

           ' Without name and method_type the element cannot be built, so Nothing is returned.
           If IsNothing(name) Or IsNothing(method_type) Then
               Return Nothing
           End If

           methodElement = CreateMyItem()
           methodElement.SetAttribute("id", id)
           methodElement.SetAttribute("name", name)

           Dim primarydatetime As Date

           If Not IsNothing(modified_on) Then
               ' Dates on the item are strings, so they are parsed with the property patterns
               ' before being formatted like the database dates.
               primarydatetime = ModuleParseToDate.parseToDate(modified_on, modifiedpattern)
           ElseIf Not IsNothing(created_on) Then
               primarydatetime = ModuleParseToDate.parseToDate(created_on, createdOnPattern)
           Else
               primarydatetime = Date.Now
           End If

           Dim sDateTime As String = ModuleParseToDate.parseFromDate(primarydatetime, DateTimeFormat)
           methodElement.SetAttribute("datetimestamp", sDateTime)
           methodElement.SetAttribute("method_type", method_type)
           If Not IsNothing(runas_user) Then
               methodElement.SetAttribute("runas_user", runas_user)
           End If
           If Not IsNothing(runas_pwd) Then
               methodElement.SetAttribute("runas_pwd", runas_pwd)
           End If
           methodElement.InnerText = method_code
           methodElement.SetAttribute("checksum", md5string16(method_code))
           Return methodElement
       End Function

       ''' <summary>
       ''' Correlated subqueries attach the name and instance_data of the relationship, source and
       ''' related item types, plus related_is_dependent, to each relationshiptype row. Each row
       ''' becomes an Item element with lower-case attribute names, and null columns are left out.
       ''' The rows are ordered by rt.name.
       ''' </summary>
       Private Function GetRelTypesFromDB(ByVal wherecondition As String) As ArrayList
           Dim sql As String
           Dim innRecords As InnovatorDataset
           Dim reltypes As ArrayList
           Dim i As Integer

           sql = "SELECT (select name " & _
              "         from itemtype where rt.relationship_id = id) itemtype_name," & _
              " (select instance_data " & _
              "from itemtype where rt.relationship_id = id) instance_data," & _
              "(select name " & _
              "         from itemtype where rt.source_id = id)       parent_itemtype_name," & _
              "(select instance_data " & _
              "from itemtype where rt.source_id = id)       parent_instance_data," & _
              "(select name " & _
              "         from itemtype where rt.related_id = id)      related_itemtype_name," & _
              "(select instance_data " & _
              "from itemtype where rt.related_id = id)      related_instance_data," & _
              " (select is_dependent " & _
              " from itemtype where rt.related_id = id)      related_is_dependent," & _
              "rt.name name," & _
              "rt.relationship_id relationship_id, " & _
              " rt.min_occurs min_occurs," & _
              "rt.max_occurs max_occurs, " & _
              "rt.label label, " & _
              "rt.id id," & _
              "rt.source_id source_id," & _
              "rt.related_id related_id, " & _
              " rt.is_list_type is_list_type," & _
              "rt.auto_search auto_search, " & _
              "rt.default_page_size default_page_size," & _
              "rt.behavior behavior," & _
              "rt.grid_view grid_view, " & _
              "rt.hide_in_all  hide_in_all, " & _
              "rt.sort_order "

           sql = sql & " FROM " & " relationshiptype rt"
           ' wherecondition is inserted into the SQL as given, so callers quote any values
           ' themselves with QuoteSqlValue.
           sql = sql & " WHERE " & " " & wherecondition & " " & "ORDER BY rt.name"

           innRecords = InnDatabase.ExecuteSelect(sql)

           reltypes = New ArrayList()

           Do While Not innRecords.Eof
               Dim rt As XmlElement

               rt = CreateMyItem()
               For i = 0 To innRecords.FieldCount - 1
                   If Not innRecords.IsNull(i) Then
                       Call rt.SetAttribute(LCase(innRecords.GetName(i)), CType(innRecords.Item(i), String))
                   End If
               Next

               reltypes.Add(rt)
               innRecords.MoveNext()
           Loop


           innRecords.Close()
           innRecords = Nothing

           Return reltypes
       End Function

       ''' <summary>
       ''' A Nothing or empty id returns Nothing without touching the table. Otherwise the value
       ''' comes through cachedriver, so a missing revision is stored as Nothing.
       ''' </summary>
       Friend Function GetRevisionValue(ByVal revisionId As String) As String
           If (revisionId Is Nothing) OrElse (revisionId.Length = 0) Then
               Return Nothing
           End If

           Dim key As ArrayList = New ArrayList(2)
           key.Add("GetRevisionValue")
           key.Add(revisionId)
           Return CType(cachedriver(key, AddressOf GetRevisionValue_DB), String)
       End Function

       Private Function GetRevisionValue_DB(ByVal key As ArrayList) As Object
           Dim revision As String
           Dim revisionId As String = CStr(key(1))

           Dim sql As String
           ' NULLIF makes an empty revision count as no row, so the loader then returns Nothing.
           sql = String.Format(" SELECT revision " & _
             " FROM {0}" & _
             " WHERE id='{1}' AND NULLIF(revision,'') IS NOT NULL", _
             InnDatabase.GetTableName("Revision"), QuoteSqlValue(revisionId))

           Dim innRecords As InnovatorDataSet
           innRecords = InnDatabase.ExecuteSelect(sql)

           revision = Nothing
           If Not innRecords.Eof Then
               '20040514
               revision = CStr(innRecords("revision", ""))
           End If
           innRecords.Close()

           If Not IsNothing(revision) Then
               ' Trims the value and collapses runs of two or more spaces into one; for example "
               ' A   B " becomes "A B".
               revision = redundantSpacesRegEx.Replace(revision.Trim(), " ")
           End If

           Return revision
       End Function

       ''' <summary>
       ''' Backing field for redundantSpacesRegEx; the regex is built on first use and kept for the
       ''' life of this instance.
       ''' </summary>
       Dim varRedundantSpacesRegEx As System.Text.RegularExpressions.Regex = Nothing

       Private ReadOnly Property redundantSpacesRegEx() As System.Text.RegularExpressions.Regex
           Get
               If (varRedundantSpacesRegEx Is Nothing) Then
                   ' The pattern matches two or more spaces in a row; RegexOptions.Compiled trades
                   ' a slower first build for faster matching on later calls.
                   varRedundantSpacesRegEx = New System.Text.RegularExpressions.Regex(" {2,}", System.Text.RegularExpressions.RegexOptions.Compiled)
               End If
               Return varRedundantSpacesRegEx
           End Get
       End Property

       ''' <summary>
       ''' include_for_alls is stored as a Boolean in the key, so the True and False forms are
       ''' separate cached entries for the same source_id.
       ''' </summary>
       Public Function GetRelListFromCache(ByRef source_id As String, ByVal include_for_alls As Boolean) As Collections.IList
           ' fetch all relationshiptypes that source_id can be the parent for.

           If source_id = "" Then Return Nothing

           Dim key As ArrayList = New ArrayList(3)
           key.Add("GetRelListFromCache")
           key.Add(source_id)
           key.Add(include_for_alls)
           Return CType(cachedriver(key, AddressOf GetRelListFromCache_DB), Collections.IList)
       End Function

       Private Function GetRelListFromCache_DB(ByVal key As ArrayList) As Object
           Dim source_id As String
           Dim include_for_alls As Boolean
           Dim wherecondition As String

           source_id = CType(key(1), String)
           include_for_alls = CType(key(2), Boolean)

           wherecondition = "(rt.source_id = '" & QuoteSqlValue(source_id) & "')"
           If include_for_alls Then
               ' With include_for_alls, relationship types whose source_id is null are added to
               ' those of this source.
               wherecondition = "(" & wherecondition & " or (rt.source_id is null))"
           End If
           Return GetRelTypesFromDB(wherecondition)
       End Function

       ''' <summary>
       ''' Lists the relationship types whose related_id is the given id; a blank id returns Nothing
       ''' without a lookup.
       ''' </summary>
       Public Function GetUsedasRelFromCache(ByRef related_id As String) As Collections.IList
           If related_id = "" Then Return Nothing

           Dim key As ArrayList = New ArrayList(2)
           key.Add("GetUsedasRelFromCache")
           key.Add(related_id)
           Return CType(cachedriver(key, AddressOf GetUsedasRelFromCache_DB), Collections.IList)
       End Function

       Private Function GetUsedasRelFromCache_DB(ByVal key As ArrayList) As Object
           Dim related_id As String

           related_id = CType(key(1), String)

           Return GetRelTypesFromDB("rt.related_id = '" & QuoteSqlValue(related_id) & "'")
       End Function

       ' Just a look up, no checking.  We assume passed in relationship_id is valid and check
       ' if we have it in cache.  If not found, get it from database.
       Public Function GetRelTypeFromCache(ByRef relationship_id As String, ByRef accessType As String) As XmlElement
           ' accessType is part of the key, so the same value looked up as an id, a
           ' relationship_id or a name is cached separately.
           If relationship_id = "" Then Return Nothing

           Dim key As ArrayList = New ArrayList(3)
           key.Add("GetRelTypeFromCache")
           key.Add(relationship_id)
           key.Add(accessType)
           Return CType(cachedriver(key, AddressOf GetRelTypeFromCache_DB), XmlElement)
       End Function

       Private Function GetRelTypeFromCache_DB(ByVal key As ArrayList) As Object
           Dim accessType, sqlRelId, wherecondition, relationship_id As String
           Dim relTypes As ArrayList

           relationship_id = CType(key(1), String)
           accessType = CType(key(2), String)

           ' "id" matches rt.id and "relationship_id" matches rt.relationship_id; any other value
           ' matches rt.name.
           If accessType = "id" Then
               sqlRelId = "rt.id"
           ElseIf accessType = "relationship_id" Then
               sqlRelId = "rt.relationship_id"
           Else
               sqlRelId = "rt.name"
           End If
           wherecondition = sqlRelId & " = '" & QuoteSqlValue(relationship_id) & "'"

           relTypes = GetRelTypesFromDB(wherecondition)

           ' The first row in name order is returned, and Nothing when there is no match;
           ' cachedriver stores either result.
           If relTypes.Count = 0 Then
               Return Nothing
           End If

           Return relTypes(0)
       End Function

       Public Sub ClearRelTypes(ByRef Id As String)
           ' Relationshiptypes are cached by relationship_id and by source_id.
           Trace.Write("ClearRelTypes", Id)
           Dim b As Boolean
           Dim dbCache As IOME.itemtable
           dbCache = GetDatabaseCache()
           ' Removes every entry the table associates with Id and marks saved snapshots stale if
           ' anything changed. Unlike ClearCacheByID, it does not record the id in ids_modified.
           b = dbCache.RemoveAllItems(Id)
           invalidate_saved_cache("ClearRelType", b)
       End Sub

#End Region

#Region "itemtable"

       ''' <summary>
       ''' Builds a new list and leaves the source untouched. For example, three nodes where the
       ''' predicate returns True only for the second give a list of the first and third.
       ''' </summary>
       Public Function ItemSubset(ByVal l As IEnumerable, ByVal predicate As item_predicate) As Collections.IList
           ' predicate should return true for items not to be returned.
           Dim result As Collections.ArrayList = New ArrayList()
           Dim item As XmlNode
           For Each item In l
               If Not predicate.Invoke(item) Then
                   result.Add(item)
               End If
           Next
           Return result
       End Function

       Public Delegate Function item_predicate(ByVal item As XmlNode) As Boolean

#End Region

#Region "Load_Save Cache"

       ''' <summary>
       ''' The Item request has no id, so loadCache_internal picks the newest saved snapshot. The
       ''' reply document is not examined afterwards.
       ''' </summary>
       Private Sub autoloadCache()
           Dim inDom As XmlDocument = CreateXMLDocument()
           Dim outDom As XmlDocument = CreateXMLDocument()
           inDom.LoadXml("" & "<Item/>" & "")
           outDom.LoadXml("" & "<Result />" & "")

           loadCache(inDom, outDom)
       End Sub

       ''' <summary>
       ''' Adapter for withinlocker, which passes a single Object: it unpacks the two documents from
       ''' the Hashtable and returns False to withinlocker.
       ''' </summary>
       Private Function loadCache_fcn(ByVal args As Object) As Object
           Dim h As Hashtable
           h = CType(args, Hashtable)

           Dim inDom As XmlDocument
           Dim outDom As XmlDocument
           inDom = CType(h("inDom"), XmlDocument)
           outDom = CType(h("outDom"), XmlDocument)

           loadCache_internal(inDom, outDom)
           Return False 'not cleared
       End Function

       Public Sub loadCache(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
           ' Passing False keeps this call from starting another auto-load, because auto-loading
           ' itself arrives here through autoloadCache.
           Dim dbCache As IOME.itemtable = GetDatabaseCache1(False)

           Dim h As Hashtable
           h = New Hashtable()
           h.Add("inDom", inDom)
           h.Add("outDom", outDom)
           ' Both documents travel in a Hashtable because the callback takes a single argument.
           dbCache.withinlocker(AddressOf loadCache_fcn, h)
       End Sub

       Public Sub loadCache_internal(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
           Dim ms0 As Integer
           Dim ms1 As Integer
           Dim msDiff As Integer
           ms0 = Environment.TickCount

           CCO.Startup.debuglog("Enter", "LoadCache")

           Dim data As String

           Dim configElement As XmlElement
           ' An id attribute on the request selects a specific saved row; without one, the newest
           ' non-stale row is used.
           configElement = CType(inDom.SelectSingleNode("//Item"), XmlElement)
           ' ^ pays no heed to containment!!!
           Dim configId As String
           configId = ""
           If Not IsNothing(configElement) Then
               configId = configElement.GetAttribute("id")
           End If

           Dim msg As String ' move to module
           If configId = "" Then
               ' see if there is a config, called cache, still not marked as stale:
               Dim rs As InnovatorDataSet
               ' Picks the row with the latest created_on among rows whose objectID is still
               ' 'cache'. invalidate_saved_cache renames older rows to 'stale', so only snapshots
               ' saved since the last change qualify.
               rs = InnDatabase.ExecuteSelect("select id from CONFIGURATION where created_on = (select max(created_on) from CONFIGURATION where objectID = 'cache')")
               If rs.Eof Then
                   msg = "no non-stale saved cache available"
                   CCO.Startup.debuglog("LoadCache", msg)
                   Call SetErrorMessage(outDom, 1, LoadAllServerCaches_InternalError, msg)
                   rs.Close()
                   CCO.Startup.debuglog("Exit", "LoadCache")
                   Exit Sub
               End If
               configId = CType(rs.Item("id"), String)
               rs.Close()
           End If
           CCO.Startup.debuglog("id", configId)

           ' Load cached CONFIGURATION data from db:
           Dim rs2 As InnovatorDataSet
           ' With an explicit id the row is loaded whatever its objectID, so a snapshot marked
           ' stale can still be loaded by id.
           rs2 = InnDatabase.ExecuteSelect("select data from CONFIGURATION where id = '" & QuoteSqlValue(configId) & "'")
           If rs2.Eof Then
               msg = "no saved cache available by id"
               CCO.Startup.debuglog("LoadCache", msg)
               Call SetErrorMessage(outDom, 1, LoadAllServerCaches_InternalError, msg)
               rs2.Close()
               CCO.Startup.debuglog("Exit", "LoadCache")
               Exit Sub
           End If
           data = CType(rs2.Item("data"), String)
           rs2.Close()
           CCO.Startup.debuglog("data length", Len(data))

           ' Process the results into the identity cache.

           Dim dom As XmlDocument = CreateXMLDocument()
           dom.LoadXml(data)

           ' Expects the layout HashTableCacheXML writes: a Result root with one VALUE element per
           ' entry.
           Dim values As XmlNodeList = dom.SelectNodes("Result/VALUE") ' A collection of nodes.

           Dim value As XmlElement ' An individual element.

           CCO.Startup.debuglog("values in cache", values.Count)

           Dim dbCache As IOME.itemtable
           dbCache = GetDatabaseCache1(False)
           Dim nkeys As Integer, ik As Integer
           ' The whole table is emptied before loading, so entries not in the snapshot are lost.
           ' Loading does not mark saved rows stale.
           dbCache.Clear()
           ' Ten attribute names, KEY_0 to KEY_9, are prepared; an entry is read by indexing this
           ' list, so NKEYS must not exceed 10.
           nkeys = 10 ' number of key slots to create
           Dim keys As ArrayList = New ArrayList(nkeys)
           ' Populate the list of attribute names for the key slots.

           For ik = 0 To nkeys - 1
               keys.Add("KEY_" & CStr(ik))
           Next

           Dim errorMsg As String
           errorMsg = ""
           Dim keySet As ArrayList
           Dim myvalue As Object
           Dim got_type As String
           Dim nvalues As Integer ' number of values in a collection entry.
           Dim listValue As ArrayList
           Dim childNode As Object

           For Each value In values

               ' Rebuilds the key from NKEYS and the KEY_n attributes; every key part comes back
               ' as a string.
               nkeys = CType(value.GetAttribute("NKEYS"), Integer)

               ' Initialize key list.
               keySet = New ArrayList(nkeys)
               For ik = 0 To nkeys - 1
                   keySet.Add(value.GetAttribute(CType(keys(ik), String)))
               Next

               ' GetType selects how the value is rebuilt. For example, <VALUE
               ' GetType="System.Int32">3</VALUE> gives 3, while XmlElement values use the first
               ' child and ArrayList values collect every child node. An unknown type stores
               ' Nothing and records an error message that replaces any earlier one.
               got_type = value.GetAttribute("GetType")

               If got_type = "NULL" Then
                   myvalue = Nothing
               ElseIf got_type = "System.Xml.XmlElement" Then
                   myvalue = value.FirstChild
               ElseIf got_type = "System.Int32" Then
                   myvalue = CInt(value.InnerText)
               ElseIf got_type = "System.Boolean" Then
                   If LCase(value.InnerText) = "true" Then
                       myvalue = True
                   Else
                       myvalue = False
                   End If
               ElseIf got_type = "System.String" Then
                   myvalue = value.InnerText
               ElseIf got_type = "System.Collections.ArrayList" Then
                   nvalues = CType(value.GetAttribute("NVALUES"), Integer)
                   listValue = New ArrayList(nvalues)
                   For Each childNode In value.ChildNodes
                       listValue.Add(childNode)
                   Next childNode
                   myvalue = listValue
               Else
                   myvalue = Nothing
                   errorMsg = " ERROR: unknown value type " & value.GetAttribute("GetType")
               End If

               ' Each entry is stored even when its type was unknown, and these stores do not go
               ' into keys_added.
               dbCache.SetItem(keySet, myvalue)

           Next value

           ms1 = Environment.TickCount
           msDiff = Utilities.tick_diff(ms1, ms0)
           msg = "Loaded cache in " & CStr(msDiff) & " ms." & errorMsg
           ' Any unknown value type turns the reply into an error, even though every other entry
           ' was loaded.
           If errorMsg = "" Then
               MakeResponseMessage(outDom, msg)
           Else
               Call SetErrorMessage(outDom, 1, LoadAllServerCaches_InternalError, msg)
           End If
           CCO.Startup.debuglog("LoadCache", msg)
           CCO.Startup.debuglog("Exit", "LoadCache")

       End Sub


       ''' <summary>
       ''' Same adapter pattern as loadCache_fcn, running saveCache_internal with the two unpacked
       ''' documents.
       ''' </summary>
       Private Function saveCache_fcn(ByVal args As Object) As Object
           Dim h As Hashtable
           h = CType(args, Hashtable)

           Dim inDom As XmlDocument
           Dim outDom As XmlDocument
           inDom = CType(h("inDom"), XmlDocument)
           outDom = CType(h("outDom"), XmlDocument)

           saveCache_internal(inDom, outDom)
           Return False 'not cleared
       End Function

       Public Sub saveCache(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
           ' Unlike loadCache this uses GetDatabaseCache, so saving while no table exists may
           ' auto-load one first.
           Dim dbCache As IOME.itemtable = GetDatabaseCache()

           Dim h As Hashtable
           h = New Hashtable()
           h.Add("inDom", inDom)
           h.Add("outDom", outDom)
           dbCache.withinlocker(AddressOf saveCache_fcn, h)

       End Sub

       Private Sub saveCache_internal(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)

           '  assembles the in-memory cache and stores it as a row in the database.
           Dim ct As XmlElement
           ' The Configuration item type supplies both the table the snapshot row is written to
           ' and its permission_id.
           ct = GetItemTypeFromCache("Configuration", "name")

           Dim ms0 As Integer
           Dim ms1 As Integer
           Dim msDiff As Integer
           ms0 = Environment.TickCount

           ' assemble the current in-memory cache.
           Dim cacheDom As XmlDocument
           cacheDom = CreateXMLDocument()
           ' Serializes the whole table into cacheDom in the VALUE layout that loadCache_internal
           ' reads back.
           DataBaseCacheXML(cacheDom)

           Dim cacheNode As XmlNode
           cacheNode = cacheDom.SelectSingleNode("//Result") ' DO NOT USE AN ELEMENT!!!
           Dim xmlString As String
           xmlString = cacheNode.OuterXml

           CCO.Startup.debuglog("data length", Len(xmlString))

           Dim cacheRowID As String
           ' The new id is used as both ID and config_id of the snapshot row.
           cacheRowID = CCO.Utilities.NewID() ' 32 chars long
           Dim values As Hashtable
           values = New Hashtable()

           ' id, data_size, data_nkeys
           values.Add("ID", cacheRowID)
           values.Add("config_id", cacheRowID)
           ' objectID 'cache' makes the row a candidate for loadCache_internal until
           ' invalidate_saved_cache renames it to 'stale'.
           values.Add("objectID", "cache")
           values.Add("data", xmlString)
           ' created_on is the current local time converted to a string, and loadCache_internal
           ' picks the snapshot with the largest value of this column.
           values.Add("created_on", CStr(Now))
           values.Add("created_by_id", GetUserID())
           values.Add("permission_id", ct.GetAttribute("default_permission_id"))

           ' data_size is the length of the XML text, data_nkeys is the number of VALUE elements,
           ' and data_checksum is md5string16 of the text.
           values.Add("data_size", Len(xmlString))
           values.Add("data_nkeys", cacheNode.ChildNodes.Count)
           values.Add("data_checksum", md5string16(xmlString))

           InnDatabase.InsertOneRow(ct.GetAttribute("instance_data"), values)

           ms1 = Environment.TickCount
           msDiff = Utilities.tick_diff(ms1, ms0)
           CCO.Startup.debuglog("saveCache", "Saved " & CStr(Len(xmlString)) & " bytes in " & CStr(msDiff) & " ms")
           Call MakeResponseMessage(outDom, "Saved " & CStr(Len(xmlString)) & " bytes in " & CStr(msDiff) & " ms")

       End Sub

       Public Sub invalidate_saved_cache(ByVal reason As String, ByVal flag As Boolean)

           ' A False flag means the table did not change, so saved snapshots stay valid.
           If Not flag Then Return

           CCO.Startup.debuglog("invalidate_saved_cache", reason)

           ' The exact value "none" skips marking. Any other value, including "false", still marks
           ' snapshots stale, because this test is case-sensitive and does not look for "true".
           If AutoLoadCache_val() = "none" Then Return

           Dim ctrl As XmlDocument = CreateXMLDocument()
           Dim reply As XmlDocument = CreateXMLDocument()

           ' Renames every saved snapshot to 'stale' in one statement; the transform attribute and
           ' the $[CONFIGURATION] placeholder let ApplySQL resolve the table name.
           ctrl.LoadXml("" & "<sql transform='true'>UPDATE $[CONFIGURATION] SET objectID = 'stale' where objectID = 'cache'</sql>")

           CCO.ApplyItem.ApplySQL(ctrl, reply)
       End Sub

#End Region

#Region "Cache Diag Functions"

       Public Sub ClearCache(ByRef itemDom As XmlDocument, ByRef outDom As XmlDocument)
           ' Empties the shared table, which also marks saved snapshots stale, and replies "Ok".
           ClearAllServerCaches()
           Call MakeResponseMessage(outDom, "Ok")
       End Sub

       Public Sub ResetServerCache(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)
           ' The script timeout is raised from the ScriptTimeout parameter, default 3000, before
           ' the full reload that LoadAllServerCaches performs.
           CCO.Server.ScriptTimeout = InnovatorApplication.GetOperatingParameter("ScriptTimeout", 3000)
           ClearCache(inDom, outDom)
           LoadAllServerCaches()
       End Sub


#End Region

#Region "Not Identity"

       Public Sub DataBaseCacheXML(ByRef outDom As XmlDocument)
           ' Serializes the shared table into outDom in the layout that saveCache stores and
           ' loadCache_internal reads.
           HashTableCacheXML(GetDatabaseCache(), outDom)
       End Sub

       ''' <summary>
       ''' Writes one VALUE element per key, with NKEYS, KEY_0 onward and GetType set to the value's
       ''' full type name. Node values are imported as children, list values get NVALUES and one
       ''' imported child per entry, and other values become their ToString text. For example, the
       ''' key ["itemtype_is_cached", "Part"] holding True gives &lt;VALUE NKEYS="2"
       ''' KEY_0="itemtype_is_cached" KEY_1="Part" GetType="System.Boolean"&gt;True&lt;/VALUE&gt;.
       ''' </summary>
       Public Sub HashTableCacheXML(ByVal dbc As IOME.itemtable, ByRef outDom As XmlDocument)
           ' Lists the keys and values of the supplied cache.

           Dim ik As Integer, n As Integer
           Dim key As ArrayList ' The keys (ID's).
           Dim itm As Object
           Dim newElement As XmlElement
           Dim newNode As XmlNode
           Dim value As String

           Dim NewBorder As XmlElement
           ' Entries are appended to the element MakeBorders returns for outDom.
           NewBorder = MakeBorders(outDom)

           For Each key In dbc.Keys()

               itm = dbc.GetItem(key)

               newElement = outDom.CreateElement("VALUE")

               n = key.Count

               Call newElement.SetAttribute("NKEYS", CStr(n))

               ' Add the key slots so that the XML can be read back in as well.
               For ik = 0 To n - 1
                   value = "KEY_" & CStr(ik)
                   ' Key parts are written as strings, which is why loadCache_internal rebuilds
                   ' every key part as a string.
                   Call newElement.SetAttribute(value, CType(key(ik), String))
               Next

               ' A stored Nothing is written with GetType "NULL", which loadCache_internal maps
               ' back to Nothing.
               If IsNothing(itm) Then
                   Call newElement.SetAttribute("GetType", "NULL")
               Else
                   Call newElement.SetAttribute("GetType", itm.GetType().FullName)
                   If TypeOf itm Is XmlDocument Then
                       newNode = outDom.ImportNode(CType(itm, XmlDocument).DocumentElement, True)
                       newElement.AppendChild(newNode)
                   ElseIf TypeOf itm Is XmlNode Then
                       newNode = outDom.ImportNode(CType(itm, XmlNode), True)
                       newElement.AppendChild(newNode)
                   ElseIf TypeOf itm Is Collections.IList Then
                       Call newElement.SetAttribute("NVALUES", CStr(CType(itm, Collections.IList).Count))
                       Dim listEntry As Object
                       For Each listEntry In CType(itm, Collections.IList)
                           newElement.AppendChild(outDom.ImportNode(listEntry, True))
                       Next listEntry
                   Else
                       newElement.InnerText = itm.ToString()
                   End If
               End If

               NewBorder.AppendChild(newElement)
           Next
       End Sub

       ''' <summary>
       ''' Reads the name attribute of the first diag element in the request. "CacheXML" dumps the
       ''' table, "ApplicationXML" appends the server configuration, and "CacheDependsXML" lists
       ''' each dependency id with its keys. A missing diag element, a missing name or an unknown
       ''' name gives an error reply.
       ''' </summary>
       Public Sub CacheDiag(ByRef inDom As XmlDocument, ByRef outDom As XmlDocument)

           Dim diag As XmlElement
           Dim diagname As String
           Dim msg As String
           diag = CType(inDom.SelectSingleNode("//diag"), XmlElement)
           If IsNothing(diag) Then
               msg = "no diag specified"
               Call SetErrorMessage(outDom, 1, LoadAllServerCaches_InternalError, msg) : Exit Sub
           End If
           diagname = diag.GetAttribute("name")
           If diagname = "" Then
               msg = "no diag name specified"
               Call SetErrorMessage(outDom, 1, LoadAllServerCaches_InternalError, msg) : Exit Sub
           End If

           Dim NewBorder As XmlElement
           NewBorder = MakeBorders(outDom)

           Select Case diagname
               Case "CacheXML"

                   DataBaseCacheXML(outDom)

               Case "ApplicationXML"

                   NewBorder.AppendChild(GetCacheInfo("ApplicationXML"))

               Case "CacheDependsXML"

                   ' For every id in Dependencies, writes an Item element with that id, and under
                   ' it one VALUE element per key, using the same NKEYS and KEY_n layout as the
                   ' cache dump.
                   Dim dbc As IOME.itemtable = GetDatabaseCache()

                   Dim key As String
                   For Each key In dbc.Dependencies
                       Dim NewElement As XmlElement
                       NewElement = CType(NewBorder.AppendChild(outDom.CreateElement("Item")), XmlElement)
                       NewElement.SetAttribute("id", key)
                       Dim kvalues As ArrayList
                       For Each kvalues In dbc.Dependencies(key)
                           Dim NewKeyElement As XmlElement
                           NewKeyElement = CType(NewElement.AppendChild(outDom.CreateElement("VALUE")), XmlElement)
                           Dim nkeys As Integer
                           nkeys = kvalues.Count
                           NewKeyElement.SetAttribute("NKEYS", nkeys.ToString())
                           Dim ik As Integer, a As String
                           For ik = 0 To nkeys - 1
                               a = "KEY_" & CStr(ik)
                               NewKeyElement.SetAttribute(a, CStr(kvalues(ik)))
                           Next
                       Next
                   Next
               Case Else
                   msg = "unknown diag name specified"
                   Call SetErrorMessage(outDom, 1, LoadAllServerCaches_InternalError, msg)
           End Select

       End Sub

#End Region

#Region "Auxiliary Functions"

       ''' <summary>
       ''' Turns an empty id from the database into Nothing, so Ncachedriver does not store the
       ''' miss.
       ''' </summary>
       Private Function GetMethodIDByNameFromCache_DB(ByVal key As ArrayList) As Object
           Dim fname As String = CType(key(1), String)
           Dim fid As String = CCO.ApplyItem.GetMethodIDByNameFromDB(fname)
           If "" = fid Then Return Nothing
           Return fid
       End Function

       ''' <summary>
       ''' Method ids by name go through Ncachedriver, so unknown names are queried again each time;
       ''' their Nothing result is turned into "" for the caller.
       ''' </summary>
       Public Function GetMethodIDByNameFromCache(ByVal name As String) As String
           Dim key As ArrayList = New ArrayList(2)
           key.Add("GetMethodIDByNameFromCache")
           key.Add(name)
           Dim result As String
           result = CType(Ncachedriver(key, AddressOf GetMethodIDByNameFromCache_DB), String)
           If IsNothing(result) Then
               Return ""
           End If
           Return result
       End Function

       ''' <summary>
       ''' Only "ApplicationXML" is recognized, and it reads the server configuration fresh on each
       ''' call. Any other name reaches the end of the function and returns Nothing.
       ''' </summary>
       Public Function GetCacheInfo(ByVal varname As String) As XmlDocument
           ' Do not cache.
           Dim serverConfig As InnovatorServerConfig

           If varname = "ApplicationXML" Then
               serverConfig = InnovatorServerConfig.GetServerConfig()
               Return serverConfig.GetXmlConfig
           End If
       End Function

#End Region

   End Class
