Imports System.Web.Services
Imports System.Web.Script.Services
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Data

Partial Public Class RadiologyAjaxRequest
    Inherits System.Web.UI.Page

#Region "Page Load"
    ''' <summary>
    ''' Answers AJAX lookups from the radiology and dialysis screens and sends back ready-made HTML
    ''' fragments, not data, which the client drops into the page. Page_Load picks one handler by
    ''' the ReqType request value; each handler calls a business-layer class for a DataTable and
    ''' builds markup in a StringBuilder. The markup carries onclick calls and data- attributes that
    ''' client script reads back. The whole fragment is written with a single Response.Write at the
    ''' end, so an exception part-way through writes nothing and is only logged. The handlers share
    ''' no state; only SetBillCounterAndOutLet changes anything, and it changes the user's Session.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim UserID As String = "" : Dim MacName As String = "" : Dim MacIP As String = "" : Dim MacMAC As String = ""
        Dim GenFun As New GenFunction
        Try
            ' Request(...) looks in the query string, form, cookies and server variables in turn.
            ' An unknown or missing ReqType matches no Case, so the response is left empty and no
            ' error is logged.
            Select Case Request("ReqType")
                Case "SetBillCounterAndOutLet"
                    ' The string this returns is thrown away here, and the handler writes nothing
                    ' to the response. The client only gets an empty reply once the Session values
                    ' are set.
                    SetBillCounterAndOutLet(Request("BillCounter"))
                Case "GetDialiserType"
                    GetDialiserType(Request("SearchVal"))
                Case "GetMachine"
                    GetMachine(Request("SearchVal"))
                Case "GetAllDialysateType"
                    GetAllDialysateType(Request("SearchVal"))
                Case "GetAntiCoagulants"
                    GetAntiCoagulants(Request("SearchVal"))
                Case "GetAntiCoagTypes"
                    GetAntiCoagTypes(Request("AntiCoag"), Request("SearchStr"))
                Case "GetDialysisFrequency"
                    GetDialysisFrequency(Request("SearchVal"))
                Case "GetAllDialysissessions"
                    GetAllDialysissessions(Request("SearchVal"), Request("Controlid"))
                Case "Dial_GetAllCheckList"
                    Dial_GetAllCheckList()
                Case "Dial_GetAllDialysisPAtients"
                    Dial_GetAllDialysisPAtients(Request("DoCode"), Request("FromDate"), Request("ToDate"))
                Case "GetAllMedicines"
                    GetAllMedicines(Request("Pt_No"), Request("Do_Code"), Request("mode"), Request("filter"))
            End Select
        Catch ex As Exception
            Dim GenFx As New GenFunction
            ' Only SetBillCounterAndOutLet has no Try block of its own, so its exceptions end up
            ' here. GetCurrentMethod().Name logs "Page_Load", not the handler that failed.
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

