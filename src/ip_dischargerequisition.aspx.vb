' Builds a discharge-progress board for one day. The page keeps the chosen date in a hidden field,
' asks IPAdmissionBLL.GetDischargeStatus for that date and the session's HoCode, and renders the
' rows as HTML. GetDischargeRequests does all of this work. Page_Load calls it on the first
' request and btnLoadRequest calls it on later postbacks, so both read whatever date the hidden
' field holds at that moment. Each row gets a chain of eleven stage markers whose CSS class,
' data-date and data-delay attributes carry the timing, and a second container receives per-stage
' totals. Errors are logged and shown through a client-side ShowError call instead of reaching the
' page.
Imports System.Data
Imports System.Text
Imports System.Web

Partial Class IP_DischargeRequisition
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Settles the working date before any rendering. hidvdate is filled only while it is empty, so
    ''' a value already posted back, such as one changed in the browser, wins over both the vdate
    ''' query string and today's date.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim gn As New GenFunction
        gn.CheckSession()
        If String.IsNullOrEmpty(hidvdate.Value) Then
            ' Len of a missing query value is 0, so an absent or empty vdate falls through to
            ' today's date. A non-empty one is stored as given and is first parsed in
            ' GetDischargeRequests.
            If Len(Request("vdate")) > 0 Then
                hidvdate.Value = Request("vdate")
            Else
                ' Uses the same dd/MM/yyyy pattern that GetDischargeRequests later parses with, so
                ' the default date round-trips through the hidden field.
                hidvdate.Value = DateTime.Now.ToString("dd/MM/yyyy")
            End If
        End If
        ' Postbacks skip this call, so only btnLoadRequest queries again; a postback from any
        ' other control does not reload the data.
        If Not IsPostBack Then
            GetDischargeRequests()
        End If
    End Sub

    ''' <summary>
    ''' Reruns the full query and rendering for the date now in hidvdate, which lets the client
    ''' change the date and reload without a fresh page request.
    ''' </summary>
    Protected Sub btnLoadRequest_ServerClick(sender As Object, e As EventArgs) Handles btnLoadRequest.ServerClick
        GetDischargeRequests()
    End Sub

    ''' <summary>
    ''' Fills two panels from one data fetch: the table goes into DvInner and the totals into
    ''' divSummaryContent. Stages are visited in a fixed order for every row. previousDate carries
    ''' the timestamp of the most recent completed stage forward, so each marker's delay measures
    ''' the time since the last completed step rather than since the request.
    ''' </summary>
    Sub GetDischargeRequests()
        Dim gn As New GenFunction
        Dim dtDischarge As New DataTable

        Dim ipAdmissionBLL As New Cylaza.Mediware.CAS.Domain.IPAdmissionBLL
        Dim counter As Integer
        Dim sb As New StringBuilder
        ' True when the current row's request falls on the server's today. Only then do pending
        ' stages get a data-delay counting up to now, so older requests show no running delay.
        Dim currentTodayRequest As Boolean
        ' Timestamp of the latest completed stage in the current row. It is declared outside the
        ' loop but reset from req_date at the start of every row's status cell.
        Dim previousDate As New Date
        ' Each nTotal counter counts the rows whose stage timestamp is non-null, summed over the
        ' whole result. They feed only the summary panel.
        Dim nTotalReqs As Integer
        Dim nTotalAdviceOnDischarge As Integer
        Dim nTotalAdviceOnDischargeBilled As Integer
        Dim nTotalDischargeSummary As Integer
        Dim nTotalBillingInitiated As Integer
        ' Minutes from previousDate to either the stage's own timestamp or DateTime.Now. DateDiff
        ' returns a negative number when a stage time is earlier than the stage before it.
        Dim delayMinutes As Integer
        Dim nTotalBillGenerated As Integer
        Dim nTotalCleaningRequest As Integer
        Dim nTotalRoomCleaned As Integer
        Dim nTotalReceiptGenerated As Integer
        Dim nTotalMedicineReturnRequests As Integer
        Dim nTotalMedicineReturn As Integer
        Dim cssStatus As String
        ' dataAttr first holds the row-level attributes and is then overwritten for each stage
        ' marker. Every branch below assigns cssStatus, dataAttr and statusText before the marker
        ' is appended, so no value carries over from one stage to the next.
        Dim dataAttr As String
        Dim statusText As String
        Dim dtTrnDate As Date
        Try
            ' Parses hidvdate with the same dd/MM/yyyy pattern Page_Load writes it in; dtTrnDate
            ' is the date then handed to GetDischargeStatus.
            gn.ConvertToDate(hidvdate.Value, dtTrnDate, "dd/MM/yyyy")
            ' The returned table must have every column read below, including the eleven stage
            ' timestamps, DisBillNo, DisBillMode, DisBillSerial and the display fields. A missing
            ' column makes the DataRow indexer throw, which lands in the catch.
            dtDischarge = ipAdmissionBLL.GetDischargeStatus(HttpContext.Current.Session("HoCode"), dtTrnDate)
            ' The header has ten columns. The colspan of the empty-result row further down depends
            ' on that count, so adding or removing a column means changing both.
            sb.AppendLine("    <table id='tblDischargeRqstn' class='CommonTable' cellspacing='0' cellpadding='0' width='100%'>")
            sb.AppendLine("    <thead>")
            sb.AppendLine("        <tr>")
            sb.AppendLine("            <th width='1%'>Sl#</th>")
            sb.AppendLine("            <th width='5%'>Req. Date</th>")
            sb.AppendLine("            <th width='5%'>Patient ID</th>")
            sb.AppendLine("            <th width='10%'>Patient Name</th>")
            sb.AppendLine("            <th width='9%'>Doctor</th>")
            sb.AppendLine("            <th width='5%'>Bed</th>")
            sb.AppendLine("            <th width='5%'>Nursing Station</th>")
            sb.AppendLine("            <th width='10%'>Discharge Date</th>")
            sb.AppendLine("            <th width='10%'>Reason</th>")
            sb.AppendLine("            <th width='40%'>Status</th>")
            sb.AppendLine("        </tr>")
            sb.AppendLine("    </thead>")
            sb.AppendLine("    <tbody>")
            currentTodayRequest = False
            ' Select with an empty filter returns every row, sorted ascending by Req_Date, so the
            ' Sl# numbers follow request time.
            For Each dr As DataRow In dtDischarge.Select("", "Req_Date")
                ' Incremented first for each row, so it serves both as the 1-based Sl# and as the
                ' empty-result check after the loop.
                counter = counter + 1
                ' Row-level values for client scripts. Patient number, IP number and reason code
                ' are HTML-encoded because they sit inside single-quoted attribute values.
                dataAttr = "data-ptno='" & EncodeField(dr("pt_no")) & "' "
                dataAttr = dataAttr & "data-ipno='" & EncodeField(dr("ip_no")) & "' "
                dataAttr = dataAttr & "data-reason='" & EncodeField(dr("ReasonCode")) & "'"

                ' data-discharged and data-billed are Y/N flags based only on whether
                ' DischargeInitiated and BillGenerated are present. These are the same tests the
                ' DBI and DBG markers use further down.
                If Not IsDBNull(dr("DischargeInitiated")) Then
                    dataAttr = dataAttr + "data-discharged='Y'"
                Else
                    dataAttr = dataAttr + "data-discharged='N'"
                End If

                If Not IsDBNull(dr("BillGenerated")) Then
                    dataAttr = dataAttr + "data-billed='Y'"
                Else
                    dataAttr = dataAttr + "data-billed='N'"
                End If
                sb.AppendLine("<tr class='ClassReqRow' " & dataAttr & ">")
                sb.AppendLine("    <td style=''>" & counter & "</td>")
                ' req_date and PlanningDate must be non-null. CDate on DBNull throws, and the catch
                ' then logs it and calls ShowError, leaving both panels as they were.
                sb.AppendLine("    <td style=''>" & gn.GetDateString(CDate(dr("req_date")), "dd/MM/yyyy hh:mm tt") & "</td>")
                sb.AppendLine("    <td style=''>" & EncodeField(dr("pt_no")) & "")
                sb.AppendLine("    </td>")
                sb.AppendLine("    <td style=''><span class='spnPatientName' title='" & EncodeField(dr("ptc_ptname")) & "'>" & EncodeField(dr("ptc_ptname")) & "</span></td>")
                sb.AppendLine("    <td style='' title='" & EncodeField(dr("doc_name")) & "'><span class='spnPatientName' style='max-width:100px !important'>Dr." & EncodeField(dr("doc_name")) & "")
                sb.AppendLine("        </span></td>")
                sb.AppendLine("    <td style=''><span class='spnPatientName'>" & EncodeField(dr("bed_no")) & "</span></td>")
                sb.AppendLine("    <td style=''><span class='spnPatientName' style='max-width:70px !important' title='" & EncodeField(dr("nsc_desc")) & "'>" & EncodeField(dr("nsc_desc")) & "</span></td>")
                ' The Discharge Date column shows PlanningDate, date only, and not any of the
                ' stage timestamps.
                sb.AppendLine("    <td style=''><span class='spnPatientName' style='max-width:70px !important'>" & gn.GetDateString(CDate(dr("PlanningDate")), "dd/MM/yyyy") & "</span></td>")
                sb.AppendLine("    <td style=''><span class='spnPatientName' style='max-width:70px !important'>" & EncodeField(dr("disch_reason")) & "</span></td>")
                sb.AppendLine("    <td style='height:25px;'>")
                sb.AppendLine("        <div class='Parent'>")
                ' The same timestamp was already passed to CDate for the Req. Date cell, so this
                ' test only guards the status cell.
                If Not IsDBNull(dr("req_date")) Then ' Discharge Requested
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("req_date")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Discharge requested"
                    ' Every row starts its delay chain here, so the MRR delay is measured from the
                    ' request time. For example, a request at 09:10 and an MRR at 09:40 give
                    ' data-delay='30'.
                    previousDate = CDate(dr("req_date"))
                    nTotalReqs = nTotalReqs + 1
                    ' Compares against Date.Today, the server's current date, not the date chosen
                    ' in hidvdate. Viewing an earlier day therefore normally shows no running
                    ' delays on pending stages.
                    If previousDate.Date = Date.Today Then
                        currentTodayRequest = True
                    Else
                        currentTodayRequest = False
                    End If
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Discharge requested"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                End If
                ' The DR marker never gets a data-delay because it starts the chain. Each later
                ' marker is preceded by a StatusLine with the same class, so a connector shows as
                ' completed only when the stage it leads to is completed.
                sb.AppendLine("    <div class='StatusItem DR " & cssStatus & "' " & dataAttr & " title='" & statusText & "'>DR</div>")

                If Not IsDBNull(dr("MedicineReturnRequest")) Then ' Medicine return request
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("MedicineReturnRequest")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Medicine return request"
                    ' Takes the delay from the previous completed stage to this one, then moves
                    ' previousDate forward. A skipped stage leaves previousDate where it was. For
                    ' example, with a request at 09:10, MRR null and MR done at 10:00, MR gets
                    ' data-delay='50'.
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("MedicineReturnRequest")))
                    previousDate = CDate(dr("MedicineReturnRequest"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalMedicineReturnRequests = nTotalMedicineReturnRequests + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Medicine return request"
                    ' A pending stage measures from the last completed stage up to now, and this
                    ' is emitted only for today's requests. If the last completion was at 11:00
                    ' and the page is built at 11:25, the delay is 25. Every later pending stage
                    ' in that row also shows 25, because previousDate does not move.
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem MRR " & cssStatus & "' " & dataAttr & " title='" & statusText & "'>MRR</div>")

                If Not IsDBNull(dr("MedicineReturnFinalised")) Then ' Medicine return
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("MedicineReturnFinalised")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Medicine return"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("MedicineReturnFinalised")))
                    previousDate = CDate(dr("MedicineReturnFinalised"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalMedicineReturn = nTotalMedicineReturn + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Medicine return not done"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem MR " & cssStatus & "' " & dataAttr & " title='" & statusText & "'>MR</div>")

                ' From here to the end of the chain each stage repeats the same pattern with its
                ' own column, CSS code, tooltip and counter, so the stage order in this loop is
                ' also the order in which the delays are chained.
                If Not IsDBNull(dr("DischargeMedicine")) Then ' Advice on discharge
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("DischargeMedicine")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Advice on discharge"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("DischargeMedicine")))
                    previousDate = CDate(dr("DischargeMedicine"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalAdviceOnDischarge = nTotalAdviceOnDischarge + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Advice on discharge not done"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem AD " & cssStatus & "' " & dataAttr & " title='" & statusText & "'>AD</div>")

                If Not IsDBNull(dr("DischargeMedicineBilled")) Then ' Advice on discharge Billed
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("DischargeMedicineBilled")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Advice on discharge - billed"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("DischargeMedicineBilled")))
                    previousDate = CDate(dr("DischargeMedicineBilled"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalAdviceOnDischargeBilled = nTotalAdviceOnDischargeBilled + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Advice on discharge - not billed"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem ADB " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>ADB</div>")

                If Not IsDBNull(dr("DischargeSummaryFinalised")) Then ' Discharge summary
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("DischargeSummaryFinalised")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Discharge summary generated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("DischargeSummaryFinalised")))
                    previousDate = CDate(dr("DischargeSummaryFinalised"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalDischargeSummary = nTotalDischargeSummary + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Discharge summary not generated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem DS " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>DS</div>")

                If Not IsDBNull(dr("DischargeInitiated")) Then ' Discharge bill initiated
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("DischargeInitiated")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Discharge bill initiated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("DischargeInitiated")))
                    previousDate = CDate(dr("DischargeInitiated"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalBillingInitiated = nTotalBillingInitiated + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Discharge bill not initiated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem DBI " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>DBI</div>")

                If Not IsDBNull(dr("BillGenerated")) Then ' Discharge bill generated
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("BillGenerated")), "dd/MM/yyyy hh:mm tt") & "'"
                    ' Bill number, mode and serial are attached only to the DBG marker, and only
                    ' when BillGenerated is set.
                    dataAttr = dataAttr + " data-billno='" & EncodeField(dr("DisBillNo")) & "'"
                    dataAttr = dataAttr + " data-billmode='" & EncodeField(dr("DisBillMode")) & "'"
                    dataAttr = dataAttr + " data-billslno='" & EncodeField(dr("DisBillSerial")) & "'"
                    statusText = "Discharge bill generated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("BillGenerated")))
                    previousDate = CDate(dr("BillGenerated"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalBillGenerated = nTotalBillGenerated + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Discharge bill not generated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem DBG " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>DBG</div>")

                If Not IsDBNull(dr("BillReceipt")) Then ' Receipt generated
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("BillReceipt")), "dd/MM/yyyy hh:mm tt") & "'"
                    ' Appending "" turns a null DisBillMode into an empty string so the comparison
                    ' does not fail. Mode R changes only the tooltip to "Receipt not required";
                    ' the marker is still shown as completed and counted in the receipt total.
                    If dr("DisBillMode") & "" = "R" Then
                        statusText = "Receipt not required"
                    Else
                        statusText = "Receipt generated"
                    End If
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("BillReceipt")))
                    previousDate = CDate(dr("BillReceipt"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalReceiptGenerated = nTotalReceiptGenerated + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Receipt not generated"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem RG " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>RG</div>")

                ' The cleaning stages come after billing in the chain. A cleaning-request delay is
                ' therefore measured from the receipt time, or from whichever earlier stage
                ' completed last.
                If Not IsDBNull(dr("RoomCleanRequest")) Then ' Cleaning request given
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("RoomCleanRequest")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Cleaning request given"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("RoomCleanRequest")))
                    previousDate = CDate(dr("RoomCleanRequest"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalCleaningRequest = nTotalCleaningRequest + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Cleaning request not given"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem CR " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>CR</div>")

                ' RC is the last link. The previousDate it leaves is not used again, because the
                ' next row resets it from req_date.
                If Not IsDBNull(dr("RoomReady")) Then ' Room Cleaned
                    cssStatus = "Completed"
                    dataAttr = "data-date='" & gn.GetDateString(CDate(dr("RoomReady")), "dd/MM/yyyy hh:mm tt") & "'"
                    statusText = "Room cleaned"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, CDate(dr("RoomReady")))
                    previousDate = CDate(dr("RoomReady"))
                    dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    nTotalRoomCleaned = nTotalRoomCleaned + 1
                Else
                    cssStatus = ""
                    dataAttr = ""
                    statusText = "Room cleaning not done"
                    delayMinutes = DateDiff(DateInterval.Minute, previousDate, DateTime.Now)
                    If currentTodayRequest Then
                        dataAttr = dataAttr + " data-delay='" & delayMinutes & "'"
                    End If
                End If
                sb.AppendLine("    <div class='StatusLine " & cssStatus & "' ></div>")
                sb.AppendLine("    <div class='StatusItem RC " & cssStatus & "' " & dataAttr & "  title='" & statusText & "'>RC</div>")
                ' Closes the Parent div that wraps all eleven markers and their ten connector
                ' lines.
                sb.AppendLine("</div>")
                sb.AppendLine("    </td>")
                sb.AppendLine("</tr>")
            Next
            ' An empty result still produces a table, with one message row spanning all ten header
            ' columns; the summary below then shows only zeros.
            If counter = 0 Then
                sb.AppendLine("<tr class=''>")
                sb.AppendLine("    <td style='text-align:center;' colspan='10'>No discharge request found!</td>")
                sb.AppendLine("</tr>")
            End If
            sb.AppendLine("</tbody>")
            sb.AppendLine("</table>")
            ' The table HTML is assigned before the summary is built, and the builder is then
            ' cleared so it can be reused for the count tiles.
            DvInner.InnerHtml = sb.ToString
            sb.Clear()
            ' The tiles follow the chain order. Each counts only rows with that stage's timestamp
            ' set, independently of the others, so a later tile can exceed an earlier one when
            ' stages are done out of order.
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalReqs & "</span></div><div class='SummaryNote'>Discharge Requests</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalMedicineReturnRequests & "</span></div><div class='SummaryNote'>Medicine Return Requests</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalMedicineReturn & "</span></div><div class='SummaryNote'>Medicine Return</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalAdviceOnDischarge & "</span></div><div class='SummaryNote'>Advice on Discharge</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalAdviceOnDischargeBilled & "</span></div><div class='SummaryNote'>Advice on Discharge Billed</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalDischargeSummary & "</span></div><div class='SummaryNote'>Discharge Summary</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalBillingInitiated & "</span></div><div class='SummaryNote'>Billing Initiated</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalBillGenerated & "</span></div><div class='SummaryNote'>Bill Generated</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalReceiptGenerated & "</span></div><div class='SummaryNote'>Receipt Generated</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalCleaningRequest & "</span></div><div class='SummaryNote'>Cleaning Request</div>")
            sb.AppendLine(" <div class='SummaryCount'><span>" & nTotalRoomCleaned & "</span></div><div class='SummaryNote'>Room Cleaned</div>")
            divSummaryContent.InnerHtml = sb.ToString()
        Catch ex As Exception
            ' Logs the type and method names found by reflection together with the request URL,
            ' then queues the client-side ShowError call. The exception is not rethrown, so the
            ' rest of the page still renders.
            gn.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            gn.RunScript(Me, "ShowError('Error','Failed to load discharge requests');", False)
        End Try
    End Sub

    ''' <summary>
    ''' Converts any field value to text and HTML-encodes it. DBNull or Nothing becomes an empty
    ''' string, so null columns render as blanks instead of throwing.
    ''' </summary>
    Private Function EncodeField(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function
End Class
