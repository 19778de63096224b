' Implements server-side lifecycle operations for workflows: checking a workflow map's structure,
' starting a pending workflow process, closing or cancelling an active one, and checking an
' activity template's start/end flags and reminder timing. Each public Sub reads the first Item of
' an XML request, queries tables through SQL text built here, and reports through responseDom:
' SetErrorMessage with a numeric code and a looked-up message on failure, MakeResponseMessage on
' success. State changes go through PromoteItem, and HasFault is checked after each such call so
' the first fault ends the sequence. Database updates made before that point are left in place.
' Close and cancel share one shape: stamp and promote each active activity; if sub_of is set,
' complete that parent activity through EvaluateActivity; then stamp and promote the process
' itself.
Imports System.Xml
Imports Aras.IOM
Imports Aras.Server.Security

Partial Public Class Workflow
    Inherits CCProxy

    '--------------------------------------------------
    ' ValidateWorkflowMap
    '--------------------------------------------------
    Public Sub ValidateWorkflowMap(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        ' Finds the map by id or by name. For each matching row it checks start and end
        ' activities, a path out of the start, entry/exit connection, named paths, and paths kept
        ' inside the map. The first failed check writes its error and returns; responseDom gets
        ' "Ok." only when every row passes every check.
        Dim svrDb As InnovatorDatabase = InnDatabase
        Dim wfmItemNode As XmlElement
        Dim wfmID As String
        Dim wfmName As String
        Dim wfItemName As XmlNodeList
        Dim myQuery As String
        Dim myError As String

        ' Only the first Item element found anywhere in the request is validated; other items are
        ' ignored.
        wfmItemNode = itemDom.SelectSingleNode("//Item")
        If wfmItemNode Is Nothing Then
            Dim err As String = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_itemNotInDom")
            SetErrorMessage(responseDom, 1, err, _
                "Workflow: ValidateWorkflowMap: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        Dim wfmItemType As String = wfmItemNode.GetAttribute("type")
        If wfmItemType = "" Then
            Dim err As String = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_InternalError")
            SetErrorMessage(responseDom, 2, err, _
                "Workflow: ValidateWorkflowMap: GetAttribute of type returned an empty string.")
            Exit Sub
        End If
        ' Code 2 means the type attribute is missing and code 3 means the type is wrong. Code 3 is
        ' used again below for a map that is not found.
        If wfmItemType <> "Workflow Map" Then
            Dim err As String = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_InternalError")
            SetErrorMessage(responseDom, 3, err, _
                "Workflow: ValidateWorkflowMap: the ItemType name should be WorkflowMap.")
            Exit Sub
        End If

        'get the id and name of the workflow map

        wfmID = wfmItemNode.GetAttribute("id")
        ' Takes the first descendant element called name under the same Item that wfmItemNode
        ' points to; a nested item's name could be picked up if it comes first in document order.
        wfItemName = CType(itemDom.SelectSingleNode("//Item"), XmlElement).GetElementsByTagName("name")
        If wfItemName.Count > 0 Then
            wfmName = wfItemName(0).InnerText
        End If


        ' With neither id nor name there is nothing to look up, so the method returns without
        ' writing anything to responseDom.
        If wfmID = "" And (wfmName = "" Or IsNothing(wfmName)) Then
            Exit Sub
        End If

        ' When both values are present the name wins. For id="X1" and name="Map A", Search becomes
        ' 1 and then 2, and the query filters by name.
        Dim Search As Integer = 0
        If wfmID <> "" Then Search = 1
        If wfmName <> "" Then Search = 2

        Select Case Search
            Case 1
                ' Replace doubles every single quote so the value stays inside the SQL literal; a
                ' value of O'B is sent as 'O''B'.
                myQuery = "SELECT * FROM " & InnDatabase.GetTableName("WORKFLOW_MAP") & " WHERE id='" & Replace(wfmID, "'", "''") & "'"
            Case 2
                ' A name can match more than one map row; the While loop below validates each of
                ' them in turn.
                myQuery = "SELECT * FROM " & InnDatabase.GetTableName("WORKFLOW_MAP") & " WHERE name='" & Replace(wfmName, "'", "''") & "'"
        End Select

        Dim rsWfMap As InnovatorDataSet = svrDb.ExecuteSelect(myQuery)

        ' Eof straight after the select means no row matched the id or name.
        If rsWfMap.Eof Then
            myError = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_FailedGetItem")
            SetErrorMessage(responseDom, 3, myError, "Workflow: ValidateWorkflowMap: item not found")
            Exit Sub
        End If

        Dim wfmcount As Short = GetRecordsCount(rsWfMap)
        Dim activityID As String
        Dim rsTemp As InnovatorDataSet
        Dim startActivityID As String

        While Not rsWfMap.Eof
            ' Despite its name, activityID holds the workflow map's own id; the queries below use
            ' it as the source_id of WORKFLOW_MAP_ACTIVITY rows.
            activityID = rsWfMap("id")
            'check if there is one start activity in the workflow
            If Not StartEndActivityPresense(activityID, "is_start", rsTemp, responseDom) Then Exit Sub
            startActivityID = rsTemp("ID")
            'ch if there is one end activity in the workflow
            If Not StartEndActivityPresense(activityID, "is_end", rsTemp, responseDom) Then Exit Sub
            'check if there is at least one path starting from the start activity
            myQuery = "SELECT id " & _
                  " FROM " & InnDatabase.GetTableName("WORKFLOW_MAP_PATH") & _
                  " WHERE source_id ='" & startActivityID & "'"
            ' The start activity must be the source of at least one WORKFLOW_MAP_PATH row,
            ' otherwise error 6 is returned.
            rsTemp = svrDb.ExecuteSelect(myQuery)
            If rsTemp.Eof Then
                Dim err As String
                err = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_NoPathOutOfStart")
                SetErrorMessage(responseDom, 6, err, _
                    "Workflow: ValidateWorkflowMap: Starting path of the activity does not exists")
                Exit Sub
            End If
            'check if activity entry and exit points are connected in workflow
            If Not CheckEntryExitPath(activityID, responseDom) Then Exit Sub
            'check if all paths are named 
            myQuery = " SELECT DISTINCT wmp.name " & _
                      " FROM WORKFLOW_MAP_PATH wmp " & _
                      " WHERE (wmp.source_id IN ( " & _
                      "  SELECT id " & _
                      "   FROM ACTIVITY_TEMPLATE " & _
                      "   WHERE id IN ( " & _
                      "    SELECT related_id " & _
                      "     FROM WORKFLOW_MAP_ACTIVITY " & _
                      "     WHERE source_id='" & activityID & "'))" & _
                      "  AND wmp.related_id IN ( " & _
                      "  SELECT id " & _
                      "   FROM ACTIVITY_TEMPLATE " & _
                      "   WHERE id in ( " & _
                      "    SELECT related_id " & _
                      "     FROM WORKFLOW_MAP_ACTIVITY " & _
                      "     WHERE source_id='" & activityID & "'))" & _
                      "  AND wmp.name IS NULL)"
            rsTemp = svrDb.ExecuteSelect(myQuery)
            If Not rsTemp.Eof Then
                Dim err As String
                err = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_PathNameNull")
                SetErrorMessage(responseDom, 9, err, _
                    "Workflow: ValidateWorkflowMap: Path has a null name")
                Exit Sub
            End If

            'check if all paths connect activities in the same workflow
            myQuery = "  SELECT source_id,related_id " & _
                      "   FROM WORKFLOW_MAP_PATH " & _
                      "  WHERE (source_id IN ( " & _
                      "SELECT related_id                             FROM WORKFLOW_MAP_ACTIVITY                           WHERE source_id='" & activityID & "')" & _
                      "  OR related_id IN ( " & _
                      "SELECT related_id                           FROM WORKFLOW_MAP_ACTIVITY                         WHERE source_id='" & activityID & "'))" & _
                      "AND(source_id NOT IN ( " & _
                      "SELECT related_id                           FROM WORKFLOW_MAP_ACTIVITY                         WHERE source_id='" & activityID & "')" & _
                      "  OR related_id NOT IN ( " & _
                      "SELECT related_id                          FROM WORKFLOW_MAP_ACTIVITY                         WHERE source_id='" & activityID & "'))"
            rsTemp = svrDb.ExecuteSelect(myQuery)
            If Not rsTemp.Eof Then
                Dim err As String
                err = CCO.ErrorLookup.Lookup("ValidateWorkflowMap_InternalErrorCorruptedStruct")
                SetErrorMessage(responseDom, 10, err, _
                    "Workflow: ValidateWorkflowMap: Not all paths connect activities in the same workflow")
                Exit Sub
            End If
            rsWfMap.MoveNext()
        End While
        ' Reached only after every matching map row has passed every check.
        CCO.XML.MakeResponseMessage(responseDom, "Ok.")
    End Sub


    '--------------------------------------------------
    ' startWorkflow
    '--------------------------------------------------
    Public Sub startWorkflow(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)

        'Variables
        Dim wfpItemNode As XmlElement = itemDom.SelectSingleNode("//Item")
        ' Looks up the process by id, or by name if there is no id, and requires state Pending. It
        ' then promotes the process to Active, stamps active_date, and activates every start
        ' activity through ActivateActivity. Error codes 1 to 7 mark the step that failed.
        Dim inpDom As XmlDocument = Nothing
        Dim svrDb As InnovatorDatabase
        Dim srtActivity As InnovatorDataSet

        Dim wfpId As String
        Dim myQuery As String
        Dim myError As String
        Dim tmpDom As XmlDocument

        If IsNothing(wfpItemNode) Then
            Dim err As String = CCO.ErrorLookup.Lookup("startWorkflow_itemNotInDom")
            SetErrorMessage(responseDom, 1, err, _
                "Workflow: startWorkflow: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        myQuery = " SELECT id, state " & _
                  " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " WHERE "

        ' A non-empty id attribute takes precedence; the name is read only from a direct child
        ' element called name.
        If wfpItemNode.GetAttribute("id") <> "" Then
            myQuery += " id='" & Replace(wfpItemNode.GetAttribute("id"), "'", "''") & "'"
        Else
            If IsNothing(wfpItemNode.SelectSingleNode("name")) Then
                Dim err As String = CCO.ErrorLookup.Lookup("startWorkflow_NoNameNoID")
                SetErrorMessage(responseDom, 2, err, _
                    "Workflow: startWorkflow: neither name nor ID was specified")
                Exit Sub
            Else
                myQuery += " name='" & Replace(wfpItemNode.SelectSingleNode("name").InnerText, "'", "''") & "'"
            End If
        End If

        svrDb = InnDatabase
        ' A name lookup can return several processes; only the current first row is used below.
        Dim rsWfp As InnovatorDataSet = svrDb.ExecuteSelect(myQuery)

        If rsWfp.Eof Then
            myError = CCO.ErrorLookup.Lookup("startWorkflow_FailedGetItem")
            SetErrorMessage(responseDom, 3, myError, _
                "Workflow: startWorkflow: " & myError)
            Exit Sub
        End If
        wfpId = rsWfp("id")
        ' Only a process whose state is exactly Pending can be started; any other state gives code
        ' 4 with nothing changed.
        If CStr(rsWfp("STATE")) <> "Pending" Then
            Dim err As String
            err = CCO.ErrorLookup.Lookup("startWorkflow_ProcessNotPending")
            SetErrorMessage(responseDom, 4, err, _
                "Workflow: startWorkflow: the process is not in a pending state")
            Exit Sub
        End If
        rsWfp.Close()
        rsWfp = Nothing
        'switch the workflow process to active
        tmpDom = CCO.XML.CreateXMLDocument
        ' wfpId comes from the database row, so it is placed into the XML without escaping.
        tmpDom.LoadXml("<Item type='Workflow Process' id='" & wfpId & "'>" &
                    "<state>Active</state>" &
                    "</Item>")
        ' PromoteItem writes its result into responseDom. HasFault then inspects that same
        ' document, and SetErrorMessage rewraps the fault details under code 5.
        PromoteItem(tmpDom, responseDom)
        If HasFault(responseDom, False) Then
            SetErrorMessage(responseDom, 5, GetFaultDetails(responseDom),
                "Workflow: startWorkflow: " & GetFaultString(responseDom))
            Exit Sub
        End If

        ' active_date is stamped only after the promotion to Active succeeded.
        myQuery = " UPDATE " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " SET active_date=" & sqlNow() &
            " WHERE id='" & wfpId & "'"

        svrDb.ExecuteSQL(myQuery)

        'get the start activity of the workflow
        myQuery = " SELECT act.id id " &
                  " FROM " & InnDatabase.GetTableName("ACTIVITY") & " act, " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa " &
                  " WHERE act.is_start=1 AND wpa.source_id='" & wfpId & "' AND act.id=wpa.related_id"

        srtActivity = svrDb.ExecuteSelect(myQuery)
        ' By this point the process is already Active with active_date set; returning with code 6
        ' leaves it that way.
        If srtActivity.Eof Then
            'if there is no start activity we end the script as fault
            Dim err As String = CCO.ErrorLookup.Lookup("startWorkflow_NoStart")
            SetErrorMessage(responseDom, 6, err,
                "Workflow: startWorkflow: There is no Start-type activity in the workflow.")
            Exit Sub
        End If

        Dim activateActDom As XmlDocument
        activateActDom = CCO.XML.CreateXMLDocument
        inpDom = CCO.XML.CreateXMLDocument
        'if start activity is found we activate it
        While Not srtActivity.Eof
            ' LoadXml replaces the whole content of inpDom, so one document is reused on each pass
            ' of the loop.
            inpDom.LoadXml("<Item type='Activity' " &
                           "id='" & CStr(srtActivity("id")) & "'" &
                           " action='ActivateActivity' />")

            ' Every start activity found is activated in turn. A fault on one of them stops the
            ' loop, and earlier ones stay activated.
            ActivateActivity(inpDom, responseDom)
            If HasFault(responseDom, False) Then
                SetErrorMessage(responseDom, 7, _
                    GetFaultDetails(responseDom), _
                    "Workflow: startWorkflow" & GetFaultString(responseDom))
                Exit Sub
            End If
            srtActivity.MoveNext()
        End While

        srtActivity.Close()
        srtActivity = Nothing
        svrDb = Nothing
        CCO.XML.MakeResponseMessage(responseDom, "Ok")

    End Sub
    '-------------------------------------------
    ' Purpose: Closing a workflow by executing the Autoroute
    '-------------------------------------------
    Public Sub CloseWorkflow(ByRef inDom As XmlDocument, ByRef responseDom As XmlDocument)

        'Variables
        Dim itemNode As XmlElement = inDom.SelectSingleNode("//Item")
        ' Closes an Active process by its id attribute. Each Active activity gets closed_date and
        ' is promoted to Closed. For a subprocess, the activity in sub_of is then completed, and
        ' finally the process itself is stamped and promoted to Closed.
        Dim itemState As String

        Dim myQuery As String
        Dim myError As String
        Dim svrDb As InnovatorDatabase
        Dim rsWfp As InnovatorDataSet
        Dim wfpId As String
        Dim activityId As String
        Dim paths As String
        Dim subof As String
        Dim tmpDom As XmlDocument

        If IsNothing(itemNode) Then
            Dim err As String = CCO.ErrorLookup.Lookup("CloseWorkflow_itemNotInDom")
            SetErrorMessage(responseDom, 1, err, _
            "Workflow: CloseWorkflow: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If


        'Open Workflow Process items
        svrDb = InnDatabase
        ' Only the id attribute is used here. A missing id gives an empty string, which matches no
        ' row and yields code 2.
        myQuery = " SELECT id, sub_of, state " & _
                  " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & " WHERE id='" & Replace(itemNode.GetAttribute("id"), "'", "''") & "'"

        rsWfp = svrDb.ExecuteSelect(myQuery)

        If rsWfp.Eof Then
            myError = CCO.ErrorLookup.Lookup("CloseWorkflow_NoWFProcess")
            SetErrorMessage(responseDom, 2, myError, _
                "Workflow: CloseWorkflow: " & myError)
            Exit Sub
        End If

        wfpId = rsWfp("id")
        ' An empty subof means a top-level process; a non-empty value is used later both as an
        ' Activity id and as the source_id of its WORKFLOW_PROCESS_PATH rows.
        subof = rsWfp("sub_of", "")
        itemState = rsWfp("state")


        'Exit if the state is different from 'Active'
        rsWfp.Close()
        rsWfp = Nothing
        ' Only an Active process can be closed; any other state gives code 3 before anything is
        ' written.
        If itemState <> "Active" Then
            Dim err As String
            err = CCO.ErrorLookup.Lookup("CloseWorkflow_WFProcessNotActive")
            SetErrorMessage(responseDom, 3, err, _
                "Workflow: CloseWorkflow: " & err)
            Exit Sub
        End If

        'Change the state of the activities in the process to closed
        myQuery = " SELECT act.id, act.name, act.state " &
                  " FROM " & InnDatabase.GetTableName("ACTIVITY") & " act, " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa " &
                  " WHERE act.state='Active' AND act.id=wpa.related_id AND wpa.source_id='" & wfpId & "'"

        rsWfp = svrDb.ExecuteSelect(myQuery)
        tmpDom = CCO.XML.CreateXMLDocument
        While Not rsWfp.Eof
            activityId = rsWfp("id")

            ' closed_date is written before PromoteItem runs, so an activity whose promotion
            ' faults still keeps the new closed_date.
            myQuery = " UPDATE " & InnDatabase.GetTableName("ACTIVITY") &
                      " SET closed_date=" & CCO.DB.sqlNow() &
                      " WHERE id='" & activityId & "'"

            svrDb.ExecuteSQL(myQuery)

            tmpDom.LoadXml("<Item type='Activity' id='" & activityId & "'>" &
                    "<state>Closed</state>" &
                    "</Item>")
            PromoteItem(tmpDom, responseDom)
            If HasFault(responseDom, False) Then
                SetErrorMessage(responseDom, 4, GetFaultDetails(responseDom),
                    "Workflow: CloseWorkflow: " & GetFaultString(responseDom))
                Exit Sub
            End If
            rsWfp.MoveNext()
        End While
        rsWfp.Close()
        rsWfp = Nothing

        'if the process closs an autoroute we complete that activity
        If subof <> "" Then
            'exe autoroute
            'get the path used for the autoroute
            myQuery = " SELECT id, name " & _
                      " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & _
                      " WHERE source_id='" & subof & "'"

            ' Collects every path leaving the parent activity; if it has none, code 5 is returned
            ' while this process stays Active with its activities already closed.
            rsWfp = svrDb.ExecuteSelect(myQuery)
            If rsWfp.Eof Then
                myError = CCO.ErrorLookup.Lookup("CloseWorkflow_InternalError")
                SetErrorMessage(responseDom, 5, myError, _
                    "Workflow: CloseWorkflow: Executing the Auto - no Paths found")
                Exit Sub
            End If

            paths = "<Paths>"
            While Not rsWfp.Eof
                ' SecurityElement.Escape replaces XML special characters in the path name, so a
                ' name of A & B is embedded as A &amp; B; the id comes from the database
                ' unescaped.
                paths = paths & "<Path id='" & CStr(rsWfp("id")) & "'>" & Global.System.Security.SecurityElement.Escape(CStr(rsWfp("name"))) & "</Path>"
                rsWfp.MoveNext()
            End While
            rsWfp.Close()
            rsWfp = Nothing
            paths = paths & "</Paths>"
            ' Builds a completion request for the parent activity. Complete is 1, the comment is
            ' Auto, and the variable, task, delegate and authentication sections are empty. Every
            ' path of the parent activity is passed in the Paths element.
            tmpDom.LoadXml("<Item>" &
                                "<Activity>" & subof & "</Activity>" &
                                "<Variables />" &
                                "<Tasks />" &
                                paths &
                                "<DelegateTo />" &
                                "<Comments><![CDATA[Auto]]></Comments>" &
                                "<Authentication />" &
                                "<Complete>1</Complete>" &
                           "</Item>")

            ' A fault here gives code 6 and returns before the process itself is stamped or
            ' promoted.
            EvaluateActivity(tmpDom, responseDom)
            If HasFault(responseDom, False) Then
                SetErrorMessage(responseDom, 6, GetFaultDetails(responseDom),
                    "Workflow: CloseWorkflow: " & GetFaultString(responseDom))
                Exit Sub
            End If

        End If

        'Change the status of the Workflow process 
        myQuery = " UPDATE " & InnDatabase.GetTableName("WORKFLOW_PROCESS") &
                  " SET closed_date=" & CCO.DB.sqlNow() &
                  " WHERE id='" & wfpId & "'"

        ' The process is stamped and promoted last, after its activities and any parent activity
        ' have been handled.
        svrDb.ExecuteSQL(myQuery)
        tmpDom.LoadXml("<Item type='Workflow Process' id='" & wfpId & "'>" &
                    "<state>Closed</state>" &
                    "</Item>")
        PromoteItem(tmpDom, responseDom)
        If HasFault(responseDom, False) Then
            SetErrorMessage(responseDom, 7, GetFaultDetails(responseDom),
                "Workflow: CloseWorkflow: " & GetFaultString(responseDom))
            Exit Sub
        End If

        CCO.XML.MakeResponseMessage(responseDom, "ok")

    End Sub
    ''' <summary>
    ''' Follows the same steps as CloseWorkflow but promotes to Cancelled. It uses code 11 when the
    ''' parent activity has no paths. When PromoteItem or EvaluateActivity faults, it returns at
    ''' once and leaves responseDom as that callee wrote it, without calling SetErrorMessage.
    ''' </summary>
    Public Sub cancelWorkflow(ByRef itemDom As XmlDocument, ByRef responseDom As XmlDocument)
        Dim svrDb As InnovatorDatabase = InnDatabase
        Dim wfpItemNode As XmlElement = itemDom.SelectSingleNode("//Item")
        Dim wfpId As String
        Dim myQuery As String
        Dim myError As String
        Dim wfState As String
        Dim activityID As String
        Dim rsWFP As InnovatorDataSet
        Dim tmpDom As XmlDocument
        Dim paths As String
        Dim subof As String

        If wfpItemNode Is Nothing Then
            Dim err As String = CCO.ErrorLookup.Lookup("cancelWorkflow_itemNotInDom")
            SetErrorMessage(responseDom, 1, err, _
                "Workflow: cancelWorkflow: SelectSingleNode of Item returned Nothing.")
            Exit Sub
        End If

        'Open Workflow Process items
        myQuery = " SELECT id, sub_of, state " & _
                  " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & _
                  " WHERE id='" & Replace(wfpItemNode.GetAttribute("id"), "'", "''") & "'"
        rsWFP = svrDb.ExecuteSelect(myQuery)

        If rsWFP.Eof Then
            myError = CCO.ErrorLookup.Lookup("cancelWorkflow_NoWFProcess")
            SetErrorMessage(responseDom, 2, myError,
            "Workflow: cancelWorkflow: " & myError)
            Exit Sub
        End If

        ' The same rsWFP variable is reassigned to new queries below, so these three values are
        ' copied out first.
        wfpId = rsWFP("id")
        subof = rsWFP("sub_of", "")
        wfState = rsWFP("state")


        'Exit if the state is different from 'Active'
        If wfState <> "Active" Then
            Dim err As String

            err = CCO.ErrorLookup.Lookup("cancelWorkflow_WFProcessNotActive")

            SetErrorMessage(responseDom, 3, err,
                "Workflow: cancelWorkflow: " & err)
            Exit Sub
        End If
        ' The check above already returns for any other state, so this block runs whenever
        ' execution gets here.
        If wfState = "Active" Then 'change in a "Cancelled" state both the workflow and the activities
            tmpDom = CreateXMLDocument()
            'Change the state of the activities in the process to cancelled
            myQuery = " SELECT act.id, act.name, act.state " & _
                      " FROM " & InnDatabase.GetTableName("ACTIVITY") & " act, " & InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") & " wpa " & _
                      " WHERE act.state='Active' AND act.id=wpa.related_id AND wpa.source_id='" & wfpId & "'"

            rsWFP = svrDb.ExecuteSelect(myQuery)
            While Not rsWFP.Eof
                activityID = rsWFP("id")
                ' Cancellation also records its time in closed_date, so a cancelled activity is
                ' stamped the same way as a closed one.
                myQuery = " UPDATE " & InnDatabase.GetTableName("ACTIVITY") & _
                          " SET closed_date=" & sqlNow() & _
                          " WHERE id='" & activityID & "'"

                svrDb.ExecuteSQL(myQuery)
                tmpDom.LoadXml("<Item type='Activity' id='" & activityID & "'>" &
                      "<state>Cancelled</state>" &
                      "</Item>")

                PromoteItem(tmpDom, responseDom)
                ' A fault stops the loop with the activities handled so far already cancelled.
                If HasFault(responseDom, False) Then Exit Sub
                rsWFP.MoveNext()
            End While
            'if the process is a subprocess complete the activity
            If subof <> "" Then
                'exe autoroute
                'get the path used for the autoroute
                myQuery = " SELECT id, name " & _
                          " FROM " & InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") & _
                          " WHERE source_id='" & subof & "'"

                ' The paths of the parent activity named by sub_of are gathered the same way as in
                ' CloseWorkflow.
                rsWFP = svrDb.ExecuteSelect(myQuery)
                If rsWFP.Eof Then
                    Dim err As String
                    err = CCO.ErrorLookup.Lookup("cancelWorkflow_InternalError")
                    SetErrorMessage(responseDom, 11, err,
                        "Workflow: cancelWorkflow: Executing the Auto - no Paths found")
                    Exit Sub
                End If
                paths = "<Paths>"
                While Not rsWFP.Eof
                    paths = paths & "<Path id='" & CStr(rsWFP("id")) & "'>" & Global.System.Security.SecurityElement.Escape(CStr(rsWFP("name"))) & "</Path>"
                    rsWFP.MoveNext()
                End While
                paths = paths & "</Paths>"
                tmpDom.LoadXml("<Item>" & _
                                    "<Activity>" & subof & "</Activity>" & _
                                    "<Variables />" & _
                                    "<Tasks />" & _
                                    paths & _
                                    "<DelegateTo />" & _
                                    "<Comments><![CDATA[Auto]]></Comments>" & _
                                    "<Authentication />" & _
                                    "<Complete>1</Complete>" & _
                                "</Item>")

                ' Completes the parent activity so the parent workflow can continue past it even
                ' though this subprocess was cancelled.
                EvaluateActivity(tmpDom, responseDom)
                If HasFault(responseDom, False) Then Exit Sub
            End If
            myQuery = " UPDATE " & InnDatabase.GetTableName("WORKFLOW_PROCESS") & _
                      " SET closed_date=" & sqlNow() & _
                      " WHERE id='" & wfpId & "'"
            ' The process gets closed_date and state Cancelled only after all activities and any
            ' parent activity succeeded.
            svrDb.ExecuteSQL(myQuery)
            tmpDom.LoadXml("<Item type='Workflow Process' id='" & wfpId & "'>" & _
                          "<state>Cancelled</state>" & _
                          "</Item>")

            PromoteItem(tmpDom, responseDom)
            If HasFault(responseDom, False) Then Exit Sub
        End If

        CCO.XML.MakeResponseMessage(responseDom, "Ok")

    End Sub

    ''' <summary>
    ''' Checks one activity template by id. It must exist (code 1), must not be both start and end
    ''' (code -2), and its expected_duration must exceed the total reminder time (code 3). Success
    ''' writes "Ok.".
    ''' </summary>
    Public Sub ValidateActivityTemplateByID(ByRef actID As String, ByRef responseDom As XmlDocument)

        Dim myQuery As String
        Dim myError As String
        Dim templateRs As InnovatorDataSet
        Dim SvrDb As InnovatorDatabase


        myQuery = " SELECT is_start, is_end, expected_duration, reminder_count, reminder_interval " & _
                  " FROM " & InnDatabase.GetTableName("ACTIVITY_TEMPLATE") & _
                  " WHERE id='" & Replace(actID, "'", "''") & "'"


        SvrDb = InnDatabase
        templateRs = SvrDb.ExecuteSelect(myQuery)

        If templateRs.Eof Then
            myError = CCO.ErrorLookup.Lookup("ValidateActivityTemplateByID_FailGetActivityTemplate")
            SetErrorMessage(responseDom, 1, myError,
                "Workflow: ValidateActivityTemplateByID: " & myError)
            Exit Sub
        End If

        ' Both flags are compared as the text "1"; any other value for either flag passes this
        ' check.
        If CStr(templateRs("IS_START")) = "1" And CStr(templateRs("IS_END")) = "1" Then
            Dim err As String
            err = CCO.ErrorLookup.Lookup("ValidateActivityTemplateByID_ActivityStartAndEnd")
            SetErrorMessage(responseDom, -2, err, _
                "Workflow: ValidateActivityTemplateByID: " & err)
            Exit Sub
        End If

        ' The total reminder time is reminder_count times reminder_interval, and expected_duration
        ' must be strictly greater. With 3 reminders every 2 units the total is 6, so a duration
        ' of 6 fails and a duration of 7 passes.
        If CInt(templateRs("expected_duration")) <= CInt(templateRs("reminder_count")) * CInt(templateRs("reminder_interval")) Then
            Dim err As String
            Dim totalReminderTime As Integer
            totalReminderTime = CInt(templateRs("reminder_count")) * CInt(templateRs("reminder_interval"))
            ' The computed total is passed to the message lookup so the error text can show the
            ' total reminder time.
            err = CCO.ErrorLookup.Lookup("ValidateActivityTemplateByID_DurationTooShort", totalReminderTime.ToString)

            SetErrorMessage(responseDom, 3, err, _
                "Workflow: ValidateActivityTemplateByID: " & err)
            Exit Sub
        End If

        CCO.XML.MakeResponseMessage(responseDom, "Ok.")

    End Sub


End Class
