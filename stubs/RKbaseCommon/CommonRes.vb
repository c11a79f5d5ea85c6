' Small working replacement of the maker's common library (RKbaseCommon.CommonRes): only the
' members that frmRepView calls.
Imports System.Collections.Generic
Imports System.Data.SqlClient

Namespace CommonRes

    ''' <summary>What the host program fills and hands to a report window.</summary>
    Public Interface IRKbaseItemObject
        ReadOnly Property ItemProperties() As RKbaseDictionary
        Property Connection() As Object
    End Interface

    ''' <summary>A string-keyed property bag; a key that is not there reads as Nothing.</summary>
    Public Class RKbaseDictionary
        Private ReadOnly mItems As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(ByVal key As String) As Object
            Get
                Dim value As Object = Nothing
                mItems.TryGetValue(key, value)
                Return value
            End Get
            Set(ByVal value As Object)
                mItems(key) = value
            End Set
        End Property
    End Class

    ''' <summary>One filter of a report: FieldValues is 1-based, and keyed ("%1n") for Query_Def.</summary>
    Public Class DFQFilter
        Public TableName As String
        Public FieldName As String
        Public Condition As String
        Public FieldType As String
        Public FieldValues As New Collection
    End Class

    Public Module CurrentUser
        Public UserFullName As String
    End Module

    Public Module CommonFunctions
        Public ODBCConnStr As String

        ''' <summary>The program's appSettings value, read afresh from its config file, else the default.</summary>
        Public Function ConfigStr(ByVal key As String, ByVal defaultValue As String) As String
            Dim setting = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None).AppSettings.Settings(key)
            Return If(setting Is Nothing, defaultValue, setting.Value)
        End Function

        Public Function SettingStr(ByVal key As String, ByVal defaultValue As String) As String
            ' The same name that SendMailSmtp opens, so that Mono's registry serves both from one key.
            Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\LANMEVIO\DraroVo\Preferences")
            If regKey Is Nothing Then Return defaultValue
            Using regKey
                Return CStr(regKey.GetValue(key, defaultValue))
            End Using
        End Function

        ''' <summary>The value of NAME=value in an ODBC connection string, or "".</summary>
        Public Function GetConnAttrib(ByVal connStr As String, ByVal name As String) As String
            If connStr Is Nothing Then Return ""
            For Each part As String In connStr.Split(";"c)
                Dim pos As Integer = part.IndexOf("="c)
                If pos > 0 AndAlso String.Equals(part.Substring(0, pos).Trim(), name, StringComparison.OrdinalIgnoreCase) Then
                    Return part.Substring(pos + 1).Trim()
                End If
            Next
            Return ""
        End Function

        Public Function GetStr(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return value.ToString()
        End Function

        Public Function GetForParam(ByVal value As Object) As Object
            Return If(value Is Nothing, DBNull.Value, value)
        End Function

        Public Function GetFileNameNoExt(ByVal fullPath As String) As String
            Dim name As String = fullPath.Substring(fullPath.LastIndexOfAny({"\"c, "/"c}) + 1)
            Dim dot As Integer = name.LastIndexOf("."c)
            Return If(dot < 0, name, name.Substring(0, dot))
        End Function

        Public Sub LogAccess(ByVal action As String, ByVal name As String, ByVal id As Integer)
            WriteLog(action & " " & name & " " & id)
        End Sub

        Public Sub AddMailToLog(ByVal fromAddress As String, ByVal toAddress As String, ByVal subject As String)
            WriteLog("Mail from " & fromAddress & " to " & toAddress & ": " & subject)
        End Sub

        Private Sub WriteLog(ByVal what As String)
            Dim logFile As String = ConfigStr("LogFile", "")
            If logFile <> "" Then
                File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & CurrentUser.UserFullName & vbTab & what & Environment.NewLine)
            End If
        End Sub

        ''' <summary>
        ''' Counts the records a report would show: -1 when not checked, -2 above MaxReportRecords,
        ''' 0 with timeout = True when the command timed out.
        ''' </summary>
        Public Function ReportCheckQuery(ByVal reportName As String, ByVal selectionFormula As String, ByRef timeout As Boolean, ByVal conn As SqlConnection) As Integer
            Dim statement As String = ConfigStr("CheckQuery." & reportName, "")
            If conn Is Nothing OrElse statement = "" Then Return -1
            Dim wasClosed As Boolean = conn.State = Data.ConnectionState.Closed
            Dim count As Integer
            Try
                Using cmd As New SqlCommand(statement, conn)
                    cmd.Parameters.AddWithValue("@Selection", GetStr(selectionFormula))
                    cmd.CommandTimeout = CInt(ConfigStr("CheckQueryTimeout", "30"))
                    If wasClosed Then conn.Open()
                    count = CInt(cmd.ExecuteScalar())
                End Using
            Catch ex As SqlException When ex.Number = -2
                timeout = True
                Return 0
            Finally
                If wasClosed Then conn.Close()
            End Try
            Dim maxRecords As Integer = CInt(ConfigStr("MaxReportRecords", "0"))
            If maxRecords > 0 AndAlso count > maxRecords Then Return -2
            Return count
        End Function
    End Module

End Namespace
