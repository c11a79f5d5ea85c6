' Plain stand-in for the Crystal Reports engine, a renderer that is not rebuilt: a report file is
' plain text holding its own record selection formula, and what the report shows is the plain text
' that ToString makes of its file, selection, formulas, parameters, connection, data and layout.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalReports.Engine
    Public Class LoadSaveReportException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A name-keyed list whose entries are made on first use.</summary>
    Public Class NamedItems(Of T As New)
        Friend ReadOnly Items As New SortedDictionary(Of String, T)

        Default Public ReadOnly Property Item(ByVal name As String) As T
            Get
                ' A name that is not there gets a new default entry in this stub, unlike Crystal
                ' Reports, where these collections hold only what the report defines and an
                ' unknown name throws.
                If Not Items.ContainsKey(name) Then Items(name) = New T
                Return Items(name)
            End Get
        End Property
    End Class

    Public Class FormulaFieldDefinition
        Public Property Text As String
    End Class

    Public Class DataDefinition
        Public ReadOnly Property FormulaFields As New NamedItems(Of FormulaFieldDefinition)
    End Class

    Public Class ObjectFormat
        Public Property HorizontalAlignment As Alignment
        Public Property EnableCanGrow As Boolean
    End Class

    Public Class FieldObject
        Public Property Left As Integer
        Public Property Width As Integer
        Public ReadOnly Property ObjectFormat As New ObjectFormat
        Public ReadOnly Property Font As Font = New Font(FontFamily.GenericSansSerif, 10)

        Public Sub ApplyFont(ByVal newFont As Font)
            _Font = newFont
        End Sub
    End Class

    Public Class ReportObjects
        Inherits NamedItems(Of FieldObject)
    End Class

    Public Class SectionFormat
        Public Property EnableSuppress As Boolean
    End Class

    Public Class Section
        Public ReadOnly Property SectionFormat As New SectionFormat
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property ReportObjects As New ReportObjects
        Public ReadOnly Property Sections As New NamedItems(Of Section)
    End Class

    Public Class PrintOptions
        Public Property PaperOrientation As PaperOrientation
        Public Property DissociatePageSizeAndPrinterPaperSize As Boolean
    End Class

    Public Class ConnectionInfo
        Friend Server, Database, User As String

        ''' <summary>
        ''' The password is ignored in this stub, unlike Crystal Reports, which uses it to log on to
        ''' the data source.
        ''' </summary>
        Public Sub SetConnection(ByVal server As String, ByVal database As String, ByVal user As String, ByVal password As String)
            Me.Server = server
            Me.Database = database
            Me.User = user
        End Sub
    End Class

    Public Class DataSourceConnections
        Friend ReadOnly First As New ConnectionInfo

        Default Public ReadOnly Property Item(ByVal index As Integer) As ConnectionInfo
            Get
                ' Every index gives the same single ConnectionInfo in this stub, unlike Crystal
                ' Reports, where each connection has its own entry.
                Return First
            End Get
        End Property
    End Class

    Public Class ReportDocument
        Implements IDisposable

        Private mFileName As String
        Private mData As Object
        Private ReadOnly mParameters As New SortedDictionary(Of Integer, Object)

        Public Property RecordSelectionFormula As String = ""
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ExportOptions As New ExportOptions
        Public ReadOnly Property DataSourceConnections As New DataSourceConnections
        Public ReadOnly Property ReportClientDocument As ReportAppServer.Controllers.ReportClientDocument
        Public ReadOnly Property IsDisposed As Boolean

        Public Sub New()
            ReportClientDocument = New ReportAppServer.Controllers.ReportClientDocument(Me)
        End Sub

        Public Sub Load(ByVal fileName As String)
            ' Unlike Crystal Reports, which reads a binary report layout, this stub takes the
            ' file's whole trimmed text as the record selection formula.
            If Not File.Exists(fileName) Then Throw New LoadSaveReportException("Load report failed.")
            mFileName = fileName
            RecordSelectionFormula = File.ReadAllText(fileName).Trim()
        End Sub

        Public Sub SetParameterValue(ByVal index As Integer, ByVal value As Object)
            mParameters(index) = value
        End Sub

        Public Sub SetDataSource(ByVal data As Object)
            mData = data
        End Sub

        Public Sub Export()
            Dim text As String = "Format: " & ExportOptions.ExportFormatType.ToString() & vbLf
            Dim range As PdfRtfWordFormatOptions = TryCast(ExportOptions.FormatOptions, PdfRtfWordFormatOptions)
            If range IsNot Nothing AndAlso range.UsePageRange Then
                text &= "Pages: " & range.FirstPageNumber & "-" & range.LastPageNumber & vbLf
            End If
            File.WriteAllText(DirectCast(ExportOptions.DestinationOptions, DiskFileDestinationOptions).DiskFileName, text & ToString())
        End Sub

        Public Sub ExportToDisk(ByVal formatType As ExportFormatType, ByVal fileName As String)
            File.WriteAllText(fileName, "Format: " & formatType.ToString() & vbLf & ToString())
        End Sub

        ''' <summary>
        ''' This stub ignores collated and writes to standard output instead of sending the report
        ''' to a printer as Crystal Reports does.
        ''' </summary>
        Public Sub PrintToPrinter(ByVal copies As Integer, ByVal collated As Boolean, ByVal startPage As Integer, ByVal endPage As Integer)
            Console.WriteLine("Printer: default, copies " & copies & ", pages " & startPage & "-" & endPage)
            Console.WriteLine(ToString())
        End Sub

        Public Sub Close()
            mFileName = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub

        Public Overrides Function ToString() As String
            Dim text As New StringBuilder
            text.AppendLine("Report: " & mFileName)
            text.AppendLine("Selection: " & RecordSelectionFormula)
            For Each formula In DataDefinition.FormulaFields.Items
                text.AppendLine("Formula " & formula.Key & ": " & formula.Value.Text)
            Next
            For Each parameter In mParameters
                text.AppendLine("Parameter " & parameter.Key & ": " & Convert.ToString(parameter.Value))
            Next
            With DataSourceConnections.First
                If .Server IsNot Nothing Then text.AppendLine("Connection: " & .Server & ", " & .Database & ", " & .User)
            End With
            text.AppendLine("Orientation: " & PrintOptions.PaperOrientation.ToString())
            For Each field In ReportDefinition.ReportObjects.Items
                With field.Value
                    text.AppendLine("Object " & field.Key & ": left " & .Left & ", width " & .Width & ", " & .ObjectFormat.HorizontalAlignment.ToString() &
                                    If(.ObjectFormat.EnableCanGrow, ", can grow", "") & ", " & .Font.Style.ToString())
                End With
            Next
            For Each section In ReportDefinition.Sections.Items
                text.AppendLine("Section " & section.Key & If(section.Value.SectionFormat.EnableSuppress, ": suppressed", ": shown"))
            Next
            Dim tables As New List(Of DataTable)
            If TypeOf mData Is DataSet Then
                tables.AddRange(DirectCast(mData, DataSet).Tables.Cast(Of DataTable))
            ElseIf TypeOf mData Is DataTable Then
                tables.Add(DirectCast(mData, DataTable))
            End If
            For Each table As DataTable In tables
                For Each row As DataRow In table.Rows
                    text.AppendLine("Row: " & String.Join(", ", row.ItemArray.Select(Function(value) Convert.ToString(value))))
                Next
            Next
            Return text.ToString()
        End Function
    End Class
End Namespace
