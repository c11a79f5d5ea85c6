' Small working replacement of the maker's common library (RKbaseCommon.ServiceClient).
Imports RKbaseCommon.CommonRes

Namespace ServiceClient
    Public Module GlobalDeployClient
        ''' <summary>
        ''' Downloads DeployServer/client/reports/reportFile into
        ''' ApplicationData\DraroVo\client\reports when it is not there yet.
        ''' </summary>
        Public Sub DownloadReportIfNeeded(ByVal client As String, ByVal reportFile As String)
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroVo", client, "reports")
            Dim target As String = Path.Combine(folder, reportFile)
            If File.Exists(target) Then Return
            Directory.CreateDirectory(folder)
            Using web As New System.Net.WebClient
                web.DownloadFile(ConfigStr("DeployServer", "") & "/" & client & "/reports/" & reportFile, target)
            End Using
        End Sub
    End Module
End Namespace
