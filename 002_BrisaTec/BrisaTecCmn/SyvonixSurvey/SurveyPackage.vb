Imports SyvonixCommon

Namespace SyvonixSurvey

    ''' <summary>A package: the survey's questions but those of RemoveItems (question ids).</summary>
    Public Interface ISurveyPackage
        Inherits ISurveyObject
        ReadOnly Property RemoveItems As List(Of String)
    End Interface

    Friend Class SurveyPackage
        Inherits DbItem
        Implements ISurveyPackage

        ''' <summary>
        ''' The ids are stored in one column, joined with "$" by Values and split again by Fill.
        ''' </summary>
        Public ReadOnly Property RemoveItems As New List(Of String) Implements ISurveyPackage.RemoveItems
        Protected Overrides ReadOnly Property Table As String = "AV_Packages"
        Protected Overrides ReadOnly Property Key As String = "PackageId"

        Protected Overrides Function Values() As Dictionary(Of String, Object)
            Dim v As Dictionary(Of String, Object) = MyBase.Values()
            ' Example: {"Q1","Q5"} is stored as "Q1$Q5", and an empty list is stored as "".
            v("RemoveItems") = String.Join("$", RemoveItems)
            Return v
        End Function

        Friend Overrides Sub Fill(ByVal row As DataRow)
            MyBase.Fill(row)
            ' & "" turns DBNull into "". Empty pieces are dropped, so "" gives no items and
            ' "Q1$$Q5" gives Q1 and Q5. AddRange appends, so calling Fill on a package that
            ' already has items adds to them.
            RemoveItems.AddRange(CStr(row("RemoveItems") & "").Split("$"c).Where(Function(s) s <> ""))
        End Sub
    End Class

    Public Class SurveyPackageFactory

        ''' <summary>The package; a new one for id 0, an unsaved one that bears an unknown id.</summary>
        Public Shared Function GetPackage(ByVal id As Integer) As ISurveyPackage
            ' Id 0 never reaches the database; the new package has no row until it is saved.
            Return If(id = 0, New SurveyPackage(), DbItem.LoadOne(Of SurveyPackage)(id, True))
        End Function

        Public Shared Function GetCollection(ByVal surveyId As Integer) As IBasicList(Of ISurveyPackage)
            ' The filter is an SQL condition whose ? takes surveyId, so every package stored for
            ' the survey is loaded.
            Return New BasicList(Of ISurveyPackage)(DbItem.Load(Of SurveyPackage)("SurveyId=?", surveyId))
        End Function

    End Class

End Namespace
