' Provides three workflow server operations that each read a request document and write their
' answer into a response document. StartNamedWorkflow reads id, type, typeId and WorkflowMapId
' from the request Item and passes a rebuilt initWF request to InstantiateWorkflow. It then reads
' the new process id, reloads the item with GetItem, and adds a Workflow relationship from the
' item to that process through ApplyItem. LoadProcessInstance turns a process's activity and path
' rows into a Process graph document made of Node and Transition elements. BuildProcessReport
' queries the process header, its creator's alias and each activity assignment, and builds an HTML
' history table. itemDom and responseDom are reloaded between steps, so any value needed later is
' copied out before the next LoadXml or call overwrites them.
#Region " Imports "

Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Collections
Imports Aras.IOM
Imports System.Text
Imports SCore = Aras.Server.Core

#End Region

Partial Public Class Workflow
	Inherits Aras.Server.Core.CCProxy

    ''' <summary> 
    ''' Start the Workflow based on the workflow map.
    '''
    ''' When called, this function uses the WorkflwoMapID to start a workflow.
    ''' </summary>
    Public Sub StartNamedWorkflow(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Const PROC_NAME As String = "Workflow: StartNamedWorkflow: "
        Dim strError As String
        Dim strEventError As String
        Dim strSql As String
        Dim strItemID As String
        Dim strProcID As String
        Dim strWorkflowMapId As String
        Dim elemItem As XmlElement
        Dim attrItemID As XmlAttribute
        Dim attrItemType As XmlAttribute
        Dim attrItemTypeID As XmlAttribute
        Dim attrWorkflowMapId As XmlAttribute

        '/* setup handy innovator database object var
        Dim sqlDatabase As InnovatorDatabase = Me.InnDatabase

        '//get nodes from the dom
        elemItem = CType(itemDom.SelectSingleNode("//Item"), XmlElement)
        ' TypeOf on Nothing yields False, so this branch runs when the request holds no Item
        ' element; the method stops before anything is instantiated.
        If TypeOf elemItem Is XmlNode = False Then
            strError = CCO.ErrorLookup.Lookup("StartNamedWorkflow_itemNotInDom")
            Call SetErrorMessage(responseDom, -1, strError, PROC_NAME & " Item expected")
            Exit Sub
        End If

        ' The id, type, typeId and WorkflowMapId attributes are all required; each missing one
        ' writes a fault with code -1 and returns before itemDom is rewritten.
        attrItemID = CType(elemItem.Attributes.GetNamedItem("id"), XmlAttribute)
        If attrItemID Is Nothing Then
            strError = CCO.ErrorLookup.Lookup("StartNamedWorkflow_InternalError")
            Call SetErrorMessage(responseDom, -1, strError, PROC_NAME & " Item Id expected")
            Exit Sub
        Else
            ' The id is copied to a string because itemDom is replaced by LoadXml below and is
            ' needed for GetItem and the relationship add.
            strItemID = attrItemID.InnerText
        End If

        ' Only the attribute node is kept for the type; its InnerText is read again after itemDom
        ' has been reloaded, for both the initWF request and the GetItem request.
        attrItemType = CType(elemItem.Attributes.GetNamedItem("type"), XmlAttribute)
        If attrItemType Is Nothing Then
            strError = CCO.ErrorLookup.Lookup("StartNamedWorkflow_InternalError")
            Call SetErrorMessage(responseDom, -1, strError, PROC_NAME & " Item Type expected")
            Exit Sub
        End If

        ' The typeId value becomes the source_type of the Workflow relationship added at the end.
        attrItemTypeID = CType(elemItem.Attributes.GetNamedItem("typeId"), XmlAttribute)
        If attrItemTypeID Is Nothing Then
            strError = CCO.ErrorLookup.Lookup("StartNamedWorkflow_InternalError")
            Call SetErrorMessage(responseDom, -1, strError, PROC_NAME & " ItemType ID expected")
            Exit Sub
        End If

        ' The map id is escaped into the WorkflowMap element of the initWF request that
        ' InstantiateWorkflow receives.
        attrWorkflowMapId = CType(elemItem.Attributes.GetNamedItem("WorkflowMapId"), XmlAttribute)
        If attrWorkflowMapId Is Nothing Then
            strError = CCO.ErrorLookup.Lookup("StartNamedWorkflow_InternalError")
            Call SetErrorMessage(responseDom, -1, strError, PROC_NAME & " WorkflowMapId expected")
            Exit Sub
        Else
            ' From here on, itemDom no longer holds the caller's request; it is reused as the
            ' argument document for each following call.
            strWorkflowMapId = attrWorkflowMapId.InnerText
        End If

        '//create the args dom
        itemDom.LoadXml("<initWF><WorkflowMap>" & CCO.XML.Escape4XML(strWorkflowMapId) & "</WorkflowMap>" & "<Item type='" & CCO.XML.EscapeXMLAttribute(attrItemType.InnerText) & "' id='" & CCO.XML.EscapeXMLAttribute(strItemID) & "' /></initWF>")

        '//Initiate the workflow
        InstantiateWorkflow(itemDom, responseDom)

        ' A fault from InstantiateWorkflow is rewritten with code 1, using its details as the
        ' message and prefixing the original fault string with the procedure name.
        If Me.HasFault(responseDom, False) Then
            Call Me.SetErrorMessage(responseDom, 1, Me.GetFaultDetails(responseDom), "Workflow: StartNamedWorkflow: " & Me.GetFaultString(responseDom))
            Exit Sub
        End If

        ' The response is cloned because the GetItem call below overwrites responseDom, and the
        ' clone is the only remaining copy of the instantiated process.
        Dim elemWFProcess As XmlElement = DirectCast(responseDom.DocumentElement.CloneNode(True), XmlElement)

        elemItem = CType(elemWFProcess.SelectSingleNode("//Item"), XmlElement)
        ' The first Item in the instantiation response supplies the process id, which becomes the
        ' related_id of the Workflow relationship; GetAttribute returns an empty string if the id
        ' is absent.
        strProcID = elemItem.GetAttribute("id")
        '//create the args dom for GetItem
        itemDom.LoadXml("<Item type='" & CCO.XML.EscapeXMLAttribute(attrItemType.InnerText) & "' id='" & CCO.XML.EscapeXMLAttribute(strItemID) & "' levels='0' />")

        ' Load the item so that the relationship can be built
        GetItem(itemDom, responseDom)

        ' A GetItem fault is left in responseDom unchanged as the method's result, without the
        ' code-1 rewrite used after instantiation.
        If Me.HasFault(responseDom, False) Then Exit Sub
        elemItem = CType(responseDom.DocumentElement.CloneNode(True), XmlElement)

        If TypeOf elemItem Is XmlNode = False Then
            ' This path uses the same lookup key as a request with no Item, but with code 1 and an
            ' "Item not found" detail.
            strEventError = CCO.ErrorLookup.Lookup("StartNamedWorkflow_itemNotInDom")
            '// MSG: Requested item not found
            Call Me.SetErrorMessage(responseDom, 1, strEventError, "Workflow: StartNamedWorkflow: Item not found")
            Exit Sub
        End If

        ' attrItemTypeID still refers to the attribute of the original request element, which the
        ' LoadXml calls on itemDom have detached; its text is read from that node, not from the
        ' current itemDom.
        strSql = "<Item type='Workflow' action='add'><source_id>" & CCO.XML.Escape4XML(strItemID) &
                  "</source_id><related_id>" & CCO.XML.Escape4XML(strProcID) & "</related_id><source_type>" & CCO.XML.Escape4XML(attrItemTypeID.InnerText) & "</source_type></Item>"

        ' The relationship add is the final step, so whatever ApplyItem writes to responseDom,
        ' including a fault, is what the caller receives.
        itemDom.LoadXml(strSql)
        ApplyItem(itemDom, responseDom)

    End Sub

    ''' <summary> 
    ''' Loads the workflow 
    ''' (This should be done using SOAP methods)
    ''' </summary>
    Friend Sub LoadProcessInstance(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Const PROC_NAME As String = "Workflow: LoadProcessInstance:"
        Dim elemItem As XmlElement
        Dim strProcID As String = ""
        Dim sqlDatabase As InnovatorDatabase
        Dim rs As InnovatorDataSet
        Dim strSelect As String
        Dim strName As String
        Dim strState As String
        Dim sbResult As StringBuilder
        Dim segs As String
        Dim segments() As String
        Dim pair() As String
        Dim i As Integer
        Dim strError As String

        '//get the item from the dom
        elemItem = CCO.XML.GetRequestItem(inDom)

        ' A request without an Item ends with code 1 and leaves outDom holding only the error.
        If elemItem Is Nothing Then
            strError = CCO.ErrorLookup.Lookup("LoadProcessInstance_itemNotInDom")
            '// Msg: Workflow: LoadProcessInstance: SelectSingleNode of Item returned Nothing.
            Call SetErrorMessage(outDom, 1, strError, PROC_NAME & " SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        '//get item's ID value
        strProcID = elemItem.GetAttribute("pid")

        ' GetAttribute returns an empty string when pid is absent, so a missing or empty pid gives
        ' code 2 and no query runs.
        If strProcID.Length = 0 Then
            strError = CCO.ErrorLookup.Lookup("LoadProcessInstance_InternalError")
            Call SetErrorMessage(outDom, 2, strError, PROC_NAME & " Process Id expected")
            Exit Sub
        End If

        '/* setup handy innovator database object var
        sqlDatabase = Me.InnDatabase

        ' The root Process element carries fixed display settings and a Menu element; Node and
        ' Transition elements are appended inside it, and the closing tag is added before outDom
        ' is loaded.
        sbResult = New StringBuilder("<Process nodeSize='25' nodeBgColor='#ffffff' nodeNameColor='#0000ff' nodeLabel1Color='#808080' nodeLabel2Color='#808080' nodeNameFont='Arial-9' nodeLabel1Font='Arial-9' nodeLabel2Font='Arial-8' transitionLineColor='#000000' transitionNameColor='#000000' transitionNameFont='Arial-8'><Menu default='no'/>")

        '// Loading the activities
        strSelect = " SELECT rel.source_id, rel.related_id, act.id aid, act.state state, " & InnDatabase.sqlNull() & "(act.x,20) x, " &
        InnDatabase.sqlNull() & "(act.y,10) y, " &
        "   act.icon icon, act.message msg, act.priority pri, " &
        "   act.active_date a_date, act.closed_date c_date, act.name name " & _
        " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " rel," & InnDatabase.GetTableName("ACTIVITY") & " act " & _
        " WHERE rel.source_id = '" & strProcID.Replace("'", "''") & "'" & _
        " AND rel.related_id=act.id AND act.cloned_as IS NULL ORDER BY act.active_date"
        ' The query joins the process's activity links to their activities, skips rows with
        ' cloned_as set, and orders by active_date so Nodes follow activation order; missing x and
        ' y fall back to 20 and 10. Single quotes in the pid are doubled to keep the SQL literal
        ' intact.
        rs = sqlDatabase.ExecuteSelect(strSelect)

        ' With no activities, an empty Process element is returned and the transition query is
        ' never run.
        If rs.Eof Then
            rs.Close()
            sbResult = sbResult.Append(" </Process>")
            outDom.LoadXml(sbResult.ToString)
            Exit Sub
        End If

        Do While Not rs.Eof
            strName = CStr(rs("aid"))
            ' The state drives which bgColor and name attributes the Node gets, and it is also
            ' copied into the state userdata.
            strState = CStr(rs("state"))

            sbResult.Append("<Node id='")
            sbResult.Append(CStr(rs("aid")))
            sbResult.Append("' name='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("name"))))
            sbResult.Append("' x='")
            sbResult.Append(CStr(rs("x")))
            sbResult.Append("' y='")
            sbResult.Append(CStr(rs("y")))
            sbResult.Append("' imgSrc='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("icon", ""))))
            sbResult.Append("' bgColor='")
            ' The bgColor opening quote is already written, so each branch closes that value and
            ' adds its own attributes. Only "Closed" adds the mask0 checkbox icon, and any state
            ' other than "Active" or "Closed", such as "Pending", takes the last branch.
            If strState = "Active" Then
                sbResult.Append("#eeee00' nameColor='#0000fF' label2Color='#0000ff'")
            ElseIf strState = "Closed" Then
                sbResult.Append("#ffffff' nameColor='#888888' mask0='../bin/icons/checkbox.gif'")
            Else
                sbResult.Append("#ffffff' nameColor='#000000'")
            End If

            ' The userdata entries carry the activity id, message, priority, state and dates; the
            ' priority is read with "2" as the fallback argument, while message and dates use an
            ' empty one.
            sbResult.Append("><userdata key='id' value='")
            sbResult.Append(CStr(rs("aid")))
            sbResult.Append("'/><userdata key='message' value='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("msg", ""))))
            sbResult.Append("'/><userdata key='priority' value='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("pri", "2"))))
            sbResult.Append("'/><userdata key='state' value='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(strState))
            sbResult.Append("'/><userdata key='adate' value='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("a_date", ""))))
            sbResult.Append("'/><userdata key='cdate' value='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("c_date", ""))))
            sbResult.Append("'/></Node>")

            rs.MoveNext()
        Loop

        rs.Close()

        ' Now we need to put the transitions in.
        strSelect = " SELECT path.source_id from_activity, path.related_id to_activity, path.id," & sqlDatabase.sqlNull() & "(x, 0) x, " & sqlDatabase.sqlNull() &
        "(y, 0) y, " & _
        "       segments, authentication, name " & _
        " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & " path, " & _
        " " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa " & _
        " WHERE wpa.source_id = '" & strProcID.Replace("'", "''") & "'" & _
        " AND wpa.related_id=path.source_id"
        ' Transitions are the paths whose source activity belongs to this process; the label
        ' position falls back to 0,0 when x or y is null.
        rs = sqlDatabase.ExecuteSelect(strSelect)

        Do While Not rs.Eof
            sbResult.Append("<Transition ")
            sbResult.Append("sourceNode='")
            sbResult.Append(CStr(rs("from_activity", "")))
            sbResult.Append("' destinationNode='")
            sbResult.Append(CStr(rs("to_activity", "")))
            sbResult.Append("' name='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("name", ""))))
            sbResult.Append("' nameX='")
            sbResult.Append(CStr(rs("x")))
            sbResult.Append("' nameY='")
            sbResult.Append(CStr(rs("y")))
            sbResult.Append("'>")
            ' Segments are stored as pipe-separated "x,y" points, and empty pieces such as a
            ' trailing pipe or an empty column are skipped. For example, "100,50|120,80|" yields
            ' two Segment elements. Every non-empty piece must contain a comma, since pair(1) is
            ' read.
            segs = CStr(rs("segments", ""))
            segments = segs.Split("|"c)
            For i = 0 To segments.Length - 1
                If segments(i).Length > 0 Then
                    pair = segments(i).Split(","c)
                    sbResult.Append("<Segment x='")
                    sbResult.Append(pair(0))
                    sbResult.Append("' y='")
                    sbResult.Append(pair(1))
                    sbResult.Append("'/>")
                End If
            Next
            ' The exitid userdata holds the path id, and authentication falls back to "none".
            sbResult.Append("<userdata key='exitid' value='")
            sbResult.Append(CStr(rs("id")))
            sbResult.Append("'/><userdata key='authentication' value='")
            sbResult.Append(CCO.XML.EscapeXMLAttribute(CStr(rs("authentication", "none"))))
            sbResult.Append("'/></Transition>")
            rs.MoveNext()
        Loop

        rs.Close()

        sbResult = sbResult.Append("</Process>")
        ' outDom is replaced with the whole graph, so any earlier content of outDom is discarded.
        outDom.LoadXml(sbResult.ToString)

    End Sub

    ''' <summary>
    ''' Reads one column for the report, returning a single space when the value is null and turning
    ''' each single quote into a space. For example, "it's done" becomes "it s done". It is used for
    ''' the assignment path and comments columns.
    ''' </summary>
    Private Function GetValueFromRS4BuildProcessReport(ByRef rs As InnovatorDataSet, ByVal ColumnName As String) As String
        Dim strAns As String

        strAns = CStr(rs(ColumnName, " "))
        strAns = strAns.Replace("'", " ")

        Return strAns

    End Function

    ''' <summary> 
    ''' returns an HTML report of the Workflow History from InnovatorProcess
    ''' perhaps, there will be a DHTML version in the future, now RS just likes
    ''' to take control of the browser.
    ''' </summary>
    Public Sub BuildProcessReport(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Const PROC_NAME As String = "Workflow: BuildProcessReport:"
        Dim strError As String
        Dim sql As String
        Dim rs As InnovatorDataSet
        Dim saADate As String
        Dim saCDate As String

        Dim strAuthor As String
        Dim strAuthorName As String
        Dim strDescription As String
        Dim strName As String
        Dim strState As String
        Dim sqlDatabase As InnovatorDatabase
        Dim rsIdent As InnovatorDataSet
        Dim sbResult As StringBuilder
        Dim strAActName As String
        Dim strAActState As String
        Dim saRelatedID As String
        Dim saClosedBy As String
        Dim saClosedOn As String
        Dim strComments As String
        Dim strPath As String

        Dim elemItem As XmlElement
        Dim attrItemID As XmlNode = Nothing

        '//get nodes from the dom
        elemItem = CType(itemDom.SelectSingleNode("//Item"), XmlElement)
        ' Errors here go through CCO.XML.SetErrorMessage with codes 1 to 4, each marking where the
        ' report stopped; code 5 later uses the class's own SetErrorMessage.
        If TypeOf elemItem Is XmlNode = False Then
            strError = CCO.ErrorLookup.Lookup("BuildProcessReport_itemNotInDom")
            '// MSG: Workflow: BuildProcessReport: SelectSingleNode of Item returned Nothing.
            CCO.XML.SetErrorMessage(responseDom, 1, strError, PROC_NAME & " SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        ' The Item's id is taken as the workflow process id; code 2 is returned if the attribute
        ' is absent.
        attrItemID = elemItem.SelectSingleNode("@id")
        If attrItemID Is Nothing Then
            strError = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError")
            '// MSG: Workflow: BuildProcessReport: SelectSingleNode of @id returned Nothing.
            CCO.XML.SetErrorMessage(responseDom, 2, strError, PROC_NAME & " SelectSingleNode of @id returned Nothing.")
            Exit Sub
        End If

        sqlDatabase = InnDatabase

        sql = " SELECT active_date, closed_date, state, name, description, created_by_id " & _
        " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & _
        " WHERE id='" & attrItemID.InnerText.Replace("'", "''") & "'"
        ' No process row gives code 3; the record set is closed before returning.
        rs = sqlDatabase.ExecuteSelect(sql)
        If rs.Eof Then
            strError = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError")
            '// MSG: BuildProcessReport: No Item found.
            CCO.XML.SetErrorMessage(responseDom, 3, strError, PROC_NAME & " Process not found")
            rs.Close()
            Exit Sub
        End If
        strAuthor = CStr(rs("created_by_id"))
        strDescription = CStr(rs("description", ""))
        strName = CStr(rs("name", ""))
        strState = CStr(rs("state", ""))

        ' Both dates default to a single space so the report cells are never empty. A present
        ' value keeps only the text before its first space, which is the date part of a "date
        ' time" string.
        saADate = " "
        saCDate = " "
        If Not rs.IsNull("active_date") Then
            Dim splt() As String
            splt = Split(CStr(rs("active_date")), " ")
            saADate = splt(0)
        End If

        If Not rs.IsNull("closed_date") Then
            Dim splt() As String
            splt = Split(CStr(rs("closed_date")), " ")
            saCDate = splt(0)
        End If

        rs.Close()

        ' Get authors alias name if necessary
        sql = " SELECT name " & _
        " FROM " & CCO.DB.tblAlias & " a, " & CCO.DB.tblIdentity & " i" & _
        " WHERE a.source_id='" & strAuthor & "'" & _
        "    AND a.related_id=i.id"
        ' The creator's name is the name of the identity linked through the alias rows of
        ' created_by_id. If there is no alias row, the report stops with code 4.
        rs = sqlDatabase.ExecuteSelect(sql)
        If rs.Eof Then
            strError = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError")
            '// MSG: BuildProcessReport: No Alias for the Creator
            CCO.XML.SetErrorMessage(responseDom, 4, strError, PROC_NAME & " No Alias for the Creator")
            rs.Close()
            Exit Sub
        End If
        strAuthorName = CStr(rs("name"))
        rs.Close()

        ' The HTML is built as a string and loaded with LoadXml, so it must be well-formed XML;
        ' values pass through Escape4XML and the line breaks are written as self-closing br tags.
        sbResult = New StringBuilder()
        sbResult.Append("<html><body><font style='font-family: Arial, Helvetica, sans-serif; font-size:12pt; font-style: normal; font-weight:bold'>Workflow History Report</font>")

        sbResult.Append("<table cellspacing='4' cellpadding='4'><font style='font-family: Arial, Helvetica, sans-serif; font-size:6pt; font-style: normal; font-weight:nromal'>")

        '/* print out header table
        sbResult.Append("<tr>")
        sbResult.Append("<td>")
        sbResult.Append(CCO.XML.Escape4XML(strName))
        sbResult.Append("</td>")
        sbResult.Append("<td>")
        sbResult.Append(CCO.XML.Escape4XML(strDescription))
        sbResult.Append("</td>")
        sbResult.Append("<td>Current Status is: ")
        sbResult.Append(CCO.XML.Escape4XML(strState))
        sbResult.Append("</td>")
        sbResult.Append("</tr><tr>")
        sbResult.Append("<td>Started By: ")
        sbResult.Append(CCO.XML.Escape4XML(strAuthorName))
        sbResult.Append("</td>")
        sbResult.Append("<td>On: ")
        sbResult.Append(CCO.XML.Escape4XML(saADate))
        sbResult.Append("</td>")
        sbResult.Append("<td>Completed on:</td><td>")
        sbResult.Append(CCO.XML.Escape4XML(saCDate))
        sbResult.Append("</td>")
        sbResult.Append("</tr>")

        ' The inner table has seven header columns, matching the seven cells written per
        ' assignment row below.
        Dim strActTbl As String = InnDatabase.GetTableName("ACTIVITY")
        Dim strWFProcActTbl As String = InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY")
        sbResult.Append("<tr><td colspan='4'><br/><br/><table width='100%'>")
        sbResult.Append("<th width='125' align='left'>  Activity </th>")
        sbResult.Append("<th width='75'  align='center'>State    </th>")
        sbResult.Append("<th width='100' align='center'>Assigned To</th>")
        sbResult.Append("<th width='100' align='center'>Completed By</th>")
        sbResult.Append("<th width='100' align='center'>How Voted</th>")
        sbResult.Append("<th width='150' align='center'>When     </th>")
        sbResult.Append("<th align='left'>Comments</th>")
        sql = " SELECT act.id, act.state, act.name " & _
        " FROM " & strActTbl & " act, " & strWFProcActTbl & " link " & _
        " WHERE link.source_id = '" & attrItemID.InnerText.Replace("'", "''") & "'" & _
        " AND act.id = link.related_id " & _
        "   AND act.state!='Pending' " & _
        " ORDER BY act.state DESC, act.active_date ASC"
        ' Activities still in the Pending state are left out, and the rest are ordered by state
        ' descending, then by active_date. If no activity qualifies, the method stops with code 5
        ' and no HTML is returned.
        rs = sqlDatabase.ExecuteSelect(sql)
        If rs.Eof Then
            strError = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError")
            '// MSG: Workflow: BuildProcessReport: No Activities found
            SetErrorMessage(responseDom, 5, strError, PROC_NAME & " No Activities found")
            rs.Close()
            Exit Sub
        End If

        ' Each activity produces one row per assignment, so an activity with no assignments adds
        ' nothing to the table.
        Do While Not rs.Eof
            Dim rs1 As InnovatorDataSet
            strAActName = CStr(rs("name"))
            strAActState = CStr(rs("state"))

            sql = " SELECT closed_by, closed_on, comments, path, related_id " & _
            " FROM " & InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT") & _
            " WHERE source_id ='" & CStr(rs("id")) & "'"
            rs1 = sqlDatabase.ExecuteSelect(sql)

            Do While Not rs1.Eof
                ' The per-row values are reset to a single space so that a null column on one
                ' assignment does not reuse the previous row's value.
                saRelatedID = " "
                saClosedBy = " "
                saClosedOn = " "
                strPath = GetValueFromRS4BuildProcessReport(rs1, "path")
                strComments = GetValueFromRS4BuildProcessReport(rs1, "comments")

                ' The assignee is shown by identity name; when no identity row matches, the raw
                ' related_id is shown instead.
                If Not rs1.IsNull("related_id") Then
                    sql = " SELECT name " & _
                    " FROM " & CCO.DB.tblIdentity & _
                    " WHERE id='" & CStr(rs1("related_id")) & "'"
                    rsIdent = sqlDatabase.ExecuteSelect(sql)
                    If rsIdent.Eof Then
                        saRelatedID = CStr(rs1("related_id"))
                    Else
                        saRelatedID = CStr(rsIdent("name"))
                    End If
                    rsIdent.Close()
                End If

                ' closed_by is resolved through alias to identity name, falling back to the raw
                ' closed_by value when no alias row exists.
                If Not rs1.IsNull("closed_by") Then
                    sql = " SELECT name " & _
                    " FROM " & CCO.DB.tblAlias & " ali, " & CCO.DB.tblIdentity & " ident" & _
                    " WHERE ali.source_id='" & CStr(rs1("closed_by")) & "'" & _
                    "    AND ali.related_id=ident.id"
                    rsIdent = sqlDatabase.ExecuteSelect(sql)
                    If rsIdent.Eof Then
                        saClosedBy = CStr(rs1("closed_by"))
                    Else
                        saClosedBy = CStr(rsIdent("name"))
                    End If
                    rsIdent.Close()
                End If

                ' Like the process dates, closed_on keeps only the text before its first space.
                If Not rs1.IsNull("closed_on") Then
                    Dim splt() As String
                    splt = Split(CStr(rs1("closed_on")), " ")
                    saClosedOn = splt(0)
                End If

                '/* all set to output the row
                sbResult.Append("<tr><font size='1'>")

                ' Cell order follows the headers: activity, state, assignee, closer, path shown as
                ' the vote, closed date and comments.
                sbResult.Append("<td align='left'>")
                sbResult.Append(CCO.XML.Escape4XML(strAActName))
                sbResult.Append("</td>")
                sbResult.Append("<td align='center'>")
                sbResult.Append(CCO.XML.Escape4XML(strAActState))
                sbResult.Append("</td>")
                sbResult.Append("<td align='left'>")
                sbResult.Append(CCO.XML.Escape4XML(saRelatedID))
                sbResult.Append("</td>")
                sbResult.Append("<td align='left'>")
                sbResult.Append(CCO.XML.Escape4XML(saClosedBy))
                sbResult.Append("</td>")
                sbResult.Append("<td align='center'>")
                sbResult.Append(CCO.XML.Escape4XML(strPath))
                sbResult.Append("</td>")
                sbResult.Append("<td align='center'>")
                sbResult.Append(CCO.XML.Escape4XML(saClosedOn))
                sbResult.Append("</td>")
                sbResult.Append("<td align='left'>")
                sbResult.Append(CCO.XML.Escape4XML(strComments))
                sbResult.Append("</td>")

                sbResult.Append("</font></tr>")

                rs1.MoveNext()
            Loop

            rs1.Close()

            rs.MoveNext()
        Loop

        rs.Close()

        sbResult.Append("</table></td></tr>")
        sbResult.Append("</font></table></body></html>")

        ' responseDom is replaced with the HTML document; if the built string were not well-formed
        ' XML, LoadXml would throw instead of returning a report.
        responseDom.LoadXml(sbResult.ToString())
    End Sub

End Class
