' Builds the text of a SQL WHERE clause from filter conditions collected by category, over columns
' such as SurveyId, CompanyId and EventDate. Conditions arrive one at a time through AddCondition,
' or in bulk through InitWithString, which parses a delimited string and calls AddCondition for
' each item. Each category keeps its own growing string array and count. GetConditionWHERE reads
' them in a fixed order (Survey, Company, Group, User, Type, PlugIn, then the after and before
' date bounds) and joins the non-empty groups with " and ". Date bounds take part only after their
' isDateAfter or isDateBefore flag is switched on.
Option Strict Off
Option Explicit On
Public Class csReportCondition
    Public Enum eConditionType
        Survey
        Company
        Group
        User
        Type
        PlugIn
    End Enum
    Public Enum eOperator
        eEqual
        eDiff
    End Enum
    ''' <summary>
    ''' Each category pairs an array of ready-made condition fragments with a count that is both the
    ''' number of entries and the next free index; an array stays Nothing until the first
    ''' AddCondition for its category.
    ''' </summary>
    Private m_arrSurveyC() As String
    Private m_nSurveyCount As Integer = 0
    Private m_arrCompanyC() As String
    Private m_nCompanyCount As Integer = 0
    Private m_arrGroupC() As String
    Private m_nGroupCount As Integer = 0
    Private m_arrUserC() As String
    Private m_nUserCount As Integer = 0
    Private m_arrTypeC() As String
    Private m_nTypeCount As Integer = 0
    Private m_arrPlugInC() As String
    Private m_nPlugInCount As Integer = 0
    ''' <summary>
    ''' The Double bound values alone have no effect; GetConditionWHERE emits a date bound only
    ''' while its flag is True.
    ''' </summary>
    Private m_isUseDateBef As Boolean = False
    Private m_dDateBef As Double
    Private m_isUseDateAft As Boolean = False
    Private m_dDateAft As Double
    Private m_nPage As Integer = 0
    Private m_arrSort(5) As String

    ''' <summary>
    ''' Appends one fragment of the form " Column&lt;op&gt;Id" to the category's array, e.g. eDiff,
    ''' Company, 42 gives " CompanyId&lt;&gt;42". An operator value outside the enum leaves
    ''' OperString empty, giving " CompanyId42". Duplicates are not checked, so a condition added
    ''' twice appears twice in the clause.
    ''' </summary>
    Public Sub AddCondition(ByVal [Operator] As eOperator, ByVal ConditionType As eConditionType, ByVal ItemId As Integer)
        Dim OperString As String = String.Empty
        Select Case [Operator]
            Case eOperator.eEqual
                OperString = "="
            Case eOperator.eDiff
                OperString = "<>"
        End Select
        Select Case ConditionType
            Case eConditionType.Survey

                ' ReDim Preserve grows the array by exactly one slot and keeps earlier entries;
                ' the count is raised afterwards so it stays equal to the array length.
                ReDim Preserve m_arrSurveyC(m_nSurveyCount)
                m_arrSurveyC(m_nSurveyCount) = " SurveyId" & OperString & ItemId
                m_nSurveyCount += 1
            Case eConditionType.Company
                ReDim Preserve m_arrCompanyC(m_nCompanyCount)
                m_arrCompanyC(m_nCompanyCount) = " CompanyId" & OperString & ItemId
                m_nCompanyCount += 1
            Case eConditionType.Group
                ReDim Preserve m_arrGroupC(m_nGroupCount)
                m_arrGroupC(m_nGroupCount) = " GroupId" & OperString & ItemId
                m_nGroupCount += 1
            Case eConditionType.User
                ReDim Preserve m_arrUserC(m_nUserCount)
                m_arrUserC(m_nUserCount) = " UserId" & OperString & ItemId
                m_nUserCount += 1
            Case eConditionType.Type
                ReDim Preserve m_arrTypeC(m_nTypeCount)
                m_arrTypeC(m_nTypeCount) = " EventType" & OperString & ItemId
                m_nTypeCount += 1
            Case eConditionType.PlugIn
                ReDim Preserve m_arrPlugInC(m_nPlugInCount)
                m_arrPlugInC(m_nPlugInCount) = " PlugInId" & OperString & ItemId
                m_nPlugInCount += 1
        End Select
    End Sub
    ''' <summary>
    ''' Expects up to six "#"-separated segments whose position selects the category: 0 Survey, 1
    ''' Company, 2 Group, 3 User, 4 Type, 5 PlugIn. Inside a segment, items are ";"-separated
    ''' "Operator|ItemId" pairs, where the operator is the numeric enum value (0 eEqual, 1 eDiff).
    ''' For example, "0|5;1|7#0|2" adds " SurveyId=5", " SurveyId&lt;&gt;7" and " CompanyId=2".
    ''' Empty segments are skipped, and segments after the sixth are ignored by the Select.
    ''' Conditions are added to any that already exist.
    ''' </summary>
    Public Function InitWithString(ByVal ArrayString As String) As Boolean
        Dim arrCondition() As String = ArrayString.Split("#")
        For i As Integer = 0 To UBound(arrCondition)
            If Not arrCondition(i) = "" Then

                Dim arrLineCond() As String = arrCondition(i).Split(";")
                For j As Integer = 0 To UBound(arrLineCond)
                    ' An empty item, such as one left by a trailing ";", makes CInt fail with
                    ' InvalidCastException, and an item without "|" fails on arrItem(1) with
                    ' IndexOutOfRangeException.
                    Dim arrItem() As String = arrLineCond(j).Split("|")
                    'Operator | ItemId
                    Select Case i
                        Case 0
                            Me.AddCondition(CInt(arrItem(0)), eConditionType.Survey, CInt(arrItem(1)))
                        Case 1
                            Me.AddCondition(CInt(arrItem(0)), eConditionType.Company, CInt(arrItem(1)))
                        Case 2
                            Me.AddCondition(CInt(arrItem(0)), eConditionType.Group, CInt(arrItem(1)))
                        Case 3
                            Me.AddCondition(CInt(arrItem(0)), eConditionType.User, CInt(arrItem(1)))
                        Case 4
                            Me.AddCondition(CInt(arrItem(0)), eConditionType.Type, CInt(arrItem(1)))
                        Case 5
                            Me.AddCondition(CInt(arrItem(0)), eConditionType.PlugIn, CInt(arrItem(1)))
                    End Select
                Next
            End If

        Next

    End Function
    ''' <summary>
    ''' Returns the clause without the WHERE keyword, or an empty string when nothing is set. With
    ''' Survey =5, Survey &lt;&gt;7 and Company =2, the result is "( SurveyId=5 or
    ''' SurveyId&lt;&gt;7) and ( CompanyId=2)"; the double spaces come from the leading space in
    ''' each fragment.
    ''' </summary>
    Public Function GetConditionWHERE(Optional ByVal isWithoutBeforeAndAfter As Boolean = False) As String
        Dim i As Integer
        Dim strWhere As String = String.Empty
        Dim strPart As String = String.Empty
        'Create the where condition
        'Survey
        If Not m_nSurveyCount = 0 Then
            strPart &= "(" & m_arrSurveyC(0)

            For i = 1 To m_nSurveyCount - 1
                strPart &= " or " & m_arrSurveyC(i)
            Next
            strPart &= ")"
            ' strPart holds only the latest part and marks that a part already exists, while
            ' strWhere accumulates the whole clause.
            strWhere = strPart
        End If
        'Company
        If Not m_nCompanyCount = 0 Then

            ' strPart is non-empty once any earlier group has been written, so the " and "
            ' separator is prefixed only when something precedes this group.
            If Not strPart = "" Then
                strPart = " and "
            Else
                strPart = ""
            End If
            strPart &= "(" & m_arrCompanyC(0)

            For i = 1 To m_nCompanyCount - 1
                strPart &= " or " & m_arrCompanyC(i)
            Next
            strPart &= ")"
            strWhere &= strPart
        End If
        'Group
        If Not m_nGroupCount = 0 Then

            If Not strPart = "" Then
                strPart = " and "
            Else
                strPart = ""
            End If
            strPart &= "(" & m_arrGroupC(0)

            For i = 1 To m_nGroupCount - 1
                strPart &= " or " & m_arrGroupC(i)
            Next
            strPart &= ")"
            strWhere &= strPart
        End If
        'User
        If Not m_nUserCount = 0 Then

            If Not strPart = "" Then
                strPart = " and "
            Else
                strPart = ""
            End If
            strPart &= "(" & m_arrUserC(0)

            For i = 1 To m_nUserCount - 1
                strPart &= " or " & m_arrUserC(i)
            Next
            strPart &= ")"
            strWhere &= strPart
        End If
        'Type
        If Not m_nTypeCount = 0 Then

            If Not strPart = "" Then
                strPart = " and "
            Else
                strPart = ""
            End If
            strPart &= "(" & m_arrTypeC(0)

            For i = 1 To m_nTypeCount - 1
                ' Entries inside the Type group are joined with " and ", whereas Survey through
                ' User use " or ".
                strPart &= " and " & m_arrTypeC(i)
            Next
            strPart &= ")"
            strWhere &= strPart
        End If
        'Plug-In
        If Not m_nPlugInCount = 0 Then

            If Not strPart = String.Empty Then
                strPart = " and "
            Else
                strPart = String.Empty
            End If
            strPart &= "(" & m_arrPlugInC(0)

            For i = 1 To m_nPlugInCount - 1
                ' PlugIn entries are likewise joined with " and ".
                strPart &= " and " & m_arrPlugInC(i)
            Next
            strPart &= ")"
            strWhere &= strPart
        End If
        'Date
        If m_isUseDateAft Then

            If Not strPart = "" Then
                ' InvariantCulture keeps "." as the decimal separator whatever the machine locale,
                ' so 100.5 is written as "EventDate>100.5" and not "100,5".
                strPart = " and (EventDate>" & m_dDateAft.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            Else
                strPart = " (EventDate>" & m_dDateAft.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            End If
            strWhere &= strPart
        End If
        If m_isUseDateBef Then

            If Not strPart = "" Then
                ' Both date branches assign a non-empty strPart, so when after and before are both
                ' set, the before bound always gets the " and " prefix.
                strPart = " and (EventDate<" & m_dDateBef.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            Else
                strPart = " (EventDate<" & m_dDateBef.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            End If
            strWhere &= strPart
        End If
        Return strWhere
    End Function
    Public Function GetConditionORDER() As String
        Return String.Empty
    End Function

    Public Property Page() As Integer
        Get
            Return m_nPage
        End Get
        Set(ByVal Value As Integer)
            ' Negative page numbers are clamped to 0, e.g. setting -3 stores 0.
            If Value >= 0 Then
                m_nPage = Value
            Else
                m_nPage = 0
            End If
        End Set
    End Property
    Public Property isDateBefore() As Boolean
        Get
            Return m_isUseDateBef
        End Get
        Set(ByVal Value As Boolean)
            m_isUseDateBef = Value
        End Set
    End Property
    Public Property DateBefore() As Double
        Get
            Return m_dDateBef
        End Get
        Set(ByVal Value As Double)
            m_dDateBef = Value
        End Set
    End Property
    Public Property isDateAfter() As Boolean
        Get
            Return m_isUseDateAft
        End Get
        Set(ByVal Value As Boolean)
            m_isUseDateAft = Value
        End Set
    End Property
    Public Property DateAfter() As Double
        Get
            Return m_dDateAft
        End Get
        Set(ByVal Value As Double)
            m_dDateAft = Value
        End Set
    End Property
End Class
