' Stands in for the MSXML DOM COM component (ProgId Microsoft.XMLDOM), which 010's collectors create to read the
' embedded CIM-XML instances of a guest's KVP exchange items: async, loadXML and selectSingleNode(...).text, over
' System.Xml. The one MSXML pattern form the code uses, "child:text()", is read as the XPath "child::text()".
Imports System.Runtime.InteropServices
Imports System.Xml

<ProgId("Microsoft.XMLDOM")>
Public Class DOMDocument
    Private ReadOnly doc As New XmlDocument

    Public Property async As Boolean = True

    Public Function loadXML(ByVal bstrXML As String) As Boolean
        Try
            doc.LoadXml(bstrXML)
            Return True
        Catch ex As XmlException
            doc.RemoveAll()
            Return False
        End Try
    End Function

    Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
        Dim node As XmlNode = doc.SelectSingleNode(queryString.Replace("child:text()", "child::text()"))
        Return If(node Is Nothing, Nothing, New IXMLDOMNode(node))
    End Function
End Class

Public Class IXMLDOMNode
    Private ReadOnly node As XmlNode

    Friend Sub New(ByVal node As XmlNode)
        Me.node = node
    End Sub

    Public ReadOnly Property text As String
        Get
            Return node.InnerText
        End Get
    End Property
End Class
