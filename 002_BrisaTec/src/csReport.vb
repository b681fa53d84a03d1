' Builds a paged list of logged events from the Events table, turning company, group, user, survey
' and plug-in ids into names through hashtables filled once in the constructor. InitReport counts
' all events and those matching the current csReportCondition, and clamps the requested page to
' the last page. It then reads matching rows newest first and keeps that page's 50 rows in the
' array exposed through the default Events property. Given an export path, it also writes every
' matching row to an xlsgen worksheet and zips the file. InitReport must run before Events or
' EventCount hold any data.
Imports System.Collections
Imports System.Data
Imports SyvonixDAL
Imports SyvonixCommon
Imports SyvonixCommon.AppContext
Imports xlsgen

Public Class csReport

    Private m_MyReportCondition As New csReportCondition ' ReportCondition
    Private m_arrReportEvent() As csReportEvent ' Events list

    Private m_HTCompanyName As New Hashtable
    Private m_HTGroupName As New Hashtable
    Private m_HTUserName As New Hashtable
    Private m_HTSurveyName As New Hashtable
    Private m_HTPlugInName As New Hashtable

    ''' <summary>
    ''' GlobalCount covers every row in Events; FiltredCount covers only rows passing the condition
    ''' and equals GlobalCount when the condition is empty.
    ''' </summary>
    Private m_nGlobalCount As Long = 0
    Private m_nFiltredCount As Long = 0

    Private m_nMaxPage As Integer = 0
    Private m_nPage As Integer = 0

    Private m_MyError As csError

    'Application Objects
    Private AppSettings As AppSettings = AppSettings.GetInstance
    ''' <summary>
    ''' Name lookups use the default query object, while events are read through MyReportQuery,
    ''' which is opened in the constructor on the ConnectionString setting, so the two may point at
    ''' different databases.
    ''' </summary>
    Private MyQuery As Query = QueryFactory.GetQuery
    Private MyReportQuery As Query

    Public Sub New()
        Dim CompId As Integer = 0
        Dim GrpId As Integer = 0

        MyReportQuery = QueryFactory.GetQuery(AppSettings.Item(AppSettings.eKey.ConnectionString))

        ' Ordering by company and then group means a CompanyId or GroupId that differs from the
        ' previous row marks a new company or group, so each name is added once.
        Dim Sql As String = "SELECT AV_Companies.CompanyId, AV_Companies.CompanyName, AV_Groups.GroupId, AV_Groups.GroupName, AV_Users.UserId, AV_Users.UserName" & _
            " FROM (AV_Groups INNER JOIN AV_Users ON AV_Groups.GroupId = AV_Users.GroupId)" & _
            " INNER JOIN AV_Companies ON AV_Groups.CompanyId = AV_Companies.CompanyId" & _
            " ORDER BY AV_Companies.CompanyId, AV_Groups.GroupId, AV_Users.UserId;"

        Dim reader As IDataReader = MyQuery.GetReader(Sql)
        If Not IsNothing(reader) Then
            While reader.Read
                Try
                    ' Each Add sits in its own empty Try, so any exception, such as Hashtable.Add
                    ' rejecting a duplicate key, skips only that name and the loop goes on.
                    If CompId <> reader("CompanyId") Then
                        m_HTCompanyName.Add(reader("CompanyId"), reader("CompanyName"))
                        CompId = reader("CompanyId")
                        ' Resetting GrpId makes the next comparison treat the first group of the
                        ' new company as new.
                        GrpId = 0
                    End If
                Catch ex As System.Exception
                End Try
                Try
                    If GrpId <> reader("GroupId") Then
                        m_HTGroupName.Add(reader("GroupId"), reader("GroupName"))
                        GrpId = reader("GroupId")
                    End If
                Catch ex As System.Exception
                End Try
                Try
                    ' Appending "" stores a null user name as an empty string.
                    m_HTUserName.Add(reader("UserId"), reader("UserName") & "")
                Catch ex As System.Exception
                End Try
            End While
            reader.Close()
        End If

        Sql = "Select SurveyId,Name from AV_Surveys"
        reader = MyQuery.GetReader(Sql)
        If Not IsNothing(reader) Then
            While reader.Read
                ' This Add has no Try around it, unlike the Adds in the loop above, so a duplicate
                ' SurveyId ends the constructor with an exception.
                m_HTSurveyName.Add(reader("SurveyId"), reader("Name"))
            End While
            reader.Close()
        End If

        ' Id 0 is mapped to "BrisaTec" before the table is read, so events with PlugInId 0 still
        ' get a name.
        m_HTPlugInName.Add(0, "BrisaTec")
        Sql = "Select PlugInId, Name from AV_PlugIns"
        reader = MyQuery.GetReader(Sql)
        If Not IsNothing(reader) Then
            While reader.Read
                m_HTPlugInName.Add(reader("PlugInId"), reader("Name"))
            End While
            reader.Close()
        End If

    End Sub

    ''' <summary>
    ''' Valid indexes run from 0 to EventCount; before InitReport stores any event, the array is
    ''' Nothing and any access throws.
    ''' </summary>
    Default Public Property [Events](ByVal Index As Integer) As csReportEvent
        Get
            Return m_arrReportEvent(Index)
        End Get
        Set(ByVal Value As csReportEvent)
            m_arrReportEvent(Index) = Value
        End Set
    End Property

    Public ReadOnly Property MaxPage() As Integer
        Get
            Return m_nMaxPage
        End Get
    End Property

    Public ReadOnly Property Page() As Integer
        Get
            Return m_nPage
        End Get
    End Property

    ''' <summary>
    ''' Returns the upper bound, not the count: 50 stored events give 49. UBound throws on a Nothing
    ''' array, so -1 means nothing was stored.
    ''' </summary>
    Public ReadOnly Property EventCount() As Integer
        Get
            Try
                Return UBound(m_arrReportEvent)
            Catch ex As System.Exception
                Return -1
            End Try
        End Get
    End Property

    Public ReadOnly Property GlobalCount() As Long
        Get
            Return m_nGlobalCount
        End Get
    End Property

    Public ReadOnly Property FiltredCount() As Long
        Get
            Return m_nFiltredCount
        End Get
    End Property

    Public Property Condition() As csReportCondition
        Get
            Return m_MyReportCondition
        End Get
        Set(ByVal Value As csReportCondition)
            m_MyReportCondition = Value
        End Set
    End Property

    'Report events initialization
    Public Function InitReport(Optional ByVal ExportFilePath As String = "") As Integer
        Dim nIdx As Integer = 0
        Dim nSLine As Integer = 0
        Dim bCounterReach As Boolean = False

        Dim Sql As String = "SELECT Count(Events.EventId) AS CountOfEvent FROM Events"
        Dim reader As IDataReader = MyReportQuery.GetReader(Sql)
        If Not IsNothing(reader) Then
            If reader.Read Then
                m_nGlobalCount = reader("CountOfEvent")
            End If
            reader.Close()
        End If

        ' GetConditionWHERE(True) feeds the count query and GetConditionWHERE(False) feeds the row
        ' query; an empty clause drops the " WHERE " prefix entirely.
        Dim SqlWhere As String = m_MyReportCondition.GetConditionWHERE(True)
        SqlWhere = " WHERE " & SqlWhere
        If SqlWhere = " WHERE " Then
            SqlWhere = ""
        End If
        If SqlWhere <> "" Then
            Sql = "SELECT Count(Events.EventId) AS CountOfEvent FROM Events " & SqlWhere
            reader = MyReportQuery.GetReader(Sql)
            If Not IsNothing(reader) Then
                If reader.Read Then
                    m_nFiltredCount = reader("CountOfEvent")
                End If
                reader.Close()
            End If
        Else
            m_nFiltredCount = m_nGlobalCount
        End If

        ' Pages hold 50 rows and are numbered from 0: 120 filtered events give Int(2.4) = 2, so
        ' pages 0 to 2, and any higher requested page becomes page 2.
        m_nMaxPage = Int(m_nFiltredCount / 50)
        m_nPage = m_MyReportCondition.Page
        If m_nMaxPage < m_MyReportCondition.Page Then
            m_nPage = m_nMaxPage
        End If

        SqlWhere = m_MyReportCondition.GetConditionWHERE(False)
        SqlWhere = " WHERE " & SqlWhere
        If SqlWhere = " WHERE " Then
            SqlWhere = String.Empty
        End If
        Sql = "Select * from Events" & SqlWhere & " Order by EventId desc"

        Dim oXls As CoXlsEngineClass = Nothing
        Dim oWorkbook As IXlsWorkbook = Nothing
        Dim oWorksheet As IXlsWorksheet = Nothing

        reader = MyReportQuery.GetReader(Sql)
        If Not IsNothing(reader) Then
            Dim oTranslation As Translation = GetTranslation()
            ' Row 1 holds the nine translated headers HGReport0 to HGReport8, so data starts on
            ' row 2; xlsgen rows and columns here are 1-based.
            Dim nLine As Integer = 2
            If ExportFilePath <> String.Empty Then
                oXls = New CoXlsEngineClass
                oWorkbook = oXls.[New](ExportFilePath)
                oWorksheet = oWorkbook.AddWorksheet("Report")
                For nCol As Integer = 0 To 8
                    oWorksheet.Label(1, nCol + 1) = oTranslation.Item(String.Concat("HGReport", CStr(nCol)))
                Next
            End If
            While reader.Read
                Dim lItem As New csReportEvent
                lItem.Id = reader("EventId")
                lItem.PlugInId = reader("PlugInId")
                ' Hashtable.Item returns Nothing for an unknown key, so an id missing from a
                ' lookup yields Nothing as the name instead of an error.
                lItem.PlugInName = m_HTPlugInName.Item(reader("PlugInId"))
                lItem.SurveyId = reader("SurveyId")
                lItem.SurveyName = m_HTSurveyName.Item(reader("SurveyId"))
                lItem.CompanyId = reader("CompanyId")
                lItem.CompanyName = m_HTCompanyName.Item(reader("CompanyId"))
                lItem.GroupId = reader("GroupId")
                lItem.GroupName = m_HTGroupName.Item(reader("GroupId"))
                lItem.UserId = reader("UserId")
                lItem.UserName = m_HTUserName.Item(reader("UserId"))
                lItem.IPAddress = reader("IPAddress") & ""
                lItem.Type = CType(reader("EventType"), csReportEvent.eEventType)
                ' EventDate is held as an OLE Automation date number; Val reads it as a Double
                ' before Date.FromOADate converts it.
                lItem.EventDate = Date.FromOADate(Val(reader("EventDate")))

                ' The three ItemId columns go into slots 0 to 2 of the event's default indexed
                ' property.
                lItem(0) = reader("ItemId1")
                lItem(1) = reader("ItemId2")
                lItem(2) = reader("ItemId3")

                If Not IsNothing(oWorksheet) Then
                    With lItem
                        oWorksheet.Label(nLine, 1) = CStr(.Id)
                        oWorksheet.Label(nLine, 2) = CStr(.EventDate)
                        oWorksheet.Label(nLine, 3) = .UserName
                        oWorksheet.Label(nLine, 4) = .IPAddress
                        ' The type is written as the translation of "ret" plus its numeric value;
                        ' for example, type 3 looks up "ret3".
                        oWorksheet.Label(nLine, 5) = oTranslation.Item(String.Concat("ret", CStr(CInt(.Type))))
                        oWorksheet.Label(nLine, 6) = .SurveyName
                        oWorksheet.Label(nLine, 7) = .GroupName
                        oWorksheet.Label(nLine, 8) = .CompanyName
                        oWorksheet.Label(nLine, 9) = .PlugInName
                    End With
                    nLine += 1
                End If

                ' nSLine counts every row read, and storing starts when it equals m_nPage * 50:
                ' page 2 skips rows 0 to 99 and stores from row 100.
                If nSLine = (m_nPage * 50) Then
                    bCounterReach = True
                End If
                nSLine += 1
                If bCounterReach Then
                    ' ReDim Preserve grows the array by one slot per stored event and keeps the
                    ' earlier entries.
                    ReDim Preserve m_arrReportEvent(nIdx)
                    m_arrReportEvent(nIdx) = lItem
                    nIdx += 1
                    ' Without export, the loop ends after 50 stored events. With export, every row
                    ' must still reach the sheet, so storing stops by clearing bCounterReach;
                    ' nSLine is already past the start index, so storing never resumes.
                    If nIdx = 50 And IsNothing(oWorksheet) Then
                        Exit While
                    ElseIf nIdx = 50 And Not IsNothing(oWorksheet) Then
                        bCounterReach = False
                    End If
                End If
            End While
            reader.Close()
            If Not IsNothing(oWorkbook) Then
                oWorkbook.Close()
            End If
            If Not IsNothing(oXls) Then
                oXls = Nothing
                Dim myZipper As New Zipper
                ' The zip path is the export path with ".xls" replaced by ".zip"; zipping happens
                ' after the workbook is closed, so the finished file is added.
                myZipper.ZipPath = ExportFilePath.Replace(".xls", ".zip")
                myZipper.AddFile(ExportFilePath)
                myZipper.Zip()
            End If
        End If

    End Function

End Class
