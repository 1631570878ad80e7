' The page's jobs, used over HTTP as the start serves it, and the rows they leave in tpsms.
Public Class PageTests

    ''' <summary>
    ''' Type=0 with an empty date and schedule id opens the page for a new schedule; EditPage opens
    ''' a saved one with Type=1.
    ''' </summary>
    Private Const NewPage As String = "?Type=0&PlandSendDate=&ScheduleId="
    ''' <summary>
    ''' Thirty days ahead keeps every test date in the future whenever the tests run, in the
    ''' yyyy-MM-dd form typed into the date box.
    ''' </summary>
    Private Shared ReadOnly Future As String = Date.Today.AddDays(30).ToString("yyyy-MM-dd")
    ''' <summary>
    ''' Planned is the list text of Future at 10:30 AM, the time AddDate posts by default, so it
    ''' matches the lstSchedule entry and parses back with CDate.
    ''' </summary>
    Private Shared ReadOnly Planned As String = Future & " 10:30:00 AM"
    ' The address book's basket: Session("ID") is empty without a login, and under Mono the Windows
    ' path is a file name in the web server's working directory.
    Private Const Basket As String = "/tmp/tpsms-web/C:\WINDOWS\Temp\-MyBasket.xml"

    ''' <summary>
    ''' Every query here takes one parameter, always named ?value, and runs on a fresh cCommon, so
    ''' the page's rows are read apart from the browser's session.
    ''' </summary>
    Private Shared Function Rows(ByVal sql As String, ByVal value As String) As DataTable
        Dim dt As New DataTable
        Call New cCommon().execReader(sql, New Hashtable From {{"?value", value}}, dt)
        Return dt
    End Function

    ''' <summary>
    ''' Posts the day with minute 30 and AM; with the default hour "10" the added entry equals
    ''' Planned. Returning the same Browser lets calls nest.
    ''' </summary>
    Private Shared Function AddDate(ByVal page As Browser, ByVal day As String, Optional ByVal hour As String = "10") As Browser
        page.Post("btnAddPlnSch", "txtPlnScheduleDate=" & day, "ddlHr=" & hour, "ddlMin=30", "ddlFormat=AM")
        Return page
    End Function

    ''' <summary>
    ''' The page puts the selected country code before the typed number, 62 while it is the default,
    ''' so "111" becomes 62111.
    ''' </summary>
    Private Shared Function AddNumber(ByVal page As Browser, ByVal number As String) As Browser
        page.Post("btnAdd", "txtMobileNum=" & number)
        Return page
    End Function

    ' The id of a new schedule saved by the page with the second sender, two numbers and one date/time.
    Private Shared Function SavedSchedule(Optional ByVal name As String = "") As String
        ' The GUID makes the name unique, so the lookup below returns this save's schedule; a
        ' prefix such as "edit " lets a test match the name in the html.
        name &= Guid.NewGuid().ToString()
        ' Nested calls run innermost first: the date is added, then 111, then 222.
        Dim page = AddNumber(AddNumber(AddDate(New Browser(NewPage), Future), "111"), "222")
        ' ddlSender goes as its own postback through __EVENTTARGET before Send, so the header is
        ' PROMO: when the message is saved.
        page.Post("ddlSender", "ddlSender=2")
        page.Post("btnSend", "txtScheduleName=" & name, "txtMsg=Hi")
        Assert.Equal("Message has been successfully saved and queuing to send as planned.", page.Text("lblSuccessMsg"))
        ' ToString gives the id in the form EditPage puts into the query string.
        Return Rows("select Id from tpsms.schedule where ScheduleName=?value", name).Rows(0)(0).ToString()
    End Function

    Private Shared Function EditPage(ByVal id As String) As Browser
        ' PlandSendDate carries Future at 10:30 in 24-hour form, escaped because of the space and
        ' colons.
        Return New Browser("?Type=1&PlandSendDate=" & Uri.EscapeDataString(Future & " 10:30:00") & "&ScheduleId=" & id)
    End Function

    <Fact>
    Public Sub OpensNewSchedule()
        Dim page As New Browser(NewPage)
        ' Items gives option texts, not values: sender 2 is listed as PROMO.
        Assert.Equal({"INFO", "PROMO"}, page.Items("ddlSender"))
        Assert.Equal("Indonesia(62)", page.Items("ddlMobileNet")(0))
        ' The first network, Indonesia(62), sets the prefix the new page shows.
        Assert.Equal("62", page.Text("lblMobileNet"))
        Assert.Equal(12, page.Items("ddlHr").Length)
        Assert.Equal(60, page.Items("ddlMin").Length)
        Assert.Equal({"AM", "PM"}, page.Items("ddlFormat"))
        Assert.Equal("Total Contact: 0", page.Text("lblCountList"))
        Assert.Equal("INFO:", page.Text("lblMsgHeader"))
        Assert.Equal("", page.Text("lblErrMsg"))
        ' The history link is absent on a new schedule and appears only when one is opened for
        ' editing.
        Assert.DoesNotContain("id=""LinkButton1""", page.Html)
        ' With no query string at all, lblErrMsg carries the asserted text while the page still
        ' renders.
        Assert.Equal("Object reference not set to an instance of an object", New Browser("").Text("lblErrMsg"))
    End Sub

    <Fact>
    Public Sub SavesNewScheduleAsOneRowPerDateAndNumber()
        Dim id = SavedSchedule()
        ' Ordering by Recipient fixes the row order, 62111 before 62222.
        Dim sms = Rows("select Recipient, Msg, `Type`, MsgType, SenderId, PlanSendDate, IsSend from tpsms.sms where ScheduleId=?value order by Recipient", id)
        ' One date times two numbers gives two rows, each number with the default 62 in front.
        Assert.Equal({"62111", "62222"}, sms.Rows.Cast(Of DataRow).Select(Function(r) r("Recipient").ToString()))
        For Each row As DataRow In sms.Rows
            ' Msg holds the sender header before the typed text: "PROMO:" and "Hi".
            Assert.Equal("PROMO:Hi", row("Msg"))
            Assert.Equal(2, row("SenderId"))
            Assert.Equal(CDate(Planned), row("PlanSendDate"))
            ' One assertion covers three columns: their sum is 0, which holds when each of Type,
            ' MsgType and IsSend is 0.
            Assert.Equal(0, CInt(row("Type")) + CInt(row("MsgType")) + CInt(row("IsSend")))
        Next
    End Sub

    <Fact>
    Public Sub OpensScheduleForEditing()
        Dim id = SavedSchedule("edit ")
        Dim page = EditPage(id)
        Assert.Equal("", page.Text("lblErrMsg"))
        ' The name comes back read-only as "edit " plus the GUID, so it is matched by pattern
        ' rather than by value.
        Assert.Matches("value=""edit [-0-9a-f]+"" maxlength=""100"" readonly=""ReadOnly""", page.Html)
        Assert.Contains("<option selected=""selected"" value=""2"">PROMO</option>", page.Html)
        ' \s* allows the newline and tabs the server writes before a text area's text.
        Assert.Matches("id=""txtMsg""[^>]*>\s*Hi</textarea>", page.Html)
        Assert.Equal({"62111", "62222"}, page.Items("lstContactList"))
        ' The saved date is listed again in the same text form it had when added.
        Assert.Equal({Planned}, page.Items("lstSchedule"))
        Assert.Contains("id=""LinkButton1""", page.Html)
        ' A sender no longer in the list: the rest of the schedule still opens.
        Call New cCommon().execNonQuery("update tpsms.sms set SenderId=0 where ScheduleId=?value", New Hashtable From {{"?value", id}})
        ' Reopening after the update checks that the error label stays empty and both numbers are
        ' still listed.
        page = EditPage(id)
        Assert.Equal("", page.Text("lblErrMsg"))
        Assert.Equal({"62111", "62222"}, page.Items("lstContactList"))
    End Sub

    <Fact>
    Public Sub EditedScheduleSavedUnchangedKeepsItsMessage()
        Dim id = SavedSchedule()
        Dim page = EditPage(id)
        ' With no changes given, every field goes back as shown, so txtMsg carries Hi again.
        page.Post("btnSend")
        Assert.Equal("Message has been successfully saved and queuing to send as planned.", page.Text("lblSuccessMsg"))
        ' DISTINCT yields one value, so every row still holds the header once, followed by Hi.
        Assert.Equal({"PROMO:Hi"}, Rows("select distinct Msg from tpsms.sms where ScheduleId=?value", id).Rows.Cast(Of DataRow).Select(Function(r) r("Msg")))
        ' The reopened box shows Hi without "PROMO:", so the header lives in Msg but is not shown
        ' for editing.
        Assert.Matches("id=""txtMsg""[^>]*>\s*Hi</textarea>", EditPage(id).Html)
    End Sub

    <Fact>
    Public Sub EditReplacesRemovedDateAndMessage()
        Dim id = SavedSchedule()
        ' Adds 11:30 on the same day to the opened schedule; the next post selects and removes the
        ' original 10:30 entry.
        Dim page = AddDate(EditPage(id), Future, "11")
        page.Post("btnRemPlSch", "lstSchedule=" & Planned)
        page.Post("btnSend", "txtMsg=Bye")
        Dim sms = Rows("select Msg, PlanSendDate from tpsms.sms where ScheduleId=?value", id)
        ' Two rows remain, one per number for the date that is left, each with the new message.
        Assert.Equal(2, sms.Rows.Count)
        For Each row As DataRow In sms.Rows
            Assert.Equal("PROMO:Bye", row("Msg"))
            Assert.Equal(CDate(Future & " 11:30:00 AM"), row("PlanSendDate"))
        Next
    End Sub

    <Fact>
    Public Sub EditChangesTheNumbersOfKeptDates()
        Dim id = SavedSchedule()
        ' Marking 62111's row sent makes it the row the edit must leave alone.
        Call New cCommon().execNonQuery("update tpsms.sms set IsSend=1 where ScheduleId=?value and Recipient='62111'", New Hashtable From {{"?value", id}})
        Dim page = AddNumber(EditPage(id), "333")
        page.Post("btnRemove", "lstContactList=62222")
        page.Post("btnSend", "txtMsg=Bye")
        Dim sms = Rows("select Recipient, Msg, PlanSendDate from tpsms.sms where ScheduleId=?value order by Recipient", id)
        ' The sent row keeps Hi; removed 62222 is gone; added 62333 gets Bye with the default
        ' prefix.
        Assert.Equal({"62111 PROMO:Hi", "62333 PROMO:Bye"}, sms.Rows.Cast(Of DataRow).Select(Function(r) r("Recipient") & " " & r("Msg")))
        ' Row 1 is 62333 in this order, and it takes the date the schedule kept.
        Assert.Equal(CDate(Planned), sms.Rows(1)("PlanSendDate"))
    End Sub

    <Fact>
    Public Sub RemovingEveryDateDeletesUnsentRows()
        Dim id = SavedSchedule()
        Dim page = EditPage(id)
        page.Post("btnRemPlSch", "lstSchedule=" & Planned)
        ' With every date removed the button's label becomes Delete.
        Assert.Contains("value=""Delete"" id=""btnSend""", page.Html)
        page.Post("btnSend")
        Assert.Equal("All Planned Schedule Date Time has been successfully removed.", page.Text("lblSuccessMsg"))
        ' Both rows were unsent, so deleting the unsent rows leaves none for the schedule.
        Assert.Equal(0, Rows("select smsid from tpsms.sms where ScheduleId=?value", id).Rows.Count)
    End Sub

    <Fact>
    Public Sub AddsAndRemovesPlannedDates()
        Dim page = AddDate(AddDate(AddDate(New Browser(NewPage), Future), Future), Future, "11")
        ' The second identical 10:30 entry is not listed, so the list keeps one entry per date and
        ' time.
        Assert.Equal({Planned, Future & " 11:30:00 AM"}, page.Items("lstSchedule"))
        page.Post("btnRemPlSch", "lstSchedule=" & Planned)
        Assert.Equal({Future & " 11:30:00 AM"}, page.Items("lstSchedule"))
        ' With one date left the button reads Send again.
        Assert.Contains("value=""Send"" id=""btnSend""", page.Html)
        ' An empty day is refused with a prompt rather than added.
        AddDate(page, "")
        Assert.Equal("Please select your Planned Schedule .", page.Text("lblErrMsg"))
    End Sub

    <Fact>
    Public Sub AddsAndRemovesNumbers()
        Dim page = AddNumber(AddNumber(New Browser(NewPage), "111"), "222")
        ' ddlMobileNet posts back through __EVENTTARGET and switches the prefix to 60; numbers
        ' listed earlier keep 62.
        page.Post("ddlMobileNet", "ddlMobileNet=60")
        Assert.Equal("60", page.Text("lblMobileNet"))
        AddNumber(page, "333")
        Assert.Equal({"62111", "62222", "60333"}, page.Items("lstContactList"))
        Assert.Equal("Total Contact: 3", page.Text("lblCountList"))
        AddNumber(page, "333")
        ' Adding 60333 again is reported in lblErrMsg with the full number.
        Assert.Equal("Contact No:60333 has been added.", page.Text("lblErrMsg"))
        AddNumber(page, "")
        Assert.Equal("Please key in the phone number.", page.Text("lblErrMsg"))
        ' Two values under one name select both options of the multiple list, replacing the
        ' selection it showed.
        page.Post("btnRemove", "lstContactList=62111", "lstContactList=60333")
        Assert.Equal({"62222"}, page.Items("lstContactList"))
        Assert.Equal("Total Contact: 1", page.Text("lblCountList"))
    End Sub

    <Fact>
    Public Sub TakesNumbersFromTheAddressBookBasket()
        ' An 8-character group id unique to this run ties the basket to the contact row inserted
        ' next.
        Dim group = Guid.NewGuid().ToString().Substring(0, 8)
        Call New cCommon().execNonQuery("insert into tpsms.contactdetails(RecipientId,GroupId,ContactNo)values('R1',?GroupId,'60111/60222')", New Hashtable From {{"?GroupId", group}})
        ' The basket goes to the path the page reads, naming recipient R1 in the new group.
        IO.File.WriteAllText(Basket, "<Basket><Item><RecipientId>R1</RecipientId><GroupId>" & group & "</GroupId></Item></Basket>")
        Dim page As New Browser(NewPage)
        ' Posting back from the first message-type radio makes the page read the basket; ContactNo
        ' "60111/60222" is split at the slash into two numbers, listed without an added prefix.
        page.Post("radMsgType$0")
        Assert.Equal({"60111", "60222"}, page.Items("lstContactList"))
        Assert.Equal("Total Contact: 2", page.Text("lblCountList"))
        ' The page deletes the basket file once it has read it.
        Assert.False(IO.File.Exists(Basket))
    End Sub

    <Fact>
    Public Sub ChoosesMessageTypeAndSender()
        Dim page As New Browser(NewPage)
        ' The radio group posts under one name, radMsgType, so its value picks the option: 1 here,
        ' 0 below.
        page.Post("radMsgType$1", "radMsgType=1")
        Assert.Equal("70 characters per SMS.", page.Text("lblMsgLength"))
        page.Post("radMsgType$0", "radMsgType=0")
        Assert.Equal("160 characters per SMS.", page.Text("lblMsgLength"))
        page.Post("ddlSender", "ddlSender=2")
        Assert.Equal("PROMO:", page.Text("lblMsgHeader"))
        ' "PROMO:" counts 6 characters in lblHeaderLength.
        Assert.Equal("6 characters.", page.Text("lblHeaderLength"))
    End Sub

    <Fact>
    Public Sub SendRefusesWhatCannotBeSent()
        Dim page As New Browser(NewPage)
        ' Each post clears the previous refusal to reach the next check: message, numbers, date,
        ' past date, unicode.
        page.Post("btnSend", "txtScheduleName=refused", "txtMsg=")
        Assert.Equal("Please key in the Message.", page.Text("lblErrMsg"))
        ' txtScheduleName keeps "refused" on later posts because every shown value is posted back.
        page.Post("btnSend", "txtMsg=Hi")
        Assert.Equal("No Contanct No.", page.Text("lblErrMsg"))
        AddNumber(page, "111")
        page.Post("btnSend", "txtMsg=Hi")
        Assert.Equal("Please select Schedule DateTime.", page.Text("lblErrMsg"))
        ' A past date is still added to the list and refused only on Send, quoted as it is listed.
        AddDate(page, "2020-01-01")
        page.Post("btnSend", "txtMsg=Hi")
        Assert.Equal("2020-01-01 10:30:00 AM is in the past.", page.Text("lblErrMsg"))
        ' Removing the past entry lets the next Send reach the unicode check.
        page.Post("btnRemPlSch", "lstSchedule=2020-01-01 10:30:00 AM")
        AddDate(page, Future)
        ' Both U+0E01 and U+4F60 are refused while the message type is still option 0.
        page.Post("btnSend", "txtMsg=" & ChrW(&HE01))
        Assert.Equal("Message contain unicode.Please select the Message Type to UniCode.", page.Text("lblErrMsg"))
        page.Post("btnSend", "txtMsg=" & ChrW(&H4F60))
        Assert.Equal("Message contain unicode.Please select the Message Type to UniCode.", page.Text("lblErrMsg"))
        ' No schedule named refused exists, so none of the refused sends saved one.
        Assert.Equal(0, Rows("select Id from tpsms.schedule where ScheduleName=?value", "refused").Rows.Count)
    End Sub

    <Fact>
    Public Sub SendRefusesDuplicateNumbers()
        Dim group = Guid.NewGuid().ToString().Substring(0, 8)
        ' The contact's 62111 equals the typed 111 with the default 62 prefix.
        Call New cCommon().execNonQuery("insert into tpsms.contactdetails(RecipientId,GroupId,ContactNo)values('R2',?GroupId,'62111')", New Hashtable From {{"?GroupId", group}})
        Dim page = AddNumber(AddDate(New Browser(NewPage), Future), "111")
        ' The basket is written after the page loaded and is read on Send, where its 62111 meets
        ' the typed one and is named as the duplicate.
        IO.File.WriteAllText(Basket, "<Basket><Item><RecipientId>R2</RecipientId><GroupId>" & group & "</GroupId></Item></Basket>")
        page.Post("btnSend", "txtScheduleName=refused", "txtMsg=Hi")
        Assert.Equal("Duplicate Contact No Found.Please remove: 62111", page.Text("lblErrMsg"))
    End Sub

    <Fact>
    Public Sub ResetClearsTheForm()
        Dim page = AddNumber(AddDate(New Browser(NewPage), Future), "111")
        ' Reset clears both lists, the count and the message; the posted Hi is dropped.
        page.Post("btnReset", "txtMsg=Hi")
        Assert.Empty(page.Items("lstSchedule"))
        Assert.Empty(page.Items("lstContactList"))
        Assert.Equal("Total Contact: 0", page.Text("lblCountList"))
        Assert.Equal("0 characters.", page.Text("lblCharLength"))
        Assert.Equal("INFO:", page.Text("lblMsgHeader"))
        ' After reset the prefix shows 60, not the 62 a new page opens with.
        Assert.Equal("60", page.Text("lblMobileNet"))
        Assert.Matches("id=""txtMsg""[^>]*>\s*</textarea>", page.Html)
    End Sub

    <Fact>
    Public Sub BackAndHistoryLeadToTheOtherPages()
        Dim page As New Browser(NewPage)
        page.Post("btnBck")
        ' Redirects are not followed, so Location holds the target; resolving it against Page
        ' gives its path whether it is relative or absolute.
        Assert.Equal("/frmSchedule.aspx", New Uri(New Uri(Browser.Page), page.Location).AbsolutePath)
        Dim id = SavedSchedule()
        page = EditPage(id)
        page.Post("LinkButton1")
        ' The history link answers with a window.open script for frmHistoryHist.aspx that carries
        ' the schedule id.
        Assert.Contains("window.open( 'frmHistoryHist.aspx?strScheduleId=" & id & "'", page.Html)
    End Sub

End Class
