' Stand-in for the POS's application-property object, a COM class of the POS product that cannot
' be had here. InitApplicationPrep creates it with CreateObject by its ProgId; the library reads
' only isMarketingPartner and IsDealerShipProgram: this POS is neither, so the company is Evvevo.
<Runtime.InteropServices.ProgId("RPOS7.ApplicationProperty")>
Public Class ApplicationProperty
    Public isMarketingPartner As Boolean = False
    Public IsDealerShipProgram As Boolean = False
End Class
