' Declares a COM-imported, type-embedded view of the MSXML SAX reader interface that exposes only
' its content handler property and its parse method, each bound to the COM dispatch ID given.
Namespace MSXML2
<System.Runtime.InteropServices.ComImport(),  _
 System.Runtime.InteropServices.TypeIdentifier(),  _
 System.Runtime.InteropServices.Guid("8C033CAA-6CD6-4F73-B728-4531AF74945F")>  _
Public Interface IVBSAXXMLReader
    
    <System.Runtime.InteropServices.DispIdAttribute(1287)>  _
    Property contentHandler() As IVBSAXContentHandler
    
    '''<summary>
    '''parse ( optional varInput )
    '''</summary>
    <System.Runtime.InteropServices.DispIdAttribute(1292)>  _
    Sub parse(<System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Optional(), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal varInput As Object)
    
End Interface
End Namespace
