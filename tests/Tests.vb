' Tests of RadiologyAjaxRequest.aspx as start.sh serves it (nginx and fastcgi-mono-server4), on a database
' made from src/App_Data/schema.sql and tests/data.sql. The argument is the served site's folder.
Module Tests
    ''' <summary>
    ''' Every Check adds to one of these counts, and Main's exit code depends only on Failed.
    ''' </summary>
    Private Passed, Failed As Integer
    ''' <summary>
    ''' Several checks require this log to be absent at the start of the run and present after the
    ''' failing request.
    ''' </summary>
    Private LogFile As String

    Function Main(ByVal Args() As String) As Integer
        ' Args(0) must be the served site's folder so that this path is the log the site writes.
        LogFile = Path.Combine(Args(0), "App_Data", "ErrorLog.txt")

        ' The jobs, one each.
        Using Client As New WebClient
            ' A client of its own lets the test read the Set-Cookie header of this response; the
            ' job must answer with an empty body.
            Dim Body As String = Client.DownloadString(Url("SetBillCounterAndOutLet&BillCounter=BC1"))
            ' This passes only if no error was logged, so the run must start with no log file.
            Check("SetBillCounterAndOutLet", Body = "" AndAlso Client.ResponseHeaders("Set-Cookie").Contains("ASP.NET_SessionId=") AndAlso Not File.Exists(LogFile))
        End Using
        ' Each CheckList gives the two expected rows in the order the look-up must return them by
        ' description.
        CheckList("GetDialiserType lists dialyser types", "GetDialiserType&SearchVal=flux", "InsertDialyserType", "flux", "High flux F8", "DR1", "Low flux F6", "DR2")
        CheckList("GetMachine", "GetMachine&SearchVal=BAY", "InsertDialysisMachine", "BAY", "Machine Bay 1", "MA1", "Machine Bay 2 (ICU)", "MA2")
        CheckList("GetAllDialysateType", "GetAllDialysateType&SearchVal=carb", "InsertDialysateType", "carb", "Bicarbonate", "DT1", "Bicarbonate Low Calcium", "DT3")
        CheckList("GetAntiCoagulants", "GetAntiCoagulants&SearchVal=hep", "InsertAnticoagulants", "hep", "Heparin", "AC1", "Low Molecular Weight Heparin", "AC3")
        CheckList("GetDialysisFrequency", "GetDialysisFrequency&SearchVal=weekly", "InsertDialFrequency", "weekly", "Thrice weekly", "DF2", "Twice weekly", "DF1")
        ' The session look-up uses InsertDialFrequency as its insert call and puts the Controlid
        ' value after the code, which is why the code is expected as "DS3','txtSession".
        CheckList("GetAllDialysissessions", "GetAllDialysissessions&SearchVal=ning&Controlid=txtSession", "InsertDialFrequency", "ning", "Evening", "DS3','txtSession", "Morning", "DS1','txtSession")

        Dim Html As String = Fetch("Dial_GetAllCheckList")
        ' The Between tests check row breaks: no new row starts between WEIGHT CHECKED and ACCESS
        ' SITE CLEAN, but one does between ACCESS SITE CLEAN and CONSENT SIGNED.
        Check("Dial_GetAllCheckList", Html.Contains("data-grpcode=1>" & vbLf & "PRE DIALYSIS") AndAlso Html.Contains("data-grpcode=2>" & vbLf & "MACHINE") AndAlso
              Html.Contains("data-chkCode=5>" & vbLf & "ALARM TEST DONE") AndAlso Not Between(Html, "WEIGHT CHECKED", "ACCESS SITE CLEAN").Contains("<tr>") AndAlso
              Between(Html, "ACCESS SITE CLEAN", "CONSENT SIGNED").Contains("</tr>" & vbLf & "<tr>"))

        ' The dashboard: pending (N, A, S) and completed (C) tables, the marks and the summary counts.
        Html = Fetch("Dial_GetAllDialysisPAtients&DoCode=&FromDate=10/01/2026&ToDate=")
        ' Cutting the page at the table ids lets Row find a patient in one table only, so P4 must
        ' sit in the completed table and P1 in the pending table.
        Dim Pending As String = Between(Html, "tblOpWaiting", "tblOpCompleted")
        Dim Completed As String = Between(Html, "tblOpCompleted", "DivRightSummary")
        ' "1,1,1,1,3,4" means one visit each reserved, arrived, started and completed, three
        ' confirmed, and four in all.
        Check("Dial_GetAllDialysisPAtients", Summary(Html) = "1,1,1,1,3,4" AndAlso
              Row(Pending, "P1").Contains("Mr. John Mathew") AndAlso Row(Pending, "P1").Contains("/PatientPhoto/p1.jpg") AndAlso Row(Pending, "P1").Contains("Reserved") AndAlso
              Row(Pending, "P2").Contains("Arrived") AndAlso Row(Pending, "P3").Contains("Started") AndAlso Row(Completed, "P4").Contains("Completed") AndAlso
              Not Pending.Contains("<td>P4</td>") AndAlso Not Completed.Contains("<td>P1</td>"))
        Check("dashboard marks First HD and Regular HD, lab, IP and confirm", Row(Pending, "P1").Contains(">R</span>") AndAlso Row(Pending, "P2").Contains(">F</span>") AndAlso
              Row(Completed, "P4").Contains(">F</span>") AndAlso Row(Pending, "P1").Contains(">L</span>") AndAlso Row(Pending, "P2").Contains(">IP</span>") AndAlso
              Row(Pending, "P1").Contains("NotConfirmed.png") AndAlso Row(Pending, "P2").Contains("ConfirmGreen.png") AndAlso
              Row(Pending, "P1").Contains("data-dialdate='10/01/2026'") AndAlso Row(Pending, "P2").Contains("<td>Dr.Arun Nair</td>"))
        Html = Fetch("Dial_GetAllDialysisPAtients&DoCode=D2&FromDate=10/01/2026&ToDate=11/01/2026")
        ' For consultant D2, only the started and the completed visits remain, two in all, both
        ' confirmed.
        Check("dashboard keeps to the consultant", Summary(Html) = "0,0,1,1,2,2" AndAlso Html.Contains("<td>P3</td>") AndAlso Not Html.Contains("<td>P1</td>"))
        Html = Fetch("Dial_GetAllDialysisPAtients&DoCode=&FromDate=not-a-date")
        ' After the fallback, the only visit shown is reserved and has visit number 6.
        Check("dashboard falls back to today on an unparseable FromDate", Summary(Html) = "1,0,0,0,0,1" AndAlso Html.Contains("data-dialvisitno='6'"))

        ' Medicines: every word of the filter, and the generics.
        Html = Fetch("GetAllMedicines&Pt_No=P1&Do_Code=D1&mode=&filter=inj")
        Check("GetAllMedicines", Html.Contains("InsertMedicine('I1','HEPARIN 5000 IU INJ')") AndAlso Html.Contains("InsertMedicine('I4','IRON SUCROSE 100MG INJ')") AndAlso
              Regex.Matches(Html, "<li>").Count = 4 AndAlso Html.Contains("IRON SUCROSE 100MG <span style='color:red'>INJ</span>"))
        ' %20%20 sends two spaces, so splitting yields an empty word that must be skipped, and
        ' both remaining words have to match.
        Html = Fetch("GetAllMedicines&Pt_No=P1&Do_Code=D1&mode=&filter=heparin%20%2025000")
        Check("GetAllMedicines matches every word of the filter", Regex.Matches(Html, "<li>").Count = 1 AndAlso
              Html.Contains("<span style='color:red'>HEPARIN</span> <span style='color:red'>25000</span> IU INJ"))
        Html = Fetch("GetAllMedicines&Pt_No=P1&Do_Code=D1&mode=GENERIC&filter=in")
        ' "in" matches two generics, and DISTINCT lists each once even when several billed items
        ' share it.
        Check("GetAllMedicines GENERIC lists each generic once", Regex.Matches(Html, "<li>").Count = 2 AndAlso
              Html.Contains("InsertMedicine('G1','Heparin Sodium');"">Hepar<span style='color:red'>IN</span> Sodium</a>") AndAlso Html.Contains("InsertMedicine('G2','Erythropoietin')"))

        ' Look-up rules and error paths.
        Html = Fetch("GetAntiCoagTypes&AntiCoag=AC1&SearchStr=cont")
        Check("GetAntiCoagTypes lists the types of that anticoagulant only", Html.Contains("InsertAnticoagTypes('Continuous infusion','AT2')") AndAlso
              Html.Contains("<span style='color:red'>cont</span>inuous infusion") AndAlso Not Html.Contains("AT3"))
        Check("a search without a match says No Data Found", Fetch("GetMachine&SearchVal=zzz").Contains("No Data Found"))
        ' SearchVal "(" makes the request throw, so the page answers with an empty body and logs
        ' the method, the exception and the query string.
        Check("a request that throws leaves a line in the log", Fetch("GetMachine&SearchVal=(") = "" AndAlso File.Exists(LogFile) AndAlso
              File.ReadAllText(LogFile).Contains("Method : GetMachine , Exception: parsing ""(""") AndAlso File.ReadAllText(LogFile).Contains("SearchVal=("))

        Console.WriteLine(Passed & " passed, " & Failed & " failed")
        ' Exit code 0 only when no check failed.
        Return If(Failed = 0, 0, 1)
    End Function

    ''' <summary>A look-up of two rows: each calls Insert with description and code, the search text in red.</summary>
    Private Sub CheckList(ByVal Name As String, ByVal Query As String, ByVal Insert As String, ByVal SearchVal As String, ByVal Desc1 As String, ByVal Code1 As String, ByVal Desc2 As String, ByVal Code2 As String)
        Dim Html As String = Fetch(Query)
        ' IndexOf comparisons require Desc1's row to come before Desc2's, so the expected pairs
        ' must be given in the look-up's order.
        Check(Name, Html.StartsWith("<Ul>") AndAlso Regex.Matches(Html, "<li>").Count = 2 AndAlso Html.IndexOf(Desc1 & "','" & Code1) < Html.IndexOf(Desc2 & "','" & Code2) AndAlso
              Html.Contains(Insert & "('" & Desc1 & "','" & Code1 & "'") AndAlso Html.Contains(Insert & "('" & Desc2 & "','" & Code2 & "'") AndAlso
              Html.Contains("<span style='color:red'>" & SearchVal & "</span>"))
    End Sub

    Private Sub Check(ByVal Name As String, ByVal Ok As Boolean)
        If Ok Then Passed += 1 Else Failed += 1
        Console.WriteLine(If(Ok, "PASS ", "FAIL ") & Name)
    End Sub

    Private Function Url(ByVal Query As String) As String
        ' Query is appended as it stands, so callers must encode spaces and other reserved
        ' characters themselves.
        Return "http://127.0.0.1:8080/RadiologyAjaxRequest.aspx?ReqType=" & Query
    End Function

    Private Function Fetch(ByVal Query As String) As String
        ' A new WebClient keeps no cookies, so each fetch is sent without a session.
        Using Client As New WebClient
            Return Client.DownloadString(Url(Query))
        End Using
    End Function

    Private Function Between(ByVal Text As String, ByVal StartText As String, ByVal EndText As String) As String
        ' StartText must occur and EndText must follow it, or IndexOf returns -1 and Substring
        ' throws; the result starts at StartText and ends just before EndText.
        Dim First As Integer = Text.IndexOf(StartText)
        Return Text.Substring(First, Text.IndexOf(EndText, First) - First)
    End Function

    ''' <summary>The dashboard row of a patient, from its Patient ID cell to the row's end.</summary>
    Private Function Row(ByVal Table As String, ByVal PtNo As String) As String
        ' The lazy [\s\S]*? stops at the first </tr> after the cell, so only that patient's row is
        ' returned; if there is no match, the result is an empty string.
        Return Regex.Match(Table, "<td>" & PtNo & "</td>[\s\S]*?</tr>").Value
    End Function

    ''' <summary>The dashboard's summary counts: reserved, arrived, started, completed, confirmed, total.</summary>
    Private Function Summary(ByVal Html As String) As String
        ' The counts are joined in page order, so the expected strings rely on the page listing
        ' them as reserved, arrived, started, completed, confirmed, total.
        Return String.Join(",", Regex.Matches(Html, "SummaryCount'>(\d+)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function
End Module
