Imports Microsoft.Office.Interop.InfoPath.SemiTrust
Public Module Utils

    ' ************
    ' * InitChapterIds
    ' * Purpose:
    ' *  Adds the CHAPTERID attributes the ZENMEZO child nodes lack and numbers them from the
    ' *  node's own chapter id (1 -> 1.1, 1.2 ...), down the whole subtree.
    ' * Parameters:
    ' *      <node> - the node whose children are numbered
    ' ************
    Public Sub InitChapterIds(ByVal node As IXMLDOMNode)
        Dim chapterIdNode As IXMLDOMNode = node.attributes.getNamedItem(FormsEvents.ChapterIdAttr)
        Dim prefix As String = ""
        If chapterIdNode IsNot Nothing AndAlso chapterIdNode.text <> "" Then
            prefix = chapterIdNode.text & "."
        End If
        Dim i As Integer, n As Integer = 0
        For i = 0 To node.childNodes.length - 1
            Dim child As IXMLDOMNode = node.childNodes(i)
            If IsZENMEZONode(child) Then
                n = n + 1
                CType(child, IXMLDOMElement).setAttribute(FormsEvents.ChapterIdAttr, prefix & n)
                InitChapterIds(child)
            End If
        Next i
    End Sub

    ' ************
    ' * TraceEvent
    ' * Purpose:
    ' *  Writes an InfoPath data event to the trace listeners.
    ' ************
    Public Sub TraceEvent(ByVal e As DataDOMEvent)
        Dim parentName As String = ""
        If e.Parent IsNot Nothing Then parentName = e.Parent.nodeName
        System.Diagnostics.Trace.WriteLine(e.Operation & " " & e.Source.nodeName & " in " & parentName & " (site " & e.Site.nodeName & ")")
    End Sub

    ' ************
    ' * DisplayInfopathDocumentErrors
    ' * Purpose:
    ' *  Shows the form's errors in the error report dialog, until the user closes it.
    ' ************
    Public Sub DisplayInfopathDocumentErrors(ByVal doc As Microsoft.Office.Interop.InfoPath.SemiTrust.XDocument)
        Dim errorForm As New ErrorGridForm()
        errorForm.Errors = doc.Errors
        errorForm.ShowDialog()
        errorForm.Dispose()
    End Sub

    ' ZENMEZO nodes are the form's ns1 elements.
    Private Function IsZENMEZONode(ByVal node As IXMLDOMNode) As Boolean
        Return node.nodeType = DOMNodeType.NODE_ELEMENT And node.prefix = "ns1"
    End Function

    ' ************
    ' * IsZENMEZOLeafNode
    ' * Purpose:
    ' *  True for a ZENMEZO node with no ZENMEZO child node: its text is the object's own content.
    ' ************
    Public Function IsZENMEZOLeafNode(ByVal node As IXMLDOMNode) As Boolean
        If Not IsZENMEZONode(node) Then Return False
        Dim i As Integer
        For i = 0 To node.childNodes.length - 1
            If IsZENMEZONode(node.childNodes(i)) Then Return False
        Next i
        Return True
    End Function

    ' ************
    ' * GetZENMEZONodePath
    ' * Purpose:
    ' *  The path of a node for the user, from the top (or below <fromNode>) down to it: each
    ' *  element by name and chapter id, an attribute as @name.
    ' *  e.g. /Requirements_Module[1]/Requirement[1.2]/@TDMX_NAME
    ' ************
    Public Function GetZENMEZONodePath(ByVal node As IXMLDOMNode, ByVal fromNode As IXMLDOMNode) As String
        Dim path As String = ""
        Do While node IsNot Nothing AndAlso node IsNot fromNode
            Select Case node.nodeType
                Case DOMNodeType.NODE_ATTRIBUTE
                    path = "/@" & node.baseName & path
                    node = node.selectSingleNode("..")
                Case DOMNodeType.NODE_ELEMENT
                    Dim chapterIdNode As IXMLDOMNode = node.attributes.getNamedItem(FormsEvents.ChapterIdAttr)
                    If chapterIdNode IsNot Nothing Then
                        path = "/" & node.baseName & "[" & chapterIdNode.text & "]" & path
                    Else
                        path = "/" & node.baseName & path
                    End If
                    node = node.parentNode
                Case Else
                    node = node.parentNode
            End Select
        Loop
        Return path
    End Function

End Module
