Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Declares no members, so an instance offers only what Object gives.
    ''' </summary>
    Public Class OutPatientBLL
    End Class
End Namespace
