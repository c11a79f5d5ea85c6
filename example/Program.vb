Imports System.Data.SqlClient
Imports RKbaseCommon.CommonRes
Imports ReportViewer

''' <summary>
''' Does the host's part: fills frmRepView from key=value arguments, calls Execute and runs the
''' message loop while the form is open. Filter=Condition|Table|Field|Type|value|value... adds a
''' filter; a Query_Def filter's Nth value is keyed by the "%N?" token of its template (Field).
''' </summary>
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Environment.CurrentDirectory = Application.StartupPath
        CurrentUser.UserFullName = ConfigStr("UserFullName", "")
        ODBCConnStr = ConfigStr("ODBCConnStr", "")
        Directory.CreateDirectory(Path.Combine(Application.StartupPath, "temp"))
        Dim form As New frmRepView
        Dim filters As New Collection
        For Each arg As String In args
            Dim pos As Integer = arg.IndexOf("="c)
            Dim key As String = arg.Substring(0, pos), value As String = arg.Substring(pos + 1)
            If key = "Filter" Then
                Dim parts As String() = value.Split("|"c)
                Dim filter As New DFQFilter With {.Condition = parts(0), .TableName = parts(1), .FieldName = parts(2), .FieldType = parts(3)}
                For i As Integer = 4 To parts.Length - 1
                    Dim token As Integer = filter.FieldName.IndexOf("%" & (i - 3))
                    filter.FieldValues.Add(parts(i), If(filter.Condition = "Query_Def" AndAlso token >= 0, filter.FieldName.Substring(token, 3), Nothing))
                Next
                filters.Add(filter)
            Else
                form.ItemProperties(key) = value
            End If
        Next
        If filters.Count > 0 Then form.ItemProperties("Filters") = filters
        Dim connectionString As String = ConfigStr("ConnectionString", "")
        If connectionString <> "" Then form.Connection = New SqlConnection(connectionString)
        form.Execute()
        If form.Visible Then Application.Run(form)
    End Sub
End Module
