Namespace Cylaza.Sysatro.CAS.Core
    Public Class MedicineBLL
        ''' <summary>
        ''' The medicines billed to the patient by the doctor whose name holds every word of Filter (ItemCode, ItemName),
        ''' or with Generic their generics (GenericCode, GenericName). An empty BillNo or OutletCode narrows nothing.
        ''' </summary>
        Public Function GetBilledMedicine(ByVal PtNo As String, ByVal DoCode As String, ByVal BillNo As String, ByVal OutletCode As String, ByVal Filter As String, ByVal Generic As Boolean) As DataTable
            Dim Values As New List(Of Object) From {PtNo, DoCode, BillNo, OutletCode}
            Dim NameColumn As String = If(Generic, "G.GNC_NAME", "I.ITC_NAME")
            Dim Sql As String = If(Generic, "SELECT DISTINCT G.GN_CODE AS GenericCode, G.GNC_NAME AS GenericName", "SELECT DISTINCT I.IT_CODE AS ItemCode, I.ITC_NAME AS ItemName") &
                " FROM BILL B JOIN BILLITEM BI ON BI.BL_NO = B.BL_NO JOIN ITEM I ON I.IT_CODE = BI.IT_CODE" &
                If(Generic, " JOIN GENERIC G ON G.GN_CODE = I.GN_CODE", "") &
                " WHERE B.PT_NO = @p0 AND B.DO_CODE = @p1 AND (IFNULL(@p2, '') = '' OR B.BL_NO = @p2) AND (IFNULL(@p3, '') = '' OR B.OU_CODE = @p3)"
            For Each Word As String In Filter.Split(" "c)
                If Word <> "" Then
                    Sql &= " AND " & NameColumn & " LIKE @p" & Values.Count
                    Values.Add("%" & Word & "%")
                End If
            Next
            Return DataAccess.GetDataTable(Sql & " ORDER BY " & NameColumn, Values.ToArray())
        End Function
    End Class
End Namespace
