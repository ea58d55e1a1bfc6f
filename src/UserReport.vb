Imports System.IO
Imports Telbebex.Common

''' <summary>
''' A plain user report: UsersReports\*.mur, or an .xml without a .rpt. The file is XML:
'''   &lt;UserReport&gt;
'''     &lt;Name/&gt; &lt;Group/&gt; &lt;Description/&gt; &lt;Country/&gt; &lt;VisualStyle/&gt; &lt;DatabaseType/&gt;
'''     &lt;UserLevel/&gt; &lt;NoFilters/&gt; &lt;Author/&gt;      (the details)
'''     &lt;Query Table="name"&gt;SELECT ... ? ...&lt;/Query&gt;   (fills that table; one "?" a filter)
'''     &lt;Filter Label="text"&gt;default value&lt;/Filter&gt;     (the filter fields, in the order of the "?")
'''   &lt;/UserReport&gt;
''' </summary>
Public Class UserReport
    Implements IDisposable

    ''' <summary>
    ''' Caption is the Name, Type the Group; FilePath is the file name only.
    ''' </summary>
    Public Structure UserReportDetails
        Public Caption As String
        Public FilePath As String
        Public Type As String
        Public Description As String
        Public Country As String
        Public DatabaseType As CommonModule.DatabaseType
        Public UserLevel As Integer
        Public Author As String
        Public NoFilters As Boolean
    End Structure

    Private ReadOnly m_filePath As String
    Friend ReadOnly Report As XElement

    Public Sub New(ByVal filePath As String)
        m_filePath = filePath
        Report = XDocument.Load(filePath).Root
    End Sub

    Public Function GetUserReportDetails() As UserReportDetails
        Return New UserReportDetails With {
            .Caption = CStr(Report.Element("Name")),
            .FilePath = Path.GetFileName(m_filePath),
            .Type = CStr(Report.Element("Group")),
            .Description = CStr(Report.Element("Description")),
            .Country = CStr(Report.Element("Country")),
            .DatabaseType = CType(CInt(Report.Element("DatabaseType")), CommonModule.DatabaseType),
            .UserLevel = CInt(Report.Element("UserLevel")),
            .Author = CStr(Report.Element("Author")),
            .NoFilters = CBool(Report.Element("NoFilters"))}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
