Imports System.IO
Imports MySql.Data

Public Class form_SMS_frmScheduleDtl
    Inherits System.Web.UI.Page

    Protected WithEvents Label12 As System.Web.UI.WebControls.Label
    Protected WithEvents ScriptManager1 As System.Web.UI.ScriptManager
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtScheduleName As System.Web.UI.WebControls.TextBox
    Protected WithEvents UpdatePanel1 As System.Web.UI.UpdatePanel
    Protected WithEvents HiddenField1 As System.Web.UI.WebControls.HiddenField
    Protected WithEvents HiddenField2 As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hddIfFoundSchDteTime As System.Web.UI.WebControls.HiddenField
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents RadType As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents UpdatePanel2 As System.Web.UI.UpdatePanel
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlSender As System.Web.UI.WebControls.DropDownList
    Protected WithEvents UpdatePanel3 As System.Web.UI.UpdatePanel
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents txtPlnScheduleDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ddlHr As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label8 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlMin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label9 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlFormat As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label10 As System.Web.UI.WebControls.Label
    Protected WithEvents btnAddPlnSch As System.Web.UI.WebControls.Button
    Protected WithEvents CalendarExtender1 As AjaxControlToolkit.CalendarExtender
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents UpdatePanel4 As System.Web.UI.UpdatePanel
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents lstSchedule As System.Web.UI.WebControls.ListBox
    Protected WithEvents UpdatePanel12 As System.Web.UI.UpdatePanel
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnRemPlSch As System.Web.UI.WebControls.Button
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents radSentTo As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents UpdatePanel6 As System.Web.UI.UpdatePanel
    Protected WithEvents Label16 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlMobileNet As System.Web.UI.WebControls.DropDownList
    Protected WithEvents UpdatePanel7 As System.Web.UI.UpdatePanel
    Protected WithEvents Label17 As System.Web.UI.WebControls.Label
    Protected WithEvents lblMobileNet As System.Web.UI.WebControls.Label
    Protected WithEvents txtMobileNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblExample As System.Web.UI.WebControls.Label
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents FilteredTextBoxExtender1 As AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Panel6 As System.Web.UI.WebControls.Panel
    Protected WithEvents UpdatePanel15 As System.Web.UI.UpdatePanel
    Protected WithEvents Label18 As System.Web.UI.WebControls.Label
    Protected WithEvents lstContactList As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnRemove As System.Web.UI.WebControls.Button
    Protected WithEvents lblCountList As System.Web.UI.WebControls.Label
    Protected WithEvents Panel4 As System.Web.UI.WebControls.Panel
    Protected WithEvents UpdatePanel9 As System.Web.UI.UpdatePanel
    Protected WithEvents Label11 As System.Web.UI.WebControls.Label
    Protected WithEvents lblMsgHeader As System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderLength As System.Web.UI.WebControls.Label
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel
    Protected WithEvents UpdatePanel13 As System.Web.UI.UpdatePanel
    Protected WithEvents Label20 As System.Web.UI.WebControls.Label
    Protected WithEvents radMsgType As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents UpdatePanel5 As System.Web.UI.UpdatePanel
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblMsgLength As System.Web.UI.WebControls.Label
    Protected WithEvents txtMsg As System.Web.UI.WebControls.TextBox
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents lblCharLength As System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel10 As System.Web.UI.UpdatePanel
    Protected WithEvents btnReset As System.Web.UI.WebControls.Button
    Protected WithEvents btnSend As System.Web.UI.WebControls.Button
    Protected WithEvents btnBck As System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanel11 As System.Web.UI.UpdatePanel
    Protected WithEvents lblErrMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lblSuccessMsg As System.Web.UI.WebControls.Label
    Protected WithEvents UpdatePanel14 As System.Web.UI.UpdatePanel
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Every query, the shared connection Conn and getNow go through this cCommon instance; because
    ''' it is a page field, each request gets a fresh one.
    ''' </summary>
    Dim Common As New cCommon

    ''' <summary>
    ''' Mode values are written into HiddenField2 as text and later compared with these integers, so
    ''' VB's implicit conversion makes "1" equal TYPE_EDIT.
    ''' </summary>
    Private Const TYPE_NEW As Integer = 0
    Private Const TYPE_EDIT As Integer = 1

    ''' <summary>
    ''' The first request loads lists and fills the form from the query string; a postback only
    ''' merges popup recipients and refreshes the contact count.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' The second radSentTo option runs the client function popWin on click, and its return
        ' value decides whether the click goes on to the server.
        radSentTo.Items(1).Attributes.Add("onClick", "return popWin();")
        ' Gives the client a live character count of the message box on every key release.
        txtMsg.Attributes.Add("onkeyup", "showLength(this.value)")
        Try
            If Me.Page.IsPostBack = False Then

                Call clearMsg()
                Dim viType As Integer
                Dim strPlandSendDate, vstrScheduleId As String

                ' Each query-string key must be present: a missing key gives Nothing, and
                ' .ToString then throws, as does a non-numeric Type on the Integer conversion;
                ' either error lands in the Catch below and is shown in lblErrMsg.
                viType = Request.QueryString("Type").ToString
                strPlandSendDate = Request.QueryString("PlandSendDate").ToString
                vstrScheduleId = Request.QueryString("ScheduleId").ToString
                ' The schedule id is kept here so later postbacks (history link, date-time checks)
                ' can use it after the query string is gone.
                HiddenField1.Value = vstrScheduleId

                ' The history link is only offered when an existing schedule id was passed.
                If vstrScheduleId = "" Then
                    LinkButton1.Visible = False
                Else
                    LinkButton1.Visible = True

                End If
                ' The order matters: the time dropdowns and the sender and country lists must be
                ' bound before PopulateDtlByType, because edit mode selects a sender by id and new
                ' mode reads ddlSender.SelectedItem.
                Call PopulateScheduleDateTime()

                Call PopulateDtl()

                Call PopulateDtlByType(viType, strPlandSendDate, vstrScheduleId)

                Call countContactList()

                txtScheduleName.Focus()
            Else
                ' On postback, recipients chosen in the popup are appended before the count is
                ' refreshed.
                Call getFrPopUp()
                Call countContactList()
            End If


        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try


    End Sub
    ''' <summary>
    ''' Binds the sender and country dropdowns from two lookups that both use delflag 0; htSearch
    ''' and dt are cleared between them so the first query's parameter and rows do not carry into
    ''' the second.
    ''' </summary>
    Private Sub PopulateDtl()
        Dim htSearch As Hashtable = New Hashtable
        Dim dt As New DataTable
        Try

            Dim sqlSelect As String
            sqlSelect = "SELECT id,SenderName FROM tpsms.cmzsenderid where delflag=?delflag order by SenderName"
            htSearch.Add("?delflag", 0)
            Common.execReader(sqlSelect, htSearch, dt)
            ddlSender.DataSource = dt
            ddlSender.DataTextField = "SenderName"
            ddlSender.DataValueField = "id"
            ddlSender.DataBind()
            htSearch.Clear()
            dt.Clear()


            ' cCode shows text like "Country(code)" while the value is the bare code, which
            ' btnAdd_Click uses as the number prefix.
            sqlSelect = "SELECT id,code,country,concat(country,'(',code,')') as cCode FROM tpsms.cmzcountrycode where delflag=?delflag order by country"
            htSearch.Add("?delflag", 0)
            Common.execReader(sqlSelect, htSearch, dt)
            ddlMobileNet.DataSource = dt
            ddlMobileNet.DataTextField = "cCode"
            ddlMobileNet.DataValueField = "Code"
            ddlMobileNet.DataBind()
            ' The first country is selected, and lblMobileNet mirrors its code. With no country
            ' rows, SelectedItem is Nothing and the resulting exception reaches Page_Load.
            ddlMobileNet.SelectedIndex = 0
            lblMobileNet.Text = ddlMobileNet.SelectedItem.Value
        Catch ex As Exception
            ' Rethrown so that Page_Load's handler puts the message in lblErrMsg.
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Records the mode in HiddenField2 for Insert and chkSendDateTime to read. New mode runs the
    ''' sender change handler so the message header and its length label match the first sender.
    ''' </summary>
    Private Sub PopulateDtlByType(ByVal viType As Integer, ByVal strPlandSendDate As String, ByVal vstrScheduleId As String)

        If viType = TYPE_EDIT Then
            Call populateDtlForTypeEdit(strPlandSendDate, vstrScheduleId)
            HiddenField2.Value = TYPE_EDIT
        Else
            HiddenField2.Value = TYPE_NEW
            Call ddlSender_SelectedIndexChanged(ddlSender, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Fills the form from the rows stored for one schedule id and one planned send date-time, then
    ''' lists every unsent date-time of that schedule. Any failure, including no matching rows
    ''' (Rows(0) on an empty table), is shown in lblErrMsg rather than thrown.
    ''' </summary>
    Private Sub populateDtlForTypeEdit(ByVal strPlandSendDate As String, ByVal vstrScheduleId As String)

        Dim dtb, dtb2 As New DataTable
        Dim dtePlandSendDate, dteSendDateTime As DateTime
        Dim i, l As Integer

        Dim sep() As String = {":"}
        Dim arrMsg(), strMsg As String
        Dim j As Integer
        Try
            ' Insert finds the schedule by name, so locking the name keeps edits attached to the
            ' same schedule instead of creating a new one.
            txtScheduleName.ReadOnly = True
            ' Implicit String-to-DateTime conversion uses the server culture; text it cannot parse
            ' throws into the Catch.
            dtePlandSendDate = strPlandSendDate
            dtb = getScheduleMsg(dtePlandSendDate, vstrScheduleId)
            txtScheduleName.Text = dtb.Rows(0)("ScheduleName")

            ' msgtype "0" and "1" map to the first and second radMsgType options; any other value
            ' leaves the radio list as it was.
            If dtb.Rows(0)("msgtype").ToString.Trim = "0" Then
                radMsgType.Items(0).Selected = True
                radMsgType.Items(1).Selected = False
            ElseIf dtb.Rows(0)("msgtype").ToString.Trim = "1" Then
                radMsgType.Items(0).Selected = False
                radMsgType.Items(1).Selected = True
            End If


            ' The stored senderid is matched against item values. If none match, the dropdown
            ' keeps its default first item.
            For i = 0 To ddlSender.Items.Count - 1
                If ddlSender.Items(i).Value = dtb.Rows(0)("senderid") Then
                    ddlSender.Items(i).Selected = True
                    Exit For
                End If
            Next
            lblMsgHeader.Text = ddlSender.SelectedItem.Text & ":"

            ' The stored msg is the sender header plus the body (see getComleteMsg), so it is
            ' split on ":" and the first piece is dropped as the header. Example: "ABC:Meet at
            ' 10:30" gives "ABC", "Meet at 10", "30", which rejoin to "Meet at 10:30". Empty
            ' pieces are removed, so "a::b" rejoins as "a:b". A stored msg with no colon is used
            ' whole.
            arrMsg = dtb.Rows(0)("msg").ToString.Split(sep, System.StringSplitOptions.RemoveEmptyEntries)
            strMsg = ""

            If arrMsg.Length = 1 Then
                txtMsg.Text = arrMsg(0)
            Else
                For j = 0 To arrMsg.Length - 1
                    If j <> 0 Then
                        If strMsg = "" Then
                            strMsg = arrMsg(j)
                        Else
                            strMsg = strMsg & ":" & arrMsg(j)
                        End If

                    End If
                Next
                txtMsg.Text = strMsg
            End If
            ' The count covers the body only; the header length is shown separately in
            ' lblHeaderLength.
            lblCharLength.Text = txtMsg.Text.Length & " characters."

            ' There is one row per recipient, and recipients already in the list are skipped.
            For l = 0 To dtb.Rows.Count - 1
                If Not chkIfFoundForEdit(dtb.Rows(l)("recipient")) Then
                    lstContactList.Items.Add(dtb.Rows(l)("recipient"))
                End If

            Next


            ' Loads every distinct unsent date-time of the schedule, not only the one passed in.
            ' The flag records whether any existed, so that emptying the list later means "delete
            ' all unsent".
            dtb2 = getBlastingDateTime(HiddenField1.Value)

            If dtb2.Rows.Count > 0 Then
                hddIfFoundSchDteTime.Value = "1"
                For i = 0 To dtb2.Rows.Count - 1
                    dteSendDateTime = dtb2.Rows(i)("PlanSendDate")
                    ' A 12-hour format with AM/PM is used, the same shape btnAddPlnSch_Click
                    ' builds, because duplicate checks compare list text exactly.
                    lstSchedule.Items.Add(dteSendDateTime.ToString("yyyy-MM-dd hh:mm:ss tt"))
                Next
            Else
                hddIfFoundSchDteTime.Value = "0"
            End If

        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the text is already an item of lstContactList, using exact, case-sensitive
    ''' string equality.
    ''' </summary>
    Private Function chkIfFoundForEdit(ByVal vstrResipient As String) As Boolean
        Dim i As Integer
        Try



            For i = 0 To lstContactList.Items.Count - 1
                If vstrResipient = lstContactList.Items(i).Text Then
                    Return True
                End If

            Next

            Return False

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns every row of the schedule at one planned time; the subquery repeats the schedule
    ''' name on each row.
    ''' </summary>
    Private Function getScheduleMsg(ByVal dtePlandSendDate As DateTime, ByVal vstrScheduleId As String) As DataTable
        Dim htSearch As Hashtable = New Hashtable
        Dim dt As New DataTable
        Try
            Dim sqlSelect As String
            sqlSelect = "Select s.msg, s.recipient,s.`msgtype`,s.senderid,(Select  c.ScheduleName FROM tpsms.schedule c where c.Id=s.scheduleId ) as ScheduleName FROM tpsms.sms s where s.scheduleId=?scheduleId and s.PlanSendDate=?PlanSendDate "
            htSearch.Add("?scheduleId", vstrScheduleId)
            ' The date is sent as 24-hour "yyyy-MM-dd HH:mm:ss" text for comparison with
            ' PlanSendDate.
            htSearch.Add("?PlanSendDate", dtePlandSendDate.ToString("yyyy-MM-dd HH:mm:ss"))
            Common.execReader(sqlSelect, htSearch, dt)

            Return dt

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Hours run 01 to 12 and minutes 00 to 59, padded by Format "00" (5 becomes "05"), and with
    ''' AM/PM they form a 12-hour time.
    ''' </summary>
    Private Sub PopulateScheduleDateTime()

        Dim i As Integer = 0
        Try
            For i = 1 To 12
                ddlHr.Items.Add(Format(i, "00"))
            Next
            For i = 0 To 59
                ddlMin.Items.Add(Format(i, "00"))
            Next

            ddlFormat.Items.Add("AM")
            ddlFormat.Items.Add("PM")
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Adds the picked date and time to lstSchedule as text, ignoring it silently when the same
    ''' text is already listed.
    ''' </summary>
    Protected Sub btnAddPlnSch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddPlnSch.Click
        Dim strPlnScheduledDateTime As String
        Dim bChkExist As Boolean = False

        Try

            Call clearMsg()
            If txtPlnScheduleDate.Text = "" Then
                Throw New Exception("Please select your Planned Schedule .")
            End If
            ' With calendar text D, hour "09", minute "05" and PM, the item becomes "D 09:05:00
            ' PM". Seconds are always ":00".
            strPlnScheduledDateTime = txtPlnScheduleDate.Text & " " & ddlHr.SelectedItem.Text & ":" & ddlMin.SelectedItem.Text & ":00 " & ddlFormat.SelectedItem.Text

            bChkExist = checkIfFoundForPlnSch(strPlnScheduledDateTime)

            If Not bChkExist Then
                lstSchedule.Items.Add(strPlnScheduledDateTime)
            End If
            ' Adding any date-time restores the "Send" label, undoing the "Delete" label
            ' btnRemPlSch_Click may have set.
            btnSend.Text = "Send"

        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the exact date-time text is already an item of lstSchedule.
    ''' </summary>
    Private Function checkIfFoundForPlnSch(ByVal vstrPlnScheduledDateTime As String) As Boolean
        Dim i As Integer
        Try
            For i = 0 To lstSchedule.Items.Count - 1
                If vstrPlnScheduledDateTime = lstSchedule.Items(i).Text Then
                    Return True
                End If

            Next

            Return False

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Removes all selected date-times, one selected item per pass, until nothing is selected.
    ''' </summary>
    Protected Sub btnRemPlSch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRemPlSch.Click
        Try

            Call clearMsg()
            While Not lstSchedule.SelectedItem Is Nothing
                lstSchedule.Items.Remove(lstSchedule.SelectedItem)
            End While

            ' When edit mode loaded existing date-times and the user removed all of them, the
            ' button reads "Delete". getMsgType then skips its checks, and Insert deletes every
            ' unsent row of the schedule.
            If hddIfFoundSchDteTime.Value = "1" And lstSchedule.Items.Count = 0 Then
                btnSend.Text = "Delete"
            Else
                btnSend.Text = "Send"
            End If

        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Joins the selected country code and the typed number into one contact. For example, code "1"
    ''' and number "5550100" become "15550100". A number already listed is reported as an error.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim vstrContactNo As String
        Dim bChkExist As Boolean = False

        Try

            Call clearMsg()
            Dim strMobileNetP1, strMobileNumP2 As String
            strMobileNetP1 = lblMobileNet.Text
            strMobileNumP2 = txtMobileNum.Text
            Call Validation(strMobileNetP1, strMobileNumP2)
            vstrContactNo = strMobileNetP1 & strMobileNumP2
            bChkExist = checkIfFoundForAdd(vstrContactNo)

            If Not bChkExist Then
                lstContactList.Items.Add(vstrContactNo)
            Else
                Throw New Exception("Contact No:" & vstrContactNo & " has been added.")
            End If
            Call countContactList()

        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        Finally
            ' The number box is emptied whether the add succeeded or failed.
            txtMobileNum.Text = ""
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the joined number is already an item of lstContactList, using exact text
    ''' equality.
    ''' </summary>
    Private Function checkIfFoundForAdd(ByVal vstrMobileNum As String) As Boolean
        Dim i As Integer
        Try
            For i = 0 To lstContactList.Items.Count - 1
                If vstrMobileNum = lstContactList.Items(i).Text Then
                    Return True
                End If

            Next

            Return False

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Throws on the first empty input, the country code being checked before the number.
    ''' </summary>
    Private Sub Validation(ByVal vstrMobilNet As String, ByVal vstrMobileNumP2 As String)
        Try

            If vstrMobilNet = "" Then
                Throw New Exception("Please choose the country.")
            ElseIf vstrMobileNumP2 = "" Then
                Throw New Exception("Please key in the phone number.")
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Removes all selected contacts, one selected item per pass, and then refreshes the count.
    ''' </summary>
    Protected Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        Try

            Call clearMsg()
            While Not lstContactList.SelectedItem Is Nothing
                lstContactList.Items.Remove(lstContactList.SelectedItem)
            End While
            Call countContactList()
        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Shows the per-SMS length for the chosen type: 160 for the first option, 70 for the second,
    ''' which getMsgType requires for messages with multi-byte characters.
    ''' </summary>
    Protected Sub radMsgType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles radMsgType.SelectedIndexChanged
        Call clearMsg()
        If radMsgType.Items(0).Selected Then
            lblMsgLength.Text = "160 characters per SMS."
        ElseIf radMsgType.Items(1).Selected Then
            lblMsgLength.Text = "70 characters per SMS."
        End If
    End Sub
    ''' <summary>
    ''' Returns the first matching contactNo for a recipient within a group, or "" when no row
    ''' matches. getFrPopUp splits the result on "/", so one stored value can yield several numbers.
    ''' </summary>
    Private Function getContactNoByRecipientNo(ByVal vstrRecipientId As String, ByVal strGrpId As String) As String
        Dim htSearch As Hashtable = New Hashtable
        Dim dt As New DataTable
        Dim vstrContactNo As String = ""
        Try

            Dim sqlSelect As String
            sqlSelect = "Select  c.contactNo FROM tpsms.contactdetails c where c.RecipientId=?RecipientId and c.GroupId=?GroupId"
            htSearch.Add("?RecipientId", vstrRecipientId)
            htSearch.Add("?GroupId", strGrpId)
            Common.execReader(sqlSelect, htSearch, dt)

            If dt.Rows.Count > 0 Then
                vstrContactNo = dt.Rows(0)("contactNo").ToString
            Else
                vstrContactNo = ""
            End If


            Return vstrContactNo


        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Private Sub clearMsg()
        lblErrMsg.Text = ""
        lblSuccessMsg.Text = ""
    End Sub
    Protected Sub btnBck_Click(ByVal sender As Object, ByVal e As EventArgs)
        Response.Redirect("frmSchedule.aspx")
    End Sub
    ''' <summary>
    ''' The header is the sender name plus ":", so sender "ABC" gives "ABC:" and a length of 4
    ''' characters. The header is prepended to the stored message.
    ''' </summary>
    Protected Sub ddlSender_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        lblMsgHeader.Text = ddlSender.SelectedItem.Text & ":"
        lblHeaderLength.Text = lblMsgHeader.Text.Length & " characters."
    End Sub

    ''' <summary>
    ''' Validates the form and saves it through Insert. The message box must be non-empty even when
    ''' the button reads "Delete". chkIfNoContactNo throws immediately, before the date-time and
    ''' duplicate messages are raised, and a date-time problem is reported ahead of duplicate
    ''' contacts.
    ''' </summary>
    Protected Sub btnSend_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim strMsg As String
        Dim bIsUnicode As Boolean

        Dim strDuplicateContactNo As String = ""
        Dim strFoundSentDateTime As String = ""
        Dim vstrComleteMsg As String
        Dim viSenderId As Integer
        Dim viType As Integer
        Dim viMsgType As Integer
        Try


            strMsg = txtMsg.Text
            If strMsg = "" Then
                Throw New Exception("Please key in the Message.")
            End If

            bIsUnicode = IsUniCode(strMsg)
            strDuplicateContactNo = chkIfFound()
            strFoundSentDateTime = chkSendDateTime()
            Call chkIfNoContactNo()

            If strFoundSentDateTime <> "" Then
                Throw New Exception(strFoundSentDateTime)
            End If
            If strDuplicateContactNo <> "" Then
                Throw New Exception("Duplicate Contact No Found.Please remove: " & strDuplicateContactNo)
            End If

            ' getMsgType can still reject the send here when the text has multi-byte characters
            ' but the first message type is chosen.
            vstrComleteMsg = getComleteMsg(strMsg)
            viSenderId = getSenderId()
            viType = getTypeMsg()
            viMsgType = getMsgType(bIsUnicode)

            Dim vstrScheduleName As String
            vstrScheduleName = txtScheduleName.Text
            ' On success, Insert commits and clears both lists through ClearAll.
            Insert(vstrComleteMsg, viSenderId, viType, viMsgType, vstrScheduleName)

            lblCharLength.Text = "0 characters."
            ' Resetting the flag to 0 stops a later empty schedule list on this page from being
            ' treated as "delete all".
            hddIfFoundSchDteTime.Value = 0
            Call countContactList()
        Catch ex As Exception
            lblErrMsg.Text = ex.Message

        End Try

    End Sub
    ''' <summary>
    ''' Throws when no contact has been added.
    ''' </summary>
    Private Sub chkIfNoContactNo()

        Try
            If lstContactList.Items.Count = 0 Then
                Throw New Exception("No Contanct No.")
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Writes everything inside one transaction on Common.Conn: commit on success, rollback and
    ''' rethrow on any exception, and the connection closes in Finally. The connection is reopened
    ''' here because chkSendDateTime closed it.
    ''' </summary>
    Private Sub Insert(ByVal vstrComleteMsg As String, ByVal viSenderId As Integer, ByVal viType As Integer, ByVal viMsgType As Integer, ByVal vstrScheduleName As String)
        Dim dtm_vbNow As DateTime
        Dim dtmPlanSend As DateTime
        Dim dtbSchedule As New DataTable
        Dim k, l, i As Integer
        Dim strScheduleId As String
        Dim htIN As New Hashtable
        Dim vstrMobileNo, vstrRecipientId As String
        Dim sSQL As String
        Dim strPlanSendDates As String = ""

        If Common.Conn.State = ConnectionState.Closed Then Common.Conn.Open()
        Dim myTrans As MySqlClient.MySqlTransaction
        myTrans = Common.Conn.BeginTransaction
        Try

            ' A single timestamp is taken so that every row inserted in this call gets the same
            ' CreatedDate.
            dtm_vbNow = Common.getNow()


            ' The schedule is found by exact name. When it does not exist, it is inserted and read
            ' again to get its id, and the first matching row supplies the id.
            dtbSchedule = FindSchedule(vstrScheduleName)

            If dtbSchedule.Rows.Count > 0 Then
                strScheduleId = dtbSchedule.Rows(0)("id")

            Else
                Call insertNewSchedule(vstrScheduleName)
                dtbSchedule.Clear()
                dtbSchedule = FindSchedule(vstrScheduleName)
                strScheduleId = dtbSchedule.Rows(0)("id")
            End If

            If HiddenField2.Value = TYPE_EDIT Then

                ' An empty list that replaced loaded date-times means removing every unsent row of
                ' the schedule.
                If hddIfFoundSchDteTime.Value = 1 And lstSchedule.Items.Count = 0 Then

                    Call deleteAllUnsendByScheduleid(strScheduleId)

                Else

                    ' Builds a quoted list of all the date-times for the IN clauses below. Each
                    ' entry is converted to 24-hour form, so "D 09:05:00 PM" becomes "'yyyy-MM-dd
                    ' 21:05:00'", and entries are separated by commas.
                    For l = 0 To lstSchedule.Items.Count - 1
                        dtmPlanSend = lstSchedule.Items(l).Text
                        If l = 0 Then
                            strPlanSendDates = "'" & dtmPlanSend.ToString("yyyy-MM-dd HH:mm:ss") & "'"
                        Else
                            strPlanSendDates = strPlanSendDates & ",'" & dtmPlanSend.ToString("yyyy-MM-dd HH:mm:ss") & "'"
                        End If
                        For k = 0 To lstContactList.Items.Count - 1

                            ' A row is inserted only when this schedule has no row yet for this
                            ' date-time and recipient, whether sent or not, so existing pairs are
                            ' kept instead of duplicated.
                            If Not chkIfFoundPlanSchedule(dtmPlanSend, strScheduleId, lstContactList.Items(k).Text) Then

                                htIN.Clear()
                                vstrMobileNo = lstContactList.Items(k).Text
                                ' getRecipientId returns a single space for numbers not found in
                                ' contactdetails.
                                vstrRecipientId = getRecipientId(vstrMobileNo)

                                sSQL = "insert into tpsms.sms(RecipientId,Recipient,Msg, `Type`,MsgType,SenderId,ScheduleId,CreatedDate,PlanSendDate,IsSend,CreatedBy )values(?RecipientId,?Recipient,?Msg,?Type,?MsgType,?SenderId,?ScheduleId,?CreatedDate,?PlanSendDate,?IsSend,?CreatedBy)"
                                htIN.Add("?RecipientId", vstrRecipientId)
                                htIN.Add("?Recipient", vstrMobileNo)
                                htIN.Add("?Msg", vstrComleteMsg)
                                htIN.Add("?Type", viType)
                                htIN.Add("?MsgType", viMsgType)
                                htIN.Add("?SenderId", viSenderId)
                                htIN.Add("?ScheduleId", strScheduleId)
                                htIN.Add("?CreatedDate", dtm_vbNow.ToString("yyyy-MM-dd HH:mm:ss"))
                                htIN.Add("?PlanSendDate", dtmPlanSend.ToString("yyyy-MM-dd HH:mm:ss"))
                                htIN.Add("?IsSend", 0)
                                htIN.Add("?CreatedBy", Session("ID"))
                                i = Common.execNonQuery(sSQL, htIN)

                                ' A zero affected-row count counts as failure, and the throw rolls
                                ' back the whole transaction.
                                If i = 0 Then
                                    Throw New Exception("Data insertion failed.Please contact MIS Administrator!")
                                End If
                            End If

                        Next

                    Next


                    ' After the inserts, three steps bring the existing rows in line with the
                    ' form: unsent rows at date-times no longer listed are removed, unsent rows
                    ' for recipients no longer listed are removed, and the remaining unsent rows
                    ' at the listed date-times take the new message text. Running the update last
                    ' means only kept rows are touched.
                    Call deleteNonSendSchedule(strScheduleId, strPlanSendDates)
                    Call deleteRemovedRecipients(strScheduleId)
                    Call UpdateForNewMsg(vstrComleteMsg, strScheduleId, strPlanSendDates)

                End If

            Else

                ' New mode inserts every date-time and contact pair without checking what is
                ' stored, so 2 date-times and 3 contacts give 6 rows.
                For l = 0 To lstSchedule.Items.Count - 1
                    dtmPlanSend = lstSchedule.Items(l).Text

                    For k = 0 To lstContactList.Items.Count - 1

                        htIN.Clear()
                        vstrMobileNo = lstContactList.Items(k).Text
                        vstrRecipientId = getRecipientId(vstrMobileNo)

                        sSQL = "insert into tpsms.sms(RecipientId,Recipient,Msg, `Type`,MsgType,SenderId,ScheduleId,CreatedDate,PlanSendDate,IsSend,CreatedBy )values(?RecipientId,?Recipient,?Msg,?Type,?MsgType,?SenderId,?ScheduleId,?CreatedDate,?PlanSendDate,?IsSend,?CreatedBy)"
                        htIN.Add("?RecipientId", vstrRecipientId)
                        htIN.Add("?Recipient", vstrMobileNo)
                        htIN.Add("?Msg", vstrComleteMsg)
                        htIN.Add("?Type", viType)
                        htIN.Add("?MsgType", viMsgType)
                        htIN.Add("?SenderId", viSenderId)
                        htIN.Add("?ScheduleId", strScheduleId)
                        htIN.Add("?CreatedDate", dtm_vbNow.ToString("yyyy-MM-dd HH:mm:ss"))
                        htIN.Add("?PlanSendDate", dtmPlanSend.ToString("yyyy-MM-dd HH:mm:ss"))
                        htIN.Add("?IsSend", 0)
                        htIN.Add("?CreatedBy", Session("ID"))
                        i = Common.execNonQuery(sSQL, htIN)

                        If i = 0 Then
                            Throw New Exception("Data insertion failed.Please contact MIS Administrator!")
                        End If
                    Next

                Next

            End If

            ' The flag is empty only in new mode before the first save. The "removed" message
            ' appears only on the delete-all path.
            If hddIfFoundSchDteTime.Value = "" Then
                lblSuccessMsg.Text = "Message has been successfully saved and queuing to send as planned."
            ElseIf hddIfFoundSchDteTime.Value = 1 And lstSchedule.Items.Count = 0 Then
                lblSuccessMsg.Text = "All Planned Schedule Date Time has been successfully removed."
            Else
                lblSuccessMsg.Text = "Message has been successfully saved and queuing to send as planned."
            End If

            ' Committing before ClearAll means the form is cleared only after a successful save.
            myTrans.Commit()
            Call ClearAll()
        Catch ex As Exception
            myTrans.Rollback()
            Throw ex
        Finally

            Common.Conn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites Msg on the schedule's unsent rows at the given date-times; the list is spliced
    ''' into the SQL text as built in Insert. Zero updated rows throws, which rolls back Insert.
    ''' </summary>
    Private Sub UpdateForNewMsg(ByVal vstrMsg As String, ByVal viScheduleId As String, ByVal vstrPlanSendDates As String)

        Dim sqlSelect As String
        Dim htSearch As Hashtable = New Hashtable
        Dim i As Integer
        Try

            sqlSelect = "update tpsms.sms set Msg=?Msg where ScheduleId=?ScheduleId and IsSend=?IsSend and PlanSendDate in (" & vstrPlanSendDates & ")"
            htSearch.Add("?Msg", vstrMsg)
            htSearch.Add("?ScheduleId", viScheduleId)
            htSearch.Add("?IsSend", 0)


            i = Common.execNonQuery(sqlSelect, htSearch)
            If i = 0 Then
                Throw New Exception("Data insertion failed.Please contact MIS Administrator!")
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Deletes every unsent row of the schedule. Deleting nothing throws, which rolls back Insert.
    ''' </summary>
    Private Sub deleteAllUnsendByScheduleid(ByVal viScheduleId As String)

        Dim sqlSelect As String
        Dim htSearch As Hashtable = New Hashtable
        Dim i As Integer
        Try


            sqlSelect = "delete from tpsms.sms where ScheduleId=?ScheduleId and IsSend=?IsSend "
            htSearch.Add("?ScheduleId", viScheduleId)
            htSearch.Add("?IsSend", 0)
            i = Common.execNonQuery(sqlSelect, htSearch)
            If i = 0 Then
                Throw New Exception("Data insertion failed.Please contact MIS Administrator!")
            End If


        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Deletes unsent rows whose date-time is not in the given list. The select first makes the
    ''' delete, and its zero-row check, run only when such rows exist, so having nothing to remove
    ''' is not an error.
    ''' </summary>
    Private Sub deleteNonSendSchedule(ByVal viScheduleId As String, ByVal vstrPlanSendDates As String)
        Dim sqlSelect As String
        Dim htSearch As Hashtable = New Hashtable
        Dim dt As New DataTable
        Dim i As Integer

        Try


            sqlSelect = "select smsid from tpsms.sms where ScheduleId=?ScheduleId and IsSend=?IsSend and PlanSendDate not in (" & vstrPlanSendDates & ")"
            htSearch.Add("?ScheduleId", viScheduleId)
            htSearch.Add("?IsSend", 0)
            Common.execReader(sqlSelect, htSearch, dt)

            If dt.Rows.Count > 0 Then
                sqlSelect = "delete from tpsms.sms where ScheduleId=?ScheduleId and IsSend=?IsSend and PlanSendDate not in (" & vstrPlanSendDates & ")"
                htSearch.Clear()
                htSearch.Add("?ScheduleId", viScheduleId)
                htSearch.Add("?IsSend", 0)
                i = Common.execNonQuery(sqlSelect, htSearch)
                If i = 0 Then

                    Throw New Exception("Data insertion failed.Please contact MIS Administrator!")

                End If
            End If


        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Deletes unsent rows whose recipient is no longer listed. Each contact gets its own numbered
    ''' parameter, so 3 contacts give "?Recipient0,?Recipient1,?Recipient2". The affected count is
    ''' not checked, so removing nothing is fine. btnSend_Click has already rejected an empty list.
    ''' </summary>
    Private Sub deleteRemovedRecipients(ByVal viScheduleId As String)
        Dim sqlSelect As String
        Dim htSearch As Hashtable = New Hashtable
        Dim strRecipients As String = ""
        Dim k As Integer

        Try
            For k = 0 To lstContactList.Items.Count - 1
                If k = 0 Then
                    strRecipients = "?Recipient" & k
                Else
                    strRecipients = strRecipients & ",?Recipient" & k
                End If
                htSearch.Add("?Recipient" & k, lstContactList.Items(k).Text)
            Next

            sqlSelect = "delete from tpsms.sms where ScheduleId=?ScheduleId and IsSend=?IsSend and Recipient not in (" & strRecipients & ")"
            htSearch.Add("?ScheduleId", viScheduleId)
            htSearch.Add("?IsSend", 0)
            Common.execNonQuery(sqlSelect, htSearch)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Adds a schedule row with only its name; zero inserted rows throws.
    ''' </summary>
    Private Sub insertNewSchedule(ByVal vstrScheduleName As String)


        Dim i As Integer
        Dim htSearch As Hashtable = New Hashtable

        Try


            Dim sqlSelect As String
            sqlSelect = "insert into tpsms.schedule(ScheduleName)values(?ScheduleName)"
            htSearch.Add("?ScheduleName", vstrScheduleName)
            i = Common.execNonQuery(sqlSelect, htSearch)
            If i = 0 Then
                Throw New Exception("Data insertion failed.Please contact MIS Administrator!")

            End If


        Catch ex As Exception
            Throw ex
        End Try


    End Sub
    ''' <summary>
    ''' Returns the schedule rows whose name matches exactly; Insert uses the first one.
    ''' </summary>
    Private Function FindSchedule(ByVal vstrScheduleName As String) As DataTable
        Dim dt As New DataTable
        Dim htSearch As New Hashtable
        Try


            Dim sqlSelect As String
            sqlSelect = " SELECT id,ScheduleName FROM tpsms.schedule  where ScheduleName=?ScheduleName "
            htSearch.Add("?ScheduleName", vstrScheduleName)
            Common.execReader(sqlSelect, htSearch, dt)

            Return dt

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns "" when the date-times are acceptable, or else the text of the error. The list must
    ''' be non-empty, except in edit mode after loaded date-times were all removed. Any listed time
    ''' at or before now is rejected, and in edit mode times already stored for the schedule are
    ''' exempt. Two past items A and B give "A,B is in the past.".
    ''' </summary>
    Private Function chkSendDateTime() As String
        Dim dtm_vbNow As DateTime
        Dim dtmPlanSend As DateTime
        Dim i As Integer
        Dim strFoundSentDateTime As String = ""

        Try


            ' The connection is opened before Common.getNow and closed in Finally.
            If Common.Conn.State = ConnectionState.Closed Then Common.Conn.Open()

            dtm_vbNow = Common.getNow()

            If HiddenField2.Value = TYPE_EDIT Then

                If hddIfFoundSchDteTime.Value = 0 And lstSchedule.Items.Count = 0 Then
                    strFoundSentDateTime = "Please select Schedule DateTime."

                End If
                For i = 0 To lstSchedule.Items.Count - 1
                    dtmPlanSend = lstSchedule.Items(i).Text
                    ' Without a recipient argument this matches any row of the schedule at that
                    ' time, so keeping a loaded date-time that has since passed is allowed.
                    If Not chkIfFoundPlanSchedule(dtmPlanSend, HiddenField1.Value) Then
                        If dtm_vbNow >= dtmPlanSend Then

                            If strFoundSentDateTime = "" Then
                                strFoundSentDateTime = lstSchedule.Items(i).Text
                            Else
                                strFoundSentDateTime = strFoundSentDateTime & "," & lstSchedule.Items(i).Text
                            End If
                        End If
                    End If
                Next
                If lstSchedule.Items.Count > 0 Then
                    If strFoundSentDateTime <> "" Then
                        strFoundSentDateTime = strFoundSentDateTime & " is in the past."
                    End If
                End If
            Else

                If lstSchedule.Items.Count = 0 Then
                    strFoundSentDateTime = "Please select Schedule DateTime."
                Else

                    For i = 0 To lstSchedule.Items.Count - 1
                        dtmPlanSend = lstSchedule.Items(i).Text
                        If dtm_vbNow >= dtmPlanSend Then

                            If strFoundSentDateTime = "" Then
                                strFoundSentDateTime = lstSchedule.Items(i).Text
                            Else
                                strFoundSentDateTime = strFoundSentDateTime & "," & lstSchedule.Items(i).Text
                            End If
                        End If
                    Next
                    If lstSchedule.Items.Count > 0 Then
                        If strFoundSentDateTime <> "" Then
                            strFoundSentDateTime = strFoundSentDateTime & " is in the past."
                        End If
                    End If
                End If

            End If

            Return strFoundSentDateTime
        Catch ex As Exception
            Throw ex
        Finally

            Common.Conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the schedule has a row at the given time, for one recipient when one is
    ''' passed. Any exception yields False, so callers treat a failed lookup as "not stored".
    ''' </summary>
    Private Function chkIfFoundPlanSchedule(ByVal dteSendDateTime As DateTime, ByVal vstrScheduleId As String, Optional ByVal vstrRecipient As String = Nothing) As Boolean


        Dim sqlSelect As String
        Dim htSearch As Hashtable = New Hashtable
        Dim dt As New DataTable
        Try


            sqlSelect = "SELECT PlanSendDate,Smsid FROM tpsms.sms where PlanSendDate= ?PlanSendDate and ScheduleId=?ScheduleId"
            htSearch.Add("?PlanSendDate", dteSendDateTime.ToString("yyyy-MM-dd HH:mm:ss"))
            htSearch.Add("?ScheduleId", vstrScheduleId)
            If vstrRecipient IsNot Nothing Then
                sqlSelect = sqlSelect & " and Recipient=?Recipient"
                htSearch.Add("?Recipient", vstrRecipient)
            End If
            Common.execReader(sqlSelect, htSearch, dt)

            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps the first RadType option to 0 and the second to 1, and throws when neither is selected.
    ''' AutoSelectDtl disables the second option.
    ''' </summary>
    Private Function getTypeMsg() As Integer
        Dim Type As Integer = 0
        Try
            If RadType.Items(0).Selected Then
                Type = 0
            ElseIf RadType.Items(1).Selected Then
                Type = 1

            Else
                Throw New Exception("Please select the Type.")
            End If

            Return Type
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 or 1 from radMsgType, and requires the second option when the text has multi-byte
    ''' characters. In "Delete" mode no checks run and 0 is returned.
    ''' </summary>
    Private Function getMsgType(ByVal vbIsUniCode As Boolean) As Integer
        Dim type As Integer
        Try
            If btnSend.Text <> "Delete" Then

                If radMsgType.Items(0).Selected Then
                    type = 0
                ElseIf radMsgType.Items(1).Selected Then
                    type = 1
                Else
                    Throw New Exception("Please select the Message Type.")
                End If
                If vbIsUniCode And Not radMsgType.Items(1).Selected Then
                    Throw New Exception("Message contain unicode.Please select the Message Type to UniCode.")
                End If
            End If

            Return type
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Prepends the sender header, so "ABC:" and "Hello" give "ABC:Hello", which
    ''' populateDtlForTypeEdit splits back on ":".
    ''' </summary>
    Private Function getComleteMsg(ByVal vstrMsg As String) As String
        Dim vstrCompleteMsg As String = ""
        Try
            vstrCompleteMsg = lblMsgHeader.Text & vstrMsg
            Return vstrCompleteMsg
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' The selected value is a cmzsenderid id, converted to Integer; a non-numeric value throws.
    ''' </summary>
    Private Function getSenderId() As Integer

        Try
            Dim SenderId As Integer
            SenderId = ddlSender.SelectedItem.Value
            Return SenderId
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Returns the RecipientId of the first contactdetails row with this number, or a single space
    ''' when none is found.
    ''' </summary>
    Private Function getRecipientId(ByVal vstrRecipient As String) As String
        Dim dt As New DataTable
        Dim htSearch As New Hashtable

        Try
            Dim vstrRecipientId As String

            Dim sqlSelect As String
            sqlSelect = "Select  RecipientId FROM tpsms.contactdetails where ContactNo=?ContactNo"
            htSearch.Add("?ContactNo", vstrRecipient)
            Common.execReader(sqlSelect, htSearch, dt)

            If dt.Rows.Count > 0 Then
                vstrRecipientId = dt.Rows(0)("RecipientId")
            Else
                vstrRecipientId = " "
            End If

            Return vstrRecipientId


        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Resets the form after a save while keeping the schedule name and the date box.
    ''' </summary>
    Private Sub ClearAll()

        txtMobileNum.Text = ""
        lstContactList.Items.Clear()
        lstSchedule.Items.Clear()
        txtMsg.Text = ""
        Call AutoSelectDtl()
    End Sub
    ''' <summary>
    ''' Restores the default choices: first message type, first send-to option, first type with the
    ''' second option disabled, and the first sender with its header.
    ''' </summary>
    Private Sub AutoSelectDtl()

        radMsgType.Items(0).Selected = True
        radMsgType.Items(1).Selected = False

        radSentTo.Items(0).Selected = True
        radSentTo.Items(1).Selected = False

        RadType.Items(0).Selected = True
        RadType.Items(1).Selected = False
        RadType.Items(1).Enabled = False

        lblMsgLength.Text = "160 characters per SMS."
        ' Clearing the selection first leaves exactly one country selected. When no country text
        ' contains "Malaysia", none is selected and lblMobileNet keeps its old value.
        ddlMobileNet.SelectedIndex = -1
        Dim i As Integer
        Dim strTextMobile As String
        For i = 0 To ddlMobileNet.Items.Count - 1
            strTextMobile = ddlMobileNet.Items(i).Text
            If strTextMobile.Contains("Malaysia") Then
                lblMobileNet.Text = ddlMobileNet.Items(i).Value
                ddlMobileNet.Items(i).Selected = True
                Exit For
            End If
        Next

        ddlSender.SelectedIndex = -1
        If ddlSender.Items.Count > 0 Then
            ddlSender.SelectedIndex = 0
            lblMsgHeader.Text = ddlSender.SelectedItem.Text & ":"
            lblHeaderLength.Text = lblMsgHeader.Text.Length & " characters."

        End If

    End Sub
    ''' <summary>
    ''' Merges recipients chosen in the popup, which are read from a per-session XML file in the
    ''' Windows temp folder. Each row's RecipientId and GroupId are resolved to a contact number,
    ''' split on "/", and appended without a duplicate check; chkIfFound catches duplicates at send
    ''' time. The file is deleted after reading so it is consumed only once.
    ''' </summary>
    Private Sub getFrPopUp()

        Dim ds As New DataSet
        Dim i, j As Integer
        Dim strRecipient, strfilepath As String
        Dim arrMoblrecpt() As String
        Dim sep() As String = {"/"}
        Try

            strfilepath = "C:\WINDOWS\Temp\" & Session("ID") & "-MyBasket.xml"

            If File.Exists(strfilepath) Then
                ds.ReadXml(strfilepath)
                For i = 0 To ds.Tables(0).Rows.Count - 1

                    strRecipient = getContactNoByRecipientNo(ds.Tables(0).Rows(i)("RecipientId"), ds.Tables(0).Rows(i)("GroupId"))
                    arrMoblrecpt = strRecipient.Split(sep, System.StringSplitOptions.RemoveEmptyEntries)

                    For j = 0 To arrMoblrecpt.Length - 1

                        lstContactList.Items.Add(arrMoblrecpt(j))
                    Next
                Next

                File.Delete(strfilepath)

            End If

        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Compares every pair of contacts and returns the duplicated numbers joined by commas, or ""
    ''' when there are none. A number is appended only when the collected text does not already
    ''' contain it, so "111", "222", "111" gives "111".
    ''' </summary>
    Private Function chkIfFound() As String
        Dim j, i As Integer
        Dim strDuplicateContact As String = ""
        Try
            If lstContactList.Items.Count > 1 Then

                For i = 0 To lstContactList.Items.Count - 1
                    For j = 0 To lstContactList.Items.Count - 1
                        If j <> i Then
                            If lstContactList.Items(i).Text = lstContactList.Items(j).Text Then
                                If strDuplicateContact = "" Then
                                    strDuplicateContact = lstContactList.Items(i).Text
                                ElseIf Not strDuplicateContact.Contains(lstContactList.Items(i).Text) Then
                                    strDuplicateContact = strDuplicateContact & "," & lstContactList.Items(i).Text
                                End If
                            End If
                        End If
                    Next

                Next

            End If

            Return strDuplicateContact
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the schedule's distinct unsent planned times, earliest first.
    ''' </summary>
    Private Function getBlastingDateTime(ByVal vstrScheduleId As String) As DataTable
        Dim dt As New DataTable
        Dim htSearch As New Hashtable

        Try


            Dim sqlSelect As String

            sqlSelect = "select distinct PlanSendDate from tpsms.sms where issend=?issend and ScheduleId=?ScheduleId order by PlanSendDate asc"

            htSearch.Add("?issend", 0)
            htSearch.Add("?ScheduleId", vstrScheduleId)
            Common.execReader(sqlSelect, htSearch, dt)

            Return dt

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Opens the history page for the current schedule in a new window, passing the URL-encoded id
    ''' through a startup script.
    ''' </summary>
    Protected Sub LinkButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LinkButton1.Click
        Dim vstrURL, sNewJS As String
        Dim vstrScheduleId As String

        vstrScheduleId = HiddenField1.Value
        vstrURL = "frmHistoryHist.aspx?strScheduleId=" & Server.UrlEncode(vstrScheduleId)
        sNewJS = "<script language='javascript'> window.open( '" & vstrURL & "', '_blank', 'menubar=1,toolbar=0, scrollbars=1, resizable=0,width=750, height=660');</script>"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "PopupScript", sNewJS)

    End Sub

    ''' <summary>
    ''' Clears more than ClearAll does: the messages, the date box, the character count and the
    ''' contact count as well.
    ''' </summary>
    Protected Sub btnReset_Click1(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Call clearMsg()
            txtMobileNum.Text = ""
            txtMsg.Text = ""
            txtPlnScheduleDate.Text = ""
            lblCharLength.Text = "0 characters."
            lstSchedule.Items.Clear()
            lstContactList.Items.Clear()
            Call countContactList()
            Call AutoSelectDtl()
        Catch ex As Exception
            lblErrMsg.Text = ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Encodes each character in GB18030 and returns True as soon as one needs more than one byte.
    ''' Plain ASCII text returns False, and so does an empty string.
    ''' </summary>
    Private Function IsUniCode(ByVal vstrMsg As String) As Boolean
        Try
            Dim uniCodeCheck As System.Text.Encoding
            Dim i As Integer
            For i = 0 To vstrMsg.Length - 1
                uniCodeCheck = System.Text.Encoding.GetEncoding("GB18030")
                If uniCodeCheck.GetByteCount(vstrMsg(i).ToString) > 1 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Shows the number of contacts currently in the list.
    ''' </summary>
    Private Sub countContactList()
        lblCountList.Text = "Total Contact: " & lstContactList.Items.Count.ToString.Trim
    End Sub

    ''' <summary>
    ''' Keeps lblMobileNet equal to the chosen country code, which btnAdd_Click reads as the number
    ''' prefix.
    ''' </summary>
    Protected Sub ddlMobileNet_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        lblMobileNet.Text = ddlMobileNet.SelectedItem.Value
    End Sub
End Class