#Region "Dialysis"
    ''' <summary>
    ''' Builds the dialyser-type suggestion list. Each item calls the client function
    ''' InsertDialyserType(description, code) when clicked. The other single-list lookups below
    ''' follow this same pattern with their own column names.
    ''' </summary>
    Private Sub GetDialiserType(Optional ByVal SearchVal As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            ' A missing SearchVal parameter arrives as Nothing and not as "", because the Optional
            ' default only applies when the argument is left out entirely.
            Dim dt As DataTable = DialysisBll.GetDialyserType(SearchVal)
            ' A Nothing table and an empty table both take the "No Data Found" branch, so the
            ' client always gets a list it can show.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    ' Highlighting escapes only dots; any other regex metacharacter in the search
                    ' text still acts as pattern syntax. The replacement inserts SearchVal as
                    ' typed, so searching "hep" turns "HEPARIN" into "<span
                    ' style='color:red'>hep</span>ARIN". An empty search matches at every position
                    ' and inserts empty spans, which change nothing visible.
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDialyserType('" & dr("DTC_DESC") & "','" & dr("DT_CODE") & "');"">" & Regex.Replace(dr("DTC_DESC").ToString(), SearchVal.Replace(".", "\."), "<span style='color:red'>" & SearchVal & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            ' Writing only after the loop means an exception in any row, such as SearchVal being
            ' Nothing here, leaves the response blank.
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for dialysis machines, using MAC_DESC/MA_CODE and the client function
    ''' InsertDialysisMachine.
    ''' </summary>
    Private Sub GetMachine(Optional ByVal SearchVal As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            Dim dt As DataTable = DialysisBll.GetMachineCode(SearchVal)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDialysisMachine('" & dr("MAC_DESC") & "','" & dr("MA_CODE") & "');"">" & Regex.Replace(dr("MAC_DESC").ToString(), SearchVal.Replace(".", "\."), "<span style='color:red'>" & SearchVal & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for dialysate types. The code column is read as "DT_code"; DataRow column
    ''' lookup by name ignores case, so this still reaches a DT_CODE column.
    ''' </summary>
    Private Sub GetAllDialysateType(Optional ByVal SearchVal As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            Dim dt As DataTable = DialysisBll.GetDialysateType(SearchVal)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDialysateType('" & dr("DTC_DESC") & "','" & dr("DT_code") & "');"">" & Regex.Replace(dr("DTC_DESC").ToString(), SearchVal.Replace(".", "\."), "<span style='color:red'>" & SearchVal & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for anticoagulants, using ACC_DESC/AC_CODE and the client function
    ''' InsertAnticoagulants.
    ''' </summary>
    Private Sub GetAntiCoagulants(Optional ByVal SearchVal As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            Dim dt As DataTable = DialysisBll.GetAnticoagulants(SearchVal)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertAnticoagulants('" & dr("ACC_DESC") & "','" & dr("AC_CODE") & "');"">" & Regex.Replace(dr("ACC_DESC").ToString(), SearchVal.Replace(".", "\."), "<span style='color:red'>" & SearchVal & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Lists the subtypes of one anticoagulant. AntiCoag narrows the rows in the business layer,
    ''' and only SearchStr is used for highlighting.
    ''' </summary>
    Private Sub GetAntiCoagTypes(ByVal AntiCoag As String, Optional ByVal SearchStr As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            Dim dt As DataTable = DialysisBll.GetAntiCoagTypes(AntiCoag, SearchStr)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    ' The displayed and passed value is ACC_Type, so the client's
                    ' InsertAnticoagTypes gets the type text and AC_TYCODE.
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertAnticoagTypes('" & dr("ACC_Type") & "','" & dr("AC_TYCODE") & "');"">" & Regex.Replace(dr("ACC_Type").ToString(), SearchStr.Replace(".", "\."), "<span style='color:red'>" & SearchStr & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern for dialysis frequency. SearchVal is ByRef, but nothing here assigns to it, so
    ''' the caller's value is not changed.
    ''' </summary>
    Private Sub GetDialysisFrequency(Optional ByRef SearchVal As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            Dim dt As DataTable = DialysisBll.GetDialFrequency(SearchVal)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDialFrequency('" & dr("DFC_DESC") & "','" & dr("DF_CODE") & "');"">" & Regex.Replace(dr("DFC_DESC").ToString(), SearchVal.Replace(".", "\."), "<span style='color:red'>" & SearchVal & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lists dialysis sessions. Controlid is passed through as a third argument to the client
    ''' function, so the caller can say which page control should get the chosen session.
    ''' </summary>
    Private Sub GetAllDialysissessions(Optional ByRef SearchVal As String = "", Optional ByVal Controlid As String = "")
        Dim GenFx As New GenFunction
        Try
            Dim DialysisBll As New DialysisBLL
            Dim builder As New StringBuilder
            Dim dt As DataTable = DialysisBll.LoadAllSessions(SearchVal)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
                For Each dr As DataRow In dt.Rows
                    ' The client function called here is InsertDialFrequency, the same one the
                    ' frequency list uses, now with three arguments.
                    builder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDialFrequency('" & dr("DSC_DESC") & "','" & dr("DS_CODE") & "','" & Controlid & "');"">" & Regex.Replace(dr("DSC_DESC").ToString(), SearchVal.Replace(".", "\."), "<span style='color:red'>" & SearchVal & "</span>", RegexOptions.IgnoreCase) & "</a></li>")
                Next
                builder.AppendLine("</Ul>")
            Else
                builder.AppendLine("<Ul>")
                builder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the hemodialysis checklist: one header per question group, then that group's
    ''' questions laid out in a table. Data attributes carry the group and question ids for client
    ''' script.
    ''' </summary>
    Private Sub Dial_GetAllCheckList()
        Dim GenFx As New GenFunction
        Dim DialysisBll As New DialysisBLL
        Dim builder As New StringBuilder
        Dim dtGroups As New DataTable
        Try
            builder.AppendLine("     <div>")
            ' Unlike the lookups, this has no Nothing check. A Nothing result throws on Rows and
            ' ends in the Catch with nothing written.
            dtGroups = DialysisBll.GetHemoDialysisGroups
            If dtGroups.Rows.Count > 0 Then
                builder.AppendLine("<div>")
                For Each drM As DataRow In dtGroups.Rows
                    builder.AppendLine("<div id='divGroup'> ")
                    ' data-grpcode is written without quotes, so it holds together only while
                    ' HD_GID contains no spaces once trimmed.
                    builder.AppendLine("<div class='divGropHead' style='color: #F8F7F7;background: #3C98EC;display: inline-block;padding: 5px 10px;border-radius: 0px 25px 25px 0px;' data-grpcode=" & drM("HD_GID").ToString().Trim & ">")
                    builder.AppendLine("" & drM("HDC_GROUP").ToString.ToUpper & "")
                    builder.AppendLine("</div>")
                    Dim dtQues As New DataTable
                    ' One business-layer query per group, so the number of round trips grows with
                    ' the number of groups.
                    dtQues = DialysisBll.GetHemoDialysisQuestions(drM("HD_GID").ToString().Trim)
                    If dtQues.Rows.Count > 0 Then
                        builder.AppendLine("<table>")
                        ' counter counts the question cells in the current table row; the code
                        ' starts a new row after every third question.
                        Dim counter As Integer = 0
                        builder.AppendLine("<tr>")
                        builder.AppendLine("<td style='width: 25%;'>")
                        For Each dr As DataRow In dtQues.Rows
                            counter = counter + 1
                            builder.AppendLine("<div class='divCheckList' data-chkCode=" & dr("HQ_ID").ToString().Trim & ">")
                            builder.AppendLine("" & dr("HQ_QUESTION").ToString.ToUpper & "")
                            builder.AppendLine("</div>")
                            builder.AppendLine("</td>")
                            ' Worked case: with 4 questions the first row holds Q1–Q3, and then a
                            ' new row opens with Q4. With 3 questions a new row still opens, but
                            ' it only gets the empty trailing cell.
                            If counter = 3 Then
                                builder.AppendLine("</tr>")
                                builder.AppendLine("<tr>")
                                counter = 0
                            End If
                            ' A cell is opened after every question, so the last one stays open
                            ' and empty. It is closed after the loop, which keeps the td/tr tags
                            ' balanced.
                            builder.AppendLine("<td  style='width: 25%;'>")
                        Next
                        builder.AppendLine("</td>")
                        builder.AppendLine("</tr>")
                        builder.AppendLine("</table>")
                    End If
                    builder.AppendLine("</div>")
                Next
                builder.AppendLine("</div>")
            End If
            builder.AppendLine("     </div>")
            ' Response.Write(Object) writes the builder's ToString() output.
            Response.Write(builder)
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Builds the dialysis dashboard: a pending table (statuses N, A, S), a completed table (status
    ''' C), and a summary panel of counts. All three come from one DataTable fetched once for a date
    ''' range.
    ''' </summary>
    Private Sub Dial_GetAllDialysisPAtients(ByVal DoCode As String, ByVal FromDate As String, Optional ByVal ToDate As String = "")
        Dim GenFx As New GenFunction
        Dim DialysisBll As New DialysisBLL
        Dim OpNursingBll As New OutPatientBLL
        Dim DoctorBll As New DoctorBLL
        Dim dt As New DataTable
        Dim builder As New StringBuilder
        Dim RegDate As Date
        Dim UptoDate As Date
        Dim Flag As String = "Y"
        Dim addVarible As String = ""
        Dim slno As Integer = 0
        Dim SettingsBll As New SettingsBLL
        Dim HosDto As New HospitalSettingsDto
        Dim RefBll As New ReferenceBLL
        Dim InvBll As New InvestigationBLL
        Dim PatientBll As New PatientBLL
        Try
            ' An empty or unparseable FromDate (expected as dd/MM/yyyy) falls back to today's
            ' date.
            If FromDate = "" Then
                RegDate = Date.Today
            Else
                If GenFx.ConvertToDate(FromDate, RegDate, "dd/MM/yyyy") = False Then
                    RegDate = Date.Today
                End If
            End If
            ' An empty or bad ToDate falls back to RegDate, so by default the range is the single
            ' day RegDate.
            If ToDate = "" Then
                UptoDate = RegDate
            Else
                If GenFx.ConvertToDate(ToDate, UptoDate, "dd/MM/yyyy") = False Then
                    UptoDate = RegDate
                End If
            End If
            ' HosDto is loaded here but not read later in this method.
            HosDto = SettingsBll.GetHospitalSettings()
            ' RegDate is turned into text with the server culture's default date format, not
            ' dd/MM/yyyy, and the value attribute is not quoted.
            builder.AppendLine("<input id='hiddate' runat='server' value=" & RegDate & " type='hidden'/>")
            builder.AppendLine("<div id='DivDashBoardOP' class='LGShadow'>")
            builder.AppendLine("   <h1>Today's dialysis patients </h1>")
            dt = DialysisBll.GetDialysisPatients(DoCode, RegDate, UptoDate)
            ' data-visitdate holds the raw FromDate text, so it is empty when the client sent no
            ' date, even though RegDate fell back to today.
            builder.AppendLine("<div id='DialysisRequestView' style='left:50%;' data-visitdate='" & FromDate & "'>Dialysis Requests</div>")
            builder.AppendLine("   	<div id='DivOutPatListPending'>")
            builder.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpWaiting'>")
            builder.AppendLine("    <thead>")
            builder.AppendLine("      <tr>")
            builder.AppendLine("        <th align='center'>Sl#</th>")
            builder.AppendLine("        <th>Patient ID</th>")
            builder.AppendLine("        <th>Patient Name</th>")
            builder.AppendLine("        <th>Gender</th>")
            builder.AppendLine("        <th>Consultant</th>")
            builder.AppendLine("        <th>Session</th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("      </tr>")
            builder.AppendLine("     </thead>")
            builder.AppendLine("     <tbody>")
            ' slno numbers the rows of this table and later tells whether any row was written. It
            ' is reset before the completed table for the same use.
            slno = 0
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' DataTable.Select with an IN filter gives rows whose status is N, A or S. Rows
                ' with a null or other status show in neither table but are still counted in the
                ' summary total.
                For Each dr As DataRow In dt.Select("DVC_STATUS in ('N','A','S')")
                    slno = slno + 1
                    builder.AppendLine("<tr>")
                    builder.AppendLine("<td>" & slno & "</td>")
                    ' Each row writes ten cells in header order: Sl#, ID, name, gender,
                    ' consultant, session, status legend, confirm icon, badges, view link.
                    If Not IsDBNull(dr("PT_NO")) Then
                        builder.AppendLine("<td>" & dr("PT_NO") & "</td>")
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    builder.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")
                    ' Rows with no image name show a placeholder. Otherwise the photo URL is built
                    ' from Profile.BaseWebPath and the stored file name.
                    If IsDBNull(dr("PTC_PATIENTIMAGENAME")) Then
                        builder.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                    Else
                        builder.AppendLine("<img src='" & Profile.BaseWebPath & "/PatientPhoto/" & dr("PTC_PATIENTIMAGENAME") & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                    End If
                    ' Dots are stripped from the salutation alias and ". " is added back, so "Mr."
                    ' and "Mr" both come out as "Mr. " before the name.
                    builder.AppendLine("" & dr("sac_alias").ToString.Replace(".", "") & ". " & dr("PTC_PTNAME") & "</td>")
                    builder.AppendLine("<td>" & GenFx.GetGender(dr("PTC_SEX")) & "</td>")
                    If Not IsDBNull(dr("DOC_NAME")) Then
                        ' StrConv with vbProperCase capitalises each word, e.g. "JOHN SMITH"
                        ' becomes "John Smith".
                        builder.AppendLine("<td>Dr." & StrConv(dr("DOC_NAME"), vbProperCase) & "</td>")
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    If Not IsDBNull(dr("DSC_DESC")) Then
                        builder.AppendLine("<td>" & StrConv(dr("DSC_DESC"), vbProperCase) & "</td>")
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    ' Gives the legend cell for the pending statuses: N Reserved, A Arrived, S
                    ' Started. A null status gives an empty cell.
                    If Not IsDBNull(dr("DVC_STATUS")) Then
                        Select Case dr("DVC_STATUS")
                            Case "N"
                                builder.AppendLine("<td><div class='Reserved RowLegend' title='Dialysis scheduled'>Reserved</div></td>")
                            Case "A"
                                builder.AppendLine("<td><div class='Arrived RowLegend' title='Patient Arrived'>Arrived</div></td>")
                            Case "S"
                                builder.AppendLine("<td><div class='Consulted RowLegend' title='Dialysis started'>Started</div></td>")
                            Case Else
                                builder.AppendLine("<td></td>")
                        End Select
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    ' Status gathers the badge spans for one row in order: L for a pending-test
                    ' flag of "N", IP when an IP_NO exists, then F or R.
                    Dim Status As String = ""
                    If Not IsDBNull(dr("DVC_PENDTEST")) Then
                        If dr("DVC_PENDTEST") = "N" Then
                            Status += ("<span class='RegularHD' title='Lab Request Sent' style='background: rgba(39, 182, 228, 0.8)!important;'>L</span>")
                        End If
                    End If
                    If Not IsDBNull(dr("IP_NO")) Then
                        Status += ("<span class='RegularHD' title='Lab Request Sent' style='background: rgba(59, 87, 0, 0.8)!important;'>IP</span>")
                    End If

                    ' An unconfirmed visit gets an icon with class Confirm and data-Status='N'
                    ' that the client can click to confirm it. DV_SLNO in data-VSlno says which
                    ' visit. A confirmed visit shows the green icon.
                    If Not IsDBNull(dr("DVC_CONFIRM")) Then
                        If dr("DVC_CONFIRM") = "N" Then
                            builder.AppendLine("<td  ><img src='../img/NotConfirmed.png' style='float:left;z-index: 150;' class='Confirm' data-Status='N' data-VSlno='" & dr("DV_SLNO") & "' title='Click To Confirrm Dialysis Visit'></td>")
                        ElseIf dr("DVC_CONFIRM") = "Y" Then
                            builder.AppendLine("<td ><img src='../Img/ConfirmGreen.png' style='float:left;z-index: 150;' data-Status='Y' data-VSlno='" & dr("DV_SLNO") & "' class='Confirm' title='Dialysis Confirmed'></td>")
                        End If
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    ' CheckDiseasesStatus is called once per row with code "DL". A false result
                    ' marks the visit as a first HD (F), true as regular (R).
                    If Not PatientBll.CheckDiseasesStatus(dr("PT_NO"), "DL") Then
                        Status += ("<Span class='FirstHD' title='First HD'>F</span>")
                    Else
                        Status += ("<Span class='RegularHD' title='Regular HD'>R</span>")
                    End If
                    builder.AppendLine("<td>" & Status & "</td>")

                    ' addVarible gathers the data- attributes that the View Patient Record icon
                    ' gives to client script. A null visit date gives an empty data-dialdate and
                    ' never omits it.
                    addVarible = ""
                    addVarible = ("data-ptno='" & dr("PT_NO") & "' ")
                    If Not IsDBNull(dr("dvd_date")) Then
                        addVarible += "data-dialdate='" & GenFx.GetDateString(dr("dvd_date"), "dd/MM/yyyy") & "' "
                    Else
                        addVarible += "data-dialdate='' "
                    End If
                    addVarible += (("data-dialvisitno='") & dr("DV_SLNO") & "' ")
                    If Not IsDBNull(dr("DVC_STATUS")) Then
                        addVarible += (("data-dialstatus='") & dr("DVC_STATUS") & "'")
                    End If
                    If Not IsDBNull(dr("DO_CODE")) Then
                        addVarible += (("data-docode='") & dr("DO_CODE") & "'")
                    End If
                    If Not IsDBNull(dr("DVC_PENDTEST")) Then
                        addVarible += (("data-pendTest='") & dr("DVC_PENDTEST") & "'")
                    End If
                    ' The PLink icon's attributes carry patient number, visit date, visit number,
                    ' status, doctor code and pending-test flag for the client to open the record.
                    builder.AppendLine("<td><img src='../Img/ico-search2.png' class='PLink' " & addVarible & " title='View Patient Record'></td>")
                    addVarible = ""
                    builder.AppendLine("</tr>")
                Next
            End If
            ' With no matching rows a single placeholder row is written. Its colspan of 13 is
            ' wider than the ten header columns.
            If slno = 0 Then
                builder.AppendLine("<tr>")
                builder.AppendLine("<td colspan='13' style='text-align:center'>No Patients Consulted yet for Today !</td>")
                builder.AppendLine("</tr>")
            End If
            builder.AppendLine("        </tbody></table>")
            builder.AppendLine("    </div>")
            builder.AppendLine("   <h1>Today's dialysis completed Patients</h1>")
            builder.AppendLine("   	<div id='DivOutPatListCompleted'>")
            builder.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblOpCompleted'>")
            builder.AppendLine("    <thead>")
            builder.AppendLine("      <tr>")
            builder.AppendLine("        <th align='center'>Sl#</th>")
            builder.AppendLine("        <th>Patient ID</th>")
            builder.AppendLine("        <th>Patient Name</th>")
            builder.AppendLine("        <th>Gender</th>")
            builder.AppendLine("        <th>Consultant</th>")
            builder.AppendLine("        <th>Session</th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("        <th> </th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("        <th></th>")
            builder.AppendLine("      </tr>")
            builder.AppendLine("     </thead>")
            builder.AppendLine("     <tbody>")
            slno = 0
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                ' The completed table uses the same row layout as the pending table. Only status C
                ' is selected, and the confirm icon here has no Confirm class, so client script
                ' does not treat it as clickable.
                For Each dr As DataRow In dt.Select("DVC_STATUS in ('C')")
                    slno = slno + 1
                    builder.AppendLine("<tr>")
                    builder.AppendLine("<td>" & slno & "</td>")
                    If Not IsDBNull(dr("PT_NO")) Then
                        builder.AppendLine("<td>" & dr("PT_NO") & "</td>")
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    builder.AppendLine("<td style='font-weight:bold;vertical-align:middle;' class='PInfoTd' valign='middle'>")
                    If IsDBNull(dr("PTC_PATIENTIMAGENAME")) Then
                        builder.AppendLine("<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>")
                    Else
                        builder.AppendLine("<img src='" & Profile.BaseWebPath & "/PatientPhoto/" & dr("PTC_PATIENTIMAGENAME") & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>")
                    End If
                    builder.AppendLine("" & dr("sac_alias").ToString.Replace(".", "") & ". " & dr("PTC_PTNAME") & "</td>")
                    builder.AppendLine("<td>" & GenFx.GetGender(dr("PTC_SEX")) & "</td>")
                    If Not IsDBNull(dr("DOC_NAME")) Then
                        builder.AppendLine("<td>Dr." & StrConv(dr("DOC_NAME"), vbProperCase) & "</td>")
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    If Not IsDBNull(dr("DSC_DESC")) Then
                        builder.AppendLine("<td>" & StrConv(dr("DSC_DESC"), vbProperCase) & "</td>")
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    ' The only legend given in this table is Completed; any other value gives an
                    ' empty cell.
                    If Not IsDBNull(dr("DVC_STATUS")) Then
                        Select Case dr("DVC_STATUS")
                            Case "C"
                                builder.AppendLine("<td><div class='Completed RowLegend' title='Dialysis completed'>Completed</div></td>")
                            Case Else
                                builder.AppendLine("<td></td>")
                        End Select
                    Else
                        builder.AppendLine("<td></td>")
                    End If
                    Dim Status As String = ""
                    If Not IsDBNull(dr("DVC_PENDTEST")) Then
                        If dr("DVC_PENDTEST") = "N" Then
                            Status += ("<span class='RegularHD' title='Lab Request Sent' style='background: rgba(39, 182, 228, 0.8)!important;'>L</span>")
                        End If
                    End If

                    ' Here any value other than "Y", including "N", gives an empty cell, so no
                    ' confirm action is offered for completed visits.
                    If Not IsDBNull(dr("DVC_CONFIRM")) Then
                        If dr("DVC_CONFIRM") = "Y" Then
                            builder.AppendLine("<td ><img src='../Img/ConfirmGreen.png' style='float:left;z-index: 150;' data-Status='Y' data-VSlno='" & dr("DV_SLNO") & "'  title='Dialysis Confirmed'></td>")
                        Else
                            builder.AppendLine("<td></td>")
                        End If
                    Else
                        builder.AppendLine("<td></td>")
                    End If

                    If Not IsDBNull(dr("IP_NO")) Then
                        Status += ("<span class='RegularHD' title='Lab Request Sent' style='background: rgba(59, 87, 0, 0.8)!important;'>IP</span>")
                    End If
                    ' This is the same first/regular HD check as in the pending table, again one
                    ' call per row.
                    If Not PatientBll.CheckDiseasesStatus(dr("PT_NO"), "DL") Then
                        Status += ("<Span class='FirstHD' title='First HD'>F</span>")
                    Else
                        Status += ("<Span class='RegularHD' title='Regular HD'>R</span>")
                    End If
                    builder.AppendLine("<td>" & Status & "</td>")

                    ' The attributes match the pending table's except that data-dialstatus is left
                    ' out, and data-pendTest comes before data-docode.
                    addVarible = ""
                    addVarible = ("data-ptno='" & dr("PT_NO") & "' ")
                    If Not IsDBNull(dr("dvd_date")) Then
                        addVarible += "data-dialdate='" & GenFx.GetDateString(dr("dvd_date"), "dd/MM/yyyy") & "' "
                    Else
                        addVarible += "data-dialdate='' "
                    End If
                    addVarible += (("data-dialvisitno='") & dr("DV_SLNO") & "' ")
                    If Not IsDBNull(dr("DVC_PENDTEST")) Then
                        addVarible += (("data-pendTest='") & dr("DVC_PENDTEST") & "'")
                    End If
                    If Not IsDBNull(dr("do_code")) Then
                        addVarible += (("data-docode='") & dr("DO_CODE") & "'")
                    End If
                    builder.AppendLine("<td><img src='../Img/ico-search2.png' class='PLink' " & addVarible & " title='View Patient Record'></td>")
                    addVarible = ""
                    builder.AppendLine("</tr>")
                Next
            End If
            If slno = 0 Then
                builder.AppendLine("<tr>")
                builder.AppendLine("<td colspan='13' style='text-align:center'>No Patients Consulted yet for Today !</td>")
                builder.AppendLine("</tr>")
            End If
            builder.AppendLine("        </tbody></table>")
            builder.AppendLine("    </div>")
            builder.AppendLine(" </div>")
            builder.AppendLine(" </div>")
            'Summary Div
            Dim SummaryCount As Integer = 0
            ' Summary is declared but never used; SummaryCount is reused for each count below.
            Dim Summary As String = ""
            builder.AppendLine("         <div id='DivRightSummary' class='LGShadow'>")
            builder.AppendLine(" 	<h1 style='margin-top: 0px;'>Summary Informations</h1>")
            builder.AppendLine("      <!-- Summary Values and Notes -->")
            builder.AppendLine("     <div class='SummaryMain'>")
            ' The counts come from the same table as the lists. Example: 3 N, 1 A and 2 C rows
            ' show 3, 1, 0 and 2, and 6 in total. If the business layer returned Nothing, this
            ' Select throws and the Catch leaves the whole response blank.
            SummaryCount = dt.Select("[DVC_STATUS]='N'").Count
            builder.AppendLine("     	<div class='SummaryCount'>" & SummaryCount & "</div>")
            builder.AppendLine("         <div class='SummaryNote'>Reserved patients</div>")
            builder.AppendLine("     </div>")

            SummaryCount = dt.Select("[DVC_STATUS]='A'").Count
            builder.AppendLine("     <div class='SummaryMain'>")
            builder.AppendLine("     	<div class='SummaryCount'>" & SummaryCount & "</div>")
            builder.AppendLine("         <div class='SummaryNote'>Arrived Patients</div>")
            builder.AppendLine("     </div>")

            SummaryCount = dt.Select("[DVC_STATUS]='S'").Count
            builder.AppendLine("      <div class='SummaryMain'>")
            builder.AppendLine("     	<div class='SummaryCount'>" & SummaryCount & "</div> ")
            builder.AppendLine("         <div class='SummaryNote'>Dialysis started</div>")
            builder.AppendLine("     </div>  ")

            SummaryCount = dt.Select("[DVC_STATUS]='C'").Count
            builder.AppendLine("     <div class='SummaryMain'>                                        ")
            builder.AppendLine("     	<div class='SummaryCount'>" & SummaryCount & "</div>")
            builder.AppendLine("         <div class='SummaryNote'>Dialysis completed </div>              ")
            builder.AppendLine("     </div>")

            ' The confirmed count spans every status, so a patient here is also counted in one of
            ' the status boxes above.
            SummaryCount = dt.Select("[DVC_CONFIRM]='Y'").Count
            builder.AppendLine("     <div class='SummaryMain'>")
            builder.AppendLine("     	<div class='SummaryCount'>" & SummaryCount & "</div> ")
            builder.AppendLine("         <div class='SummaryNote'>Confirmed Patients</div>")
            builder.AppendLine("     </div>")

            ' Select() with no filter returns every row, including rows whose status is null or
            ' outside N/A/S/C.
            SummaryCount = dt.Select().Count
            builder.AppendLine("     <div class='SummaryMain'>")
            builder.AppendLine("     	<div class='SummaryCount'>" & SummaryCount & "</div>")
            builder.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Dialysis Patients</b></div>")
            builder.AppendLine("     </div>")
            builder.AppendLine(" </div> ")

            ' The dashboard and summary panel are sent together in one write only after every
            ' section has been built.
            Response.Write(builder.ToString())
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Builds the medicine suggestion list from billed medicines for a patient and doctor. In
    ''' GENERIC mode it searches and shows generic names; in any other mode it uses item names.
    ''' </summary>
    Private Sub GetAllMedicines(ByVal Pt_No As String, ByVal Do_Code As String, mode As String, filter As String)
        Dim dt As DataTable
        Dim GenFx As New GenFunction
        Dim MedicineBll As New MedicineBLL
        dt = New DataTable
        Dim builder As New Text.StringBuilder
        Dim strFind As String = ""
        Dim t_filtersplt() As String
        Try
            ' The filter is upper-cased once here and then used for both the query and the
            ' highlighting. A missing filter is Nothing, so this line throws and the Catch logs
            ' it.
            filter = filter.ToUpper()
            ' The only thing the mode changes in the business-layer call is the last Boolean
            ' argument; any mode other than exactly "GENERIC" counts as item mode.
            If mode = "GENERIC" Then
                dt = MedicineBll.GetBilledMedicine(Pt_No, Do_Code, "", "", filter, True)
            Else
                dt = MedicineBll.GetBilledMedicine(Pt_No, Do_Code, "", "", filter, False)
            End If
            ' Unlike the dialysis lookups, no "No Data Found" item is sent; an empty result gives
            ' an empty response.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                builder.AppendLine("<Ul>")
            End If
            For Each dr As DataRow In dt.Rows
                'to find the search text color which is to find
                t_filtersplt = filter.Split(" "c)
                ' The column that is highlighted has to match the mode, or it would show a name
                ' from the other kind of list.
                If mode = "GENERIC" Then
                    strFind = dr("GenericName").ToString
                Else
                    strFind = dr("ItemName").ToString
                End If
                ' Each word of the filter is highlighted separately. Tokens of length zero, from
                ' repeated spaces, are skipped, because an empty pattern would match at every
                ' position.
                For i As Integer = 0 To t_filtersplt.Count - 1
                    If t_filtersplt(i).Length > 0 Then
                        ' Matches are first wrapped in << >> markers and only turned into spans
                        ' afterwards. This keeps a later word such as "RED" or "SPAN" from
                        ' matching inside markup already inserted. Example: filter "PARA 500" on
                        ' "Paracetamol 500mg" gives "<<PARA>>cetamol <<500>>mg".
                        strFind = Regex.Replace(strFind, t_filtersplt(i).Replace(".", "\."), "<<" & t_filtersplt(i) & ">>", RegexOptions.IgnoreCase)
                    End If
                Next
                ' The markers become spans only after all words are handled. A name that already
                ' contains "<<" or ">>" would also be turned into span tags.
                strFind = strFind.Replace("<<", "<span style='color:red'>")
                strFind = strFind.Replace(">>", "</span>")
                If mode = "GENERIC" Then
                    ' Single quotes are removed from the name passed to InsertMedicine, so the
                    ' quoted JavaScript string argument stays intact. The visible text keeps its
                    ' original punctuation.
                    builder.AppendLine("<li><a href=""javascript:InsertMedicine('" & dr("GenericCode").ToString.Trim & "','" & dr("GenericName").ToString.Trim.Replace("'", "") & "');"">" & strFind & "</a></li>")
                Else
                    builder.AppendLine("<li><a href='javascript:void(0) ' onclick=""javascript:InsertMedicine('" & dr("ItemCode").ToString.Trim & "','" & dr("ItemName").ToString.Trim.Replace("'", "") & "')"">" & strFind & " </a></li>")
                End If
            Next
            ' If dt were Nothing, the For Each above would already have thrown, so this check only
            ' sees a real table.
            If dt.Rows.Count > 0 Then
                builder.AppendLine("</Ul>")
            End If
            Response.Write(builder.ToString)
        Catch ex As Exception
            GenFx.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            ' The Finally disposes the table on every path, including when the query or the
            ' highlighting threw.
            If Not dt Is Nothing Then dt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Sets the user's bill counter and outlet in the Session for later requests. It writes nothing
    ''' to the response and has no Try block, so failures reach Page_Load's handler.
    ''' </summary>
    Private Function SetBillCounterAndOutLet(ByVal BillCounterCode As String) As String
        Dim UserName As String = ""
        Dim Bll As New SettingsBLL
        Dim dt As New DataTable
        ' Both the lookup and the Session writes happen without any check that BillCounterCode is
        ' non-empty.
        dt = Bll.GetBillCounter(BillCounterCode, "")
        ' Only the first matching row is used. If nothing matches, any OutletCode already in the
        ' Session is left as it was.
        If dt.Rows.Count > 0 Then
            Session.Add("OutletCode", dt.Rows(0)("OU_CODE"))
        End If
        ' Session.Add replaces an existing value, so BillCounterCode is always updated, even when
        ' the lookup found no counter.
        Session.Add("BillCounterCode", BillCounterCode)
        ' UserName is never assigned, so this always returns an empty string.
        Return UserName
    End Function
End Class
