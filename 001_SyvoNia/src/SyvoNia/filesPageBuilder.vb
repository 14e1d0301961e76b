Imports System.Text
Imports System.Web
Imports System.IO

Namespace SyvoNia
Class filesPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    Public Overrides Function postBackProc(ByRef state As Scheduler.StateObject, ByVal Data As String) As String
        Dim parts As System.Collections.Specialized.NameValueCollection
        parts = HttpUtility.ParseQueryString(Data)

        If parts.Item("dir") <> "" Then
            Dim stb As New StringBuilder
            Dim sFilter As String = "*.*"
            Dim sPath As String = parts.Item("dir")
            Dim aryFilters() As String
            Dim sFilterItem As String
            Dim objDirs() As DirectoryInfo
            Dim d As DirectoryInfo, objFiles() As FileInfo, f As FileInfo
            Dim attr As FileAttributes, IsHiddenFile As Integer, IsHiddenDir As Integer
            Dim oDir As DirectoryInfo = Nothing

            sFilter = parts.Item("ext")

            Try
                oDir = New DirectoryInfo(Scheduler.Global_Utils.FixPath(sPath))

                stb.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" & vbLf)
                ' First list the directories.
                objDirs = oDir.GetDirectories()
                For Each d In objDirs
                    attr = d.Attributes
                    IsHiddenDir = attr And FileAttributes.Hidden
                    IsHiddenFile = attr And FileAttributes.System
                    If IsHiddenDir = FileAttributes.Hidden Or IsHiddenFile = FileAttributes.System Then
                        ' Don't show the file
                    Else
                        stb.Append("	<li class=""directory collapsed""><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(sPath & d.Name & "/") & """>" & HttpUtility.HtmlEncode(d.Name) & "</a></li>" & vbLf)
                    End If
                Next
            Catch ex As Exception

            End Try

            Dim fileExt As String
            aryFilters = Split(sFilter, ",")
            For Each sFilterItem In aryFilters
                objFiles = oDir.GetFiles(sFilterItem)
                For Each f In objFiles
                    attr = f.Attributes
                    IsHiddenDir = attr And FileAttributes.Hidden
                    IsHiddenFile = attr And FileAttributes.System
                    If IsHiddenDir = FileAttributes.Hidden Or IsHiddenFile = FileAttributes.System Then
                        ' Don't show the file
                    Else
                        fileExt = ""
                        If f.Extension.Length > 1 Then
                            fileExt = f.Extension.Substring(1).ToLower
                            If Not fileExt.StartsWith("*") Then fileExt = "*" & fileExt
                        End If
                        stb.Append("	<li class=""file ext_" & HttpUtility.HtmlAttributeEncode(fileExt) & """><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(sPath & f.Name) & """>" & HttpUtility.HtmlEncode(f.Name) & "</a></li>" & vbLf)
                    End If
                Next
            Next
            stb.Append("</ul>" & vbCrLf)
            Return stb.ToString
        Else
            Return MyBase.postBackProc(state, Data)
        End If
    End Function

End Class
End Namespace
