Imports System.Xml
Imports SyvonixCommon
Imports SyvonixDAL
Imports SyvonixUsers

Namespace SyvonixChart

    ''' <summary>
    ''' Contract of a stored chart template; Save and Delete report failure by returning False and
    ''' leaving the cause in LastException.
    ''' </summary>
    Public Interface IChartTemplate
        ReadOnly Property Id As Integer
        Property Name As String
        Property ApplyTo As Integer
        ReadOnly Property CreatedBy As Integer
        ReadOnly Property Definition As ChartDefinition
        Property ImageFormat As eImageFormat
        Property TemplateType As eTemplateType
        Property ChartEngine As eChartEngine
        ReadOnly Property LastException As Exception
        Function Save() As Boolean
        Function Delete() As Boolean
        Sub LoadTemplateFile(ByVal path As String)
    End Interface

    Public Interface IChartTemplateCollection
        Inherits SyvonixCommon.IBasicList(Of IChartTemplate)
    End Interface

    ''' <summary>Chart templates of AV_ChartTemplates (id 1 is the built-in default) and those a user may use.</summary>
    Public Class ChartTemplateFactory

        ''' <summary>
        ''' Only the factory creates instances, either from database rows in Load or empty through
        ''' GetDefaultTemplate.
        ''' </summary>
        Private Class ChartTemplate
            Implements IChartTemplate
            Public Property Id As Integer Implements IChartTemplate.Id
            Public Property Name As String = "" Implements IChartTemplate.Name
            Public Property ApplyTo As Integer = 1 Implements IChartTemplate.ApplyTo
            Public Property CreatedBy As Integer Implements IChartTemplate.CreatedBy
            Public Property Definition As ChartDefinition Implements IChartTemplate.Definition
            Public Property ImageFormat As eImageFormat Implements IChartTemplate.ImageFormat
            Public Property TemplateType As eTemplateType Implements IChartTemplate.TemplateType
            Public Property ChartEngine As eChartEngine Implements IChartTemplate.ChartEngine
            Public Property LastException As Exception Implements IChartTemplate.LastException
            ''' <summary>The engine file of a custom template.</summary>
            Public Property CustomFile As String = ""

            ''' <summary>Inserts a template never saved or saved under another name (a copy), else updates it.</summary>
            Public Function Save() As Boolean Implements IChartTemplate.Save
                Dim q As Query = QueryFactory.GetQuery()
                ' An id of 0 goes straight to insert; otherwise it inserts when no row has both
                ' this id and this name, so a renamed template is saved as a new row and the old
                ' row stays.
                Dim insert As Boolean = Id = 0 OrElse Load("SELECT * FROM AV_ChartTemplates WHERE ChartTemplateId=? AND Name=?", Id, Name).Count = 0
                ' Only a new row takes the current user as creator; an update writes back the
                ' creator that was loaded.
                If insert Then CreatedBy = AppContext.GetUserId()
                ' The nine values follow the UPDATE's placeholders, with Id last for its WHERE;
                ' the INSERT takes the first eight, leaving Id out. A missing Definition is stored
                ' as an empty string.
                Dim values As Object() = {Name, If(Definition Is Nothing, "", Definition.ToXml()), ApplyTo, CInt(TemplateType), CInt(ImageFormat), CInt(ChartEngine), CustomFile, CreatedBy, Id}
                If If(insert, q.Insert("INSERT INTO AV_ChartTemplates(Name,Definition,ApplyTo,TemplateType,ImageFormat,ChartEngine,CustomFile,UserId) VALUES(?,?,?,?,?,?,?,?)", Id, values.Take(8).ToArray()),
                        q.Execute("UPDATE AV_ChartTemplates SET Name=?,Definition=?,ApplyTo=?,TemplateType=?,ImageFormat=?,ChartEngine=?,CustomFile=?,UserId=? WHERE ChartTemplateId=?", values)) Then Return True
                LastException = q.LastException
                Return False
            End Function

            ''' <summary>Marks the template deleted; the built-in one stays.</summary>
            Public Function Delete() As Boolean Implements IChartTemplate.Delete
                Dim q As Query = QueryFactory.GetQuery()
                ' Requiring an Id above 1 keeps both the built-in template (1) and one never saved
                ' (0) from being deleted; the row itself stays, with isDeleted set to -1, which
                ' GetChartTemplateCollection filters out.
                If Id > 1 AndAlso q.Execute("UPDATE AV_ChartTemplates SET isDeleted=-1 WHERE ChartTemplateId=?", Id) Then Return True
                ' When there is no database error, as for id 1, a message naming the id explains
                ' the refusal.
                LastException = If(q.LastException, New Exception("The template " & Id & " cannot be deleted"))
                Return False
            End Function

            Public Sub LoadTemplateFile(ByVal path As String) Implements IChartTemplate.LoadTemplateFile
                ' CustomFile holds the file's text, not its path, and Save stores that text.
                CustomFile = File.ReadAllText(path)
            End Sub
        End Class

        Private Class ChartTemplateCollection
            Inherits SyvonixCommon.BasicList(Of IChartTemplate)
            Implements IChartTemplateCollection
        End Class

        ''' <summary>
        ''' Each row becomes one template, and a missing reader gives an empty collection. Null
        ''' columns end as 0 through Converter.ToInt or as "" through concatenation.
        ''' </summary>
        Private Shared Function Load(ByVal sql As String, ByVal ParamArray values() As Object) As ChartTemplateCollection
            Load = New ChartTemplateCollection()
            Dim reader As IDataReader = QueryFactory.GetQuery().GetReader(sql, values)
            If reader Is Nothing Then Return Load
            While reader.Read()
                Load.Add(New ChartTemplate With {.Id = Converter.ToInt(reader("ChartTemplateId")), .Name = reader("Name") & "", .ApplyTo = Converter.ToInt(reader("ApplyTo")),
                    .CreatedBy = Converter.ToInt(reader("UserId")), .Definition = ChartDefinition.FromXml(reader("Definition") & ""), .TemplateType = Converter.ToInt(reader("TemplateType")),
                    .ImageFormat = Converter.ToInt(reader("ImageFormat")), .ChartEngine = Converter.ToInt(reader("ChartEngine")), .CustomFile = reader("CustomFile") & ""})
            End While
            reader.Close()
        End Function

        ''' <summary>Templates shared with everybody, with the company or group of the creator, or created by the user.</summary>
        Public Shared Function GetChartTemplateCollection(ByVal user As User) As IChartTemplateCollection
            ' The left joins keep templates whose creator has no user or group row; those still
            ' match through ApplyTo=4 or the user's own id. ApplyTo 2 shares with the creator's
            ' group and 3 with its company: a template with ApplyTo=3 made in a group of company 7
            ' reaches every user whose CompanyId is 7.
            Return Load("SELECT s.* FROM AV_ChartTemplates s LEFT JOIN AV_Users u ON s.UserId=u.UserId LEFT JOIN AV_Groups g ON u.GroupId=g.GroupId WHERE s.isDeleted=0 AND " &
                "(s.ApplyTo=4 OR s.UserId=? OR (s.ApplyTo=2 AND u.GroupId=?) OR (s.ApplyTo=3 AND g.CompanyId=?)) ORDER BY s.ChartTemplateId", user.Id, user.GroupId, user.CompanyId)
        End Function

        ''' <summary>The template with that id, Nothing when none.</summary>
        Public Shared Function GetChartTemplate(ByVal id As Integer) As IChartTemplate
            ' The id alone selects the row, so a template marked deleted is still returned.
            Return Load("SELECT * FROM AV_ChartTemplates WHERE ChartTemplateId=?", id).FirstOrDefault()
        End Function

        ''' <summary>A new template drawn as the built-in one.</summary>
        Public Shared Function GetDefaultTemplate() As IChartTemplate
            ' Id stays 0 and ApplyTo 1, so its first Save inserts it as a new row.
            Return New ChartTemplate() With {.Definition = New ChartDefinition()}
        End Function

        Public Shared Function GetChartAxis(ByVal node As XmlNode, ByVal axis As eAxis) As IChartAxis
            Dim result As New ChartAxis()
            ' The cast throws an InvalidCastException when the node is not an element.
            result.Read(CType(node, XmlElement))
            Return result
        End Function

        ''' <summary>The series fills of a &lt;chartSeries&gt;&lt;item .../&gt;... list.</summary>
        Public Shared Function GetFillEffects(ByVal el As XmlElement) As FillEffects
            Dim result As New FillEffects()
            ' Only direct item children are read, in document order; a list without any gives an
            ' empty FillEffects.
            For Each item As XmlElement In el.SelectNodes("item")
                Dim f As New ChartFillEffect()
                f.Read(item)
                result.Add(f)
            Next
            Return result
        End Function

        Public Shared Function GetLegend(ByVal el As XmlElement) As ChartLegend
            Dim result As New ChartLegend()
            result.Read(el)
            Return result
        End Function

        Public Shared Function GetAnnotation(ByVal el As XmlElement) As IChartAnnotation
            Dim result As New ChartAnnotation()
            result.Read(el)
            Return result
        End Function

    End Class

End Namespace
