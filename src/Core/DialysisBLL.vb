Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Look-ups of the dialysis unit. A search lists the rows whose description holds SearchVal, in any case,
    ''' ordered by description; an empty SearchVal lists all.
    ''' </summary>
    Public Class DialysisBLL
        Public Function GetDialysateType(ByVal SearchVal As String) As DataTable
            ' The search text is passed as @p0 and joined to the wildcards with ||, so a quote in
            ' it cannot change the query; % and _ typed by a user still act as LIKE wildcards.
            ' SearchVal "carb" gives the pattern '%carb%'. A Nothing SearchVal goes in as NULL,
            ' which makes the whole pattern NULL and returns no rows, unlike an empty string.
            Return DataAccess.GetDataTable("SELECT DT_CODE, DTC_DESC FROM DIALYSATETYPE WHERE DTC_DESC LIKE '%' || @p0 || '%' ORDER BY DTC_DESC", SearchVal)
        End Function

        Public Function GetDialyserType(ByVal SearchVal As String) As DataTable
            ' Reads DIALYSERTYPE but returns the same column names, DT_CODE and DTC_DESC, as the
            ' dialysate look-up, so callers can read both results the same way.
            Return DataAccess.GetDataTable("SELECT DT_CODE, DTC_DESC FROM DIALYSERTYPE WHERE DTC_DESC LIKE '%' || @p0 || '%' ORDER BY DTC_DESC", SearchVal)
        End Function

        Public Function GetMachineCode(ByVal SearchVal As String) As DataTable
            ' Rows are ordered by MAC_DESC, not by MA_CODE.
            Return DataAccess.GetDataTable("SELECT MA_CODE, MAC_DESC FROM DIALYSISMACHINE WHERE MAC_DESC LIKE '%' || @p0 || '%' ORDER BY MAC_DESC", SearchVal)
        End Function

        Public Function GetAnticoagulants(ByVal SearchVal As String) As DataTable
            Return DataAccess.GetDataTable("SELECT AC_CODE, ACC_DESC FROM ANTICOAGULANT WHERE ACC_DESC LIKE '%' || @p0 || '%' ORDER BY ACC_DESC", SearchVal)
        End Function

        ''' <summary>The types of the anticoagulant AntiCoag only.</summary>
        Public Function GetAntiCoagTypes(ByVal AntiCoag As String, ByVal SearchStr As String) As DataTable
            ' AntiCoag is compared with =, so it never matches partly: AntiCoag AC1 with SearchStr
            ' "cont" lists only AC1's types that contain "cont". Both conditions must hold.
            Return DataAccess.GetDataTable("SELECT AC_TYCODE, ACC_TYPE FROM ANTICOAGTYPE WHERE AC_CODE = @p0 AND ACC_TYPE LIKE '%' || @p1 || '%' ORDER BY ACC_TYPE", AntiCoag, SearchStr)
        End Function

        Public Function GetDialFrequency(ByVal SearchVal As String) As DataTable
            Return DataAccess.GetDataTable("SELECT DF_CODE, DFC_DESC FROM DIALFREQUENCY WHERE DFC_DESC LIKE '%' || @p0 || '%' ORDER BY DFC_DESC", SearchVal)
        End Function

        Public Function LoadAllSessions(ByVal SearchVal As String) As DataTable
            ' With SearchVal "ning", both Morning and Evening match, and the ordering by
            ' description returns Evening first.
            Return DataAccess.GetDataTable("SELECT DS_CODE, DSC_DESC FROM DIALSESSION WHERE DSC_DESC LIKE '%' || @p0 || '%' ORDER BY DSC_DESC", SearchVal)
        End Function

        ''' <summary>The groups of the haemodialysis check list.</summary>
        Public Function GetHemoDialysisGroups() As DataTable
            ' No values are passed, so the command has no parameters; ordering by HD_GID fixes the
            ' order of the groups.
            Return DataAccess.GetDataTable("SELECT HD_GID, HDC_GROUP FROM HDGROUP ORDER BY HD_GID")
        End Function

        Public Function GetHemoDialysisQuestions(ByVal GroupId As String) As DataTable
            ' GroupId is matched exactly, and HQ_ID orders the questions within the group.
            Return DataAccess.GetDataTable("SELECT HQ_ID, HQ_QUESTION FROM HDQUESTION WHERE HD_GID = @p0 ORDER BY HQ_ID", GroupId)
        End Function

        ''' <summary>The dialysis visits dated FromDate to ToDate of the consultant DoCode; an empty DoCode: every consultant's.</summary>
        Public Function GetDialysisPatients(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
            ' The dates are sent as yyyy-MM-dd text and compared with date(V.DVD_DATE), so any
            ' time part is ignored and both ends are inclusive: FromDate equal to ToDate takes
            ' that whole day. An empty or Nothing DoCode makes IFNULL(@p2, '') = '' true and drops
            ' the consultant filter. The inner join leaves out visits that have no PATIENT row.
            ' The left joins keep visits that lack a salutation, doctor or session, with those
            ' columns NULL.
            Return DataAccess.GetDataTable("SELECT V.DV_SLNO, V.PT_NO, V.DO_CODE, V.DVD_DATE, V.DVC_STATUS, V.DVC_CONFIRM, V.DVC_PENDTEST, V.IP_NO," &
                " P.PTC_PTNAME, P.PTC_SEX, P.PTC_PATIENTIMAGENAME, S.SAC_ALIAS, D.DOC_NAME, DS.DSC_DESC" &
                " FROM DIALYSISVISIT V JOIN PATIENT P ON P.PT_NO = V.PT_NO" &
                " LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE" &
                " LEFT JOIN DOCTOR D ON D.DO_CODE = V.DO_CODE" &
                " LEFT JOIN DIALSESSION DS ON DS.DS_CODE = V.DS_CODE" &
                " WHERE date(V.DVD_DATE) BETWEEN @p0 AND @p1 AND (IFNULL(@p2, '') = '' OR V.DO_CODE = @p2)" &
                " ORDER BY date(V.DVD_DATE), V.DV_SLNO", FromDate.ToString("yyyy-MM-dd"), ToDate.ToString("yyyy-MM-dd"), DoCode)
        End Function
    End Class
End Namespace
