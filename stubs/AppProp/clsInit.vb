' Stand-in for the suite's AppProp COM object (ProgId "AppPropRetailEvvevo.clsInit"), which the
' screen creates with CreateObject in InitApplicationPrep. This is no reseller or marketing-partner
' install, and dealer contact details handed to it are kept as given.
Namespace AppPropRetailEvvevo
    <System.Runtime.InteropServices.ProgId("AppPropRetailEvvevo.clsInit")>
    Public Class clsInit
        Public ReadOnly Property isMarketingPartner As Boolean = False
        Public ReadOnly Property IsDealerShipProgram As Boolean = False
        Public Property DealerContactInfo As String()

        Public Sub Class_Initialize()
        End Sub

        Public Sub OverRideDealerContactInfo(ByVal dealerId As String, ByVal dealerName As String, ByVal contactNo As String, ByVal contactMailId As String, ByVal website As String, ByVal helpDocLink As String, ByVal shortName As String)
            DealerContactInfo = {dealerId, dealerName, contactNo, contactMailId, website, helpDocLink, shortName}
        End Sub
    End Class
End Namespace
