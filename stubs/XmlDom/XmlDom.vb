' Stand-in for MSXML's Microsoft.XMLDOM COM object: the members 010's HyperVFunctions calls (async, loadXML,
' selectSingleNode and the node's text), over System.Xml. Its XSL patterns are read as XPath, with the
' pattern axis "child:" written as XPath's "child::".
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace MSXML
    <ProgId("Microsoft.XMLDOM"), ComVisible(True)>
    Public Class DOMDocument
        Private ReadOnly _document As New XmlDocument()

        Public Property async As Boolean = True

        Public Function loadXML(ByVal xml As String) As Boolean
            Try
                _document.LoadXml(xml)
                Return True
            Catch ex As XmlException
                _document.RemoveAll()
                Return False
            End Try
        End Function

        Public Function selectSingleNode(ByVal pattern As String) As Object
            Dim node As XmlNode = _document.SelectSingleNode(pattern.Replace("child:text()", "child::text()"))
            If node Is Nothing Then Return Nothing
            Return New DOMNode(node)
        End Function
    End Class

    Public Class DOMNode
        Private ReadOnly _node As XmlNode

        Friend Sub New(ByVal node As XmlNode)
            _node = node
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return _node.InnerText
            End Get
        End Property
    End Class
End Namespace
