Imports SyvonixCommon
Imports SyvonixSurvey
Imports SyvonixUsers

Namespace Analysis.XTab

    ''' <summary>A named set of table options and calculations (AV_XTabSettings); set 1 is the default one.</summary>
    Public Interface IXTabSettings
        Inherits ISurveyObject, IExceptionnable
        Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
        Property MergeOptions As IMergeOptions
        Property Calculations As ICalculationCollection
    End Interface

    Public Interface IXTabSettingsCollection
        Inherits IEnumerable(Of IXTabSettings)
    End Interface

    ''' <summary>
    ''' A row of AV_XTabSettings. Values builds the columns that are saved and Fill reads them back,
    ''' so both must use the same column names: UserId, ApplyTo, MergeOptions, Calculations.
    ''' </summary>
    Friend Class XTabSettings
        Inherits DbItem
        Implements IXTabSettings

        Protected Overrides ReadOnly Property Table As String = "AV_XTabSettings"
        Protected Overrides ReadOnly Property Key As String = "XTabSettingsId"
        Public Property ApplyTo As Integer Implements IXTabSettings.ApplyTo
        ''' <summary>
        ''' A new set is credited to the current user when it is created. Fill replaces this with
        ''' the stored UserId.
        ''' </summary>
        Public Property CreatedBy As Integer = AppContext.GetUserId() Implements IXTabSettings.CreatedBy
        Public Property MergeOptions As IMergeOptions = New MergeOptions() Implements IXTabSettings.MergeOptions
        ''' <summary>
        ''' A new set starts with the default calculations, so it is usable before it is ever saved.
        ''' </summary>
        Public Property Calculations As ICalculationCollection = CalculationFactory.GetDefaultCollection() Implements IXTabSettings.Calculations

        ''' <summary>
        ''' Extends the base columns. The merge options are stored as their XML and the calculations
        ''' as the serializer's text, the two forms Fill parses back.
        ''' </summary>
        Protected Overrides Function Values() As Dictionary(Of String, Object)
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("UserId") = CreatedBy
            v("ApplyTo") = ApplyTo
            v("MergeOptions") = MergeOptions.ToXml()
            v("Calculations") = SerializerBase(Of ICalculationCollection).ToText(Calculations)
            Return v
        End Function

        ''' <summary>
        ''' A null or empty MergeOptions or Calculations column is skipped, because DBNull &amp; ""
        ''' gives "". The defaults set by the property initializers then stay in place.
        ''' </summary>
        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            CreatedBy = ToInt(row("UserId"))
            ApplyTo = ToInt(row("ApplyTo"))
            If row("MergeOptions") & "" <> "" Then
                Dim doc As New Xml.XmlDocument()
                ' The stored XML is parsed, and its root element is handed to the factory that
                ' rebuilds the options.
                doc.LoadXml(row("MergeOptions"))
                MergeOptions = MergeOptionsFactory.GetMergeOptions(doc.DocumentElement)
            End If
            If row("Calculations") & "" <> "" Then Calculations = SerializerBase(Of ICalculationCollection).FromText(row("Calculations"))
        End Sub
    End Class

    Public Class XTabSettingsFactory
        Private Class XTabSettingsCollection
            Inherits List(Of IXTabSettings)
            Implements IXTabSettingsCollection
        End Class

        ''' <summary>The saved set, a new one for id 0, Nothing when unknown.</summary>
        Public Shared Function GetSettings(ByVal id As Integer) As IXTabSettings
            ' Id 0 means a new, unsaved set with default options that belongs to the current user.
            Return If(id = 0, New XTabSettings(), DbItem.LoadOne(Of XTabSettings)(id))
        End Function

        ''' <summary>The set that the user chose as default for the survey (his SettingsId), else set 1.</summary>
        Public Shared Function GetDefaultSettings(ByVal surveyId As Integer, ByVal user As User) As IXTabSettings
            ' A user whose saved SettingsId is 0 gets a new default set, not set 1, because
            ' GetSettings(0) never returns Nothing. Set 1 is used only when the user is Nothing or
            ' the stored id does not load.
            Dim chosen As IXTabSettings = If(user Is Nothing, Nothing, GetSettings(SurveySettingsFactory.GetByUser(surveyId, user).SettingsId))
            Return If(chosen, GetSettings(1))
        End Function

        ''' <summary>The default set and the sets that the user sees by their save level.</summary>
        Public Shared Function GetCollection(ByVal user As User) As IXTabSettingsCollection
            ' Passes the user's own id along with the user's group.
            Return Collection(user.Id, user.GroupId)
        End Function

        ''' <summary>The default set and those saved for the group, its company or all.</summary>
        Public Shared Function GetCollection(ByVal group As Group) As IXTabSettingsCollection
            ' Passes -1 where the user overload passes a user id, and the group id is used for
            ' both group parameters.
            Return Collection(-1, group.Id)
        End Function

        Private Shared Function Collection(ByVal userId As Integer, ByVal groupId As Integer) As IXTabSettingsCollection
            Dim list As New XTabSettingsCollection()
            ' Set 1 is always included, whatever the save levels say. The three values fill the
            ' SAVE_LEVELS parameters in this order: user id, group id, group id.
            list.AddRange(DbItem.Load(Of XTabSettings)("XTabSettingsId=1 OR " & DbItem.SAVE_LEVELS, userId, groupId, groupId))
            Return list
        End Function
    End Class

End Namespace
