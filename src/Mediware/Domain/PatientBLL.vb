Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Constructed by the hospital-information fillers; no member is called.</summary>
    Public Class PatientBLL
    End Class
End Namespace
