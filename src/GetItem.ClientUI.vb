Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Text

Partial Public Class GetItem
    Inherits Aras.Server.Core.CCProxy

    '***************************************************
    'This method is meant to be a replacement for the GetItemType
    'It returns the ready-for-client XML but it caches the data
    'because it is the same for all clients
    'This method returns a cached GetItemType result
    'for delivery to the client (with ID replacements)
    '***************************************************
    Private Function GetItemTypeForClient_Implementation(ByVal id As String) As Object

        Dim sConfigID As XmlElement 'config_id of the current relationship
        Dim sItem As XmlElement
        Dim sElem As XmlElement
        Dim sResElem As XmlElement
        Dim sType As String
        Dim aml As XmlDocument
        Dim amlResult As XmlDocument
        Dim amlRelatedResult As XmlDocument = Nothing
        'The itemtype is queried with 3 levels of depth
        aml = CCO.XML.CreateXMLDocument("<Item type='ItemType' action='get' select='name, label, is_versionable,use_src_access,manual_versioning,is_dependent,is_relationship,allow_private_permission,large_icon,auto_search,default_page_size,implementation_type,structure_view,maxrecords,class_structure,show_parameters_tab,open_icon'><id>" & id & "</id><Relationships><Item type='Property' action='get' select='name,label,data_type,data_source,class_path,category_by,column_alignment,column_width,default_search,default_value,foreign_property,help_text,help_tooltip,is_hidden,is_hidden2,is_indexed,is_keyed,is_multi_valued,is_required,item_behavior,keyed_name_order,max_range,min_range,order_by,pattern,prec,range_inclusive,readonly,scale,sort_order,stored_length' isCriteria='0'><Relationships><Item type='Grid Event' action='get' select='grid_event,related_id(name,method_type,method_code),source_id(name,source_id)' isCriteria='0'/></Relationships></Item><Item type='View' action='get' select='role,form_classification,type,sort_order,display_priority,related_id(name)' isCriteria='0'/><Item type='TOC View' action='get' select='start_page,parameters,related_id(name)' isCriteria='0'/><Item type='Item Action' action='get' select='sort_order,related_id' isCriteria='0'><related_id><Item type='Action' action='get' select='name,label,location,body,target,type,method,on_complete' isCriteria='0'><method><Item type='Method' action='get' select='name,method_type,method_code,comments,runas_user,runas_pwd' isCriteria='0'/></method></Item></related_id></Item><Item type='Item Report' action='get' select='sort_order,related_id' isCriteria='0'><related_id><Item type='Report' action='get' select='name,description,location,report_query,target,type,xsl_stylesheet,method' isCriteria='0'><method><Item type='Method' action='get' select='name,method_type,method_code,comments,runas_user,runas_pwd' isCriteria='0'/></method></Item></related_id></Item><Item type='Client Event' action='get' select='client_event,related_id(name)' isCriteria='0'/><Item type='Morphae' action='get' select='related_id(name,label)' isCriteria='0'/><Item type='RelationshipType' action='get' select='name,label,auto_search,copy_permissions,core,default_page_size,description,grid_view,hide_in_all,inc_rel_key_name,inc_related_key_name,is_list_type,max_occurs,min_occurs,new_show_related,related_notnull,related_option,create_related,use_src_access,source_id,relationship_id,related_id' related_expand='0' isCriteria='0'><Relationships><Item type='Relationship View' action='get' select='grid,start_page,parameters,related_id' related_expand='0' isCriteria='0'/><Item type='Relationship Grid Event' action='get' select='grid_event,related_id(name,method_type,method_code)' isCriteria='0'/></Relationships></Item></Relationships></Item>")

        amlResult = CCO.XML.CreateXMLDocument

        CCO.GetItem.GetItemEx(aml.DocumentElement, True, 0, 3, True, True, False, amlResult)

        If CCO.XML.HasFault(amlResult, False) Then Return Nothing
        sResElem = CCO.XML.GetResponseItem(amlResult)

        'Check each 'related_id' element for form content
        For Each sConfigID In sResElem.SelectNodes("Relationships/Item[@type='Item Action' or @type='Item Report']/related_id")

            If IsNothing(sConfigID.SelectSingleNode("Item")) And sConfigID.InnerText <> "" Then
                'sConfigID contains the config_id; need to add the related Item for this ID
                sType = sConfigID.GetAttribute("type")

                'find the appropriate location in the aml document
                sItem = aml.SelectSingleNode("Item/Relationships/Item/related_id/Item[@type='" & sType & "']")

                If Not IsNothing(sItem) Then

                    'the cached XML doesn't have any ID, setting the config_ID
                    sItem.SetAttribute("id", sConfigID.InnerText)

                    If IsNothing(amlRelatedResult) Then
                        amlRelatedResult = CCO.XML.CreateXMLDocument
                    End If
                    CCO.GetItem.GetItemEx(sItem, True, 0, 1, True, True, False, amlRelatedResult)

                    If CCO.XML.HasFault(amlRelatedResult, False) Then Continue For
                    sElem = CCO.XML.GetResponseItem(amlRelatedResult)

                    If Not IsNothing(sElem) Then
                        sConfigID.InnerXml = sElem.OuterXml
                    End If
                End If
            End If
        Next

        Return sResElem

    End Function

    '***************************************************
    'This method is a hybrid between getItemTypeForClient
    'and getFormWithVariables          8 May 2000
    'It gets the needed form  and returns it for display.
    '***************************************************
    Friend Sub GetFormForDisplay(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim borders As XmlElement
        Dim selIdElem As XmlElement
        Dim formId As String
        Dim formName As String
        Dim sRsDom As InnovatorDataSet
        Dim sQuery As StringBuilder

        Dim sElem As XmlElement

        selIdElem = inDom.SelectSingleNode("//Item[@type='Form']")

        If selIdElem Is Nothing Then
            CCO.XML.SetErrorMessage(outDom, 1, "Criteria is not specified")
            Exit Sub
        End If

        formId = CCO.XML.GetItemProperty(selIdElem, "id")
        If formId Is Nothing Then

            formName = CCO.XML.GetItemProperty(selIdElem, "name")
            If formName Is Nothing Then
                CCO.XML.SetErrorMessage(outDom, 2, "Criteria is not specified")
                Exit Sub
            End If

            sQuery = New StringBuilder("SELECT id FROM ")
            sQuery.Append(InnDatabase.GetTableName("FORM"))
            sQuery.Append(" WHERE name='")
            sQuery.Append(DB.EscapeString(formName))
            sQuery.Append("'")
            sRsDom = InnDatabase.ExecuteSelect(sQuery.ToString)
            If sRsDom.Eof Then
                sRsDom.Close()
                CCO.XML.SetErrorMessage(outDom, 0, "Form " & formName & " was not found")
                Exit Sub
            End If
            formId = CType(sRsDom("id"), String)
            sRsDom.Close()

        End If

        'caching the form data
        Dim sResElem As XmlElement = CCO.Cache.cachedriver1("GetFormForDisplay", _
                    AddressOf GetFormForDisplay_Implementation, formId)

        If sResElem Is Nothing Then
            CCO.XML.SetErrorMessage(outDom, 4, "There was an error while getting Form " & formId)
            Exit Sub
        End If

        borders = MakeBorders(outDom)

        'setting an xml document with body element 
        sElem = sResElem

        borders.AppendChild(outDom.ImportNode(sElem, True))
        Exit Sub

    End Sub


    '***************************************************
    'Same idea as getForm but meant as a cacheable method
    'This helper method function GetFormForDisplay 
    '***************************************************
    Private Function GetFormForDisplay_Implementation(ByVal id As String) As Object
        Dim qryResult As XmlDocument
        Dim aml As XmlDocument
        'The form is queried with 3 levels of depth
        aml = CCO.XML.CreateXMLDocument("<Item type='Form' action='get' select='locked_by_id,keyed_name,name,description,core,stylesheet,height,width,label'><id>" & id & "</id><Relationships><Item type='Form Event' action='get' select='keyed_name,form_event,related_id(keyed_name,name,method_type,method_code,runas_user,runas_pwd)' isCriteria='0'/><Item type='Body' action='get' select='keyed_name,bg_color,bg_image,bg_repeat,bg_attach' isCriteria='0'><Relationships><Item type='Field' action='get' select='keyed_name,name,css,orientation,list_no_blank,field_type,propertytype_id,tab_index,tab_stop,is_visible,text_align,font_color,positioning,z_index,x,y,width,height,clip_rectangle,clip_overflow,border_width,legend,label_position,label,default_value,font_family,font_size,font_weight,bg_color,display_length,textarea_rows,textarea_cols,listbox_size,html_code,is_disabled' isCriteria='0'><Relationships><Item type='Field Event' action='get' select='keyed_name,field_event,related_id(keyed_name,name,method_type,method_code,runas_user,runas_pwd)'/></Relationships></Item></Relationships></Item></Relationships></Item>")
        qryResult = CCO.XML.CreateXMLDocument
        CCO.GetItem.ProcessGetItem(aml, qryResult)
        If CCO.XML.HasFault(qryResult, False) Then Return Nothing

        Return CCO.XML.GetResponseItem(qryResult)

    End Function

    ' This method returns an xml document that contains correct
    'structure of header/itemtype/id/type/typeId/keyed_name
    'elements for use at the client. 'property' portion is not appended 
    'to the end, because clients (OR, AML Workflow) may use other 
    'property-type properties in the document.
    Public Sub getItemsForStructureBrowser(ByVal inDom As XmlDocument, ByVal outDom As XmlDocument)
        Dim lParentID As String                                 'parent id
        Dim itemHash As New Hashtable()                         'hash for storing ids
        Dim lItemID As String                                   'item id
        Dim lParentItmType As XmlElement                        'parent ItemType XmlElement
        Dim lItemType As XmlElement                             'Item ItemType XmlElement
        Dim lItemTypeIN As String                               'input itemtype name
        Dim lItemTypeIDIN As String                             'input itemtype id
        Dim borders As XmlElement

        borders = MakeBorders(outDom)

        'get parent id
        lParentItmType = inDom.SelectSingleNode("//Item")
        lParentID = lParentItmType.GetAttribute("id")

        'get name of itemtype
        lItemTypeIN = lParentItmType.GetAttribute("type")
        lItemTypeIDIN = lParentItmType.GetAttribute("typeId")

        'get Item ItemType
        If lItemTypeIN = "" Then
            'get Item ItemType XmlElement from ID
            lItemType = GetItemTypeFromCache(lItemTypeIDIN, "id")
        Else
            'get Item ItemType XmlElement from name
            lItemType = GetItemTypeFromCache(lItemTypeIN, "name")
        End If
        If IsNothing(lItemType) Then
            Exit Sub
        End If

        'get itemtype id
        lItemID = lItemType.GetAttribute("id")

        'start appending for each
        itemHash.Add(lParentID, "")

        'create Borders for outDom
        borders = borders.AppendChild(outDom.CreateElement("Item"))
        borders.SetAttribute("id", lParentID)
        borders.SetAttribute("type", lItemType.GetAttribute("name"))
        borders.SetAttribute("typeId", lItemID)

        'start recursion
        If Not getItemsForStructureBrowser_recurse(lParentID, lItemType, borders, itemHash, outDom) Then
            Exit Sub
        End If

        Exit Sub
    End Sub

    '-----------------------------------------------------
    'this function is used to create childnodes of input parent item and related itemtypeinstanced
    '-----------------------------------------------------

    Private Function getItemsForStructureBrowser_recurse( _
        ByRef parentID As String, _
        ByRef parentItemType As XmlElement, _
        ByRef res As XmlElement, _
        ByRef IDs As System.Collections.Hashtable, _
        ByRef outDom As XmlDocument) As Boolean

        Dim lRelType As XmlElement                             'a given relationship item_type
        Dim lRelatedTypeID As String                           'a given related itemtype id
        Dim lRelTable As String                                'a given relationship instance
        Dim lType As XmlElement                                'items ItemType
        Dim lTable As String                                   'items related table
        Dim lTypeID As String                                  'a given itemtype id
        Dim lTypeName As String                                'a given itemtype name
        Dim lId As String                                      'selected id
        Dim lRelItem As XmlElement                             'container for item related to parentid
        Dim lProp_icon As String                               'item icon
        Dim lItms As XmlElement                                'relationhips append node
        Dim lProperty As XmlElement                            'Temp XmlElement
        Dim lLocked As String                                  'item locked_by_id
        Dim lKeyed_name As String                              'item keyed_name
        Dim lSQLout As String

        Dim lLookupDB As InnovatorDatabase                     'current innovator db in which lookups are done
        Dim lRelations As IList                                'list of relations of the parent itemtype
        Dim lEnumXmlElement As XmlElement                      'enumerated XmlElement
        Dim lDataSet As InnovatorDataSet                               'recordset of query
        Dim commaSepListOfIDs As String                       'owning hash 
        Dim sRelSrc As XmlElement
        'get relations of the parent itemtype

        lRelations = CCO.Cache.GetRelListFromCache(parentItemType.GetAttribute("id"), False)
        lLookupDB = InnDatabase

        lItms = outDom.CreateElement("relatedItems")

        For Each lEnumXmlElement In lRelations
            sRelSrc = lEnumXmlElement

            lRelatedTypeID = sRelSrc.GetAttribute("related_id")

            If lRelatedTypeID <> "" Then

                lType = GetItemTypeFromCache(lRelatedTypeID, "id")

                lTable = lLookupDB.GetTableName(lType.GetAttribute("instance_data"))

                lTypeName = lType.GetAttribute("name")
                lTypeID = lType.GetAttribute("id")
                lProp_icon = lType.GetAttribute("open_icon")

                lRelType = GetItemTypeFromCache(sRelSrc.GetAttribute("name"), "name")

                lRelTable = lLookupDB.GetTableName(lRelType.GetAttribute("instance_data"))

                ''''''''''''''''''''''''''''''
                'get relations of related itemtype ids with parentid
                ''''''''''''''''''''''''''''''
                lSQLout = "SELECT id, keyed_name, locked_by_id FROM " & lTable & " WHERE id IN " & _
                "(SELECT related_id FROM " & lRelTable & " WHERE source_id='" & DB.EscapeString(parentID) & "')"

                lDataSet = lLookupDB.ExecuteSelect(lSQLout)
                '''''''''''''''''''''''''''''
                'loop through all related item and add to Item node of parent
                'add relatedItem node containing id,type,icon attribute
                '''''''''''''''''
                While Not lDataSet.Eof

                    lRelItem = lItms.AppendChild(outDom.CreateElement("Item"))
                    lId = lDataSet.Item(0).ToString
                    lKeyed_name = lDataSet.Item(1).ToString
                    lLocked = lDataSet.Item(2).ToString

                    lRelItem.SetAttribute("id", lId)
                    lRelItem.SetAttribute("type", lTypeName)
                    lRelItem.SetAttribute("typeId", lTypeID)

                    lProperty = lRelItem.AppendChild(outDom.CreateElement("keyed_name"))
                    If lKeyed_name <> "" Then
                        lProperty.InnerText = lKeyed_name
                    Else
                        lProperty.InnerText = lId
                    End If
                    If lLocked <> "" Then
                        lProperty = lRelItem.AppendChild(outDom.CreateElement("locked_by_id"))
                        lProperty.InnerText = lLocked
                    End If
                    lProperty = lRelItem.AppendChild(outDom.CreateElement("open_icon"))
                    lProperty.InnerText = lType.GetAttribute("open_icon")


                    '''''''''''''''''
                    'If itemhash does not contain item id add to parent id to hash
                    'recurse till itemhash contains item id than break out of loops
                    ''''''''''''
                    If Not IDs.ContainsKey(lId) Then 'don't add duplicates
                        'hash related ids and parent ids for recursion
                        IDs.Add(lId, parentID)

                        'recurse
                        If Not getItemsForStructureBrowser_recurse(lId, lType, lRelItem, IDs, outDom) Then
                            lDataSet.Close()
                            Return False
                        End If
                    Else
                        If Not IDs.Item(lId).ToString.IndexOf(parentID) <> -1 Then 'do not recourse if current parentid is already in this parenthash id, avoiding loop in struct

                            commaSepListOfIDs = IDs.Item(lId).ToString & "," & parentID
                            'there is nothing added to hash as it is already present
                            IDs.Item(lId) = commaSepListOfIDs

                            'hash related ids and parent ids for recursion
                            If Not getItemsForStructureBrowser_recurse(lId, lType, lRelItem, IDs, outDom) Then
                                lDataSet.Close()
                                Return False
                            End If

                        End If
                    End If
                    lDataSet.MoveNext()
                End While
                lDataSet.Close()
            End If

        Next

        'Append Item node, if child notes exists
        If lItms.HasChildNodes Then
            res.AppendChild(lItms)
        End If

        Return True

    End Function

End Class
