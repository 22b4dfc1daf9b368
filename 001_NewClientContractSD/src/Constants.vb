' Shared constants hold the contract schema namespace, a declaration binding prefix c to it, and
' five URIs formed from that namespace plus a #-suffixed name.
Option Strict On
Option Explicit On

Module Constants
    Public Const cTYPES As Integer = 5

    Public Const cNAMESPACE As String = _
        "schemas.example.com/microsoft/demos/office11/contoso/pharmacontract"
    ''' <summary>
    ''' This is concatenated from cNAMESPACE at compile time, so it follows any change to that
    ''' constant.
    ''' </summary>
    Public Const cXMLNS As String = _
        "xmlns:c='" & cNAMESPACE & "'"

    ''' <summary>
    ''' These URIs repeat the namespace text literally instead of concatenating cNAMESPACE, so
    ''' editing cNAMESPACE leaves them unchanged.
    ''' </summary>
    Public Const cTITLE As String = "schemas.example.com/microsoft/demos/office11/contoso/pharmacontract#titlePage"
    Public Const cARTICLES As String = "schemas.example.com/microsoft/demos/office11/contoso/pharmacontract#articles"
    Public Const cGUARANTEE As String = "schemas.example.com/microsoft/demos/office11/contoso/pharmacontract#orderGuarantee"
    Public Const cSECTION As String = "schemas.example.com/microsoft/demos/office11/contoso/pharmacontract#section"
    Public Const cCONTRACT As String = "schemas.example.com/microsoft/demos/office11/contoso/pharmacontract#contract"

End Module
