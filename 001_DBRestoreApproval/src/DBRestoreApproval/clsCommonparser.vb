' Reads a PEER element out of an XML string through the MSXML SAX callbacks and turns it into an
' "address:port" string. ParseIP registers this instance as the content handler and parses the
' text. startElement, characters and endElement then share the flags and index fields: they walk
' the children IP, PORT, IDENTITY and LIC_NO in that order and collect their text. When PEER ends,
' a result is built if the IP, IDENTITY and LIC_NO fields all have text.
Option Strict Off
Option Explicit On

Imports MSXML2
Namespace DBRestoreApproval
Public Class clsCommonparser
	Implements IVBSAXContentHandler
	
	''' <summary>
	''' Index of the next expected child in peerdata, which is also the slot in peer_data that
	''' collects its text.
	''' </summary>
	Private i As Integer
    ''' <summary>
    ''' Expected child names in order. A child seen out of this order never matches, so its text is
    ''' not stored.
    ''' </summary>
    Dim peerdata(4) As String
	Private peerflag As Boolean
	Private pflag As Boolean
	''' <summary>
	''' Collected text, one slot per expected child. It is cleared at each PEER end.
	''' </summary>
	Dim peer_data(4) As String
	Private RemoteIP As String
	
	Public ReaderCtrl As IMXReaderControl
	
	Public Sub New()
		Class_Initialize()
	End Sub
	
	Private Sub Class_Initialize()
		
		Try
			
			peerdata(0) = "IP"
			peerdata(1) = "PORT"
			peerdata(2) = "IDENTITY"
			peerdata(3) = "LIC_NO"
			
			RemoteIP = ""
			
		Catch ex As Exception
			Call WriteErrorLog("clsCommonParrser", "endElement", ex.Message, True)
		End Try
	End Sub
	
	Public WriteOnly Property documentLocator() As IVBSAXLocator Implements IVBSAXContentHandler.documentLocator
		Set(ByVal Value As IVBSAXLocator)
			
		End Set
	End Property
	
	Public Sub endElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String) Implements IVBSAXContentHandler.endElement
		
		Try
			If (strQName = "PEER") Then
				
				If peer_data(0) <> "" And peer_data(2) <> "" And peer_data(3) <> "" Then
					RemoteIP = peer_data(0) & ":" & Val(peer_data(1))
				End If
				
				For k As Integer = 0 To 3
					peer_data(k) = ""
				Next k
				peerflag = False
				pflag = False
				
				i = 0
				Exit Sub
			End If
			
			If peerflag Then
				' Only the end of the currently expected child advances i, so nested or unknown
				' elements leave the position unchanged.
				If strQName = peerdata(i) Then
					pflag = False
					i = i + 1
				End If
			End If
			
		Catch ex As Exception
			Call WriteErrorLog("clsCommonParrser", "endElement", ex.Message, True)
		End Try
	End Sub
	
	Public Sub endDocument() Implements IVBSAXContentHandler.endDocument
		
	End Sub
	
	Public Sub endPrefixMapping(ByRef strPrefix As String) Implements IVBSAXContentHandler.endPrefixMapping
	End Sub
	
	Public Sub ignorableWhitespace(ByRef strChars As String) Implements IVBSAXContentHandler.ignorableWhitespace
	End Sub
	
	Public Sub processingInstruction(ByRef strTarget As String, ByRef strData As String) Implements IVBSAXContentHandler.processingInstruction
	End Sub
	
	Public Sub skippedEntity(ByRef strName As String) Implements IVBSAXContentHandler.skippedEntity
	End Sub
	
	Public Sub startDocument() Implements IVBSAXContentHandler.startDocument
		
	End Sub
	
	Public Sub startElement(ByRef strNamespaceURI As String, ByRef strLocalName As String, ByRef strQName As String, ByVal oAttributes As IVBSAXAttributes) Implements IVBSAXContentHandler.startElement
		
		Try
			
			If strQName = "PEER" Then
				peerflag = True
				i = 0
			End If
			
			If peerflag Then
				If strQName = peerdata(i) Then
					pflag = True
				End If
			End If
			
		Catch ex As Exception
			Call WriteErrorLog("SAX Parser", "startElement", ex.Message, True)
		End Try
	End Sub
	
	Public Sub startPrefixMapping(ByRef strPrefix As String, ByRef strURI As String) Implements IVBSAXContentHandler.startPrefixMapping
	End Sub
	
	Private Function get_SMSTYPEID(ByVal Stype As String) As Integer
		Dim retTypeID As Integer
				' Apostrophes are doubled so the name stays one SQL string literal. When no row
				' matches, Nothing converts to 0.
				retTypeID = Conobj.GetValueFromTbl("select TAS_ID from TA_SETTINGSLIST where TAS_NAME='" & Replace(Stype, "'", "''") & "' and TAS_STATUS='A'", SQLCONN)
		
		get_SMSTYPEID = retTypeID
		
	End Function
	
	Public Sub characters(ByRef strChars As String) Implements IVBSAXContentHandler.characters
		IVBSAXContentHandler_characters(strChars)
	End Sub
	
	Public Function ParseIP(ByVal lookup_Xml As String) As String
		' Declare the objects that will do the parsing
		Dim reader As MSXML2.SAXXMLReader30
		
		' Create an instance of the SAX reader
		reader = New SAXXMLReader30
		' External entities are turned off, so parsing uses only the given string.
		reader.putFeature("external-general-entities", False)
		reader.putFeature("external-parameter-entities", False)
		
		' Set Content Handler to the callback class's ContentHandler
		reader.contentHandler = Me
		
		' Parse the XML
		CType(reader, MSXML2.IVBSAXXMLReader).parse(lookup_Xml)
		
		' RemoteIP is cleared only in the constructor. A second call on the same instance with no
		' complete PEER returns the earlier result.
		ParseIP = RemoteIP
	End Function
	
	Private Sub IVBSAXContentHandler_characters(ByVal strChars As String)
		
		Try
			If peerflag And pflag Then
				' The SAX reader may deliver one text node in several pieces, so the text is
				' appended instead of assigned.
				peer_data(i) = peer_data(i) + strChars
			End If
		Catch ex As Exception
			Call WriteErrorLog("SAX Parser", "startElement", ex.Message, True)
		End Try
	End Sub
End Class
End Namespace
