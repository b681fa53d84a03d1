Imports SyvonixCommon

Namespace SyvonixSurvey

    ''' <summary>One row of AV_Survey_Settings (UserId 0: the group's settings); the values are kept as the
    ''' attributes of one XML element.</summary>
    Friend Class SurveySettings
        Implements ISurveySettings

        ''' <summary>
        ''' Marks a setting that a user has not set. Merge with onlySet skips it, so the group's
        ''' value shows through.
        ''' </summary>
        Friend Const NOT_SET As Integer = -9999
        ''' <summary>
        ''' 0 for group rows and for the default row; the user's id for a user layer. Save writes it
        ''' as part of the row's key.
        ''' </summary>
        Private ReadOnly _userId As Integer
        Private _lastException As Exception
        ''' <summary>
        ''' Set only by SurveySettingsFactory.GetByUser. Otherwise it stays Nothing, and so does
        ''' UserSettings.
        ''' </summary>
        Friend UserLayer As SurveySettings

        Public ReadOnly Property SurveyId As Integer Implements ISurveySettings.SurveyId
        Public ReadOnly Property GroupId As Integer Implements ISurveySettings.GroupId
        Public Property IsOffLine As Integer Implements ISurveySettings.IsOffLine
        ''' <summary>
        ''' These initial values stay in place whenever the stored XML has no attribute for the
        ''' setting.
        ''' </summary>
        Public Property LanguageId As Integer = -10 Implements ISurveySettings.LanguageId
        Public Property TabStyleId As Integer = -10 Implements ISurveySettings.TabStyleId
        Public Property ChartTemplateId As Integer Implements ISurveySettings.ChartTemplateId
        Public Property SubPopulationId As Integer = -10 Implements ISurveySettings.SubPopulationId
        Public Property AllInterviewsSubPopulationId As Integer = -10 Implements ISurveySettings.AllInterviewsSubPopulationId
        Public Property UniverseId As Integer = -10 Implements ISurveySettings.UniverseId
        Public Property WeightingId As Integer = -10 Implements ISurveySettings.WeightingId
        Public Property LevelId As Integer = -10 Implements ISurveySettings.LevelId
        Public Property SettingsId As Integer = -10 Implements ISurveySettings.SettingsId
        Public Property PackageId As Integer = -1 Implements ISurveySettings.PackageId
        Public Property CaptionInTree As Integer = -1 Implements ISurveySettings.CaptionInTree
        Public Property CaptionInProfile As Integer = -1 Implements ISurveySettings.CaptionInProfile
        Public Property AllowedWeightingIds As String = "" Implements ISurveySettings.AllowedWeightingIds
        Public Property WaveIds As String = "" Implements ISurveySettings.WaveIds
        Public Property AllowedWaveIds As String = "" Implements ISurveySettings.AllowedWaveIds
        Public Property Scenarios As String = "" Implements ISurveySettings.Scenarios
        Public Property LoadingOptions As String = NOT_SET.ToString() Implements ISurveySettings.LoadingOptions
        Public Property FiltredQuestionsInRow As Integer = -1 Implements ISurveySettings.FiltredQuestionsInRow
        Public Property FiltredQuestionsInColumn As Integer = -1 Implements ISurveySettings.FiltredQuestionsInColumn
        Public Property FiltredQuestionsInEdge As Integer = -1 Implements ISurveySettings.FiltredQuestionsInEdge
        Public Property FiltredQuestionsInRowMode As eFiltredQuestionsMode Implements ISurveySettings.FiltredQuestionsInRowMode
        Public Property FiltredQuestionsInColMode As eFiltredQuestionsMode Implements ISurveySettings.FiltredQuestionsInColMode
        Public Property FiltredQuestionsInEdgeMode As eFiltredQuestionsMode Implements ISurveySettings.FiltredQuestionsInEdgeMode
        Public Property DefaultQuestionsInRow As Integer = -1 Implements ISurveySettings.DefaultQuestionsInRow
        Public Property DefaultQuestionsInColumn As Integer = -1 Implements ISurveySettings.DefaultQuestionsInColumn
        Public Property DefaultQuestionsInEdge As Integer = -1 Implements ISurveySettings.DefaultQuestionsInEdge

        ''' <summary>The stored settings; a user's are all "not set" until stored.</summary>
        Friend Sub New(ByVal surveyId As Integer, ByVal groupId As Integer, ByVal userId As Integer)
            _SurveyId = surveyId
            _GroupId = groupId
            _userId = userId
            ' For a user layer, every writable property is first set to the marker: strings become
            ' "-9999", integers -9999, and enums the enum value -9999. After the merge, only the
            ' values the user has stored differ from it.
            If userId <> 0 Then
                For Each p As Reflection.PropertyInfo In SettingProperties()
                    p.SetValue(Me, ValueOf(p, NOT_SET.ToString()))
                Next
            End If
            ' Only the first row is read, and its first column is Settings. A DBNull becomes "",
            ' so Merge returns at once. With onlySet False, every stored attribute is taken,
            ' including attributes equal to the marker.
            Dim found As DataRowCollection = Rows("SELECT Settings FROM AV_Survey_Settings WHERE SurveyId=? AND GroupId=? AND UserId=?", surveyId, groupId, userId)
            If found.Count > 0 Then Merge(found(0)(0) & "", False)
        End Sub

        Private Shared Function SettingProperties() As IEnumerable(Of Reflection.PropertyInfo)
            ' Every public read-write property counts as a setting. The read-only properties and
            ' the UserLayer field are left out. Adding a public read-write property therefore
            ' makes it stored and merged automatically.
            Return GetType(SurveySettings).GetProperties().Where(Function(p) p.CanWrite)
        End Function

        Private Shared Function ValueOf(ByVal p As Reflection.PropertyInfo, ByVal text As String) As Object
            If p.PropertyType Is GetType(String) Then Return text
            ' Every non-string setting is an Integer or an enum, so CInt must accept the text.
            ' Example: "3" for an eFiltredQuestionsMode property gives that enum's value 3.
            ' Non-numeric text throws.
            Return If(p.PropertyType.IsEnum, [Enum].ToObject(p.PropertyType, CInt(text)), CObj(CInt(text)))
        End Function

        ''' <summary>Takes the values of the XML; with onlySet, the "not set" ones are skipped.</summary>
        Friend Sub Merge(ByVal xml As String, ByVal onlySet As Boolean)
            ' Empty text, such as the '' that AddSurvey inserts, leaves the current values as they
            ' are.
            If xml = "" Then Return
            Dim doc As New Xml.XmlDocument()
            doc.LoadXml(xml)
            For Each p As Reflection.PropertyInfo In SettingProperties()
                Dim value As String = doc.DocumentElement.GetAttribute(p.Name)
                ' A missing attribute keeps the current value. Example with onlySet: the group has
                ' WeightingId 4. A user attribute WeightingId="-9999" keeps 4, while
                ' WeightingId="7" sets 7.
                If Not doc.DocumentElement.HasAttribute(p.Name) OrElse (onlySet AndAlso value = NOT_SET.ToString()) Then Continue For
                p.SetValue(Me, ValueOf(p, value))
            Next
        End Sub

        Friend Function ToXml() As String
            Dim doc As New Xml.XmlDocument()
            doc.AppendChild(doc.CreateElement("s"))
            For Each p As Reflection.PropertyInfo In SettingProperties()
                ' Enums are written as integers so that ValueOf can read them back. Every setting
                ' gets an attribute, so a saved user layer also stores its "-9999" markers, which
                ' Merge later skips.
                doc.DocumentElement.SetAttribute(p.Name, CStr(If(p.PropertyType.IsEnum, CInt(p.GetValue(Me)), p.GetValue(Me))))
            Next
            Return doc.OuterXml
        End Function

        Public ReadOnly Property UserSettings As ISurveySettings Implements ISurveySettings.UserSettings
            Get
                ' Nothing unless the object came from GetByUser.
                Return UserLayer
            End Get
        End Property

        Public ReadOnly Property LastException As Exception Implements ISurveySettings.LastException
            Get
                Return _lastException
            End Get
        End Property

        Public Function Save() As Boolean Implements ISurveySettings.Save
            Try
                ' The delete and insert replace the row for this SurveyId, GroupId and _userId.
                ' Run throws on failure, so a failed delete skips the insert.
                Run("DELETE FROM AV_Survey_Settings WHERE SurveyId=? AND GroupId=? AND UserId=?", SurveyId, GroupId, _userId)
                Run("INSERT INTO AV_Survey_Settings (SurveyId,GroupId,UserId,Settings) VALUES (?,?,?,?)", SurveyId, GroupId, _userId, ToXml())
                Return True
            Catch ex As Exception
                ' Kept for LastException, because the caller gets only False.
                _lastException = ex
                Return False
            End Try
        End Function

    End Class

End Namespace
