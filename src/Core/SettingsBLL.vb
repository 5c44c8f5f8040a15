Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core
    Public Class SettingsBLL
        ''' <summary>The bill counter with its outlet OU_CODE; an empty OutletCode narrows nothing.</summary>
        Public Function GetBillCounter(ByVal BillCounterCode As String, ByVal OutletCode As String) As DataTable
            ' An empty or Nothing OutletCode turns off the outlet test through IFNULL, so the
            ' counter is found by code alone; otherwise the counter must belong to that outlet.
            Return DataAccess.GetDataTable("SELECT BC_CODE, BCC_NAME, OU_CODE FROM BILLCOUNTER WHERE BC_CODE = @p0 AND (IFNULL(@p1, '') = '' OR OU_CODE = @p1)", BillCounterCode, OutletCode)
        End Function

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Returns a new settings object on each call without reading the database.
            Return New HospitalSettingsDto
        End Function
    End Class
End Namespace
