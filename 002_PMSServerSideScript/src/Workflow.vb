' Two SmartFlow send hooks that recalculate CN_PROGRESS on the PMS items linked to the objects
' attached to a flow process. Each hook walks FlowProcess.ObjectsData, finds the PMS items related
' to each attached object through the link class resolved from "PMS_DOC_REL", and finds each
' item's documents through the same link. It then adds up each link's CN_WEIGHT times a fraction
' taken from the process's first working node. OnSendBefore picks that fraction from configured
' node names and also widens the result dates, while OnSendAfter hands each saved item to
' Propagation2. Both store the session in the shared SmSession field before any other call.
Imports PMSServerSideScript.PMSServerSideScript
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports SmarTeam.Std.Interop.SmarTeam.SmartServerHook
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Module Workflow
    ''' <summary>
    ''' Shared by both hooks and passed to GetRealName and Propagation2. Every hook call overwrites
    ''' it first, so it holds the session of the most recent call.
    ''' </summary>
    Public SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' For each object attached to the flow process, finds its linked PMS items and recalculates
    ''' each item's CN_PROGRESS from link weights, caps it at 100, widens the result dates to cover
    ''' today and saves the item. It sets the module-level SmSession, as OnSendAfter does.
    ''' </summary>
    Public Function OnSendBefore(ByVal FlowSession As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowSession, ByVal FlowProcess As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowProcess, ByVal Node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmNode, ByVal Response As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmResponse) As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        ' Any exception stops the walk where it is and the hook returns ssGeneralError. Items
        ' already passed to UpdateEx are not revisited.
        Try
            SmSession = FlowSession.FlowStore.Session
            Dim objectsData As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMultiObjects = FlowProcess.ObjectsData
            Dim I, J, K As Integer
            For I = 0 To objectsData.Count - 1
                For J = 0 To objectsData(I).Count - 1
                    Dim smDocRel, PmsCls As Object
                    smDocRel = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_DOC_REL"))
                    PmsCls = SmSession.MetaInfo.SmClassByName("PMS")
                    Dim sm_obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = objectsData(I)(J)
                    ' The flags are set on a clone, so DefaultBehavior is left unchanged. They
                    ' govern the UpdateEx call at the end of the K loop.
                    Dim behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
                    behavior.CheckAuthorization = True
                    behavior.InvokeScripts = True
                    ' Role "S" is the PMS class and "L" is the link class. RetrieveRelations
                    ' therefore returns the PMS items joined to sm_obj through that link.
                    Dim savQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = sm_obj.ObjectStore.NewQueryDefinition()
                    Dim sa As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes = savQuery.Select
                    Dim sr As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles = savQuery.Roles
                    sr.Add(PmsCls.ClassId, "S")
                    sr.Add(smDocRel.ClassId, "L")
                    Dim smList As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects = sm_obj.RetrieveRelations(savQuery)
                    For K = 0 To smList.Count - 1
                        Dim DocCls As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
                        DocCls = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS"))
                        Dim smPMS As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = smList(K)
                        Dim savQuery2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = smPMS.ObjectStore.NewQueryDefinition()
                        Dim sa2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes = savQuery2.Select
                        Dim sr2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles = savQuery2.Roles
                        ' The reverse query runs from the PMS item to its documents. It reads
                        ' CN_PROGRESS and CN_RESULT_END from the document side and CN_WEIGHT from
                        ' the link. RetrieveRelationsAndLinks returns composite rows that hold
                        ' both objects.
                        sr2.Add((DocCls.ClassId), "S")
                        sr2.Add(smDocRel.ClassId, "L")
                        sa2.Add("CN_PROGRESS", "S")
                        sa2.Add("CN_RESULT_END", "S")
                        sa2.Add("CN_WEIGHT", "L")
                        Dim smList2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmCompositeObjects = smPMS.RetrieveRelationsAndLinks(savQuery2)
                        ' The accumulator is reset for each PMS item, so weights from different
                        ' items never mix.
                        Dim new_value As Double = 0
                        For DOCCOUNT = 0 To smList2.Count - 1
                            Dim prsPc, prsDoc As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                            Dim qq As String = ""
                            prsPc = smList2(DOCCOUNT).ItemByClassId(smDocRel.ClassId)
                            prsDoc = smList2(DOCCOUNT).ItemByClassId(DocCls.ClassId)
                            Dim q As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                            ' The query looks for a TDM_SF_PROCESS row paired with this document
                            ' in tdm_sf_procs_cont. It checks both column orders, because the
                            ' document id may be stored in OBJECT_ID1 or in OBJECT_ID2.
                            qq = "SELECT DOC.OBJECT_ID, DOC.CLASS_ID"
                            qq = qq & " FROM tdm_sf_procs_cont  PC, TDM_SF_PROCESS DOC"
                            qq = qq & " WHERE "
                            qq = qq & " ((DOC.OBJECT_ID = PC.OBJECT_ID1 AND PC.OBJECT_ID2 = " & (prsDoc.ObjectId) & " AND PC.CLASS_ID1 = DOC.CLASS_ID ) OR "
                            qq = qq & " (DOC.OBJECT_ID = PC.OBJECT_ID2 AND PC.OBJECT_ID1 = " & (prsDoc.ObjectId) & " AND PC.CLASS_ID2 = DOC.CLASS_ID ))"
                            q.SelectStatement = qq
                            ' QueryDatabase runs the SQL text directly against the database.
                            q.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.QueryDatabase
                            q.Run()
                            Dim partp As Double = 0
                            ' Only the presence of a matching process row matters here. With no
                            ' row, partp stays 0 and the document adds nothing.
                            If q.QueryResult.RecordCount > 0 Then
                                Dim obj As Object = FlowSession.FlowStore.RetrieveFlowProcess(q.QueryResult.ValueAsString("CLASS_ID", 0), q.QueryResult.ValueAsString("OBJECT_ID", 0))
                                ' The fraction comes from the current FlowProcess's first working
                                ' node, not from the process found above. Every document of the
                                ' item is therefore weighted with the same fraction.
                                Dim my_node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNode = FlowProcess.GetWorkingNodes()(0)
                                ' The node names are resolved through GetRealName with the keys
                                ' NodeName25 to NodeName100. The first name that matches sets the
                                ' fraction.
                                If GetRealName(SmSession, "NodeName25") = my_node.Name Then
                                    partp = 0.25
                                ElseIf GetRealName(SmSession, "NodeName50") = my_node.Name Then
                                    partp = 0.5
                                ElseIf GetRealName(SmSession, "NodeName75") = my_node.Name Then
                                    partp = 0.75
                                ElseIf GetRealName(SmSession, "NodeName100") = my_node.Name Then
                                    partp = 1
                                Else
                                    ' A node that matches none of the names gets -1, which fails
                                    ' the positive test below. The document then contributes
                                    ' nothing, exactly as with 0.
                                    partp = -1
                                End If

                            End If
                            If partp > 0 Then
                                ' Example: links with weights 40 and 60 at the NodeName50 node
                                ' give 20 + 30 = 50. Weights 80 and 60 at NodeName100 give 140,
                                ' which the cap below reduces to 100.
                                new_value = new_value + ((prsPc.Data.ValueAsInteger("CN_WEIGHT")) * partp)
                            End If
                        Next
                        Dim pms_item As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                        ' The item is fetched again by class and object id. The new values are
                        ' written to this fresh copy, not to the composite row.
                        pms_item = SmSession.ObjectStore.RetrieveObject(smPMS.ClassId, smPMS.ObjectId)
                        If new_value > 100 Then
                            new_value = 100
                        End If
                        ' The Double is converted on assignment. VB's integer conversion rounds
                        ' halves to even, so 2.5 becomes 2.
                        pms_item.Data.ValueAsInteger("CN_PROGRESS") = new_value
                        ' An OADate of 0 counts as unset. The start moves back to today when it is
                        ' empty or in the future, so a start of tomorrow becomes today.
                        If pms_item.Data.ValueAsDate("CN_RESULT_START") = 0 Or pms_item.Data.ValueAsDate("CN_RESULT_START") > Today.ToOADate Then
                            pms_item.Data.ValueAsDate("CN_RESULT_START") = Today.ToOADate
                        End If
                        ' Likewise, an empty end, or an end before today, is moved forward to
                        ' today. The result span therefore always covers today.
                        If pms_item.Data.ValueAsDate("CN_RESULT_END") = 0 Or pms_item.Data.ValueAsDate("CN_RESULT_END") < Today.ToOADate Then
                            pms_item.Data.ValueAsDate("CN_RESULT_END") = Today.ToOADate
                        End If
                        ' The save uses the cloned behavior, with authorization checks and scripts
                        ' enabled.
                        pms_item.UpdateEx(behavior)
                    Next K
                Next J
            Next I
            ' Reached after every attached object has been processed, including when there are
            ' none.
            Return ErrorCodeEnum.ssOK
        Catch ex As Exception
            Return ErrorCodeEnum.ssGeneralError
        End Try
    End Function
    ''' <summary>
    ''' Runs only for RTP_CONTINUE responses. Each linked document contributes 0.25 of its link
    ''' weight when the working node is named "Start" and nothing otherwise. The result is written
    ''' to CN_PROGRESS, the item is saved, and Propagation2 rolls it up.
    ''' </summary>
    Public Function OnSendAfter(ByVal FlowSession As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowSession, ByVal FlowProcess As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmFlowProcess, ByVal Node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmNode, ByVal Response As SmarTeam.Std.Interop.SmarTeam.SmartFlow.SmResponse) As SmarTeam.Std.Interop.SmarTeam.SmartServerHook.ErrorCodeEnum
        Try
            ' Sets the module-level session, as OnSendBefore does.
            SmSession = FlowSession.FlowStore.Session
            ' Other response types skip all processing.
            If Response.ResponseType = ResponseTypeEnum.RTP_CONTINUE Then
                Dim objectsData As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMultiObjects = FlowProcess.ObjectsData
                Dim I, J, K As Integer
                ' Reset to 0 for each document, so a document gets 0.25 only if the node check in
                ' its own pass succeeds.
                Dim partp_value As Double
                For I = 0 To objectsData.Count - 1
                    For J = 0 To objectsData(I).Count - 1
                        Dim smDocRel, PmsCls As Object
                        smDocRel = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_DOC_REL"))
                        PmsCls = SmSession.MetaInfo.SmClassByName("PMS")
                        Dim sm_obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = objectsData(I)(J)
                        ' Only CheckAuthorization is set here. InvokeScripts keeps whatever value
                        ' the default behavior has.
                        Dim behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
                        behavior.CheckAuthorization = True
                        Dim savQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = sm_obj.ObjectStore.NewQueryDefinition()
                        Dim sa As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes = savQuery.Select
                        Dim sr As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles = savQuery.Roles
                        sr.Add(PmsCls.ClassId, "S")
                        sr.Add(smDocRel.ClassId, "L")
                        Dim smList As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects = sm_obj.RetrieveRelations(savQuery)
                        For K = 0 To smList.Count - 1
                            Dim smPMS As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = smList(K)
                            Dim savQuery2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = smPMS.ObjectStore.NewQueryDefinition()
                            Dim sa2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes = savQuery2.Select
                            Dim sr2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles = savQuery2.Roles
                            ' The document class is looked up again for each PMS item instead of
                            ' being stored in a variable.
                            sr2.Add(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).ClassId, "S")
                            sr2.Add(smDocRel.ClassId, "L")
                            sa2.Add("CN_PROGRESS", "S")
                            sa2.Add("CN_RESULT_END", "S")
                            sa2.Add("CN_WEIGHT", "L")
                            Dim smList2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmCompositeObjects = smPMS.RetrieveRelationsAndLinks(savQuery2)
                            Dim new_value As Double = 0
                            For DOCCOUNT = 0 To smList2.Count - 1
                                partp_value = 0
                                Dim prsDoc, prsPc As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                                ' The role letters match those registered on savQuery2, with "L"
                                ' for the link and "S" for the document side.
                                prsPc = smList2(DOCCOUNT).ItemByRole("L")
                                prsDoc = smList2(DOCCOUNT).ItemByRole("S")
                                ' Although built from smPMS's store, the query runs against
                                ' sm_obj. It therefore returns the same PMS-through-link relations
                                ' as savQuery, once per document.
                                Dim savQuery3 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = smPMS.ObjectStore.NewQueryDefinition()
                                Dim sa3 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryResultAttributes = savQuery3.Select
                                Dim sr3 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryRoles = savQuery3.Roles
                                sr3.Add(PmsCls.ClassId, "S")
                                sr3.Add(smDocRel.ClassId, "L")
                                Dim smList_pc As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects = sm_obj.RetrieveRelations(savQuery3)
                                For DOCROLCOUNT = 0 To smList_pc.Count - 1
                                    ' Each pass checks the same working node of FlowProcess, so
                                    ' the result depends only on that node's name and on smList_pc
                                    ' having at least one item.
                                    Dim obj As Object = FlowSession.FlowStore.RetrieveFlowProcess(smList_pc(DOCROLCOUNT).ClassId, smList_pc(DOCROLCOUNT).ObjectId)
                                    Dim my_node As SmarTeam.Std.Interop.SmarTeam.SmartFlow.ISmNode = FlowProcess.GetWorkingNodes()(0)
                                    If my_node.Name = "Start" Then
                                        partp_value = 0.25
                                    End If
                                Next
                                ' Example: links with weights 40 and 60 while the node is "Start"
                                ' give 10 + 15 = 25. Any other node name gives 0.
                                new_value = new_value + (prsPc.Data.Value("CN_WEIGHT") * partp_value)
                            Next
                            ' The value is written to the related object itself, without fetching
                            ' it again, and the result dates are left unchanged.
                            smPMS.Data.ValueAsInteger("CN_PROGRESS") = new_value
                            smPMS.UpdateEx(behavior)
                            ' Called after UpdateEx, so it receives the item with the progress
                            ' just saved, along with the item's class id.
                            Propagation2(SmSession, smPMS, smPMS.ClassId)
                        Next K
                    Next J
                Next I
            End If
        Catch
            ' The exception is discarded and only the general error code reaches the flow engine.
            Return ErrorCodeEnum.ssGeneralError
        End Try
    End Function
End Module
