Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Constructed by the hospital-information fillers; no member is read.</summary>
    Public Class OpConsultDto
    End Class
End Namespace
