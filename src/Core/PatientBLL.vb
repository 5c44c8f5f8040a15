Namespace Cylaza.Sysatro.CAS.Core
    Public Class PatientBLL
        ''' <summary>True when the disease status DiseaseCode (DL: on dialysis) is recorded for the patient.</summary>
        Public Function CheckDiseasesStatus(ByVal PtNo As String, ByVal DiseaseCode As String) As Boolean
            Return DataAccess.GetDataTable("SELECT PT_NO FROM PATIENTDISEASESTATUS WHERE PT_NO = @p0 AND DI_CODE = @p1", PtNo, DiseaseCode).Rows.Count > 0
        End Function
    End Class
End Namespace
