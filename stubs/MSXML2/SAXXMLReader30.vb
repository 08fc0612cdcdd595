' Stand-in for MSXML2's SAX reader (COM, not on this machine): SAXXMLReader30 and the SAX
' interfaces clsCommonparser implements or names, with only the members 001 uses. It is compiled
' into 001's program so that the reader implements the program's own MSXML2.IVBSAXXMLReader; it
' parses with System.Xml and calls the content handler.
Imports System.IO
Imports System.Xml

Namespace MSXML2
    Public Interface IVBSAXLocator
    End Interface

    Public Interface IVBSAXAttributes
    End Interface

    Public Interface IMXReaderControl
    End Interface

    Public Interface IVBSAXContentHandler
        WriteOnly Property documentLocator() As IVBSAXLocator
        Sub startDocument()
        Sub endDocument()
        Sub startPrefixMapping(ByRef strPrefix As String, ByRef strURI As String)
        Sub endPrefixMapping(ByRef strPrefix As String)
        Sub startElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String, ByVal oAttributes As IVBSAXAttributes)
        Sub endElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String)
        Sub characters(ByRef strChars As String)
        Sub ignorableWhitespace(ByRef strChars As String)
        Sub processingInstruction(ByRef strTarget As String, ByRef strData As String)
        Sub skippedEntity(ByRef strName As String)
    End Interface

    Public Class SAXXMLReader30
        Implements IVBSAXXMLReader

        Private handler As IVBSAXContentHandler
        Private externalEntities As Boolean = True

        Public Property contentHandler() As IVBSAXContentHandler Implements IVBSAXXMLReader.contentHandler
            Get
                Return handler
            End Get
            Set(ByVal value As IVBSAXContentHandler)
                handler = value
            End Set
        End Property

        ''' <summary>"external-general-entities" and "external-parameter-entities" set to False stop
        ''' the reader from fetching anything outside the document.</summary>
        Public Sub putFeature(ByVal strName As String, ByVal fValue As Boolean)
            If strName Like "external-*-entities" Then externalEntities = externalEntities And fValue
        End Sub

        ''' <summary>Parses an XML string and reports its elements and text to the handler.</summary>
        Public Sub parse(ByVal varInput As Object) Implements IVBSAXXMLReader.parse
            Dim settings As New XmlReaderSettings()
            settings.DtdProcessing = If(externalEntities, DtdProcessing.Parse, DtdProcessing.Ignore)
            If Not externalEntities Then settings.XmlResolver = Nothing
            Using reader As XmlReader = XmlReader.Create(New StringReader(CStr(varInput)), settings)
                handler.startDocument()
                While reader.Read()
                    Dim ns As String = reader.NamespaceURI, local As String = reader.LocalName, qname As String = reader.Name
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            Dim empty As Boolean = reader.IsEmptyElement
                            handler.startElement(ns, local, qname, Nothing)
                            If empty Then handler.endElement(ns, local, qname)
                        Case XmlNodeType.EndElement
                            handler.endElement(ns, local, qname)
                        Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.SignificantWhitespace
                            Dim text As String = reader.Value
                            handler.characters(text)
                        Case XmlNodeType.Whitespace
                            Dim text As String = reader.Value
                            handler.ignorableWhitespace(text)
                    End Select
                End While
                handler.endDocument()
            End Using
        End Sub
    End Class
End Namespace
