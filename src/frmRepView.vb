' Loads a Crystal Reports file chosen by the item's properties, applies filters, formula texts and
' parameters to it, and then either shows it in the viewer or prints it. It can also run a
' parameterised SQL update afterwards, mail the rendered report or export it to PDF. Execute is
' the entry point: it resolves the file path, copies the property dictionary into the protected
' fields, builds the selection formula and then calls StartReport, which loads the document and
' consumes those fields. The layout helpers, mail handlers and export handlers all work on the
' document that StartReport loaded into Report. Option Compare Text makes the =, Like and Select
' Case string tests in this file case-insensitive.
Option Compare Text
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine ' need to open report object
Imports CrystalDecisions.Shared
Imports RKbaseCommon.ErrHandler
Imports RKbaseCommon.CommonRes
Imports RKbaseCommon.ServiceClient
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' Callers fill ItemProperties (Name, Title, Filters, Destination, Copies, Formula1-4,
''' Parameter1-10, DATA1-5 and others) and set Connection before calling Execute; the form reads all
''' its settings from that dictionary.
''' </summary>
Public Class frmRepView
    Implements RKbaseCommon.CommonRes.IRKbaseItemObject
    ''' <summary>
    ''' Created on first read when nothing has been assigned, so the Closed handler and the layout
    ''' helpers always get a document object; StartReport replaces it with a fresh instance on every
    ''' run.
    ''' </summary>
    Public Property Report() As ReportDocument
        Get
            If mr Is Nothing Then
                mr = New ReportDocument
            End If
            Return mr
        End Get
        Set(r As ReportDocument)
            mr = r
        End Set
    End Property

    Protected mr As ReportDocument
    Protected mProperties As New RKbaseDictionary
    ''' <summary>
    ''' Used by the row-count check in StartReport and by the after-report update in Execute; that
    ''' update opens and closes the connection itself, so it must be closed when Execute starts.
    ''' </summary>
    Protected mConn As SqlConnection
    ''' <summary>
    ''' Record selection in Crystal syntax ({Table.Field}); the Str twin below holds the same
    ''' conditions in bracket syntax ([Table.Field]). BuildSelectionFormula rebuilds both.
    ''' </summary>
    Protected mstrSelectionFormula As String
    Protected mstrSelectionFormulaStr As String
    ''' <summary>
    ''' 0 sends the report to the viewer; any other value prints it.
    ''' </summary>
    Protected miDestination As Integer
    ''' <summary>
    ''' Texts for the formula fields TEXT1 to TEXT4, taken from Formula1-4 after CheckFormula strips
    ''' any leading "TEXTn=" prefix.
    ''' </summary>
    Protected mstrFormulas0 As String
    Protected mstrFormulas1 As String
    Protected mstrFormulas2 As String
    Protected mstrFormulas3 As String
    ''' <summary>
    ''' At least 1, because Execute turns a missing or non-numeric Copies value into 1.
    ''' </summary>
    Protected miCopiesToPrinter As Integer
    ''' <summary>
    ''' Filled from DATA1. When set, printing goes through that printer in landscape; when empty,
    ''' PrintToPrinter uses the report's default printer.
    ''' </summary>
    Protected mPrinterName As String
    Protected mstrReportTitle As String
    Protected mstrLogFile As String
    Protected mstrFileName As String
    ''' <summary>
    ''' DSN, database, user and password read from ODBCConnStr; StartReport passes them to the
    ''' report's first data source connection.
    ''' </summary>
    Protected mstrConnectDSN As String
    Protected mstrConnectDB As String
    Protected mstrConnectUID As String
    Protected mstrConnectPWD As String
    Protected mstrPath As String
    Protected mDataSource As Object
    ''' <summary>
    ''' When True, StartReport leaves TEXT1-TEXT4 and the user-name formula untouched; the TXT55
    ''' property and the parameters are still applied.
    ''' </summary>
    Protected mNonERPFormatted As Boolean

    ''' <summary>
    ''' BeforeShow passes the loaded ReportDocument as sender just before the viewer form appears,
    ''' so handlers can still change the layout; EmailSent is raised after either mail path has
    ''' sent.
    ''' </summary>
    Public Event BeforeShow As EventHandler
    Public Event EmailSent As EventHandler

    Public Property NonERPFormatted As Boolean
        Get
            Return mNonERPFormatted
        End Get
        Set(value As Boolean)
            mNonERPFormatted = value
        End Set
    End Property

    Property DataSource() As Object
        Get
            Return mDataSource
        End Get
        Set(value As Object)
            mDataSource = value
        End Set
    End Property
    Public ReadOnly Property ItemProperties() As RKbaseDictionary Implements IRKbaseItemObject.ItemProperties
        Get
            Return mProperties
        End Get
    End Property
    ''' <summary>
    ''' Typed as Object for the interface but stored in a SqlConnection field, so assigning any
    ''' other kind of object fails with a cast error.
    ''' </summary>
    Public Property Connection() As Object Implements IRKbaseItemObject.Connection
        Get
            Return mConn
        End Get
        Set(ByVal Value As Object)
            mConn = Value
        End Set
    End Property
    Public Property ReportsPath() As String
        Get
            Return mstrPath
        End Get
        Set(ByVal strPath As String)
            mstrPath = strPath
        End Set
    End Property
    ''' <summary>
    ''' Releases the Crystal document, and with it the loaded report file, once the viewer window
    ''' closes.
    ''' </summary>
    Private Sub frmRep_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Report.Dispose()
    End Sub
    ''' <summary>
    ''' When set, replaces the generated attachment name; the format extension is still appended to
    ''' it.
    ''' </summary>
    Property AttachementFileName As String

    ''' <summary>
    ''' EMailSubject, EMailBody and EMailRecepients take precedence over DATA2, DATA3 and DATA1 in
    ''' both mail paths.
    ''' </summary>
    Public Property EMailSubject As String

    Public Property EMailBody As String

    Public Property EMailRecepients As String
    ''' <summary>
    ''' Resolves the report file, copies the settings from the property dictionary into fields,
    ''' builds the selection formula and runs StartReport; afterwards it may run the AFTERREPSQL
    ''' update.
    ''' </summary>
    Public Sub Execute()
        Me.Cursor = Cursors.WaitCursor
        CrystalReportViewer1.Cursor = Cursors.WaitCursor
        ' Lets the wait cursor paint before the slow path lookup and report load block the UI
        ' thread.
        Application.DoEvents()
        ' Under Option Compare Text this test is true for both Nothing and "", and either one
        ' falls back to the configured ReportsPath.
        If mstrPath = vbNullString Then
            mstrPath = ConfigStr("ReportsPath", "")
        End If
        If Not mstrPath.EndsWith("\") Then
            mstrPath = mstrPath & "\"
        End If
        ' The Name property becomes a file name such as "Sales & Stock (2)" ->
        ' "Sales_And_Stock__2_.RPT"; InvalidateReportName shows the mapping.
        Dim repName As String = InvalidateReportName(Trim(mProperties("Name")))
        Dim cloudClient As String = ConfigStr("CloudClient", "")
        ' When CloudClient is set, the report is fetched and the path is replaced by the per-user
        ' AppData\DraroVo\<client>\reports folder, so ReportsPath is ignored.
        If Not String.IsNullOrEmpty(cloudClient) Then
            GlobalDeployClient.DownloadReportIfNeeded(cloudClient, repName)
            mstrPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroVo", cloudClient, "reports")
        End If
        mstrFileName = Path.Combine(mstrPath, repName)
        ' ReportsPath may list several folders separated by semicolons, and the first folder that
        ' holds the file wins. For example, with "A;B" and the file present only in B, the result
        ' is B\<name>.RPT.
        If mstrPath.Contains(";") Then
            Dim folderNames As String() = mstrPath.Split(";")
            For Each folder As String In folderNames
                If File.Exists(Path.Combine(folder.Trim, repName)) Then
                    mstrFileName = Path.Combine(folder.Trim, repName)
                    Exit For
                End If
            Next
        End If
        LogAccess("RepOpen", repName, 0)
        mstrReportTitle = Trim(mProperties("Title"))
        ' These four values are used only by the SetConnection call in StartReport, and only when
        ' no DataSource object was supplied.
        mstrConnectDSN = GetConnAttrib(ODBCConnStr, "DSN")
        mstrConnectDB = GetConnAttrib(ODBCConnStr, "DATABASE")
        mstrConnectUID = GetConnAttrib(ODBCConnStr, "UID")
        mstrConnectPWD = GetConnAttrib(ODBCConnStr, "PWD")
        mstrLogFile = mProperties("LogFile")
        miDestination = mProperties("Destination")
        mPrinterName = mProperties("DATA1")
        mstrFormulas0 = CheckFormula(mProperties("Formula1"))
        mstrFormulas1 = CheckFormula(mProperties("Formula2"))
        mstrFormulas2 = CheckFormula(mProperties("Formula3"))
        mstrFormulas3 = CheckFormula(mProperties("Formula4"))
        ' Val("") and Val("abc") both give 0, so those values print 1 copy, while "3" prints 3.
        miCopiesToPrinter = IIf(Val(mProperties("Copies")) = 0, 1, mProperties("Copies"))
        ' Must run before StartReport, which uses mstrSelectionFormula both to narrow the report
        ' and to count the matching rows.
        mstrSelectionFormula = BuildSelectionFormula()
        StartReport()
        Application.DoEvents()
        ' The update runs only after the user confirms. Placeholders in the SQL are turned into
        ' SqlCommand parameters instead of being pasted into the text.
        If GetStr(mProperties("AFTERREPSQL")) <> vbNullString Then
            Dim loRes As MsgBoxResult
            loRes = MsgBox("Do you want to update records after the report's execution?", MsgBoxStyle.YesNo, "StartReport")
            If loRes = MsgBoxResult.Yes Then
                Dim loCMD As New SqlCommand
                loCMD.Connection = mConn
                Dim lcSQL As String = mProperties("AFTERREPSQL")
                ' Matches "%[" followed by one character, then one or more non-bracket characters,
                ' then "]". Examples are "%[1s]", "%[2p]" and "%[Orders.Id]"; GetParamValue
                ' resolves each match.
                Dim matches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(mProperties("AFTERREPSQL"), "\%\[.[^\[\]]+\]")
                Dim iIndex As Integer
                ' Matches become @PARAM1, @PARAM2 and so on, in order of appearance. Replace swaps
                ' every occurrence of the matched text, so a placeholder written twice uses its
                ' first parameter and the later parameter stays unreferenced.
                For Each paramMatch As Match In matches
                    iIndex += 1
                    loCMD.Parameters.Add("@PARAM" & iIndex, GetForParam(GetParamValue(paramMatch.Value)))
                    lcSQL = lcSQL.Replace(paramMatch.Value, "@PARAM" & iIndex)
                Next
                Try
                    loCMD.CommandText = lcSQL
                    ' Open on an already open SqlConnection throws InvalidOperationException,
                    ' which this SqlException handler does not catch.
                    loCMD.Connection.Open()
                    loCMD.ExecuteNonQuery()
                    loCMD.Connection.Close()
                Catch ex As SqlException
                    MsgBox(ex.Message, , "Execute After Report Script")
                Finally
                    ' Closing an already closed SqlConnection has no effect, so this second Close
                    ' matters only when ExecuteNonQuery fails.
                    loCMD.Connection.Close()
                End Try
            End If
        End If
        CrystalReportViewer1.Cursor = Cursors.Default
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Resolves one "%[...]" placeholder from Execute's update SQL. "%[&lt;digit&gt;p]" reads
    ''' Parameter&lt;digit&gt;. Any other "%[&lt;digit&gt;&lt;letter&gt;]" reads the Query_Def
    ''' filter's value keyed "%&lt;digit&gt;&lt;letter&gt;". "%[Table.Field]" reads the first value
    ''' of the filter on that field. It returns Nothing when nothing matches.
    ''' </summary>
    Private Function GetParamValue(ByVal strName As String) As Object
        Dim paramValue As Object

        If strName = vbNullString Then

        Else
            Dim ParamNumber As String
            Dim fieldName As String
            Dim FilterEntry As RKbaseCommon.CommonRes.DFQFilter

            Dim arFilter As Collection


            ' For "%[Orders.Id]" (12 chars) this gives Substring(2, 9) = "Orders.Id". For "%[1s]"
            ' it gives "1s", with ParamNumber "1" and ParamDef "s".
            fieldName = strName.Substring(2, strName.Length - 3)
            ParamNumber = strName.Substring(2, 1)
            If Char.IsDigit(ParamNumber, 0) Then
                Dim ParamDef As String
                ParamDef = strName.Substring(3, 1)
                If ParamDef <> "p" Then
                    arFilter = mProperties("Filters")
                    If Not arFilter Is Nothing Then

                        For Each FilterEntry In arFilter

                            If FilterEntry.Condition = "Query_Def" Then

                                ' Only the first Query_Def filter is consulted; its FieldValues
                                ' collection is looked up by a key such as "%1s".
                                paramValue = FilterEntry.FieldValues("%" & ParamNumber & ParamDef)
                                Exit For
                            End If

                        Next
                    End If
                Else

                    paramValue = mProperties("Parameter" & ParamNumber)
                End If
            ElseIf fieldName <> vbNullString Then

                arFilter = mProperties("Filters")
                If Not arFilter Is Nothing Then

                    For Each FilterEntry In arFilter

                        ' The comparison ignores case under Option Compare Text. The first filter
                        ' whose "Table.Field" matches supplies its first value, even when it holds
                        ' several values.
                        If FilterEntry.TableName & "." & FilterEntry.FieldName = fieldName Then
                            paramValue = FilterEntry.FieldValues(1)
                            Exit For
                        End If

                    Next
                End If
            End If
        End If
        Return paramValue
    End Function

    ''' <summary>
    ''' Loads mstrFileName into a new document and fills its formulas, parameters, selection and
    ''' connection. It then shows the report or prints it according to miDestination. Early returns
    ''' keep the wait cursor, and Execute resets it afterwards.
    ''' </summary>
    Public Sub StartReport()
        Report = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()

        Try
            ' A missing or unreadable file shows its path and stops here, so neither the viewer
            ' nor the printer is reached.
            Report.Load(mstrFileName)
        Catch ex As CrystalDecisions.CrystalReports.Engine.LoadSaveReportException
            MsgBox(ex.Message & vbCrLf & "Report file: " & mstrFileName, , "StartReport")
            Return
        End Try

        ' Each TEXTn formula is overwritten only when its text is non-empty, so a blank FormulaN
        ' keeps the text stored in the report.
        If mstrFormulas0 <> "" AndAlso Not mNonERPFormatted Then
            ' put data to the formula TEXT1
            Report.DataDefinition.FormulaFields("TEXT1").Text = mstrFormulas0
        End If
        If mstrFormulas1 <> "" AndAlso Not mNonERPFormatted Then
            ' put data to the formula TEXT2
            Report.DataDefinition.FormulaFields("TEXT2").Text = mstrFormulas1
        End If
        If mstrFormulas2 <> "" AndAlso Not mNonERPFormatted Then
            ' put data to the formula TEXT3
            Report.DataDefinition.FormulaFields("TEXT3").Text = mstrFormulas2
        End If
        If mstrFormulas3 <> "" AndAlso Not mNonERPFormatted Then
            ' put data to the formula TEXT4
            Report.DataDefinition.FormulaFields("TEXT4").Text = mstrFormulas3
        End If
        If RKbaseCommon.CommonRes.CurrentUser.UserFullName <> vbNullString AndAlso Not mNonERPFormatted Then
            ' Wrapped in double quotes so the formula evaluates to a string literal of the user's
            ' full name.
            Report.DataDefinition.FormulaFields("TXT 55").Text = """" & RKbaseCommon.CommonRes.CurrentUser.UserFullName & """"
        End If
        ' An explicit TXT55 property overrides the user name written just above, and it is applied
        ' even when NonERPFormatted is True.
        If ItemProperties("TXT55") IsNot Nothing Then
            Report.DataDefinition.FormulaFields("TXT 55").Text = ItemProperties("TXT55")
        End If
        ' Parameter1-10 map to report parameter positions 0-9. Missing entries are skipped, so the
        ' report's own values or prompts remain for those positions.
        If ItemProperties("Parameter1") IsNot Nothing Then
            Report.SetParameterValue(0, GetForParam(ItemProperties("Parameter1")))
        End If
        If ItemProperties("Parameter2") IsNot Nothing Then
            Report.SetParameterValue(1, GetForParam(ItemProperties("Parameter2")))
        End If
        If ItemProperties("Parameter3") IsNot Nothing Then
            Report.SetParameterValue(2, GetForParam(ItemProperties("Parameter3")))
        End If
        If ItemProperties("Parameter4") IsNot Nothing Then
            Report.SetParameterValue(3, GetForParam(ItemProperties("Parameter4")))
        End If
        If ItemProperties("Parameter5") IsNot Nothing Then
            Report.SetParameterValue(4, GetForParam(ItemProperties("Parameter5")))
        End If
        If ItemProperties("Parameter6") IsNot Nothing Then
            Report.SetParameterValue(5, GetForParam(ItemProperties("Parameter6")))
        End If
        If ItemProperties("Parameter7") IsNot Nothing Then
            Report.SetParameterValue(6, GetForParam(ItemProperties("Parameter7")))
        End If
        If ItemProperties("Parameter8") IsNot Nothing Then
            Report.SetParameterValue(7, GetForParam(ItemProperties("Parameter8")))
        End If
        If ItemProperties("Parameter9") IsNot Nothing Then
            Report.SetParameterValue(8, GetForParam(ItemProperties("Parameter9")))
        End If
        If ItemProperties("Parameter10") IsNot Nothing Then
            Report.SetParameterValue(9, GetForParam(ItemProperties("Parameter10")))
        End If

        If mstrSelectionFormula <> "" Then
            ' The report's own selection is replaced only when it is empty or whitespace. Otherwise
            ' the two are ANDed, each in parentheses so that an "or" inside either keeps its grouping.
            If IsEmptyFormula(Report.RecordSelectionFormula) Then
                Report.RecordSelectionFormula = mstrSelectionFormula
            Else
                Report.RecordSelectionFormula = "(" & Report.RecordSelectionFormula & ")" & " and " & "(" & mstrSelectionFormula & ")"
            End If
        End If
        ' Without a supplied DataSource object, the report reads through ODBC. A pre-check with
        ' the same selection formula can stop the run before anything is shown.
        If mDataSource Is Nothing Then
            Dim timeout As Boolean
            ' Judging by the messages, a result of 0 means no rows and -2 means too many rows.
            ' When the check timed out, the run stops silently.
            Dim lRepCheckQuery As Integer = ReportCheckQuery(GetFileNameNoExt(mstrFileName), mstrSelectionFormula, timeout, mConn)
            If lRepCheckQuery = 0 Then
                If Not timeout Then
                    MsgBox("No records to print.", , "StartReport")
                End If
                Return

            ElseIf lRepCheckQuery = -2 Then
                If Not timeout Then
                    MsgBox("Too many records to print.", , "StartReport")
                End If
                Return
            End If
            ' Only the first data source connection receives the credentials.
            Report.DataSourceConnections(0).SetConnection(mstrConnectDSN, mstrConnectDB, mstrConnectUID, mstrConnectPWD)
        Else
            ' The parameters are applied again after SetDataSource, using the same Parameter1-10
            ' to 0-9 mapping as above.
            Report.SetDataSource(mDataSource)
            If ItemProperties("Parameter1") IsNot Nothing Then
                Report.SetParameterValue(0, GetForParam(ItemProperties("Parameter1")))
            End If
            If ItemProperties("Parameter2") IsNot Nothing Then
                Report.SetParameterValue(1, GetForParam(ItemProperties("Parameter2")))
            End If
            If ItemProperties("Parameter3") IsNot Nothing Then
                Report.SetParameterValue(2, GetForParam(ItemProperties("Parameter3")))
            End If
            If ItemProperties("Parameter4") IsNot Nothing Then
                Report.SetParameterValue(3, GetForParam(ItemProperties("Parameter4")))
            End If
            If ItemProperties("Parameter5") IsNot Nothing Then
                Report.SetParameterValue(4, GetForParam(ItemProperties("Parameter5")))
            End If
            If ItemProperties("Parameter6") IsNot Nothing Then
                Report.SetParameterValue(5, GetForParam(ItemProperties("Parameter6")))
            End If
            If ItemProperties("Parameter7") IsNot Nothing Then
                Report.SetParameterValue(6, GetForParam(ItemProperties("Parameter7")))
            End If
            If ItemProperties("Parameter8") IsNot Nothing Then
                Report.SetParameterValue(7, GetForParam(ItemProperties("Parameter8")))
            End If
            If ItemProperties("Parameter9") IsNot Nothing Then
                Report.SetParameterValue(8, GetForParam(ItemProperties("Parameter9")))
            End If
            If ItemProperties("Parameter10") IsNot Nothing Then
                Report.SetParameterValue(9, GetForParam(ItemProperties("Parameter10")))
            End If
        End If
        ' The viewer is given the document only after all the settings above are applied, so it
        ' renders the final state.
        If miDestination = 0 Then
            ' report to crystal viewer
            CrystalReportViewer1.Zoom(100)
            CrystalReportViewer1.ReportSource = Report
            Me.Text = mstrReportTitle
            ' Raised before Show, so handlers can still call SetWidth, SetPortrait and the other
            ' helpers on the document.
            RaiseEvent BeforeShow(Report, EventArgs.Empty)
            Me.Show()
            Me.Activate()
        Else 'send report to  printer
            Try
                ' A named printer goes through the report client's print controller. Landscape
                ' orientation is forced and page size is dissociated from the paper size before
                ' printing.
                If Not String.IsNullOrEmpty(mPrinterName) Then
                    Dim printOutputController As CrystalDecisions.ReportAppServer.Controllers.PrintOutputController = Report.ReportClientDocument.PrintOutputController
                    Dim printReportOptions As CrystalDecisions.ReportAppServer.Controllers.PrintReportOptions = New CrystalDecisions.ReportAppServer.Controllers.PrintReportOptions()
                    Dim printOptions As CrystalDecisions.ReportAppServer.ReportDefModel.PrintOptions = New CrystalDecisions.ReportAppServer.ReportDefModel.PrintOptions()
                    printReportOptions.PrinterName = mPrinterName
                    printReportOptions.NumberOfCopies = miCopiesToPrinter
                    printOptions.PrinterName = mPrinterName
                    printOptions.DissociatePageSizeAndPrinterPaperSize = True
                    printOptions.PaperOrientation = CrystalDecisions.ReportAppServer.ReportDefModel.CrPaperOrientationEnum.crPaperOrientationLandscape
                    Report.ReportClientDocument.PrintOutputController.ModifyPrintOptions(printOptions)
                    printOutputController.PrintReport(printReportOptions)
                Else

                    ' Prints the given number of copies, uncollated, from page 1 to page 1000,
                    ' then closes the document. The window is not shown in this case.
                    Report.PrintToPrinter(miCopiesToPrinter, False, 1, 1000)
                    Report.Close()
                End If
            Catch e1 As Exception
                ' The document is disposed and the exception propagates out of StartReport and
                ' Execute.
                Report.Dispose()
                Throw e1
            End Try
        End If
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' SetLeft, SetWidth, SetAlign, Suppress, SetFontStyle, SetCanGrow and the orientation helpers
    ''' act on whatever document Report holds. Call them after StartReport has loaded the file, for
    ''' example from a BeforeShow handler.
    ''' </summary>
    Public Sub SetLeft(ByVal name As String, ByVal left As Integer)
        Report.ReportDefinition.ReportObjects.Item(name).Left = left
    End Sub
    Public Sub SetWidth(ByVal name As String, ByVal width As Integer)
        Report.ReportDefinition.ReportObjects.Item(name).Width = width
    End Sub
    Public Sub SetAlign(ByVal name As String, ByVal align As String)
        ' Option Compare Text makes "left" or "RIGHT" match as well; any other value leaves the
        ' alignment unchanged.
        If align = "Left" Then
            Report.ReportDefinition.ReportObjects.Item(name).ObjectFormat.HorizontalAlignment = Alignment.LeftAlign
        ElseIf align = "Right" Then
            Report.ReportDefinition.ReportObjects.Item(name).ObjectFormat.HorizontalAlignment = Alignment.RightAlign
        ElseIf align = "Center" Then
            Report.ReportDefinition.ReportObjects.Item(name).ObjectFormat.HorizontalAlignment = Alignment.HorizontalCenterAlign
        End If
    End Sub
    Public Sub Suppress(ByVal name As String, ByVal suppress As Boolean)
        ' Here name is a section name, not a report object name.
        Report.ReportDefinition.Sections(name).SectionFormat.EnableSuppress = suppress
    End Sub
    ''' <summary>
    ''' Recognises "bold", "italic" or both anywhere in style, ignoring case. The new style replaces
    ''' the old one, so for example an underline is dropped. With neither word present, the
    ''' unchanged font is reapplied. The object must be a FieldObject, or DirectCast throws.
    ''' </summary>
    Public Sub SetFontStyle(ByVal name As String, ByVal style As String)
        Dim oldFont As System.Drawing.Font
        oldFont = DirectCast(Report.ReportDefinition.ReportObjects.Item(name), FieldObject).Font
        Dim newFont As System.Drawing.Font = oldFont
        If (style.ToLower.Contains("bold") AndAlso style.ToLower.Contains("italic")) Then
            newFont = New System.Drawing.Font(oldFont, FontStyle.Bold Or FontStyle.Italic)
        ElseIf (style.ToLower.Contains("bold")) Then
            newFont = New System.Drawing.Font(oldFont, FontStyle.Bold)
        ElseIf (style.ToLower.Contains("italic")) Then
            newFont = New System.Drawing.Font(oldFont, FontStyle.Italic)
        End If

        DirectCast(Report.ReportDefinition.ReportObjects.Item(name), FieldObject).ApplyFont(newFont)
    End Sub

    ''' <summary>
    ''' Expects report objects named Title1, Subtitle1 and PageNumber. The titles are widened and
    ''' the page number moved to fit portrait paper.
    ''' </summary>
    Public Sub SetPortrait()
        SetWidth("Title1", 10500)
        SetWidth("Subtitle1", 10500)
        SetLeft("PageNumber", 7500)
        Report.PrintOptions.DissociatePageSizeAndPrinterPaperSize = False
        Report.PrintOptions.PaperOrientation = PaperOrientation.Portrait
    End Sub
    Public Sub SetLandscape()
        Report.PrintOptions.DissociatePageSizeAndPrinterPaperSize = False
        Report.PrintOptions.PaperOrientation = PaperOrientation.Landscape
    End Sub
    Public Sub SetCanGrow(ByVal name As String, ByVal canGrow As Boolean)
        Report.ReportDefinition.ReportObjects.Item(name).ObjectFormat.EnableCanGrow = canGrow
    End Sub
    ''' <summary>
    ''' Treats text made only of CR, LF, tabs and spaces as empty; for example, vbCrLf &amp; "  "
    ''' &amp; vbTab returns True.
    ''' </summary>
    Private Function IsEmptyFormula(s As String) As Boolean
        s = Replace(s, vbCr, "")
        s = Replace(s, vbLf, "")
        s = Replace(s, vbTab, "")
        s = Trim$(s)
        Return s = ""
    End Function
    ''' <summary>
    ''' "TEXT1='Total'" becomes "'Total'", keeping everything after the first "=", including spaces.
    ''' Text without a TEXT1-TEXT4 prefix, such as "'Total'" or "TEXT5=x", is returned as it is.
    ''' </summary>
    Private Function CheckFormula(ByVal s As String) As String
        If UCase(Trim(s)) Like "TEXT[1234]*=*" Then
            s = Mid$(s, InStr(s, "=", vbTextCompare) + 1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Turns the Filters collection into one Crystal selection formula, with each filter ANDed on.
    ''' The bracket-syntax twin goes into mstrSelectionFormulaStr. A single unusable filter makes
    ''' the whole formula "", so the report then runs unfiltered by these filters.
    ''' </summary>
    Private Function BuildSelectionFormula() As String
        Dim arFilter As Collection
        Dim FilterEntry As RKbaseCommon.CommonRes.DFQFilter
        Dim iPos As Integer, iDim As Integer
        Dim strFormula1 As String
        Dim strFormula2 As String
        Dim Res As String
        Dim Sep As String
        Dim ValLi As Object
        mstrSelectionFormulaStr = ""
        Res = ""
        Sep = ""
        arFilter = mProperties("Filters")
        If Not arFilter Is Nothing Then

            For iPos = 1 To arFilter.Count
                FilterEntry = arFilter(iPos)
                ' A LOAD1 value "Table.Field" redirects every filter to that table and field; a
                ' LOAD1 without a dot changes only the table name.
                If GetStr(mProperties("LOAD1")) <> vbNullString Then
                    FilterEntry.TableName = GetStr(mProperties("LOAD1")).Split(".")(0)
                    If GetStr(mProperties("LOAD1")).Split(".").Length > 1 Then
                        FilterEntry.FieldName = GetStr(mProperties("LOAD1")).Split(".")(1)
                    End If
                End If
                FilterEntry.Condition = Trim(FilterEntry.Condition)
                ' Comparison and List filters need a table, field, type and at least one value,
                ' and Range needs two values. An unknown condition rejects the whole formula.
                Select Case FilterEntry.Condition
                    Case "Query_Def"
                    Case "=", ">=", "<", "<=", ">", "List"
                        If Trim(FilterEntry.TableName) = "" Or Trim(FilterEntry.FieldName) = "" Or FilterEntry.FieldValues.Count = 0 Or FilterEntry.FieldType = "" Then
                            Return ""
                        End If
                    Case "Range"
                        If Trim(FilterEntry.TableName) = "" Or Trim(FilterEntry.FieldName) = "" Or FilterEntry.FieldValues.Count < 2 Or FilterEntry.FieldType = "" Then
                            Return ""
                        End If
                    Case Else
                        Return ""
                End Select
                Select Case FilterEntry.Condition
                    Case "="
                        ValLi = FilterEntry.FieldValues(1)
                        ' A database null under "=" becomes an IsNull test instead of a
                        ' comparison.
                        If IsDBNull(ValLi) Then
                            strFormula1 = "(IsNull({" & FilterEntry.TableName & "." & FilterEntry.FieldName & "}))"
                            strFormula2 = "[" & FilterEntry.TableName & "." & FilterEntry.FieldName & "] is null"
                        Else
                            ' For a String field holding O'Brien this gives ({Customers.Name} =
                            ' 'O''Brien') and [Customers.Name]='O'Brien'.
                            strFormula1 = "({" & FilterEntry.TableName & "." & FilterEntry.FieldName & "} = " & ValidValue(ValLi, FilterEntry.FieldType) & ")"
                            strFormula2 = "[" & FilterEntry.TableName & "." & FilterEntry.FieldName & "]=" & ValidValue1(ValLi, FilterEntry.FieldType)
                        End If
                    Case ">=", "<", "<=", ">"
                        ValLi = FilterEntry.FieldValues(1)
                        ' A null bound cannot be compared, so it drops the whole formula.
                        If IsDBNull(ValLi) Then
                            Return ""
                        End If
                        strFormula1 = "({" & FilterEntry.TableName & "." & FilterEntry.FieldName & "} " & FilterEntry.Condition & " " & ValidValue(FilterEntry.FieldValues(1), FilterEntry.FieldType) & ")"
                        strFormula2 = "[" & FilterEntry.TableName & "." & FilterEntry.FieldName & "]" & FilterEntry.Condition & ValidValue1(FilterEntry.FieldValues(1), FilterEntry.FieldType)
                    Case "Range"
                        If IsDBNull(FilterEntry.FieldValues(1)) Or IsDBNull(FilterEntry.FieldValues(2)) Then
                            Return ""
                        End If
                        ' For example, values 10 and 20 on an Int32 field give ({T.F} in (10 to
                        ' 20)).
                        strFormula1 = "({" & FilterEntry.TableName & "." & FilterEntry.FieldName & "} in (" & ValidValue(FilterEntry.FieldValues(1), FilterEntry.FieldType) & " to " & ValidValue(FilterEntry.FieldValues(2), FilterEntry.FieldType) & "))"
                        strFormula2 = "[" & FilterEntry.TableName & "." & FilterEntry.FieldName & "] in (" & ValidValue1(FilterEntry.FieldValues(1), FilterEntry.FieldType) & " to " & ValidValue1(FilterEntry.FieldValues(2), FilterEntry.FieldType) & ")"
                    Case "List"
                        strFormula1 = "({" & FilterEntry.TableName & "." & FilterEntry.FieldName & "} in ["
                        strFormula2 = "[" & FilterEntry.TableName & "." & FilterEntry.FieldName & "] in ("
                        For iDim = 1 To FilterEntry.FieldValues.Count
                            ValLi = FilterEntry.FieldValues(iDim)
                            If IsDBNull(ValLi) Then
                                Return ""
                            End If
                            strFormula1 = strFormula1 & ValidValue(ValLi, FilterEntry.FieldType) & ", "
                            strFormula2 = strFormula2 & ValidValue1(ValLi, FilterEntry.FieldType) & ","
                        Next
                        ' The loop leaves a trailing ", " (two chars) and ",", which these Mid
                        ' assignments overwrite. Values 1 and 2 give "({T.F} in [1, 2])" and
                        ' "[T.F] in (1,2)".
                        Mid(strFormula1, Len(strFormula1) - 1) = "])"
                        Mid(strFormula2, Len(strFormula2)) = ")"
                    Case "Query_Def"
                        ' For Query_Def, FieldName holds a template whose %n placeholders are
                        ' filled from FieldValues.
                        strFormula1 = BuildStatement(FilterEntry.FieldName, FilterEntry.FieldValues)
                        If strFormula1 <> "" Then
                            strFormula1 = "(" & strFormula1 & ")"
                        End If
                        strFormula2 = strFormula1
                End Select
                Res = Res & Sep & strFormula1
                mstrSelectionFormulaStr = mstrSelectionFormulaStr & Sep & strFormula2
                ' Sep is empty only before the first entry, so entries are joined as "A AND B AND
                ' C".
                Sep = " AND "
            Next
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Renders one value as a Crystal literal. Strings are quoted with their apostrophes doubled,
    ''' numbers pass through, and dates become date(yyyy,MM,dd). An unlisted type returns Nothing.
    ''' </summary>
    Public Function ValidValue(ByVal vValue As Object, ByVal dfType As String) As String

        Select Case dfType
            Case "String"
                Return GetValidString(vValue)
            Case "Int32", "Int64", "Integer", "Double", "Long"
                ' An empty numeric value is written as 0, so the formula stays syntactically
                ' complete.
                If vValue = vbNullString Then
                    Return 0
                Else
                    Return vValue
                End If
            Case "DateTime"
                Return "date(" & Format(CDate(vValue), "yyyy,MM,dd") & ")"
        End Select
        Return Nothing

    End Function

    ''' <summary>
    ''' Bracket-syntax counterpart used only for mstrSelectionFormulaStr; it quotes strings and
    ''' dates without escaping them.
    ''' </summary>
    Public Function ValidValue1(ByVal vValue As Object, ByVal dfType As String) As String

        Select Case dfType
            Case "String"
                Return "'" & vValue & "'"
            Case "Int32", "Int64", "Integer", "Double"
                Return vValue
            Case "DateTime"
                Return "'" & vValue & "'"
        End Select
        Return Nothing

    End Function
    ''' <summary>
    ''' Doubles every apostrophe and wraps the result in quotes. For "O'Brien": the quote is found
    ''' at 2, the text becomes "O''Brien", and the search resumes at 4, past the inserted quote; the
    ''' result is "'O''Brien'".
    ''' </summary>
    Public Function GetValidString(ByVal strArg As String) As String
        Dim sTemp As String, index As Integer
        index = InStr(strArg, "'", vbTextCompare)
        While index > 0
            sTemp = Mid(strArg, 1, index)
            strArg = sTemp & "'" & Mid(strArg, index + 1)
            index = InStr(index + 2, strArg, "'", vbTextCompare)
        End While
        Return "'" & strArg & "'"
    End Function

    ''' <summary>
    ''' Cuts the name at its first dot, maps risky characters to "_" or words, and appends ".RPT".
    ''' For example, "Sales &amp; Stock (2).rpt" -&gt; "Sales_And_Stock__2_.RPT".
    ''' </summary>
    Public Function InvalidateReportName(ByVal Name As String) As String
        Dim strChr As String, iPos As Long
        Dim strTemp As String
        Dim Res As String
        strTemp = Name
        iPos = InStr(1, strTemp, ".", vbTextCompare)
        ' A dot in position 1 is not treated as an extension separator, so ".x" keeps its dot.
        If iPos > 1 Then
            strTemp = Strings.Left(strTemp, iPos - 1)
        End If
        Res = ""
        While strTemp <> ""
            strChr = Strings.Left(strTemp, 1)
            Select Case strChr
                Case " ", "/", "\", "(", ")", "-", "+", "@", "!", "=", "?", ":"
                    Res = Res & "_"
                Case "#"
                    Res = Res & "Num"
                Case "%"
                    Res = Res & "Perc"
                Case "&"
                    Res = Res & "And"
                Case Else
                    ' Characters whose Asc code is below 32 or above 127 are replaced too, which
                    ' keeps the file name to printable ASCII.
                    If strChr <> "" And (Asc(strChr) > 127 Or Asc(strChr) < 32) Then
                        Res = Res & "_"
                    Else
                        Res = Res & strChr
                    End If
            End Select
            strTemp = Mid(strTemp, 2)
        End While
        Return Res & ".RPT"
    End Function

    ''' <summary>
    ''' Fills a Query_Def template. The first |...| segment is removed. Then "%%" becomes "%", and
    ''' "%&lt;1-4&gt;&lt;type&gt;" becomes Parameters(&lt;digit&gt;) rendered by ValidValue: i/n as
    ''' numbers, d as dates, s/t as strings, with optional l-prefixed forms.
    ''' </summary>
    Public Function BuildStatement(ByVal ReportTemplate As String, ByVal Parameters As Collection) As String
        Dim Res As String
        Dim lChrPos As Long
        Dim workStr As String
        Dim sDelim As String
        Dim iStart As Integer
        Dim iEnd As Integer
        iStart = InStr(ReportTemplate, "|", vbTextCompare)
        workStr = ReportTemplate
        If iStart > 0 Then
            iEnd = InStr(iStart + 1, ReportTemplate, "|", vbTextCompare)
        End If
        If iStart > 0 And iEnd > 0 Then
            ' Removes both bars and the text between them; for example, "a|note|b" becomes "ab".
            workStr = workStr.Remove(iStart - 1, iEnd - iStart + 1)
        End If
        lChrPos = InStr(workStr, "%", vbTextCompare)
        ' Text before each "%" is copied. A "%" followed by anything unrecognised is dropped, so
        ' "50%x" becomes "50x".
        While lChrPos
            Res = Res & Mid(workStr, 1, lChrPos - 1)
            workStr = Mid(workStr, lChrPos + 1)
            sDelim = Trim(Mid(workStr, 1, 1))
            If sDelim = "%" Then
                Res = Res & "%"
                workStr = Mid(workStr, 2)
            ElseIf InStr("1234", sDelim, vbTextCompare) <> 0 And InStr("indst", Trim(Mid(workStr, 2, 1)), vbTextCompare) <> 0 Then
                Select Case Trim(Mid(workStr, 2, 1))
                    Case "i", "n"
                        ' With Parameters(1) = "North", "{Orders.Cust} = %1s" becomes
                        ' "{Orders.Cust} = 'North'".
                        Res = Res & ValidValue(Trim(Parameters(CInt(sDelim))), "Double")
                    Case "d"
                        Res = Res & ValidValue(Trim(Parameters(CInt(sDelim))), "DateTime")
                    Case "s", "t"
                        Res = Res & ValidValue(Trim(Parameters(CInt(sDelim))), "String")
                End Select
                ' Skips the digit and the one type letter, for example "1s rest" -> " rest".
                workStr = Mid(workStr, 2 + Len(Trim(Mid(workStr, 2, 1))))
            ElseIf InStr("1234", sDelim, vbTextCompare) <> 0 And InStr("lilnldlslt", Trim(Mid(workStr, 2, 2)), vbTextCompare) <> 0 Then
                Select Case Trim(Mid(workStr, 2, 2))
                    Case "i", "n", "li", "ln"
                        Res = Res & ValidValue(Trim(Parameters(CInt(sDelim))), "Double")
                    Case "d", "ld"
                        Res = Res & ValidValue(Trim(Parameters(CInt(sDelim))), "DateTime")
                    Case "s", "t", "ls", "lt"
                        Res = Res & ValidValue(Trim(Parameters(CInt(sDelim))), "String")
                End Select
                ' Skips the digit and the two-letter form, for example "1ld rest" -> " rest".
                workStr = Mid(workStr, 2 + Len(Trim(Mid(workStr, 2, 2))))
            End If
            lChrPos = InStr(workStr, "%", vbTextCompare)
        End While
        Res = Res & workStr
        Return Res
    End Function
    ''' <summary>
    ''' The DefaultMail setting chooses the route, and "MAPI" matches in any case. All failures are
    ''' shown to the user instead of propagating.
    ''' </summary>
    Private Sub mnuSendToMail_Click(sender As Object, e As EventArgs) Handles mnuSendToMail.Click
        Try
            If SettingStr("DefaultMail", "SMTP") = "MAPI" Then
                SendMailMAPI()
            Else
                SendMailSmtp()
            End If
        Catch ex As Exception
            ShowErr(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Opens a prefilled MAPI mail window with the whole report attached as a freshly exported PDF.
    ''' Recipients, subject and body come from DATA1-3 unless the EMail properties are set. DATA1 is
    ''' also the printer name used in Execute.
    ''' </summary>
    Private Sub SendMailMAPI()
        Dim strTo As String = GetStr(ItemProperties("DATA1"))
        If Not String.IsNullOrEmpty(EMailRecepients) Then
            strTo = EMailRecepients
        End If
        Dim strSubject As String = GetStr(ItemProperties("DATA2"))
        If Not String.IsNullOrEmpty(EMailSubject) Then
            strSubject = EMailSubject
        End If
        Dim strBody As String = GetStr(ItemProperties("DATA3"))
        If Not String.IsNullOrEmpty(EMailBody) Then
            strBody = EMailBody
        End If
        Dim att As String
        If Not String.IsNullOrEmpty(AttachementFileName) Then
            att = AttachementFileName
        End If
        ' Index 0 exports every page; the file goes under the application's temp folder, named as
        ' in GetAttachmentFilePath.
        Dim strAttachmentPath = GetAttachmentFilePath(att, "pdf", 0)

        Dim MAPI As New RKbaseCommon.MAPI

        If Not String.IsNullOrWhiteSpace(strAttachmentPath) Then
            MAPI.AddAttachment(strAttachmentPath)
        End If

        If Not String.IsNullOrWhiteSpace(strTo) Then
            ' Recipients are separated by semicolons; blank entries are skipped and the rest are
            ' trimmed.
            Dim arr As String() = strTo.Split(";")
            For Each s As String In arr
                If Not String.IsNullOrWhiteSpace(s) Then
                    MAPI.AddRecipientTo(s.Trim())
                End If
            Next
        End If

        MAPI.SendMailPopup(strSubject, strBody)
        RaiseEvent EmailSent(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Shows frmSendMail prefilled from DATA1-3 or the EMail properties. On OK it exports the
    ''' attachments and sends through the SMTP settings stored under the current user's preferences
    ''' registry key.
    ''' </summary>
    Private Sub SendMailSmtp()
        Dim frmSndMail As frmSendMail
        Dim sAttachments As String
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Dim mail As MailMessage = Nothing
        Dim client As SmtpClient = Nothing
        Try
            frmSndMail = New frmSendMail
            If GetStr(ItemProperties("DATA1")) <> vbNullString Then
                frmSndMail.txtTo.Text = GetStr(ItemProperties("DATA1"))
            End If
            If Not String.IsNullOrEmpty(EMailRecepients) Then
                frmSndMail.txtTo.Text = EMailRecepients
            End If
            If GetStr(ItemProperties("DATA2")) <> vbNullString Then
                frmSndMail.txtSubject.Text = GetStr(ItemProperties("DATA2"))
            End If
            If Not String.IsNullOrEmpty(EMailSubject) Then
                frmSndMail.txtSubject.Text = EMailSubject
            End If
            If GetStr(ItemProperties("DATA3")) <> vbNullString Then
                frmSndMail.rtxtBody.Text = GetStr(ItemProperties("DATA3"))
            End If
            If Not String.IsNullOrEmpty(EMailBody) Then
                frmSndMail.rtxtBody.Text = EMailBody
            End If
            ' The attachment name list takes DATA5 over DATA4, and AttachementFileName over both.
            If GetStr(ItemProperties("DATA4")) <> vbNullString Then
                sAttachments = GetStr(ItemProperties("DATA4"))
            Else
                sAttachments = String.Empty
            End If
            If GetStr(ItemProperties("DATA5")) <> vbNullString Then
                sAttachments = GetStr(ItemProperties("DATA5"))
            End If
            If Not String.IsNullOrEmpty(AttachementFileName) Then
                sAttachments = AttachementFileName
            End If
            frmSndMail.txtAttachments.Text = GetStr(ItemProperties("Attachments"))
            ' An empty list splits into one empty name, which exports the whole report under a
            ' timestamped name. "A|B" exports A with page 1 only and B with page 2 only.
            Dim arrAtt() As String = sAttachments.Split("|")
            If frmSndMail.ShowDialog = DialogResult.OK Then
                ' The key supplies the sender display name (DefaultName), SMTPServer, Port, SSL,
                ' ReqAuthentication, Account and Password.
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\LANMEVIO\DraroVo\Preferences", True)
                Dim defName As String = CStr(regKey.GetValue("DefaultName"))
                'create the mail message
                Dim toAddresses As String() 'Array that will hold the different email addresses from the To: textbox
                Dim strTo As String
                strTo = frmSndMail.txtTo.Text
                ' Semicolons and commas both separate recipients. Each one is trimmed and parsed
                ' by MailAddress, which throws on a malformed address.
                If strTo.Contains(";") Then
                    strTo = strTo.Replace(";", ",")
                End If

                If strTo.Contains(",") Then
                    mail = New MailMessage
                    mail.From = New MailAddress(frmSndMail.txtFrom.Text, defName)
                    toAddresses = strTo.Split(",") 'Splitting up the To: textbox into the different email addresses
                    Dim i As Integer
                    For i = 0 To toAddresses.Length - 1
                        mail.To.Add(New MailAddress(toAddresses(i).Trim))
                    Next
                Else
                    mail = New MailMessage
                    mail.From = New MailAddress(frmSndMail.txtFrom.Text, defName)
                    mail.To.Add(New MailAddress(strTo.Trim))
                End If
                Dim intI As Integer = 0
                For Each sAttch As String In arrAtt
                    intI = intI + 1
                    ' The format comes from the dialog's type list. The page index is used only
                    ' when several names were given, so one page goes into each file.
                    mail.Attachments.Add(GetAttachment(sAttch, CType(frmSndMail.cmbType.SelectedItem, ListItem).ItemVal, IIf((arrAtt.Length > 1), intI, 0)))
                Next
                ' Files listed in the Attachments property, separated by commas, are attached as
                ' they are without exporting.
                If GetStr(mProperties("Attachments")) <> vbNullString Then
                    arrAtt = GetStr(mProperties("Attachments")).Split(",")
                    For iPos As Integer = 0 To arrAtt.Length - 1
                        If arrAtt(iPos) <> vbNullString Then
                            mail.Attachments.Add(New Attachment(arrAtt(iPos)))
                        End If
                    Next

                End If
                mail.Body = frmSndMail.rtxtBody.Text
                mail.Subject = frmSndMail.txtSubject.Text
                ' Port must convert to Integer. SSL and ReqAuthentication switch on TLS and
                ' explicit credentials only when their stored values equal True.
                client = New SmtpClient(regKey.GetValue("SMTPServer"), CInt(regKey.GetValue("Port")))
                If regKey.GetValue("SSL") = True Then
                    client.EnableSsl = True
                End If
                If regKey.GetValue("ReqAuthentication") = True Then
                    client.UseDefaultCredentials = False
                    client.Credentials = New Net.NetworkCredential(GetStr(regKey.GetValue("Account")), GetStr(regKey.GetValue("Password")))
                End If
                client.Send(mail)
                RaiseEvent EmailSent(Me, EventArgs.Empty)
                ' Only the first recipient is written to the mail log.
                AddMailToLog(mail.From.Address, mail.To(0).Address, mail.Subject)
            End If
        Catch ex As Exception
            ShowErr(ex, "")
        Finally
            ' Disposing the message releases the exported files that it attaches.
            If mail IsNot Nothing Then
                mail.Dispose()
            End If
            If client IsNot Nothing Then
                client.Dispose()
            End If
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Exports the current Report to StartupPath\temp in the given format and wraps the file in a
    ''' mail Attachment. The Attachment keeps the file open until the message is disposed.
    ''' </summary>
    Private Function GetAttachment(ByVal strExpName As String, type As String, index As Integer) As Attachment
        Dim sFilePlusPath As String
        Dim strDate As String
        strDate = DateTime.Now().ToString("yyyyMMddHHmmss") & "_"

        Dim diskOpts As CrystalDecisions.Shared.DiskFileDestinationOptions = New CrystalDecisions.Shared.DiskFileDestinationOptions()
        Dim exportFormatOptions As CrystalDecisions.Shared.PdfRtfWordFormatOptions = New CrystalDecisions.Shared.PdfRtfWordFormatOptions
        ' Without a name, the file becomes "<yyyyMMddHHmmss>_<NAME>.RPT.<type>"; the type "rpt"
        ' keeps "<NAME>.RPT". A given name only gains "." & type.
        If String.IsNullOrEmpty(strExpName) Then
            If type <> "rpt" Then
                strExpName = InvalidateReportName(Trim(mProperties("Name"))) & "." & type
            Else
                strExpName = InvalidateReportName(Trim(mProperties("Name")))
            End If
            strExpName = strDate & strExpName
        Else
            strExpName = strExpName & "." & type
        End If
        sFilePlusPath = Application.StartupPath & "\temp\" & strExpName
        Me.Cursor = Cursors.WaitCursor

        ' An older file with the same name is removed first, so each export starts from a fresh
        ' file.
        If File.Exists(sFilePlusPath) = True Then
            File.Delete(sFilePlusPath)
        End If
        ' A positive index limits the export to that single page; 0 exports every page.
        If index > 0 Then
            exportFormatOptions.FirstPageNumber = index
            exportFormatOptions.LastPageNumber = index
            exportFormatOptions.UsePageRange = True
        End If
        diskOpts.DiskFileName = sFilePlusPath
        With Report.ExportOptions
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            Select Case type
                Case "pdf"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                Case "rpt"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CrystalReport
                Case "rtf"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.RichText
                Case "doc"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.WordForWindows
                Case "xls"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Excel
                Case "htm"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML40
                ' Any type not listed is exported as PDF, although the file name still carries the
                ' requested extension.
                Case Else
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
            End Select
            .DestinationOptions = diskOpts
            .FormatOptions = exportFormatOptions
        End With
        Report.Export()
        Return New System.Net.Mail.Attachment(sFilePlusPath)
    End Function
    ''' <summary>
    ''' Same naming, page range and format rules as GetAttachment, but it returns the exported
    ''' file's path for the MAPI route instead of an Attachment.
    ''' </summary>
    Private Function GetAttachmentFilePath(fileName As String, type As String, index As Integer) As String
        Dim sFilePlusPath As String
        Dim strDate As String
        strDate = DateTime.Now().ToString("yyyyMMddHHmmss") & "_"

        Dim diskOpts As CrystalDecisions.Shared.DiskFileDestinationOptions = New CrystalDecisions.Shared.DiskFileDestinationOptions()
        Dim exportFormatOptions As CrystalDecisions.Shared.PdfRtfWordFormatOptions = New CrystalDecisions.Shared.PdfRtfWordFormatOptions
        If String.IsNullOrEmpty(fileName) Then
            If type <> "rpt" Then
                fileName = InvalidateReportName(Trim(mProperties("Name"))) & "." & type
            Else
                fileName = InvalidateReportName(Trim(mProperties("Name")))
            End If
            fileName = strDate & fileName
        Else
            fileName = fileName & "." & type
        End If
        sFilePlusPath = Application.StartupPath & "\temp\" & fileName
        Me.Cursor = Cursors.WaitCursor

        If File.Exists(sFilePlusPath) = True Then
            File.Delete(sFilePlusPath)
        End If
        If index > 0 Then
            exportFormatOptions.FirstPageNumber = index
            exportFormatOptions.LastPageNumber = index
            exportFormatOptions.UsePageRange = True
        End If
        diskOpts.DiskFileName = sFilePlusPath
        With Report.ExportOptions
            .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
            Select Case type
                Case "pdf"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                Case "rpt"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CrystalReport
                Case "rtf"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.RichText
                Case "doc"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.WordForWindows
                Case "xls"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.Excel
                Case "htm"
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML40
                Case Else
                    .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
            End Select
            .DestinationOptions = diskOpts
            .FormatOptions = exportFormatOptions
        End With
        Report.Export()
        Return sFilePlusPath
    End Function

    Private Sub frmRep_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Hides the group tree panel; any failure here is ignored so the form still loads.
            CrystalReportViewer1.DisplayGroupTree = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Exports the whole current report to a PDF chosen in a save dialog, which is prefilled with
    ''' the window title.
    ''' </summary>
    Private Sub mnuExportPdf_Click(sender As Object, e As EventArgs) Handles mnuExportPdf.Click
        Try
            Dim dialog As New SaveFileDialog()
            dialog.Filter = "PDF|*.pdf"
            dialog.FileName = SafeFileName(Me.Text)
            If dialog.ShowDialog() = DialogResult.OK Then
                Report.ExportToDisk(ExportFormatType.PortableDocFormat, dialog.FileName)
            End If
        Catch ex As Exception
            ShowErr(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Replaces each character the file system forbids in names with "-"; for example, "Sales:
    ''' Q1/Q2" becomes "Sales- Q1-Q2".
    ''' </summary>
    Private Function SafeFileName(ByVal fileName As String) As String
        For Each c As Char In IO.Path.GetInvalidFileNameChars
            fileName = fileName.Replace(c, "-")
        Next
        Return fileName
    End Function
End Class
