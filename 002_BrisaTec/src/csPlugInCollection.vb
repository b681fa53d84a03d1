' Loads plug-in records into a typed list and renders them as an XML fragment. Each constructor
' builds a query that selects plug-in ids and hands it to Init. Init creates one csPlugIn per
' returned row, in result order. ToXml then walks the list by index and writes one item element
' per plug-in inside a ROOT element.
Imports System.Collections.Generic

Public Class csPlugInCollection
    Inherits CollectionBase

#Region "Init"
    Public Enum eInitType
        BySurvey
        ByGroup
    End Enum
    Public Sub New()
        Dim SQLQuery As String

        SQLQuery = "Select PlugInId from AV_PlugIns where isDeleted=0 order by [Name]"

        Init(SQLQuery)
    End Sub
    Public Sub New(InitType As eInitType, Id As Integer)
        Dim SQLQuery As String

        ' If InitType matches neither case, the empty query is still passed to Init.
        SQLQuery = ""
        Select Case InitType
            Case eInitType.BySurvey
                SQLQuery = "Select PlugInId from AV_GroupSurveyPlugIn where SurveyId=" & Id
            Case eInitType.ByGroup
                ' Rows with GroupId 0 are returned together with those of the given group.
                SQLQuery = "Select PlugInId from AV_GroupSurveyPlugIn where GroupId=" & Id & " Or GroupId=0"
        End Select
        Init(SQLQuery)
    End Sub
    Private Sub Init(SQLQuery As String)
        Dim R As IDataReader

        R = SyvonixDAL.QueryFactory.GetQuery.GetReader(SQLQuery)
        ' A null reader leaves the collection empty.
        If Not IsNothing(R) Then
            While R.Read
                List.Add(New csPlugIn(CType(R!PlugInId, Integer)))
            End While
            R.Close()
        End If
    End Sub
#End Region
#Region "Properties"
    Default Public Property PlugIns(Index As Integer) As csPlugIn
        Get
            Return CType(Me.List(Index), csPlugIn)
        End Get
        Set(value As csPlugIn)
            Me.List(Index) = value
        End Set
    End Property
#End Region
#Region "Methods"
    Public Function ToXml() As String
        Dim strXml As String
        Dim i As Integer, MyPlugIn As csPlugIn, strDescription As String

        strXml = "<ROOT>" & vbCrLf
        For i = 0 To Count - 1
            MyPlugIn = PlugIns(i)
            strDescription = MyPlugIn.Description
            ' Truncation keeps output at most 85 characters; a 100-character description becomes
            ' 82 characters plus "...". Encoding afterwards can lengthen it again.
            If strDescription.Length > 85 Then strDescription = strDescription.Substring(0, 82) & "..."
            ' The name and description are HTML-encoded, so a quote, ampersand or angle bracket cannot break the XML.
            strDescription = HttpUtility.HtmlEncode(strDescription)
            ' Attribute t is always "0", and isV is "1" only for disabled plug-ins.
            strXml &= "<item id=""" & MyPlugIn.Id & """ c=""" & HttpUtility.HtmlEncode(MyPlugIn.Name) & """ t=""0"" isV=""" & _
                IIf(MyPlugIn.isDisabled, "1", "0") & """ " _
                & "d" _
                & "=" & """" & strDescription & """" _
                & "/>" _
                & vbCrLf
            MyPlugIn = Nothing
        Next
        strXml &= "</ROOT>"
        Return strXml
    End Function
#End Region
End Class
