Imports System.Xml

Namespace Global.vpwidget
    ''' <summary>
    ''' A view file element that knows the line it came from.
    ''' </summary>
    Public Class xmlelement2
        Inherits XmlElement
        Public line As Integer
        Public Sub New(ByVal prefix As String, ByVal localName As String, ByVal ns As String, ByVal doc As XmlDocument, ByVal l As Integer)
            MyBase.New(prefix, localName, ns, doc)
            line = l
        End Sub
    End Class

    ''' <summary>
    ''' An XML document whose elements are xmlelement2, with their source lines when loaded
    ''' from a file.
    ''' </summary>
    Public Class xmldocument2
        Inherits XmlDocument
        Private rd As IXmlLineInfo
        Public Overrides Function CreateElement(ByVal prefix As String, ByVal localName As String, ByVal namespaceURI As String) As XmlElement
            Return New xmlelement2(prefix, localName, namespaceURI, Me, If(rd Is Nothing, 0, rd.LineNumber))
        End Function
        ''' <summary>
        ''' Attribute names that are not valid XML names are written encoded in view files, as the
        ''' element names are; they are read back decoded.
        ''' </summary>
        Public Overrides Function CreateAttribute(ByVal prefix As String, ByVal localName As String, ByVal namespaceURI As String) As XmlAttribute
            Return MyBase.CreateAttribute(prefix, If(rd Is Nothing, localName, XmlConvert.DecodeName(localName)), namespaceURI)
        End Function
        Public Overrides Sub Load(ByVal filename As String)
            Using r As New XmlTextReader(filename)
                rd = r
                Try
                    MyBase.Load(r)
                Finally
                    rd = Nothing
                End Try
            End Using
        End Sub
    End Class
End Namespace
