Imports SyvonixCommon

Namespace SyvonixLogs

    ''' <summary>The event log of the programs: the site's trace files that its event viewer lists (the audit events of the
    ''' report database's Events table are the site's csReportEvent).</summary>
    Public Class LogEvent

        Public Enum eType
            Information = 0
            Warning = 1
            [Error] = 2
            Errors = [Error]
            e_Def_Warning = Warning
            e_ErrorException = 3
        End Enum

        ''' <summary>Adds the entry to the day's ClientDirectory\Logs\yyyyMMdd_TraceLog.xml.</summary>
        Public Shared Sub AddEvent(ByVal type As eType, ByVal title As String, ByVal description As String, ByVal source As String)
            Trace(AppSettings.eKey.ClientDirectory, "_TraceLog.xml", type, title, description, source)
        End Sub

        ''' <summary>Adds the entry, newest first, to the day's file (yyyyMMdd &amp; name) in the Logs folder of the folder setting,
        ''' which the site's event viewer lists (the site's csLog layout; t: 0 information, 1 error, 2 warning).</summary>
        Friend Shared Sub Trace(ByVal folderKey As AppSettings.eKey, ByVal name As String, ByVal type As eType, ByVal title As String, ByVal description As String, ByVal source As String)
            Dim folder As String = AppSettings.GetInstance()(folderKey)
            If folder = "" Then Return
            folder &= "Logs\"
            Dim file As String = folder & Date.Now.ToString("yyyyMMdd") & name
            SyncLock GetType(LogEvent)
                Try
                    Directory.CreateDirectory(folder)
                    Dim doc As New Xml.XmlDocument()
                    If IO.File.Exists(file) Then doc.Load(file) Else doc.LoadXml("<root v=""1.0.0""/>")
                    Dim item As Xml.XmlElement = doc.CreateElement("item")
                    Dim values As String() = {doc.DocumentElement.ChildNodes.Count.ToString(), title & "", If(type = eType.Information, "0", If(type = eType.Warning, "2", "1")),
                        description & "", Date.Now.ToString(), AppContext.GetUserId().ToString(), AppContext.ApplicationName, AppContext.GetIPAddress(), source & ""}
                    For i As Integer = 0 To values.Length - 1
                        item.SetAttribute({"id", "c", "t", "d", "dt", "usrId", "usrName", "ip", "s"}(i), values(i))
                    Next
                    doc.DocumentElement.PrependChild(item)
                    doc.Save(file)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>The same entry, from the program appName; eventId is not kept.</summary>
        Public Shared Sub AddEvent(ByVal type As eType, ByVal title As String, ByVal description As String, ByVal source As String, ByVal eventId As Integer, ByVal appName As String)
            AddEvent(type, title, description, appName & ": " & source)
        End Sub

        Public Shared Sub AddEvent(ByVal ex As Exception)
            AddEvent(eType.e_ErrorException, ex.Message, ex.ToString(), ex.Source)
        End Sub

        Public Shared Sub AddEvent(ByVal ex As Exception, ByVal type As eType, ByVal message As String)
            AddEvent(type, message, ex.ToString(), ex.Source)
        End Sub

    End Class

End Namespace
