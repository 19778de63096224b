Imports System
Imports System.Xml
Imports System.Web
Imports System.Text
Imports Aras.Server.CoreCS
Imports IOM

Public Class CallContext
    Implements IArasCoreCallback

    ''' <summary>
    ''' Runs a server event on a deep copy of inDom and returns the result document. ImportNode with
    ''' deep=True copies the element and its subtree into the new document, so the caller's element
    ''' stays in its own document. Faults are not checked here; they stay inside the returned
    ''' document for the caller to inspect. XML and ApplyItem resolve to this instance's properties,
    ''' so the method needs the constructor to have run.
    ''' </summary>
    Public Function ExecuteServerEventForValue(ByVal inDom As XmlElement, _
                                               ByVal typeID As String, _
                                               ByVal eventName As String) As XmlDocument Implements IArasCoreCallback.ExecuteServerEventForValue

        Dim cuDom, results As XmlDocument

        cuDom = XML.CreateXMLDocument
        cuDom.AppendChild(cuDom.ImportNode(inDom, True))

        results = XML.CreateXMLDocument
        ' The four-argument overload fills results in place; the document returned is that same
        ' object.
        ApplyItem.ExecuteServerEvent(cuDom, typeID, eventName, results)
        Return results
    End Function

    ''' <summary>
    ''' Runs a server event only for its side effects. inDom is never reassigned, so the caller sees
    ''' no change through that argument even though it is ByRef.
    ''' </summary>
    Public Sub ExecuteServerEventForEffect(ByRef inDom As XmlElement, _
                                      ByVal typeID As String, _
                                      ByVal eventType As String) Implements IArasCoreCallback.ExecuteServerEventForEffect

        Dim cuDom As XmlDocument
        Dim results As XmlDocument

        cuDom = XML.CreateXMLDocument
        cuDom.AppendChild(cuDom.ImportNode(inDom, True))

        results = XML.CreateXMLDocument
        ' This path uses the five-argument overload of ExecuteServerEvent, with a different
        ' parameter order from ExecuteServerEventForValue.
        ApplyItem.ExecuteServerEvent(cuDom, results, typeID, eventType, False)

        ' A fault written into results is turned into a thrown Fault, so callers get an exception
        ' instead of a document to check.
        If XML.HasFault(results) Then Throw New Fault(results)
    End Sub

    ''' <summary>
    ''' Stores the six HTTP objects first, then builds each helper with a reference to this context,
    ''' Startup also receiving soap_action. The parameters are ByRef but are only read. Fields not
    ''' yet assigned are Nothing, so a helper constructor that reached into this context would see
    ''' only the helpers created before it.
    ''' </summary>
    Public Sub New(ByRef Application As HttpApplicationState, _
                ByRef Session As SessionState.HttpSessionState, _
                ByRef Request As HttpRequest, _
                ByRef Response As HttpResponse, _
                ByRef Server As HttpServerUtility, _
                ByRef Context As HttpContext, _
                ByVal soap_action As String)
        _Application = Application
        _Session = Session
        _Request = Request
        _Response = Response
        _Server = Server
        _Context = Context

        ' Tasks is built first; at this moment every other helper field is still Nothing.
        _tasks = New Tasks(Me)
        _errorLookup = New ErrorLookup(Me)
        _lifeCycle = New LifeCycle(Me)
        _xml = New XML(Me)
        _permissions = New Permissions(Me)
        _applyItem = New ApplyItem(Me)
        _addItem = New AddItem(Me)
        _getItem = New GetItem(Me)
        _itemMethods = New ItemMethods(Me)
        _updateItem = New UpdateItem(Me)
        _db = New DB(Me)
        _variables = New Variables(Me)
        _transformation = New Transformation(Me)
        _transaction = New Transaction(Me)
        _exportImport = New ExportImport(Me)
        _utilities = New Utilities(Me)
        _workflow = New Workflow(Me)
        _cache = New Cache(Me)
        _getItemGrid = New GetItemGrid(Me)
        ' Startup is the only helper that receives the soap_action string.
        _startup = New Startup(Me, soap_action)
        _email = New EMail(Me)
        _addUpdateUtilities = New AddUpdateUtilities(Me)
    End Sub

    ''' <summary>
    ''' Every field is set once in the constructor and exposed only through read-only properties, so
    ''' the set of helpers is fixed for the lifetime of the context.
    ''' </summary>
    Private _Application As HttpApplicationState
    Private _Session As SessionState.HttpSessionState
    Private _Request As HttpRequest
    Private _Response As HttpResponse
    Private _Server As HttpServerUtility
    Private _Context As HttpContext
    Private _tasks As Tasks
    Private _errorLookup As ErrorLookup
    Private _lifeCycle As LifeCycle
    Private _xml As XML
    Private _permissions As Permissions
    Private _applyItem As ApplyItem
    Private _addItem As AddItem
    Private _getItem As GetItem
    Private _itemMethods As ItemMethods
    Private _updateItem As UpdateItem
    Private _db As DB
    Private _variables As Variables
    Private _transformation As Transformation
    Private _transaction As Transaction
    Private _exportImport As ExportImport
    Private _utilities As Utilities
    Private _workflow As Workflow
    Private _cache As Cache
    Private _getItemGrid As GetItemGrid
    Private _startup As Startup
    Private _email As EMail
    Private _addUpdateUtilities As AddUpdateUtilities

    ''' <summary>
    ''' Each property below returns the object stored by the constructor; none creates anything on
    ''' demand.
    ''' </summary>
    Public ReadOnly Property Application() As HttpApplicationState
        Get
            Return _Application
        End Get
    End Property
    Public ReadOnly Property Session() As SessionState.HttpSessionState
        Get
            Return _Session
        End Get
    End Property
    Public ReadOnly Property Request() As HttpRequest
        Get
            Return _Request
        End Get
    End Property
    Public ReadOnly Property Response() As HttpResponse
        Get
            Return _Response
        End Get
    End Property
    Public ReadOnly Property Server() As HttpServerUtility
        Get
            Return _Server
        End Get
    End Property
    Public ReadOnly Property Context() As HttpContext
        Get
            Return _Context
        End Get
    End Property
    Public ReadOnly Property LifeCycle() As LifeCycle
        Get
            Return _lifeCycle
        End Get
    End Property
    Public ReadOnly Property XML() As XML
        Get
            Return _xml
        End Get
    End Property
    Public ReadOnly Property Permissions() As Permissions
        Get
            Return _permissions
        End Get
    End Property
    Public ReadOnly Property ApplyItem() As ApplyItem
        Get
            Return _applyItem
        End Get
    End Property
    Public ReadOnly Property AddItem() As AddItem
        Get
            Return _addItem
        End Get
    End Property
    Public ReadOnly Property DB() As DB
        Get
            Return _db
        End Get
    End Property
    Public ReadOnly Property GetItem() As GetItem
        Get
            Return _getItem
        End Get
    End Property
    Public ReadOnly Property Utilities() As Utilities
        Get
            Return _utilities
        End Get
    End Property
    Public ReadOnly Property Variables() As Variables
        Get
            Return _variables
        End Get
    End Property
    Public ReadOnly Property UpdateItem() As UpdateItem
        Get
            Return _updateItem
        End Get
    End Property
    Public ReadOnly Property ItemMethods() As ItemMethods
        Get
            Return _itemMethods
        End Get
    End Property
    Public ReadOnly Property Transformation() As Transformation
        Get
            Return _transformation
        End Get
    End Property
    Public ReadOnly Property Transaction() As Transaction
        Get
            Return _transaction
        End Get
    End Property
    Public ReadOnly Property ExportImport() As ExportImport
        Get
            Return _exportImport
        End Get
    End Property
    Public ReadOnly Property Workflow() As Workflow
        Get
            Return _workflow
        End Get
    End Property
    Public ReadOnly Property Cache() As Cache
        Get
            Return _cache
        End Get
    End Property
    Public ReadOnly Property GetItemGrid() As GetItemGrid
        Get
            Return _getItemGrid
        End Get
    End Property
    Public ReadOnly Property Startup() As Startup
        Get
            Return _startup
        End Get
    End Property
    Public ReadOnly Property Email() As EMail
        Get
            Return _email
        End Get
    End Property
    Public ReadOnly Property ErrorLookup() As ErrorLookup
        Get
            Return _errorLookup
        End Get
    End Property
    Public ReadOnly Property Tasks() As Tasks
        Get
            Return _tasks
        End Get
    End Property
    ''' <summary>
    ''' Friend, so it is reachable only from code in the same assembly.
    ''' </summary>
    Friend ReadOnly Property AddUpdateUtilities() As AddUpdateUtilities
        Get
            Return _addUpdateUtilities
        End Get
    End Property
