Imports System.Runtime.InteropServices
''' <summary>
''' The suite's application properties, made by InitApplicationPrep with CreateObject under the
''' ProgId "AppProp" + product flag + company name (the one WhatNew.exe carries) + ".clsInit";
''' a product outside the four has no flag and gets this class itself.
''' Class_Initialize reads whether the product is sold through a dealer from the product folder's
''' localdata.ini (LOCAL, DealerShipProgram=1); OverRideDealerContactInfo keeps the dealer's details.
''' </summary>
<ProgId("AppPropWhatNew.clsInit")> Public Class clsInit
    Public IsDealerShipProgram As Boolean
    Public DealerId, DealerName, ContactNumber, ContactMailId, Website, HelpDocumentLink, ShortName As String

    Public Sub Class_Initialize()
        IsDealerShipProgram = readIniValue(prodpath & "\" & "localdata.ini", "LOCAL", "DealerShipProgram") = "1"
    End Sub

    Public Sub OverRideDealerContactInfo(ByVal vdid As String, ByVal vdname As String, ByVal vctno As String, ByVal vcml As String, ByVal vweb As String, ByVal vhepdoc As String, ByVal vshortname As String)
        DealerId = vdid
        DealerName = vdname
        ContactNumber = vctno
        ContactMailId = vcml
        Website = vweb
        HelpDocumentLink = vhepdoc
        ShortName = vshortname
    End Sub
End Class

<ProgId("AppPropRetailWhatNew.clsInit")> Public Class clsInitRetail
    Inherits clsInit
End Class

<ProgId("AppPropFNBWhatNew.clsInit")> Public Class clsInitFNB
    Inherits clsInit
End Class

<ProgId("AppPropDistWhatNew.clsInit")> Public Class clsInitDist
    Inherits clsInit
End Class

<ProgId("AppPropNTWhatNew.clsInit")> Public Class clsInitNT
    Inherits clsInit
End Class
