' Handles the InfoPath form events for a requirements document and validates its nodes. On load,
' OnLoad can lock the document's objects through a late-bound COM object created from
' ZENMEZO_XML_App, cache the "ZENMEZO_LookupTables" data object as an XmlDocument, and renumber
' chapter ids. After-change handlers keep the NEED_SYNC, CHAPTERID and default attribute values
' current. The before-change check cancels inserts and deletes on objects in locked states. On
' save, form errors are checked and the DOM is passed to the COM object's XML_Import_from_DOM, and
' OnShutdown can unlock the objects again. The cached lookup document, shared between OnLoad and
' the default-value handler, is the main state kept across calls.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Imports System.Xml
Public Class FormsEvents

    '*****************************************Event Handlers*******************************************************'

    ' ************
    ' * Form_OnStartup
    ' * Purpose:
    ' *  Called to initialize the form.
    ' * Parameters:
    ' *      <app> - infopath application
    ' *      <doc> - infopath document
    ' * Returns:
    ' ************
    Public Shared Sub OnStartup(ByVal app As Microsoft.Office.Interop.InfoPath.SemiTrust.Application, ByVal doc As Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument)

    End Sub

    ' ************
    ' * Form_OnShutdown
    ' * Purpose:
    ' *  Called when shutting down the form
    ' * Parameters:
    ' *      <docURI> - infopath document URI
    ' *      <UnLockObjects> - unlock the ZENMEZO objects of the document
    ' * Returns:
    ' ************
    Public Shared Sub OnShutdown(ByVal docURI As String, ByVal UnLockObjects As Boolean)
        ' Errors from creating or calling the COM object are shown in two message boxes and are
        ' not passed on to the shutdown caller.
        Try
            If UnLockObjects = True Then
                Dim app
                ' CreateObject binds late by ProgID, so UnLockObjects is resolved only at run
                ' time. A new instance is created on each call.
                app = CreateObject(ZENMEZO_XML_App)
                app.UnLockObjects(docURI)
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & ex.StackTrace.ToString)
            System.Windows.Forms.MessageBox.Show("Could not Unlock ZENMEZO objects (ZENMEZO_XML library)")
        End Try
    End Sub

    ' ************
    ' * Form_OnLoad
    ' * Purpose:
    ' *  Called when loading the form
    ' * Parameters:
    ' *      <e> - InfoPath event arguments
    ' * Returns:
    ' ************
    Private Shared XDoc_ZENMEZO_LookupTables As XmlDocument = Nothing
    ''' <summary>
    ''' ProgID used by every CreateObject call in this class: lock, unlock and save each create
    ''' their own instance.
    ''' </summary>
    Public Const ZENMEZO_XML_App As String = "ZENMEZO_XML.Application"
    Public Shared Sub OnLoad(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DocReturnEvent, ByVal LockObjects As Boolean, ByVal InitChapterId As Boolean)
        Try
            If LockObjects = True Then
                Dim ZENMEZO_XML_ = Nothing
                Try
                    ' A failed creation only raises an alert. ZENMEZO_XML_ stays Nothing, so
                    ' locking is skipped while loading the lookup tables and chapter ids still
                    ' goes ahead.
                    ZENMEZO_XML_ = CreateObject(ZENMEZO_XML_App) 'Initialize
                Catch ex As Exception
                    e.XDocument.UI.Alert("Could not  open ZENMEZO_XML library" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace.ToString)
                End Try
                If Not ZENMEZO_XML_ Is Nothing Then
                    ZENMEZO_XML_.LockObjects(e.XDocument.URI)
                End If
            End If 'If LockObjects = True
            '' ***** Loading the ZENMEZO_LookupTables Xmldocument *******
            Dim i
            ' Every data object is scanned. If several share the name, each match replaces the
            ' cached document, so the last one wins. LoadXml copies the MSXML DOM's serialized xml
            ' into a System.Xml document so that later XPath queries can use an
            ' XmlNamespaceManager.
            For i = 0 To e.XDocument.DataObjects.Count - 1
                If e.XDocument.DataObjects(i).Name = "ZENMEZO_LookupTables" Then
                    XDoc_ZENMEZO_LookupTables = New XmlDocument()
                    XDoc_ZENMEZO_LookupTables.LoadXml(e.XDocument.DataObjects(i).DOM.xml)
                End If
            Next 'i = 0 To e.XDocument.DataObjects.Count - 1
            ' Initialize all chapter ids (add manquant chapterId attributes)
            If InitChapterId Then
                Dim modelRoot As IXMLDOMNode = e.XDocument.DOM.documentElement
                ' Chapter ids are set up only when the root element has a CHAPTERID attribute. An
                ' empty value is seeded with "1" before Utils.InitChapterIds walks down from the
                ' root. A root without the attribute keeps its ids unchanged.
                If modelRoot IsNot Nothing AndAlso modelRoot.attributes IsNot Nothing Then
                    Dim chapterIdNode As DOMNode = modelRoot.attributes.getNamedItem(ChapterIdAttr)
                    If chapterIdNode IsNot Nothing Then
                        If chapterIdNode.text = "" Then
                            chapterIdNode.text = "1"
                        End If
                        Utils.InitChapterIds(modelRoot)
                    End If '        If chapterIdNode IsNot Nothing Then
                End If ' If modelRoot IsNot Nothing AndAlso modelRoot.attributes IsNot Nothing Then
            End If 'If InitChapterId Then
        Catch ex As Exception
            ' One alert covers locking, lookup loading and chapter setup. Any step after the one
            ' that threw is skipped: for example, a LoadXml failure means chapter ids are not
            ' initialized.
            e.XDocument.UI.Alert(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    'Attributes
    Public Const ChapterIdAttr As String = "CHAPTERID"
    ''' <summary>
    ''' Attribute names looked up with getNamedItem on form elements. CHAPTERID, COLLAPSE and
    ''' NEED_SYNC are kept by the tree itself and are excluded from change tracking in
    ''' OnAfterChange_UpdateNeedSync.
    ''' </summary>
    Public Const CollapseAttr As String = "COLLAPSE"
    Public Const NeedSyncAttr As String = "NEED_SYNC"
    Public Const ObjectIdAttr As String = "OBJECT_ID"
    Public Const StateAttr As String = "STATE"
    Public Const DescriptionAttr As String = "TDM_DESCRIPTION"
    Public Const NameAttr As String = "TDMX_NAME"
    ' Attribute values
    Public Const AttrNeedSync As String = "ATTRIBUTES"
    ''' <summary>
    ''' NEED_SYNC values. "ATTRIBUTES" marks an object whose attribute text changed. "BOTH" marks
    ''' child elements inserted or deleted as well. OnAfterChange_UpdateNeedSync never changes BOTH
    ''' back to ATTRIBUTES.
    ''' </summary>
    Public Const BothNeedSync As String = "BOTH"
    'State values
    Public Const stateNewCt As String = "New"
    ''' <summary>
    ''' Compared with the STATE attribute. Checked In, Released and Obsolete block inserts and
    ''' deletes in OnBeforeChange_CheckOperationValidity. New, Checked Out and any other value let
    ''' them through.
    ''' </summary>
    Public Const stateCheckedOutCt As String = "Checked Out"
    Public Const stateCheckedInCt As String = "Checked In"
    Public Const stateReleasedCt As String = "Released"
    Public Const stateObsoleteCt As String = "Obsolete"
    'Operation Constants
    Public Const opDeleteCt As String = "Delete"
    ''' <summary>
    ''' Compared with the e.Operation string of the DataDOMEvent.
    ''' </summary>
    Public Const opInsertCt As String = "Insert"
    Public Const opUpdateCt As String = "Update"
    'Node Constants
    Public Const moduleXpathCt As String = "ns1:Requirements_Module"  ' Xpath:  the module Node
    ' ************
    ' * Form_OnSaveRequest
    ' * Purpose:
    ' *  Handle saving to files/database(Move the save request to a Smarteam event)
    ' * Parameters:
    ' *      <e> - InfoPath event arguments
    ' * Returns:
    ' ************
    Public Shared Sub OnSaveRequest(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.SaveEvent)
        ' Check the form errors
        Dim saveOK As Boolean = CheckErrorsBeforeSave(e)
        ' Perform Save Success
        If ((e.IsSaveAs)) Then
            ' Save As goes through InfoPath's own file save whatever the form errors are. Only a
            ' plain save can reach DoSaveInZENMEZO.
            e.IsCancelled = e.PerformSaveOperation() ' the true, true parameter was important before the SaveAs Map was made
        Else
            ' For a plain save that CheckErrorsBeforeSave left uncancelled, an error-free form is
            ' imported through the COM object. A form with errors, where the user chose Yes at the
            ' prompt, is written to a file by InfoPath instead.
            If Not e.IsCancelled Then
                If saveOK Then
                    DoSaveInZENMEZO(e.XDocument)
                Else
                    e.IsCancelled = e.PerformSaveOperation()
                End If
            Else
            End If
        End If
        ' Must return true to get this method called again on closing a file.
        e.ReturnStatus = True
    End Sub

    ' ************
    ' * Form_OnSwitchView
    ' * Purpose:
    ' *  Handle switching from one view to another view
    ' * Parameters:
    ' *      <e> - InfoPath event arguments
    ' * Returns:
    ' ************
    Public Shared Sub OnSwitchView(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DocEvent)

    End Sub

    ' ************
    ' * Form_OnAfterChange
    ' * Purpose:
    ' *  Handle actions after InfoPath has taken place && is no longer cancelable
    ' * Parameters:
    ' *      <e> - InfoPath event arguments
    ' * Returns:
    ' ************
    Public Shared Sub OnAfterChange_Single_UpdateNeedSync(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)
        Dim NeedSyncAttr_Node As IXMLDOMNode = Nothing
        ' Unlike OnAfterChange_UpdateNeedSync, this handler always writes ATTRIBUTES, even over an
        ' existing BOTH.
        Try
            ' Update needSync attribute
            NeedSyncAttr_Node = e.Site.attributes.getNamedItem(NeedSyncAttr)
            If NeedSyncAttr_Node Is Nothing Then
                ' Err.Raise turns a missing NEED_SYNC attribute into an exception numbered
                ' vbObjectError + 514. The Catch below shows it as an alert.
                Err.Raise(vbObjectError + errIsNothing, "OnAfterChange_Single " & Erl, _
                "No NEED_SYNC_ATTR")
            End If
            NeedSyncAttr_Node.text = AttrNeedSync ' ATTRIBUTES
        Catch ex As Exception
            e.XDocument.UI.Alert(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    Private Shared OnAfterChange_UpdateChapterId_Inhibited As Boolean = False

    Public Shared Sub OnAfterChange_UpdateChapterId(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)
        ' The handler works only where it is bound at the document element (the site's parent is
        ' the document node). Other sites and events with missing nodes return without
        ' renumbering.
        If e.Source Is Nothing Or e.Site Is Nothing Or e.Parent Is Nothing Then
            Exit Sub
        End If
        If e.Site.parentNode Is Nothing Then
            Exit Sub
        End If
        If e.Site.parentNode.nodeType <> InfoPath.SemiTrust.DOMNodeType.NODE_DOCUMENT Then
            Exit Sub
        End If
        ' Update ChapterId if needed
        If e.Source.nodeType = InfoPath.SemiTrust.DOMNodeType.NODE_ELEMENT _
            And e.Source.prefix = "ns1" _
                And (e.Operation = opDeleteCt Or e.Operation = opInsertCt) Then
            ' Inserting or deleting an element with the ns1 prefix renumbers chapter ids from
            ' e.Parent down. Text changes, attribute changes and elements with other prefixes
            ' leave the ids alone.
            Utils.InitChapterIds(e.Parent)
        End If

    End Sub

    Private Shared OnAfterChange_UpdateDefaultLookupTableValues_Inhibited As Boolean = False

    Public Const LookupTableDefaultValueXpathCt As String = "/st:MetaData/st:LookupTable[@FormName='{0}']/@DefaultValue"
    Public Shared Sub OnAfterChange_UpdateDefaultLookupTableValues(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)
        If XDoc_ZENMEZO_LookupTables Is Nothing Then
            Exit Sub
        End If
        If e.Source Is Nothing Or e.Site Is Nothing Then
            Exit Sub
        End If
        If e.Site.parentNode Is Nothing Then
            Exit Sub
        End If
        If e.Site.parentNode.nodeType <> InfoPath.SemiTrust.DOMNodeType.NODE_DOCUMENT Then
            Exit Sub
        End If
        ' Only ns1 elements take defaults from the lookup tables. The handler must also be bound
        ' at the document element, as the checks above require.
        If e.Source.prefix <> "ns1" Then
            Exit Sub
        End If
        ' Acts only on newly inserted elements. Only attributes that are still empty are filled,
        ' so values supplied with the inserted element are kept.
        If e.Source.nodeType = InfoPath.SemiTrust.DOMNodeType.NODE_ELEMENT _
            And e.Operation = opInsertCt Then
            If e.Source.attributes Is Nothing Then
                Exit Sub
            End If
            Utils.TraceEvent(e)
            ' set default attribute values
            Dim Nd As IXMLDOMNode, i As Long
            Dim Node_Xpath As String
            For i = 0 To e.Source.attributes.length - 1
                Nd = e.Source.attributes(i)
                If Nd.text = "" Then
                    ' Attribute with empty default value, look for DefaultValue in LookupTables (if any)
                    Node_Xpath = String.Format(LookupTableDefaultValueXpathCt, Nd.baseName)
                    ' The manager maps the st prefix used in LookupTableDefaultValueXpathCt to the
                    ' lookup tables' namespace. Without it, SelectSingleNode would throw on the
                    ' prefixed XPath.
                    Dim Xnss As XmlNamespaceManager = New XmlNamespaceManager(XDoc_ZENMEZO_LookupTables.NameTable)
                    Xnss.AddNamespace("st", "http://ds.com/CSEXML")
                    Dim LookupTable_Default As XmlNode = XDoc_ZENMEZO_LookupTables.SelectSingleNode(Node_Xpath, Xnss)
                    If Not LookupTable_Default Is Nothing Then
                        ' Value is the text of the DefaultValue attribute node. When no
                        ' LookupTable has a matching FormName, the attribute stays empty.
                        Nd.text = LookupTable_Default.Value
                    End If
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Chooses which node's NEED_SYNC to raise. An element insert or delete sets BOTH on the
    ''' affected ns1 object. A change to attribute text sets ATTRIBUTES on the site unless it is
    ''' already BOTH.
    ''' </summary>
    Public Shared Sub OnAfterChange_UpdateNeedSync(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)
        Dim NeedSyncAttr_Node As IXMLDOMNode = Nothing

        If e.Source Is Nothing Or e.Site Is Nothing Then
            Exit Sub
        End If

        Dim tmp As IXMLDOMNode
        Dim nodeName As String
        Try
            Select Case e.Source.nodeType
                Case InfoPath.SemiTrust.DOMNodeType.NODE_ELEMENT
                    ' As in the chapter-id handler, element changes are handled only where this
                    ' handler is bound at the document element.
                    If e.Site.parentNode Is Nothing Then
                        ' AddNamespace delete/Insert... drop event triggered by Namespace adding
                        Exit Sub
                    End If
                    If e.Site.parentNode.nodeType <> InfoPath.SemiTrust.DOMNodeType.NODE_DOCUMENT Then
                        ' AddNamespace delete/Insert... drop event triggered by Namespace adding
                        Exit Sub
                    End If
                    Dim node As IXMLDOMNode
                    'If node was inserted/deleted, increase needsync on parent
                    node = e.Source
                    ' A deleted element is leaving the tree, so its parent is marked. Non-ns1
                    ' inserts, such as rich-text content, are also charged to the parent. The loop
                    ' then climbs out of XHTML ancestors: a p inside a div inside an ns1 element
                    ' ends at that ns1 element.
                    If e.Operation = opDeleteCt Or Not e.Source.prefix = "ns1" Then
                        node = e.Parent
                    End If
                    Do While node.namespaceURI = "http://www.w3.org/1999/xhtml"
                        If node.parentNode Is Nothing Then
                            Exit Do
                        End If
                        node = node.parentNode
                    Loop
                    ' Update needSync attribute
                    NeedSyncAttr_Node = node.attributes.getNamedItem(NeedSyncAttr)
                    If NeedSyncAttr_Node Is Nothing Then
                        Err.Raise(vbObjectError + errIsNothing, "RequTreeForm_OnAfterChange " & Erl, _
                        "No NEED_SYNC_ATTR")
                    End If

                    'If the node needs synchronography, update synchronography "attributes: to "both" 
                    Select Case NeedSyncAttr_Node.text
                        Case AttrNeedSync
                            NeedSyncAttr_Node.text = BothNeedSync
                        Case BothNeedSync
                        Case Else
                            NeedSyncAttr_Node.text = BothNeedSync
                    End Select
                ' An attribute's text changed. e.Parent is the attribute node and e.Site is the
                ' element the event bubbled to.
                Case InfoPath.SemiTrust.DOMNodeType.NODE_TEXT
                    'Controls attributes set by trees
                    nodeName = e.Parent.nodeName()
                    Select Case nodeName
                        ' Tree-maintained attributes are skipped, so renumbering, collapsing or
                        ' writing NEED_SYNC itself does not mark the object as edited. Writing
                        ' NEED_SYNC below therefore does not loop back into this branch.
                        Case ChapterIdAttr, CollapseAttr, NeedSyncAttr
                            Exit Sub
                    End Select
                    ' When the event bubbles to an element, it reacts only if the changed
                    ' attribute belongs to that element itself. getNamedItem by baseName must
                    ' return the same node, so changes to a descendant's attributes are ignored
                    ' here.
                    If e.Site IsNot e.Parent And e.Site.nodeType = InfoPath.SemiTrust.DOMNodeType.NODE_ELEMENT Then
                        tmp = e.Site.attributes.getNamedItem(e.Parent.baseName)
                        If tmp IsNot e.Parent Then Exit Sub
                    End If
                    NeedSyncAttr_Node = e.Site.attributes.getNamedItem(NeedSyncAttr)
                    If NeedSyncAttr_Node Is Nothing Then
                        Err.Raise(vbObjectError + errIsNothing, "0nNode_OnAfterChange " & Erl, _
                        "No NEED_SYNC_ATTR")
                    End If

                    ' BOTH is kept because it already covers attribute changes. Anything else
                    ' becomes ATTRIBUTES.
                    With NeedSyncAttr_Node
                        Select Case .text
                            Case BothNeedSync
                            Case AttrNeedSync
                            Case Else
                                .text = AttrNeedSync
                        End Select
                    End With
                Case Else
                    ' Any other node type is raised as vbObjectError + 513 and shown by the alert.
                    Err.Raise(vbObjectError + errUnexpectedCase, "RequTreeForm_OnAfterChange " & Erl, _
                       "Unexpected e.Source.nodeType")
            End Select
        Catch ex As Exception
            e.XDocument.UI.Alert(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Set by OnBeforeChange_CheckOperationValidity to the last form error whose node is e.Parent,
    ''' or Nothing.
    ''' </summary>
    Private Shared LastError As ErrorObject = Nothing

    ' ************
    ' * Form_OnBeforeChange
    ' * Purpose:
    ' *  Handle actions before InfoPath needs to take place (changes can be cancelled)
    ' * Parameters:
    ' *      <e> - InfoPath event arguments
    ' * Returns:
    ' ************
    Public Shared Sub OnBeforeChange_CheckOperationValidity(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)
        ' Reset on each call. When several errors point at e.Parent, the last one in the
        ' collection is kept.
        LastError = Nothing
        Dim i As Long
        For i = 0 To e.XDocument.Errors.Count - 1
            If e.XDocument.Errors(i).Node Is e.Parent Then
                LastError = e.XDocument.Errors(i)
            End If
        Next i
        Dim node As IXMLDOMNode = Nothing, stateNode As IXMLDOMNode = Nothing
        Try
            If e.Source.nodeType <> InfoPath.SemiTrust.DOMNodeType.NODE_ELEMENT Then
                Exit Sub
            End If
            ' Check states
            Select Case e.Operation
                Case opDeleteCt
                    stateNode = e.Source.attributes.getNamedItem(StateAttr)
                Case opInsertCt
                    stateNode = e.Parent.attributes.getNamedItem(StateAttr)
                Case Else
                    Exit Sub
            End Select
            If stateNode Is Nothing Then
                Exit Sub
            End If
            Dim state As String = stateNode.text()
            Select Case state
                ' Setting ReturnStatus to False cancels the change, and InfoPath shows
                ' ReturnMessage to the user.
                Case stateCheckedInCt, stateReleasedCt, stateObsoleteCt
                    e.ReturnMessage = "Objects in """ & stateNode.text & """ state can't be modified."
                    e.ReturnStatus = False
                    Exit Sub
            End Select
            ' Only deletions go on to the OBJECT_ID check. An element without that attribute, or
            ' with an empty id, may be deleted. A non-empty id blocks the delete.
            Select Case e.Operation
                Case opDeleteCt
                    node = e.Source.attributes.getNamedItem(ObjectIdAttr)
                Case Else
                    Exit Sub
            End Select
            ' Object_id must be an empty attr
            If node Is Nothing Then
                Exit Sub
            End If

            If node.text <> "" Then
                e.ReturnMessage = "Objects registered in SmarTeam can't be deleted from InfoPath."
                e.ReturnStatus = False
                Exit Sub
            End If
        Catch ex As Exception
            e.XDocument.UI.Alert(ex.Message & ex.StackTrace.ToString)
        End Try
    End Sub

    '*****************************************Support Functions*******************************************************'
    Public Const errUnexpectedCase As Integer = 1 Or 512
    Public Const errIsNothing As Integer = 514

    ''' <summary>
    ''' Returns False whenever the form has errors, after showing them. On a plain save it asks
    ''' whether to save to a file instead: No cancels the save, while Yes leaves it uncancelled so
    ''' that OnSaveRequest falls back to InfoPath's file save. Save As is never prompted.
    ''' </summary>
    Public Shared Function CheckErrorsBeforeSave(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.SaveEvent) As Boolean
        'Check if there are any errors on the form
        Dim saveOK = True 'Should the form be saved normally (message box and cancellation)

        ' Are there any errors?
        If e.XDocument.Errors.Count > 0 Then
            saveOK = False
            Utils.DisplayInfopathDocumentErrors(e.XDocument)
            If Not e.IsSaveAs Then
                If e.XDocument.UI.Confirm(e.XDocument.Errors.Count.ToString + " errors in the form, cannot save to ZENMEZO!" + vbCrLf + "Do you want to save the form in a file (""" + e.FileName + """)?", XdConfirmButtons.xdYesNo) = XdConfirmChoice.xdNo Then
                    ' ANSWER IS NO
                    e.IsCancelled = True
                End If
            End If
        Else ' if form has no error then ok
        End If

        Return (saveOK)
    End Function


    ''' <summary>
    ''' Hands the live DOM and the document URI to a new COM instance. There is no Try here, so
    ''' import failures reach the caller of OnSaveRequest.
    ''' </summary>
    Public Shared Sub DoSaveInZENMEZO(ByVal doc As Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument)
        Dim app
        ' Launch SmarTeam stuff (Invoke external plugin to save this form to the data source)
        app = CreateObject(ZENMEZO_XML_App)
        app.XML_Import_from_DOM(doc.DOM, doc.URI)
    End Sub

    ' *************************************************
    'Node Validations 
    Public Shared Sub ValidateNodeOnAsciiCharset(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)

        Try
            ' Events without a site or an operation are ignored.
            If e.Site Is Nothing Then Exit Sub
            If e.Operation Is Nothing Then Exit Sub
            Dim i As Long

            ' Leaf text is checked first. Then each attribute is checked on its own, so every
            ' error is attached to the attribute node that holds the bad character.
            If Utils.IsZENMEZOLeafNode(e.Site) = True Then
                Dim ErrorReport As String, s As String
                s = e.Site.text
                ErrorReport = ""
                If (ValidateStringOnAsciiCharset(s, ErrorReport) = False) Then
                    ' The ReportError arguments are: the node, a short message, not
                    ' site-independent, the detailed report, error code 1, and modal display.
                    e.ReportError(e.Site, "Invalid character (non ASCII, see Full error description)", False, ErrorReport, 1, "modal")
                End If
            End If

            If Not e.Site.attributes Is Nothing Then
                Dim ErrorReport As String, s As String
                For i = 0 To e.Site.attributes.length - 1
                    s = e.Site.attributes(i).text
                    ErrorReport = ""
                    If (ValidateStringOnAsciiCharset(s, ErrorReport) = False) Then
                        e.ReportError(e.Site.attributes(i), "Invalid character (non ASCII, see Full error description)", False, ErrorReport, 1, "modal")
                    End If
                Next i
            End If
        Catch ex As Exception
            e.XDocument.UI.Alert("ValidateNodeOnAsciiCharset error!")
        End Try
    End Sub

    ''' <summary>
    ''' Lists each character above code 127 with its 1-based position. In "naïve" the ï is reported
    ''' at position 3. An empty string returns True. Because the report is appended to, callers
    ''' reset ErrorReport to "" before each call: any starting text would make the result False.
    ''' </summary>
    Private Shared Function ValidateStringOnAsciiCharset(ByVal s As String, ByRef ErrorReport As String) As Boolean
        ' Each character outside ASCII is listed in the report with its position.
        Dim i As Integer
        For i = 1 To Len(s)
            If AscW(Mid(s, i, 1)) > 127 Then
                ErrorReport = ErrorReport & "Character """ & Mid(s, i, 1) & """ at position " & i & " is not ASCII." & vbCrLf
            End If
        Next i
        If ErrorReport <> "" Then Return (False)
        Return (True)
    End Function

    ' *************************************************
    'Node Validations 
    Public Shared Sub ValidateDescriptionAttribute(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)
        ' Reports an error on TDM_DESCRIPTION when the attribute exists but is empty. A site
        ' without the attribute passes.
        Dim Node As IXMLDOMNode
        Try
            If e.Site Is Nothing Then Exit Sub
            If e.Parent Is Nothing Then Exit Sub
            If e.Source Is Nothing Then Exit Sub

            If Not e.Site.attributes Is Nothing Then
                Node = e.Site.attributes.getNamedItem(DescriptionAttr)
                If Not Node Is Nothing Then
                    If Node.text = "" Then
                        e.ReportError(Node, "Description field cannot be left empty!", False, "Description field cannot be left be empty!", 1, "modal")
                    End If
                End If
            End If
        Catch ex As Exception
            e.XDocument.UI.Alert("ValidateDescriptionAttribute error!")
        End Try
    End Sub
    ' *************************************************
    'Node Validations 
    Public Shared Sub ValidateNameAttribute(ByVal e As Microsoft.Office.Interop.InfoPath.SemiTrust.DataDOMEvent)

        Try
            If e.Site Is Nothing Then Exit Sub
            If e.Parent Is Nothing Then Exit Sub
            If e.Source Is Nothing Then Exit Sub
            If Not e.Site.attributes Is Nothing Then

                Dim Node As IXMLDOMNode
                ' Same rule as the description check, applied to TDMX_NAME.
                Node = e.Site.attributes.getNamedItem(NameAttr)
                If Not Node Is Nothing Then

                    If Node.text = "" Then
                        e.ReportError(Node, "Name field cannot be left empty!", False, "Name field cannot be left be empty!", 1, "modal")
                    End If
                End If
            End If
        Catch ex As Exception
            e.XDocument.UI.Alert("ValidateNameAttribute error!")
        End Try
    End Sub

End Class
