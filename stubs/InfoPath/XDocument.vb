' Stand-in for InfoPath's form document objects (Microsoft.Office.Interop.InfoPath.SemiTrust): the
' host program is not available, so a document is an XML file loaded with System.Xml. The host (an
' example or a test) opens it, adds its data objects and answers the UI: Alert records the
' message, Confirm records the question and returns ConfirmAnswer.
Imports System.Collections.Generic
Imports System.Xml

Namespace Microsoft.Office.Interop.InfoPath.SemiTrust

    Public Enum XdConfirmButtons
        xdYesNo = 4
    End Enum

    Public Enum XdConfirmChoice
        xdNo = 0
        xdYes = 1
    End Enum

    ' The running host program; the form code takes it but calls nothing on it.
    Public Class Application
    End Class

    Public Class XDocument
        Private ReadOnly _URI As String
        Private ReadOnly _DOM As IXMLDOMDocument
        Private ReadOnly _DataObjects As New DataObjectsCollection()
        Private ReadOnly _UI As New UIObject()
        Private ReadOnly _Errors As New ErrorsCollection()

        ' Opens the form document at the path or URI given.
        Public Sub New(ByVal uri As String)
            _URI = uri
            Dim doc As New XmlDocument()
            doc.PreserveWhitespace = True
            doc.Load(uri)
            _DOM = CType(DOMNode.Wrap(doc), IXMLDOMDocument)
        End Sub

        Public ReadOnly Property URI() As String
            Get
                Return _URI
            End Get
        End Property

        Public ReadOnly Property DOM() As IXMLDOMDocument
            Get
                Return _DOM
            End Get
        End Property

        Public ReadOnly Property DataObjects() As DataObjectsCollection
            Get
                Return _DataObjects
            End Get
        End Property

        Public ReadOnly Property UI() As UIObject
            Get
                Return _UI
            End Get
        End Property

        Public ReadOnly Property Errors() As ErrorsCollection
            Get
                Return _Errors
            End Get
        End Property
    End Class

    ' A secondary data source of the form, loaded from its own XML file.
    Public Class DataObject
        Private ReadOnly _Name As String
        Private ReadOnly _DOM As IXMLDOMDocument

        Friend Sub New(ByVal name As String, ByVal uri As String)
            _Name = name
            Dim doc As New XmlDocument()
            doc.Load(uri)
            _DOM = CType(DOMNode.Wrap(doc), IXMLDOMDocument)
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property DOM() As IXMLDOMDocument
            Get
                Return _DOM
            End Get
        End Property
    End Class

    Public Class DataObjectsCollection
        Private ReadOnly Items As New List(Of DataObject)

        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As DataObject
            Get
                Return Items(index)
            End Get
        End Property

        ' Host side: the form template declares the data object and where its data comes from.
        Public Function Add(ByVal name As String, ByVal uri As String) As DataObject
            Dim obj As New DataObject(name, uri)
            Items.Add(obj)
            Return obj
        End Function
    End Class

    Public Class UIObject
        ' Host side: what the form showed, and the answer the user gives to Confirm.
        Public ReadOnly Alerts As New List(Of String)
        Public ReadOnly Confirms As New List(Of String)
        Public ConfirmAnswer As XdConfirmChoice = XdConfirmChoice.xdNo

        Public Sub Alert(ByVal message As String)
            Alerts.Add(message)
        End Sub

        Public Function Confirm(ByVal message As String, ByVal buttons As XdConfirmButtons) As XdConfirmChoice
            Confirms.Add(message)
            Return ConfirmAnswer
        End Function
    End Class

    Public Class ErrorObject
        Private ReadOnly _Node As IXMLDOMNode
        Private ReadOnly _Short As String
        Private ReadOnly _Detailed As String

        Friend Sub New(ByVal node As IXMLDOMNode, ByVal shortMessage As String, ByVal detailedMessage As String)
            _Node = node
            _Short = shortMessage
            _Detailed = detailedMessage
        End Sub

        Public ReadOnly Property Node() As IXMLDOMNode
            Get
                Return _Node
            End Get
        End Property

        Public ReadOnly Property ShortErrorMessage() As String
            Get
                Return _Short
            End Get
        End Property

        Public ReadOnly Property DetailedErrorMessage() As String
            Get
                Return _Detailed
            End Get
        End Property
    End Class

    Public Class ErrorsCollection
        Private ReadOnly Items As New List(Of ErrorObject)

        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ErrorObject
            Get
                Return Items(index)
            End Get
        End Property

        Friend Sub Add(ByVal err As ErrorObject)
            Items.Add(err)
        End Sub

        ' Host side: the host drops a form's errors before it validates the form again.
        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

End Namespace
