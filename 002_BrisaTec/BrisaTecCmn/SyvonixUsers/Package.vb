Imports SyvonixDAL

Namespace SyvonixUsers

    ''' <summary>A package of a survey (AV_Packages): the questions, or some of their responses, it hides.</summary>
    Public Class Package

        ''' <summary>
        ''' Id 0 makes Save insert; any other value makes it update that PackageId.
        ''' </summary>
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property SurveyId As Integer
        Public ReadOnly Property IsDeleted As Boolean = False
        ''' <summary>
        ''' Saved in the RemoveItems column as its entries joined by "$".
        ''' </summary>
        Public ReadOnly Property RemovedItems As New RemovedItems()
        Public ReadOnly Property LastException As Exception

        Public Sub New()
        End Sub

        ''' <summary>Loads the package; Id stays 0 when there is none.</summary>
        Public Sub New(ByVal packageId As Integer)
            Dim q As Query = QueryFactory.GetQuery()
            Dim dr As IDataReader = q.GetReader("SELECT PackageId,Name,SurveyId,RemoveItems FROM AV_Packages WHERE PackageId=?", packageId)
            If dr Is Nothing Then
                _LastException = q.LastException
            ElseIf dr.Read() Then
                Load(dr)
            End If
        End Sub

        Friend Sub Load(ByVal dr As IDataRecord)
            ' PackageId uses CInt, while SurveyId goes through the converter.
            Id = CInt(dr("PackageId"))
            Name = dr("Name") & ""
            SurveyId = SyvonixCommon.Converter.ToInt(dr("SurveyId"))
            ' Splitting on "$" and dropping empty parts turns "Q1$Q2#3;5$" into the entries "Q1"
            ' and "Q2#3;5". Load appends to RemovedItems without clearing it first.
            For Each item As String In CStr(dr("RemoveItems") & "").Split("$"c).Where(Function(s) s <> "")
                RemovedItems.Add(item)
            Next
        End Sub

        Public Function Save() As Boolean
            Dim q As Query = QueryFactory.GetQuery()
            ' This is the reverse of Load's split, so an entry containing "$" would come back as
            ' two entries.
            Dim items As String = String.Join("$", RemovedItems.Entries)
            ' Id = 0 chooses between insert and update. RemovedItems is written as a single string
            ' in both cases.
            Dim ok As Boolean = If(Id = 0, q.Insert("INSERT INTO AV_Packages(Name,SurveyId,RemoveItems) VALUES(?,?,?)", Id, Name, SurveyId, items),
                q.Execute("UPDATE AV_Packages SET Name=?,SurveyId=?,RemoveItems=? WHERE PackageId=?", Name, SurveyId, items, Id))
            ' On failure the query's error is kept, and Id is left as it was.
            If Not ok Then _LastException = q.LastException
            Return ok
        End Function

    End Class

    ''' <summary>The questions a package hides: "key" hides the question, "key#code1;code2" only those responses.
    ''' Enumerating gives the question keys.</summary>
    Public Class RemovedItems
        Implements IEnumerable(Of String)

        ''' <summary>
        ''' Raw entries, either "key" or "key#codes". They are Friend so Package.Save can join them.
        ''' </summary>
        Friend ReadOnly Entries As New List(Of String)

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Entries.Count = 0
            End Get
        End Property

        Public Sub Add(ByVal entry As String)
            Entries.Add(entry)
        End Sub

        Public Sub Clear()
            Entries.Clear()
        End Sub

        ''' <summary>The entry codes hidden for the question; none when the whole question is hidden.</summary>
        Public Function GetExcludedResponses(ByVal key As String) As String()
            ' Takes the first entry whose part before "#" equals the key. For the entry "Q2#3;;5",
            ' key "Q2" gives {"3","5"} because empty parts are dropped. "Q1" with no "#", or an
            ' unknown key, gives an empty array. So an empty result does not tell whether the
            ' question is wholly hidden or not hidden at all; enumeration tells those apart.
            Dim entry As String = Entries.FirstOrDefault(Function(e) e.Split("#"c)(0) = key)
            If entry Is Nothing OrElse Not entry.Contains("#") Then Return New String() {}
            Return entry.Substring(entry.IndexOf("#"c) + 1).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            ' Yields the key part of each entry, one per entry, so a key stored in two entries
            ' appears twice.
            Return Entries.Select(Function(e) e.Split("#"c)(0)).GetEnumerator()
        End Function

        ''' <summary>
        ''' The non-generic enumerator delegates to the generic one.
        ''' </summary>
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class PackageCollection
        Inherits List(Of Package)
    End Class

    Public Class PackageFactory

        ''' <summary>
        ''' The inner join keeps only packages whose survey row exists and is not deleted. The where
        ''' text is appended with a leading " AND ". If GetReader gives Nothing, the list is empty.
        ''' </summary>
        Private Shared Function Read(ByVal where As String, ByVal ParamArray values() As Object) As List(Of Package)
            Dim list As New List(Of Package)
            Dim dr As IDataReader = QueryFactory.GetQuery().GetReader("SELECT AV_Packages.* FROM AV_Packages INNER JOIN AV_Surveys ON AV_Packages.SurveyId=AV_Surveys.SurveyId WHERE AV_Surveys.isDeleted=0" & where & " ORDER BY PackageId", values)
            While dr IsNot Nothing AndAlso dr.Read()
                Dim p As New Package()
                p.Load(dr)
                list.Add(p)
            End While
            Return list
        End Function

        ''' <summary>The packages of the surveys that are not in the recycle bin.</summary>
        Public Shared Function GetAllPackages(ByVal userId As Integer) As List(Of Package)
            ' userId is not used, so every user gets the same packages.
            Return Read("")
        End Function

        Public Shared Function GetPackageByName(ByVal name As String) As Package
            ' When several packages share the name, the one with the lowest PackageId is returned;
            ' Nothing when none matches.
            Return Read(" AND AV_Packages.Name=?", name).FirstOrDefault()
        End Function

        Public Shared Function GetEmptyCollection() As PackageCollection
            Return New PackageCollection()
        End Function

    End Class

End Namespace
