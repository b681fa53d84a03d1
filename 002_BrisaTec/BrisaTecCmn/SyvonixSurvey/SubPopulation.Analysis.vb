Imports SyvonixCommon
Imports SyvonixSurvey.Data
Imports SyvonixUsers

Namespace SyvonixSurvey

    Public Enum eSubPopulationType
        GUI = 0
        Script = 1
    End Enum

    Public Enum eSubPopulationSaveMethod
        Save = 0
        ForceInsert = 1
        SaveTemporary = 2
    End Enum

    Public Enum eSubPopulationLogic
        [Or] = 0
        [And] = 1
    End Enum

    ''' <summary>Save levels: the survey only (temporary), then user, group, company, all.</summary>
    Public Enum eApplyTo
        The_Selected_Survey = 0
        User = 1
        Group = 2
        Company = 3
        All = 4
    End Enum

    ''' <summary>A condition on a question: its responses of the given entry codes (or values) are any of (type 0), none of (1) or all of (2) the answers.</summary>
    <Serializable> Public Class SubPopulationCondition
        ''' <summary>
        ''' A value of -1 matches no question, so ToScript and ToString both return "".
        ''' </summary>
        Public QuestionId As Integer = -1
        Public ConditionType As Integer
        Public Indexes As String = ""
        Public EntryCodes As String = ""
        ''' <summary>
        ''' This field is not persisted with the definition. The GUIDefinition property attaches the
        ''' survey's data file on every read, so Question() can resolve QuestionId.
        ''' </summary>
        <NonSerialized> Friend Data As SurveyDataFile

        Public Function GetEntryCodesSelection() As String
            Return EntryCodes
        End Function

        Public Sub SetSelections(ByVal indexes As String, ByVal entryCodes As String)
            ' Appending "" turns Nothing into an empty string, so ToScript's empty check works on
            ' it.
            Me.Indexes = indexes & ""
            Me.EntryCodes = entryCodes & ""
        End Sub

        Private Function Question() As DataItem
            Return If(Data Is Nothing, Nothing, Data.Questions.FirstOrDefault(Function(q) q.Id = QuestionId))
        End Function

        Public Function ToScript() As String
            Dim q As DataItem = Question()
            ' An unresolved question or an empty code list gives "", which
            ' SubPopulationGUIDefinition.Join treats as an absent condition.
            If q Is Nothing OrElse EntryCodes = "" Then Return ""
            Dim codes As String() = EntryCodes.Split(";"c)
            ' For an open question the whole EntryCodes text is compared as one quoted string;
            ' type 2 gets no AND form here.
            If q.Type = "open" Then Return If(ConditionType = 1, "NOT ", "") & q.Shortcut & "=""" & EntryCodes & """"
            ' For example, shortcut Q5 with codes "1;3" and type 2 gives "(Q5=1 AND Q5=3)".
            If ConditionType = 2 Then Return "(" & String.Join(" AND ", codes.Select(Function(c) q.Shortcut & "=" & c)) & ")"
            ' Types 0 and 1 keep the semicolon list unchanged: "Q5=1;3" or "NOT Q5=1;3".
            Return If(ConditionType = 1, "NOT ", "") & q.Shortcut & "=" & EntryCodes
        End Function

        Public Overrides Function ToString() As String
            Dim q As DataItem = Question()
            If q Is Nothing Then Return ""
            ' Each code becomes the name of the response whose id matches it, or stays as the code
            ' itself when no response matches.
            Dim values As IEnumerable(Of String) = EntryCodes.Split(";"c).Select(Function(c) If(q.Responses.FirstOrDefault(Function(r) CStr(r.Id) = c)?.Name, c))
            ' Type 1 uses " <> " in place of " = ", and type 2 joins the values with " & " instead
            ' of " | ".
            Return q.Name & If(ConditionType = 1, " <> ", " = ") & String.Join(If(ConditionType = 2, " & ", " | "), values)
        End Function
    End Class

    ''' <summary>Four conditions: (1 Logic12 2) Logic14 (3 Logic34 4).</summary>
    <Serializable> Public Class SubPopulationGUIDefinition
        ''' <summary>
        ''' The logic fields are stored as Integer and compared against eSubPopulationLogic in Join.
        ''' All three default to And.
        ''' </summary>
        Public Logic12 As Integer = eSubPopulationLogic.And
        Public Logic14 As Integer = eSubPopulationLogic.And
        Public Logic34 As Integer = eSubPopulationLogic.And
        ''' <summary>
        ''' There are always four slots. Fill replaces the whole object when stored XML exists.
        ''' </summary>
        Public Conditions As SubPopulationCondition() = {New SubPopulationCondition(), New SubPopulationCondition(), New SubPopulationCondition(), New SubPopulationCondition()}

        Default Public ReadOnly Property Item(ByVal index As Integer) As SubPopulationCondition
            Get
                Return Conditions(index)
            End Get
        End Property

        Public Function ToScript() As String
            ' For example, if only conditions 1 and 3 are set, the inner joins give a and c
            ' unchanged, and the outer join gives "(a AND c)" when Logic14 is And.
            Return Join(Join(Conditions(0).ToScript(), Logic12, Conditions(1).ToScript()), Logic14, Join(Conditions(2).ToScript(), Logic34, Conditions(3).ToScript()))
        End Function

        Private Shared Function Join(ByVal a As String, ByVal logic As Integer, ByVal b As String) As String
            ' When one side is empty, the other side is returned with no parentheses or operator,
            ' so unset conditions drop out of the script.
            If a = "" OrElse b = "" Then Return a & b
            Return "(" & a & If(logic = eSubPopulationLogic.Or, " OR ", " AND ") & b & ")"
        End Function
    End Class

    Partial Public Interface ISubPopulation
        Inherits IExceptionnable
        Property Description As String
        Property Type As eSubPopulationType
        Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
        ReadOnly Property GUIDefinition As SubPopulationGUIDefinition
        Overloads Function Save(ByVal method As eSubPopulationSaveMethod) As Boolean
        Overloads Function Save(ByVal owner As User) As Boolean
    End Interface

    ''' <summary>A sub-population by GUI keeps its conditions (XML) and, as its Script, the script they make.</summary>
    Partial Friend Class SubPopulation
        Public Property Description As String = "" Implements ISubPopulation.Description
        Public Property Type As eSubPopulationType = eSubPopulationType.Script Implements ISubPopulation.Type
        Public Property ApplyTo As Integer Implements ISubPopulation.ApplyTo
        Private _gui As New SubPopulationGUIDefinition()

        Public ReadOnly Property CreatedBy As Integer Implements ISubPopulation.CreatedBy
            Get
                Return UserId
            End Get
        End Property

        Public ReadOnly Property GUIDefinition As SubPopulationGUIDefinition Implements ISubPopulation.GUIDefinition
            Get
                ' The data file is looked up on every read and pushed into all four conditions.
                Dim data As SurveyDataFile = SyvonixScripting.ScriptCompilerFactory.SurveyData(SurveyId)
                For Each c As SubPopulationCondition In _gui.Conditions
                    c.Data = data
                Next
                Return _gui
            End Get
        End Property

        ''' <summary>The sub-populations saved for the time of the program only (SaveTemporary), by their id.</summary>
        Friend Shared ReadOnly Temporary As New Dictionary(Of Integer, SubPopulation)

        ''' <summary>Save updates the row; ForceInsert and SaveTemporary make a new one. A temporary one takes the id of
        ''' a new row but keeps no row: it lives in Temporary.</summary>
        Public Overloads Function Save(ByVal method As eSubPopulationSaveMethod) As Boolean Implements ISubPopulation.Save
            ' Any method other than Save clears the id, so Save() inserts a new row instead of
            ' updating the existing one.
            If method <> eSubPopulationSaveMethod.Save Then _id = 0
            ' A new row is owned by the current user; an update keeps the existing owner.
            If _id = 0 Then UserId = AppContext.GetUserId()
            If method <> eSubPopulationSaveMethod.SaveTemporary Then Return Save()
            ' The insert gives the temporary copy a real id, and then its row is removed. If
            ' either step fails, nothing is added to Temporary.
            If Not Save() OrElse Not Delete() Then Return False
            SyncLock Temporary
                ' The entry is keyed by that id, so the factory's GetSubPopulation finds it before
                ' looking in the database. A later entry with the same id replaces it.
                Temporary(_id) = Me
            End SyncLock
            Return True
        End Function

        Public Overloads Function Save(ByVal owner As User) As Boolean Implements ISubPopulation.Save
            ' This always inserts a new row owned by the given user, whatever the current id is.
            _id = 0
            UserId = owner.Id
            Return Save()
        End Function

        Protected Overrides Function Values() As Dictionary(Of String, Object)
            ' The script is rebuilt before the base values are read, so the stored Script matches
            ' the conditions. Script-type sub-populations keep their own Script.
            If Type = eSubPopulationType.GUI Then Script = GUIDefinition.ToScript()
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            v("Description") = Description
            v("Type") = CInt(Type)
            v("ApplyTo") = ApplyTo
            Using w As New StringWriter()
                ' The definition is serialized to XML for every type, including script-type
                ' sub-populations.
                Call New Xml.Serialization.XmlSerializer(GetType(SubPopulationGUIDefinition)).Serialize(w, _gui)
                v("GUIDefinition") = w.ToString()
            End Using
            Return v
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            Description = row("Description") & ""
            Type = ToInt(row("Type"))
            ApplyTo = ToInt(row("ApplyTo"))
            ' When the column is empty, the default four empty conditions are kept.
            If row("GUIDefinition") & "" <> "" Then _gui = CType(New Xml.Serialization.XmlSerializer(GetType(SubPopulationGUIDefinition)).Deserialize(New StringReader(row("GUIDefinition"))), SubPopulationGUIDefinition)
        End Sub
    End Class

    Partial Public Class SubPopulationFactory
        Public Shared Function GetSubPopulation() As ISubPopulation
            Return New SubPopulation()
        End Function

        ''' <summary>The sub-populations of the survey's data file (SUBPOPULATION records), by their id in the file.</summary>
        Public Shared Function GetCollectionFromSurveyFile(ByVal surveyId As Integer) As ISubPopulationCollection
            Dim list As New SubPopulationCollection()
            ' These items are built from the data file, not the database. Each takes the file's id
            ' and is not saved here.
            For Each item As DataItem In SyvonixScripting.ScriptCompilerFactory.SurveyData(surveyId).SubPopulations
                Dim subPopulation As New SubPopulation() With {.Name = item.Name, .SurveyId = surveyId, .Script = item.Script}
                subPopulation.SetId(item.Id)
                list.Add(subPopulation)
            Next
            Return list
        End Function

        Public Shared Function GetSubPopulationFromSurveyFile(ByVal surveyId As Integer, ByVal subPopulationId As Integer) As ISubPopulation
            ' The whole list is rebuilt on each call; the result is Nothing when no id matches.
            Return GetCollectionFromSurveyFile(surveyId).FirstOrDefault(Function(s) s.Id = subPopulationId)
        End Function
    End Class

End Namespace
