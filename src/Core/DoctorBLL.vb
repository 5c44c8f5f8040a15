Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Declares no members, so an instance offers only what Object gives.
    ''' </summary>
    Public Class DoctorBLL
    End Class
End Namespace
