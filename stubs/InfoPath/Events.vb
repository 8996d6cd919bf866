' Stand-in for the event objects InfoPath (host program, not available here) hands to form code
' (Microsoft.Office.Interop.InfoPath.SemiTrust). The host that raises an event creates it.
Namespace Microsoft.Office.Interop.InfoPath.SemiTrust

    Public Class DocEvent
        Private ReadOnly _XDocument As XDocument

        Public Sub New(ByVal doc As XDocument)
            _XDocument = doc
        End Sub

        Public ReadOnly Property XDocument() As XDocument
            Get
                Return _XDocument
            End Get
        End Property
    End Class

    Public Class DocReturnEvent
        Inherits DocEvent

        Public Sub New(ByVal doc As XDocument)
            MyBase.New(doc)
        End Sub
    End Class

    Public Class SaveEvent
        Inherits DocEvent

        Private ReadOnly _IsSaveAs As Boolean
        Private ReadOnly _FileName As String
        Public IsCancelled As Boolean = False
        Public ReturnStatus As Boolean = False

        ' fileName: where the host saves the form when asked to.
        Public Sub New(ByVal doc As XDocument, ByVal isSaveAs As Boolean, ByVal fileName As String)
            MyBase.New(doc)
            _IsSaveAs = isSaveAs
            _FileName = fileName
        End Sub

        Public ReadOnly Property IsSaveAs() As Boolean
            Get
                Return _IsSaveAs
            End Get
        End Property

        Public ReadOnly Property FileName() As String
            Get
                Return _FileName
            End Get
        End Property

        ' Saves the form's XML to FileName.
        Public Function PerformSaveOperation() As Boolean
            CType(CType(XDocument.DOM, DOMNode).XmlNode, System.Xml.XmlDocument).Save(_FileName)
            Return True
        End Function
    End Class

    Public Class DataDOMEvent
        Inherits DocEvent

        Private ReadOnly _Operation As String
        Private ReadOnly _Site As IXMLDOMNode
        Private ReadOnly _Source As IXMLDOMNode
        Private ReadOnly _Parent As IXMLDOMNode
        Public ReturnMessage As String = ""
        Public ReturnStatus As Boolean = True

        ' operation: "Insert", "Delete" or "Update"; site: the node the handler is bound to;
        ' source: the node changed; parent: its parent (for an attribute's text, the attribute).
        Public Sub New(ByVal doc As XDocument, ByVal operation As String, ByVal site As IXMLDOMNode, ByVal source As IXMLDOMNode, ByVal parent As IXMLDOMNode)
            MyBase.New(doc)
            _Operation = operation
            _Site = site
            _Source = source
            _Parent = parent
        End Sub

        Public ReadOnly Property Operation() As String
            Get
                Return _Operation
            End Get
        End Property

        Public ReadOnly Property Site() As IXMLDOMNode
            Get
                Return _Site
            End Get
        End Property

        Public ReadOnly Property Source() As IXMLDOMNode
            Get
                Return _Source
            End Get
        End Property

        Public ReadOnly Property Parent() As IXMLDOMNode
            Get
                Return _Parent
            End Get
        End Property

        ' Adds an error on the node to the document's Errors.
        Public Function ReportError(ByVal varNode As IXMLDOMNode, ByVal shortMessage As String, ByVal siteIndependent As Boolean, ByVal detailedMessage As String, ByVal errorCode As Integer, ByVal type As String) As ErrorObject
            Dim err As New ErrorObject(varNode, shortMessage, detailedMessage)
            XDocument.Errors.Add(err)
            Return err
        End Function
    End Class

End Namespace