End Class

''' <summary>
''' Builds the markup for the assigned-tasks grid from three sources (workflow activities, project
''' activities and action items), each producing rows with the same eight cells.
''' </summary>
Public Class Tasks : Inherits CCProxy

    Public Sub New(ByRef callContext As CallContext)
        MyBase.New(callContext)
    End Sub

    ''' <summary>
    ''' Reads the request flags, writes the grid header and column definitions, then appends rows
    ''' from each enabled source in a fixed order: workflow, project, action. The finished markup
    ''' becomes the text of one Item element in outDom. If the params node is missing, the method
    ''' returns without touching outDom.
    ''' </summary>
    Friend Sub GetAssignedTasks(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim madeBorder As XmlElement
        ' Matches the first params element anywhere in the request that has all four flag
        ' children. userID is optional and is read separately.
        Dim paramsNode As XmlNode = inDom.SelectSingleNode("//params[workflowTasks and projectTasks and actionTasks and inBasketViewMode]")
        Dim workflowTasks, projectTasks, actionTasks, inBasketViewMode As String
        Dim userIDNode As XmlNode
        Dim userID As String
        Dim _html As StringBuilder
        Dim gridNode As XmlNode

        If (paramsNode Is Nothing) Then
            Return
        Else
            workflowTasks = paramsNode.SelectSingleNode("workflowTasks").InnerText
            projectTasks = paramsNode.SelectSingleNode("projectTasks").InnerText
            actionTasks = paramsNode.SelectSingleNode("actionTasks").InnerText
            inBasketViewMode = paramsNode.SelectSingleNode("inBasketViewMode").InnerText
            userIDNode = paramsNode.SelectSingleNode("userID")
            ' A missing or whitespace-only userID falls back to CCO.Utilities.GetUserID. A
            ' non-blank value is used untrimmed.
            If (userIDNode Is Nothing) OrElse (userIDNode.InnerText.Trim.Length = 0) Then
                userID = CCO.Utilities.GetUserID
            Else
                userID = userIDNode.InnerText
            End If

            ' Row cells are separated by "|" per the delim attribute. The grid is built as a plain
            ' string, not as XML nodes.
            _html = New StringBuilder("<table draw_grid=""true"" delim=""|"" enablehtml=""false"" sel_bgcolor=""#FFFF00"">")
            ' Eight header cells; the first, blank one holds the lock icon and the Type column
            ' holds the source icon. Every row builder below must emit exactly eight td cells to
            ' line up.
            _html.Append("<thead>" + _
                            "<th></th>" + _
                            "<th><![CDATA[Type]]></th>" + _
                            "<th><![CDATA[Workflow/Project]]></th>" + _
                            "<th><![CDATA[Activity Name]]></th>" + _
                            "<th><![CDATA[Status]]></th>" + _
                            "<th><![CDATA[Start Date]]></th>" + _
                            "<th><![CDATA[End Date]]></th>" + _
                            "<th><![CDATA[Instructions]]></th>" + _
                         "</thead>")

            ' Column order 0–7 matches the headers. Only the two date columns sort as dates,
            ' parsed with the MM/dd/yyyy format.
            _html.Append("<columns>" + _
                         "<column width='30' edit='NOEDIT' align='left' order='0' />" + _
                         "<column width='80' edit='NOEDIT' align='left' order='1' />" + _
                         "<column width='110' edit='NOEDIT' align='left' order='2' />" + _
                         "<column width='200' edit='NOEDIT' align='left' order='3' />" + _
                         "<column width='80' edit='NOEDIT' align='left' order='4' />" + _
                         "<column width='80' edit='NOEDIT' align='left' order='5' sort='DATE' inputformat='MM/dd/yyyy' locale='enUS' />" + _
                         "<column width='80' edit='NOEDIT' align='left' order='6' sort='DATE' inputformat='MM/dd/yyyy' locale='enUS' />" + _
                         "<column width='300' edit='NOEDIT' align='left' order='7' />" + _
                         "</columns>")

            ' Each flag enables its source only when it is exactly "1"; any other text, including
            ' "true" or " 1", skips it.
            If workflowTasks = "1" Then
                _html.Append(GetAssignedWorkflowActivities(inDom, outDom))

                ' A workflow fault is rewritten as error code 1 carrying the fault details. The
                ' project and action helpers set their own error (code 2), so their checks below
                ' only return.
                If CCO.XML.HasFault(outDom) Then
                    CCO.XML.SetErrorMessage(outDom, 1, CCO.XML.GetFaultDetails(outDom))
                    Return
                End If
            End If

            If projectTasks = "1" Then
                ' On error the helper has already written the error into outDom and returns
                ' Nothing, which Append treats as an empty string.
                _html.Append(GetAssignedProjectActivities(inBasketViewMode, userID, outDom))

                If CCO.XML.HasFault(outDom) Then
                    Return
                End If
            End If

            If actionTasks = "1" Then
                _html.Append(GetAssignedActionItems(inBasketViewMode, userID, outDom))

                If CCO.XML.HasFault(outDom) Then
                    Return
                End If
            End If

            _html.Append("</table>")

            ' The grid goes inside the element returned by CCO.XML.MakeBorders.
            madeBorder = CCO.XML.MakeBorders(outDom)
            gridNode = madeBorder.AppendChild(outDom.CreateElement("Item"))
            ' Assigned as InnerText, so the whole table markup is escaped and travels as a single
            ' text value, not as child elements.
            gridNode.InnerText = _html.ToString
        End If
    End Sub

    ''' <summary>
    ''' Runs two queries: activities in the requested state that are assigned to or managed by one
    ''' of the user's identities, then the projects those activities name. The two are joined in
    ''' memory by project number, and rows are built only for activities whose project was found.
    ''' </summary>
    Private Function GetAssignedProjectActivities(ByVal inBasketViewMode As String, _
                                             ByVal userID As String, _
                                             ByVal responseDom As XmlDocument) As String

        Dim activityItem As Item
        Dim actualActivityItem As Item
        Dim innovatorConnection As IOMConnection
        Dim database As InnovatorDatabase
        Dim idx As Integer
        Dim identityList As String
        Dim lockMark As String
        Dim lockValue As String
        Dim amlForm As String
        Dim searchFor As String
        Dim tempItem As Item
        Dim actualProjectItem As Item
        Dim projectNumbers As Hashtable
        Dim activitySearchResults As Item
        Dim sb As StringBuilder
        Dim cell As XmlElement
        Dim projectNumber As String
        Dim lockedBy As String
        Dim numberOfProjectActivities As Integer
        Dim numberOfProjectNumbers As Integer

        innovatorConnection = New Aras.Server.Core.IOMConnection(CCO)
        ' The identity list is substituted verbatim into both IDEN_LIST placeholders, so it must
        ' already be a comma-separated list of quoted SQL values.
        identityList = CCO.Utilities.GetIdentityListForUser(userID)

        database = InnDatabase

        ' The where clause keeps activities in STATE_LIST whose ID has an assignment (not
        ' Complete) to one of the identities, or whose manager is one of them, and whose proj_num
        ' belongs to a project in state Active.
        amlForm = "<Item type=""Activity2"" action=""get"" " & _
                  "select=""id,proj_num,keyed_name,state,date_start_sched,date_due_sched,locked_by_id,message"" " & _
                  "where=""[activity2].state in (STATE_LIST) " & _
                  "AND ([activity2].ID in (SELECT SOURCE_ID FROM [activity2_assignment] " & _
                  "WHERE RELATED_ID IN (IDEN_LIST) AND STATE!='Complete') " & _
                  "OR [activity2].managed_by_id in (IDEN_LIST)) " & _
                  " AND [activity2].proj_num IS NOT NULL " & _
                  "AND [activity2].proj_num in (SELECT project_number FROM [PROJECT] WHERE state='Active')""/>"

        ' String.Replace substitutes every occurrence, so both IDEN_LIST placeholders get the
        ' list.
        amlForm = amlForm.Replace("IDEN_LIST", identityList)

        ' "Both" expands to Pending and Active. Any other mode becomes one quoted value: quotes
        ' are doubled for SQL, then the text is XML-escaped because it sits inside the where
        ' attribute. "Active" becomes 'Active'.
        If inBasketViewMode = "Both" Then
            searchFor = "'Pending','Active'"
        Else
            searchFor = String.Format("'{0}'", System.Security.SecurityElement.Escape(Replace(inBasketViewMode, "'", "''")))
        End If

        amlForm = amlForm.Replace("STATE_LIST", searchFor)
        ' This one Item is reused to load both AML queries, and its dom also supplies the reusable
        ' cell element.
        activitySearchResults = New Item(innovatorConnection, "", "")
        activitySearchResults.loadAML(amlForm)

        activityItem = activitySearchResults.apply

        ' Only an error that is not the empty-result case is reported. "Nothing found" falls
        ' through and produces zero rows.
        If activityItem.isError And Not activityItem.isEmpty Then
            CCO.XML.SetErrorMessage(responseDom, 2, activityItem.getErrorDetail, activityItem.getErrorString)
        Else
            sb = New System.Text.StringBuilder

            lockMark = ""
            lockValue = "0"

            numberOfProjectActivities = activityItem.getItemCount

            ' Builds ",'P1','P2'..." from each activity's proj_num, with quotes doubled and
            ' XML-escaped. Duplicates are kept, which is harmless inside IN.
            For idx = 0 To numberOfProjectActivities - 1
                tempItem = activityItem.getItemByIndex(idx)
                sb.Append(String.Format(",'{0}'", System.Security.SecurityElement.Escape(Replace(tempItem.getProperty("proj_num"), "'", "''"))))
            Next

            searchFor = sb.ToString

            ' Drops the leading comma, so ",'P1','P1'" becomes "'P1','P1'". With no activities it
            ' uses '' so the IN list still has a value.
            If searchFor.Length > 0 Then
                searchFor = searchFor.Substring(1)
            Else
                searchFor = "''"
            End If

            amlForm = String.Format("<Item type=""Project"" action=""get"" select=""keyed_name,id,wbs_id,project_number"" where=""[PROJECT].project_number in ({0})""/>", searchFor)

            activitySearchResults.loadAML(amlForm)
            actualProjectItem = activitySearchResults.apply()

            ' Maps project_number to its Project item. Empty numbers are skipped, and on
            ' duplicates the first item wins.
            projectNumbers = New Hashtable

            ' Holds the last index, not the count, which is why the loop below runs To it
            ' directly.
            numberOfProjectNumbers = actualProjectItem.getItemCount - 1

            For idx = 0 To numberOfProjectNumbers
                tempItem = actualProjectItem.getItemByIndex(idx)
                searchFor = tempItem.getProperty("project_number", "")

                If searchFor <> "" Then
                    If Not projectNumbers.ContainsKey(searchFor) Then
                        projectNumbers.Add(searchFor, tempItem)
                    End If
                End If
            Next

            sb = New System.Text.StringBuilder
            ' One td element is reused for every cell. Setting InnerText and reading OuterXml at
            ' once yields an escaped cell, so "<" or "&" in names become entities.
            cell = activitySearchResults.dom.CreateElement("td")

            For idx = 0 To numberOfProjectActivities - 1
                actualActivityItem = activityItem.getItemByIndex(idx)
                lockedBy = actualActivityItem.getProperty("locked_by_id")

                ' Lock state: 0 with no icon when unlocked, 1 when locked by the run-as user, 2
                ' when locked by anyone else. The same rule appears in the other two row builders.
                If lockedBy = "" Then
                    lockValue = "0"
                    lockMark = ""
                ElseIf lockedBy = CCO.Variables.GetRunAsUserID() Then
                    lockValue = "1"
                    lockMark = "../cbin/icons/locked.gif"
                Else
                    lockValue = "2"
                    lockMark = "../cbin/icons/locked_else.gif"
                End If

                projectNumber = actualActivityItem.getProperty("proj_num", "")

                ' Activities with an empty proj_num, or whose project was not returned by the
                ' second query, produce no row, so the row count can be lower than
                ' numberOfProjectActivities.
                If projectNumber <> "" Then
                    If projectNumbers.ContainsKey(actualActivityItem.getProperty("proj_num")) Then
                        tempItem = projectNumbers(actualActivityItem.getProperty("proj_num"))
                    Else
                        tempItem = Nothing
                    End If

                    If Not IsNothing(tempItem) Then
                        ' The row id is the activity id alone. Workflow rows instead use
                        ' "activityId:assignmentId".
                        sb.Append(String.Format("<tr id='{0}'>", actualActivityItem.getID))
                        ' When unlocked, lockMark is empty and the cell becomes "<img=>".
                        sb.Append(String.Format("<td><![CDATA[<img={0}>]]></td>", lockMark))
                        sb.Append("<td><![CDATA[<img=../cbin/icons/16x16_projectActivities.gif>]]></td>")
                        cell.InnerText = tempItem.getProperty("keyed_name")
                        sb.Append(cell.OuterXml)
                        cell.InnerText = actualActivityItem.getProperty("keyed_name")
                        sb.Append(cell.OuterXml)
                        cell.InnerText = actualActivityItem.getProperty("state")
                        sb.Append(cell.OuterXml)
                        cell.InnerText = actualActivityItem.getProperty("date_start_sched")
                        sb.Append(cell.OuterXml)
                        cell.InnerText = actualActivityItem.getProperty("date_due_sched")
                        sb.Append(cell.OuterXml)
                        cell.InnerText = actualActivityItem.getProperty("message")
                        sb.Append(cell.OuterXml)
                        ' Client-side userdata for the row. Project rows always send an empty
                        ' assignmentID, and projectID and wbsID come from the matched Project
                        ' item.
                        sb.Append("<userdata key=""assignmentType"" value=""project"" />")
                        sb.Append("<userdata key=""projectID""      value=""" & tempItem.getID & """ />")
                        sb.Append("<userdata key=""assignmentID""   value="""" />")
                        sb.Append("<userdata key=""lockType""       value=""" & lockValue & """ />")
                        sb.Append("<userdata key=""activityID""     value=""" & actualActivityItem.getID & """ />")
                        sb.Append("<userdata key=""acitivityType""	value=""" & actualActivityItem.getAttribute("type") & """ />")
                        sb.Append("<userdata key=""wbsID""					value=""" & tempItem.getProperty("wbs_id") & """ />")
                        sb.Append("</tr>")
                    End If
                End If
            Next

            Return sb.ToString()
        End If
    End Function

    ''' <summary>
    ''' Lists FMEA Action items owned by one of the user's identities in the requested state. For
    ''' each one without milestone_actual_date, it finds the owning DFMEA, or failing that the
    ''' Process Planner, through direct SQL joins, and resolves the part id to an item_number. A row
    ''' is emitted only when a source was found.
    ''' </summary>
    Private Function GetAssignedActionItems(ByVal inBasketViewMode As String, _
                                            ByVal userID As String, _
                                            ByVal responseDom As XmlDocument) As String

        Dim userPermissionsList As String
        Dim useritemActions As Item
        Dim allPartItems As Item
        Dim allRows As Item
        Dim numRows As Integer
        Dim thisRow As Item
        Dim partNumber As String
        Dim function_sql As String
        Dim inn As Aras.IOM.Innovator
        Dim sourceName As String
        Dim sourceType As String
        Dim sourceID As String
        Dim results As Item
        Dim numActions As Integer
        Dim idx As Integer
        Dim lockedBy As String
        Dim lockMark As String
        Dim lockType As String
        Dim tempItem As Item
        Dim sb As StringBuilder
        Dim innovatorConnection As IOMConnection

        innovatorConnection = New Aras.Server.Core.IOMConnection(CCO)
        inn = New Aras.IOM.Innovator(innovatorConnection)
        results = New Item(innovatorConnection)

        ' The same identity-list helper as the project query; here the list feeds an IOM "in"
        ' condition on owned_by_id.
        userPermissionsList = CCO.Utilities.GetIdentityListForUser(userID)

        useritemActions = New Item(innovatorConnection, "FMEA Action", "get")
        useritemActions.setProperty("owned_by_id", userPermissionsList, "in")
        useritemActions.setAttribute("select", "id, locked_by_id, keyed_name, state, created_on, milestone_due_date, milestone_comment, milestone_name, milestone_actual_date")

        ' For "Both", the state becomes a literal in-list via the condition attribute. Otherwise
        ' it is a plain equality on the mode text.
        If inBasketViewMode = "Both" Then
            useritemActions.setProperty("state", "'Pending', 'Active'")
            useritemActions.setPropertyAttribute("state", "condition", "in")
        Else
            useritemActions.setProperty("state", inBasketViewMode)
        End If

        useritemActions = useritemActions.apply()

        ' Same rule as the project query: only a non-empty error is reported; an empty result
        ' yields zero rows.
        If (useritemActions.isError And Not useritemActions.isEmpty) Then
            CCO.XML.SetErrorMessage(responseDom, 2, useritemActions.getErrorDetail, useritemActions.getErrorString)
        Else
            sb = New System.Text.StringBuilder
            lockMark = ""
            lockType = "0"
            sourceName = ""
            sourceType = ""
            sourceID = ""
            numActions = useritemActions.getItemCount

            For idx = 0 To numActions - 1
                thisRow = useritemActions.getItemByIndex(idx)
                ' Only sourceType and sourceID are cleared for each action. sourceName and
                ' partNumber keep whatever the last action that set them assigned.
                sourceType = ""
                sourceID = ""
                ' getProperty without a default returns Nothing for an absent property, so only
                ' actions with no milestone_actual_date are considered.
                If thisRow.getProperty("milestone_actual_date") Is Nothing Then
                    ' Walks the relationship tables from the action up through control, cause,
                    ' failure mode, characteristic, function and item to the DFMEA. The action id
                    ' is embedded with its quotes doubled.
                    function_sql = "select [DFMEA].id, [DFMEA].keyed_name, [DFMEA].part, [DFMEA].part_family from DFMEA, DFMEA_DFMEA_Item, DFMEA_Item_DFMEA_Function, DFMEA_Function_Characteristic, Char_FMEA_Failure_Mode, FMEA_Failure_Mode_FMEA_Cause, FMEA_Cause_FMEA_Control, FMEA_Control_FMEA_Action  where  DFMEA.id                               =   DFMEA_DFMEA_Item.source_id and  DFMEA_DFMEA_Item.related_id            =   DFMEA_Item_DFMEA_Function.source_id and  DFMEA_Item_DFMEA_Function.related_id   =   DFMEA_Function_Characteristic.source_id and  DFMEA_Function_Characteristic.id       =   Char_FMEA_Failure_Mode.source_id and  Char_FMEA_Failure_Mode.related_id      =   FMEA_Failure_Mode_FMEA_Cause.source_id and  FMEA_Failure_Mode_FMEA_Cause.related_id=   FMEA_Cause_FMEA_Control.source_id and  FMEA_Cause_FMEA_Control.related_id     =   FMEA_Control_FMEA_Action.source_id and  FMEA_Control_FMEA_Action.related_id    =   '" & Replace(thisRow.getID, "'", "''") & "'"
                    results = inn.applySQL(function_sql)
                    ' Only the first returned row is used, even if the action hangs under several
                    ' DFMEAs.
                    allRows = results.getItemsByXPath("//row")

                    numRows = allRows.getItemCount
                    If numRows <> 0 Then
                        allPartItems = allRows.getItemByIndex(0)
                        If Not allPartItems Is Nothing Then
                            sourceName = allPartItems.getProperty("keyed_name")
                            ' The absolute //id XPath searches the whole document behind the item.
                            ' For row 0 the first id found is that row's id.
                            sourceID = allPartItems.dom.SelectSingleNode("//id").InnerText
                            sourceType = "DFMEA"
                            ' The part column is preferred; part_family is used only when part is
                            ' absent.
                            If Not allPartItems.getProperty("part") Is Nothing Then
                                partNumber = allPartItems.getProperty("part")
                            Else
                                partNumber = allPartItems.getProperty("part_family")
                            End If
                        End If
                    Else
                        ' Fallback search when no DFMEA matched, walking operation characteristics
                        ' up to a Process Planner with the same cause, control and action links.
                        function_sql = "select [Process_Planner].id, [Process_Planner].keyed_name, [Process_Planner].part, [Process_Planner].part_family from Process_Planner, Process_Planner_Operation, Operation, Operation_Characteristic, Operation_Char_Failure_Mode, FMEA_Failure_Mode_FMEA_Cause, FMEA_Cause_FMEA_Control, FMEA_Control_FMEA_Action  where Process_Planner.id                     =   Process_Planner_Operation.source_id and Process_Planner_Operation.related_id   =   Operation.id and Operation.id                           =   Operation_Characteristic.source_id and Operation_Characteristic.id            =   Operation_Char_Failure_Mode.source_id and Operation_Char_Failure_Mode.related_id =   FMEA_Failure_Mode_FMEA_Cause.source_id and FMEA_Failure_Mode_FMEA_Cause.related_id=   FMEA_Cause_FMEA_Control.source_id and FMEA_Cause_FMEA_Control.related_id     =   FMEA_Control_FMEA_Action.source_id and FMEA_Control_FMEA_Action.related_id    =   '" & Replace(thisRow.getID, "'", "''") & "'"

                        results = inn.applySQL(function_sql)
                        allRows = results.getItemsByXPath("//row")
                        numRows = allRows.getItemCount

                        If numRows <> 0 Then
                            allPartItems = allRows.getItemByIndex(0)
                            If Not allPartItems Is Nothing Then
                                sourceName = allPartItems.getProperty("keyed_name")
                                sourceID = allPartItems.dom.SelectSingleNode("//id").InnerText
                                sourceType = "Process Planner"
                                If Not allPartItems.getProperty("part") Is Nothing Then
                                    partNumber = allPartItems.getProperty("part")
                                Else
                                    partNumber = allPartItems.getProperty("part_family")
                                End If
                            End If
                        End If
                    End If

                    ' At this point partNumber holds an id. It is looked up as a Part, then as a
                    ' Part Family, and replaced by item_number only if one of them is found;
                    ' otherwise the id itself is shown.
                    tempItem = New Item(innovatorConnection, "Part", "get")

                    tempItem.setProperty("id", partNumber)
                    tempItem.setAttribute("select", "item_number")
                    tempItem = tempItem.apply

                    If tempItem.isEmpty Then
                        tempItem = New Item(innovatorConnection, "Part Family", "get")
                        tempItem.setProperty("id", partNumber)
                        tempItem.setAttribute("select", "item_number")
                        tempItem = tempItem.apply
                    End If

                    If Not tempItem.isEmpty Then
                        partNumber = tempItem.getProperty("item_number")
                    End If

                    ' sourceID and sourceType are set together, so this passes only when one of
                    ' the two SQL searches found a source.
                    If Not (sourceID = "" And sourceType = "") Then
                        lockedBy = thisRow.getProperty("locked_by_id")
                        If lockedBy = "" Then
                            lockType = "0"
                            lockMark = ""
                        ElseIf lockedBy = CCO.Variables.GetRunAsUserID() Then
                            lockType = "1"
                            lockMark = "../cbin/icons/locked.gif"
                        Else
                            lockType = "2"
                            lockMark = "../cbin/icons/locked_else.gif"
                        End If


                        ' Unlike the project rows, these cell values go into CDATA unescaped.
                        sb.Append("<tr id='" & thisRow.getID & "'>")
                        sb.Append("<td><![CDATA[<img=" & lockMark & ">]]></td>")
                        sb.Append("<td><![CDATA[<img=../cbin/icons/16x16_ActionItems.gif>]]></td>")
                        sb.Append("<td><![CDATA[" & sourceName & "]]></td>")
                        ' checkKeyedName blanks a keyed_name that is just the item's id.
                        sb.Append("<td><![CDATA[" & checkKeyedName(thisRow.getProperty("keyed_name"), thisRow.getProperty("id")) & "]]></td>")
                        sb.Append("<td><![CDATA[" & thisRow.getProperty("state") & "]]></td>")
                        ' Keeps the first ten characters of created_on. A missing or shorter value
                        ' makes Substring throw.
                        sb.Append("<td><![CDATA[" & thisRow.getProperty("created_on").Substring(0, 10) & "]]></td>")
                        sb.Append("<td><![CDATA[" & thisRow.getProperty("milestone_due_date") & "]]></td>")
                        sb.Append("<td><![CDATA[]]></td>")
                        ' Values passed through preserveTags are attribute-escaped. sourceType,
                        ' sourceID, lockedBy and the ids are inserted as they are.
                        sb.Append("<userdata key=""actionSourceName""   value=""" & preserveTags(sourceName) & """ />")
                        sb.Append("<userdata key=""actionSourceType""   value=""" & sourceType & """ />")
                        sb.Append("<userdata key=""actionSourceID""     value=""" & sourceID & """ />")
                        sb.Append("<userdata key=""assignmentType""     value=""action"" />")
                        sb.Append("<userdata key=""itemComments""       value=""" & preserveTags(thisRow.getProperty("milestone_comment")) & """ />")
                        sb.Append("<userdata key=""itemName""           value=""" & preserveTags(thisRow.getProperty("milestone_name")) & """ />")
                        sb.Append("<userdata key=""lockedBy""           value=""" & lockedBy & """ />")
                        sb.Append("<userdata key=""attachedID""         value=""" & thisRow.getID & """ />")
                        sb.Append("<userdata key=""part_number""        value=""" & preserveTags(partNumber) & """ />")
                        sb.Append("<userdata key=""due_date""           value=""" & thisRow.getProperty("milestone_due_date") & """ />")
                        sb.Append("</tr>")
                    End If
                End If
            Next
            Return (sb.ToString)
        End If
    End Function

    ''' <summary>
    ''' Escapes a string for a double-quoted XML attribute. &amp; is replaced first so the entities
    ''' added later are not escaped again: "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". Nothing is
    ''' returned as Nothing, which string concatenation then treats as empty.
    ''' </summary>
    Private Function preserveTags(ByVal str As String) As String
        If Not str Is Nothing Then
            str = str.Replace("&", "&amp;").Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;")
        End If
        Return (str)
    End Function

    ''' <summary>
    ''' Returns "" only when keyed_name is 32 characters long and equal to id. Otherwise, including
    ''' Nothing or a 32-character name that differs from id, it returns keyed_name unchanged.
    ''' </summary>
    Private Function checkKeyedName(ByVal keyed_name As String, ByVal id As String) As String

        If keyed_name IsNot Nothing AndAlso keyed_name.Length = 32 Then
            If keyed_name = id Then
                Return ("")
            End If
        Else
            Return (keyed_name)
        End If

        Return (keyed_name)
    End Function

    ''' <summary>
    ''' Lets CCO.Workflow.GetAssignedActivities write the user's assigned activities into outDom,
    ''' then reads the Activity items back out of outDom and builds one row per activity. On a fault
    ''' it returns "" and leaves the fault in outDom for the caller.
    ''' </summary>
    Private Function GetAssignedWorkflowActivities(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument) As String

        CCO.Workflow.GetAssignedActivities(inDom, outDom)
        If (CCO.XML.HasFault(outDom)) Then Return ""

        Dim _html As New StringBuilder
        Dim aNodes As XmlNodeList
        Dim actNode, aidNode, staNode, idepNode, tNode, actDNode, actName As XmlNode
        Dim lockMark, lockValue As String
        Dim wpNode, wpNameNode As XmlNode
        Dim assignedActivityNode As XmlElement
        Dim nodeCount, idx As Integer

        ' Reads only Activity items directly under a Result element.
        aNodes = outDom.SelectNodes("//Result/Item[@type='Activity']")
        nodeCount = aNodes.Count

        For idx = 0 To nodeCount - 1
            assignedActivityNode = CType(aNodes.Item(idx), XmlElement)

            staNode = assignedActivityNode.SelectSingleNode("state")
            actNode = assignedActivityNode.SelectSingleNode("id")
            aidNode = assignedActivityNode.SelectSingleNode("assignmentID")
            ' The lock holder is an attribute on the assignmentID element, not a property of the
            ' activity.
            idepNode = assignedActivityNode.SelectSingleNode("assignmentID/@locked_by_id")
            tNode = assignedActivityNode.SelectSingleNode("name")
            actDNode = assignedActivityNode.SelectSingleNode("message")
            ' actName holds the active_date node, which fills the Start Date column; "n/a" is
            ' shown when it is absent.
            actName = assignedActivityNode.SelectSingleNode("active_date")
            wpNode = assignedActivityNode.SelectSingleNode("WorkflowProcess/Item[@type='Workflow Process']")
            ' Each activity must carry a nested Workflow Process item with a name, and
            ' assignmentID with locked_by_id, or the dereferences below throw
            ' NullReferenceException.
            wpNameNode = wpNode.SelectSingleNode("name")

            lockMark = ""
            lockValue = "0"
            If (idepNode.InnerText = "") Then
                lockValue = "0"
                lockMark = ""
            ElseIf (idepNode.InnerText = CCO.Variables.GetRunAsUserID) Then
                lockValue = "1"
                lockMark = "../cbin/icons/locked.gif"
            Else
                lockValue = "2"
                lockMark = "../cbin/icons/locked_else.gif"
            End If

            ' The row id combines activity id and assignment id as "activityId:assignmentId".
            _html.Append(("<tr id='" + actNode.InnerText + ":" + aidNode.InnerText + "'>"))
            _html.Append("<td><![CDATA[<img=" + lockMark + ">]]></td>")
            _html.Append("<td><![CDATA[<img=../cbin/icons/16x16_workflowActivities.gif>]]></td>")
            _html.Append("<td><![CDATA[" + wpNameNode.InnerText + "]]></td>")
            ' name is copied with InnerXml, so any entities or markup in it go into the CDATA
            ' section as they are.
            _html.Append("<td><![CDATA[" + tNode.InnerXml + "]]></td>")
            _html.Append("<td><![CDATA[" + staNode.InnerText + "]]></td>")
            _html.Append("<td><![CDATA[")
            If (actName Is Nothing) Then
                _html.Append("n/a")
            Else
                _html.Append(actName.InnerText)
            End If
            _html.Append("]]></td>")
            ' Workflow rows leave the End Date cell empty; message fills Instructions.
            _html.Append("<td><![CDATA[]]></td>")
            _html.Append("<td><![CDATA[")
            If (actDNode Is Nothing) Then
                _html.Append("")
            Else
                _html.Append(actDNode.InnerText)
            End If
            _html.Append("]]></td>")
            _html.Append("<userdata key=""assignmentType""     value=""workflow"" />")
            _html.Append("<userdata key=""assignmentID""       value=""" + aidNode.InnerText + """ />")
            _html.Append("<userdata key=""lockType""           value=""" + lockValue + """ />")
            ' can_refuse, can_delegate, attached_id and attached_type_name must exist, since their
            ' InnerText is read without a check.
            _html.Append("<userdata key=""can_refuse""         value=""" + assignedActivityNode.SelectSingleNode("can_refuse").InnerText + """ />")
            _html.Append("<userdata key=""can_delegate""       value=""" + assignedActivityNode.SelectSingleNode("can_delegate").InnerText + """ />")
            _html.Append("<userdata key=""attachedId""         value=""" + wpNode.SelectSingleNode("attached_id").InnerText + """ />")
            _html.Append("<userdata key=""attachedType""       value=""" + wpNode.SelectSingleNode("attached_type_name").InnerText + """ />")
            ' The workflow process id comes from the id attribute of the Workflow Process item,
            ' not from a child element.
            _html.Append("<userdata key=""workflowProcessId""  value=""" + wpNode.Attributes.GetNamedItem("id").InnerText + """ />")
            _html.Append("</tr>")
        Next

        Return (_html.ToString)
    End Function


End Class
