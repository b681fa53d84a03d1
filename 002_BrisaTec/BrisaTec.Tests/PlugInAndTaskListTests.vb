Imports BrisaTec

Public Class PlugInAndTaskListTests

    Private Shared ReadOnly Folder As String = TestDatabase.Folder

    <Fact>
    Public Sub PlugInSavedWithItsParameters()
        ' A new plug-in with only a name, URL and access type; Save must assign the Id that the
        ' reloads below use.
        Dim p As New csPlugIn()
        p.Name = "Viewer"
        p.Url = "http://127.0.0.1/viewer"
        p.AccessType = csPlugIn.eAccessType.eAllGroups_AllSurveys
        Assert.True(p.Save())
        Dim saved As New csPlugIn(p.Id)
        ' Loading by Id shows that Save also created three parameter rows, all with isOnPlugIn
        ' False, as the check below confirms.
        Assert.Equal(3, saved.ParametersCount)
        saved(2).isOnPlugIn = True
        ' SaveParameters stores the parameter flags separately from Save. Only index 2 is switched
        ' on, so the reload must show False, False, True in that order, and index 2 is named
        ' "Application".
        saved.SaveParameters()
        Dim again As New csPlugIn(p.Id)
        Assert.Equal({"Viewer", "Application"}, {again.Name, again(2).Name})
        Assert.Equal({False, False, True}, {again(0).isOnPlugIn, again(1).isOnPlugIn, again(2).isOnPlugIn})
    End Sub

    <Fact>
    Public Sub PlugInListGivesTheNamesAndDescriptionsBack()
        ' PlugInsManagement reads the list's XML and shows the c and d attributes of each item
        Dim p As New csPlugIn() With {.Name = "Sales & stats", .Description = "Charts & tables, it's quick", .Url = "http://127.0.0.1/stats"}
        ' The name and description carry "&" and an apostrophe, so ToXml must escape them.
        ' Otherwise LoadXml throws, or the attributes come back altered.
        Assert.True(p.Save())
        Dim list As New Xml.XmlDocument()
        list.LoadXml(New csPlugInCollection().ToXml())
        ' The collection's XML has one item element per plug-in under ROOT, keyed by its id
        ' attribute; c holds the name and d the description.
        Dim item As Xml.XmlElement = CType(list.SelectSingleNode("/ROOT/item[@id='" & p.Id & "']"), Xml.XmlElement)
        Assert.Equal({p.Name, p.Description}, {item.GetAttribute("c"), item.GetAttribute("d")})
    End Sub

    <Fact>
    Public Sub PlugInPageSavesABlankPopupSizeAsZero()
        ' PlugInPropertiesGeneral posts its width, height, left and top as typed, so a box left empty comes as ""
        Dim page As New PlugInPropertiesGeneral()
        ' Setting the private _request field of Page makes Request inside the private SavePlugIn
        ' return the request that InRequest built from the posted string below.
        TestDatabase.InRequest("admin", Sub()
                                            GetType(Web.UI.Page).GetField("_request", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(page, Web.HttpContext.Current.Request)
                                            GetType(PlugInPropertiesGeneral).GetMethod("SavePlugIn", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(page, Nothing)
                                        End Sub, "txtName=Popup&AccessType=1&cmbViewMode=1&cmbPopupType=0&txtWidth=&txtHeight=300&txtLeft=&txtTop=")
        ' After SavePlugIn, m_nPlugInId holds the id of the plug-in it saved, so the stored record
        ' can be reloaded.
        Dim saved As New csPlugIn(CInt(GetType(PlugInPropertiesGeneral).GetField("m_nPlugInId", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(page)))
        ' The empty width, left and top boxes are stored as 0, and the typed height of 300 is
        ' kept.
        Assert.Equal({0, 300, 0, 0}, {saved.Width, saved.Height, saved.Left, saved.Top})
    End Sub

    <Fact>
    Public Sub TaskOneIsNeverDeletedAndChainsAreCut()
        Dim q As Query = QueryFactory.GetQuery()
        ' Task 1 is inserted with an explicit id, so any earlier row with that id, or belonging to
        ' user 1, is cleared first.
        q.Execute("DELETE FROM AV_Tasks WHERE TaskId=1 OR UserId=1")
        q.Execute("INSERT INTO AV_Tasks (TaskId, Name, UserId) VALUES (1, 'first', 1)")
        q.Execute("INSERT INTO AV_Tasks (Name, UserId, TaskIdWhenTaskSuccess) VALUES ('chained', 1, 1)")
        ' Task 1 is the success target of "chained", so Delete refuses it and returns False.
        Assert.False(New csTasks(1).Delete())
        ' "chained" sorts before "first" by name, so index 0 is the chained task.
        Dim tasks As New csTasksCollection(1) ' by name: "chained", "first"
        Dim chained As csTasks = tasks(0)
        ' Task 1 now points at "chained" through the abort column, which reads back as
        ' TaskIdWhenFailed. Deleting "chained" must succeed and reset that link on task 1 to 0,
        ' while task 1 itself survives.
        q.Execute("UPDATE AV_Tasks SET TaskIdWhenTaskAbort=? WHERE TaskId=1", chained.Id)
        Assert.True(New csTasks(chained.Id).Delete())
        Assert.Equal({"first", "0"}, {New csTasks(1).Name, New csTasks(1).TaskIdWhenFailed.ToString()})
    End Sub

    <Fact>
    Public Sub InvertTasksOfTheListLoadWithTheirStoredParameters()
        Dim q As Query = QueryFactory.GetQuery()
        ' Two type-8 tasks for user 9. The stored parameters "4#1" give SurveyIdToInvertData 1. A
        ' connection string whose password holds a "#" gives 0.
        q.Execute("INSERT INTO AV_Tasks (Name, Type, Parameters, UserId) VALUES ('a', 8, '4#1', 9), ('b', 8, 'Data Source=db;Password=p#w', 9)")
        Dim tasks As New csTasksCollection(9)
        Assert.Equal({1, 0}, {tasks(0).SurveyIdToInvertData, tasks(1).SurveyIdToInvertData})
    End Sub

    <Fact>
    Public Sub AuditReportFiltersByDate()
        ' Audit events live in a separate report database file in the test folder.
        Dim q As Query = QueryFactory.GetQuery(Folder & "BrisaTecReport.mdb")
        ' Three events a day apart. DateAfter is midnight of the middle day and DateBefore is
        ' midnight of the last day. Both comparisons are strict, so only the middle event at nine
        ' in the morning passes.
        For Each d As Date In {#1/10/2026#, #1/11/2026 9:00:00 AM#, #1/12/2026#}
            ' Event dates are stored as OLE Automation doubles, the same form the condition
            ' compares against.
            q.Execute("INSERT INTO Events (EventType, EventDate) VALUES (77, ?)", d.ToOADate())
        Next
        Dim c As New csReportCondition()
        c.AddCondition(csReportCondition.eOperator.eEqual, csReportCondition.eConditionType.Type, 77)
        c.isDateAfter = True
        c.DateAfter = #1/11/2026#.ToOADate()
        c.isDateBefore = True
        c.DateBefore = #1/12/2026#.ToOADate()
        ' GetConditionWHERE returns only the condition text, starting with a space, so the caller
        ' adds the WHERE keyword itself.
        Using dr As IDataReader = q.GetReader("SELECT EventDate FROM Events WHERE " & c.GetConditionWHERE())
            Assert.True(dr.Read())
            Assert.Equal(#1/11/2026 9:00:00 AM#, Date.FromOADate(CDbl(dr(0))))
            Assert.False(dr.Read())
        End Using
    End Sub

    <Fact>
    Public Sub AuditReportDatesWithATimeKeepTheirDotInACommaCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' fr-FR writes decimals with a comma. Without culture-independent formatting, 46033.25
        ' would enter the SQL as "46033,25" and break the comparison.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            ' The fractions are times of day: .25 is six hours after midnight and .75 is eighteen
            ' hours.
            Dim c As New csReportCondition() With {.isDateAfter = True, .DateAfter = 46033.25, .isDateBefore = True, .DateBefore = 46034.75}
            Assert.Equal(" (EventDate>46033.25) and (EventDate<46034.75)", c.GetConditionWHERE())
        Finally
            ' The thread's culture is restored, so later tests on the same thread do not run in
            ' French formatting.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
