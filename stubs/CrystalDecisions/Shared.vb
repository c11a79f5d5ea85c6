' Plain stand-in for the Crystal Reports runtime: the shared types that the report window names.
Namespace [Shared]
    Public Enum Alignment
        DefaultAlign
        LeftAlign
        HorizontalCenterAlign
        RightAlign
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat
        CrystalReport
        RichText
        WordForWindows
        Excel
        HTML40
    End Enum

    Public Enum ExportDestinationType
        NoDestination
        DiskFile
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class PdfRtfWordFormatOptions
        Public Property FirstPageNumber As Integer
        Public Property LastPageNumber As Integer
        Public Property UsePageRange As Boolean
    End Class

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property DestinationOptions As Object
        Public Property FormatOptions As Object
    End Class
End Namespace

Namespace ReportAppServer.ReportDefModel
    Public Enum CrPaperOrientationEnum
        crPaperOrientationDefault
        crPaperOrientationPortrait
        crPaperOrientationLandscape
    End Enum

    Public Class PrintOptions
        Public Property PrinterName As String
        Public Property DissociatePageSizeAndPrinterPaperSize As Boolean
        Public Property PaperOrientation As CrPaperOrientationEnum
    End Class
End Namespace

Namespace ReportAppServer.Controllers
    Public Class PrintReportOptions
        Public Property PrinterName As String
        Public Property NumberOfCopies As Integer
    End Class

    ''' <summary>Prints to standard output: the named printer, orientation and copies, then the report's text.</summary>
    Public Class PrintOutputController
        Private ReadOnly mReport As CrystalReports.Engine.ReportDocument
        Private mOptions As New ReportDefModel.PrintOptions

        Friend Sub New(ByVal report As CrystalReports.Engine.ReportDocument)
            mReport = report
        End Sub

        Public Sub ModifyPrintOptions(ByVal options As ReportDefModel.PrintOptions)
            mOptions = options
        End Sub

        ''' <summary>
        ''' This stub writes the printer name, orientation, copies and report text to standard
        ''' output, unlike Crystal Reports, which sends the report to the printer.
        ''' </summary>
        Public Sub PrintReport(ByVal options As PrintReportOptions)
            Console.WriteLine("Printer: " & options.PrinterName & ", " & mOptions.PaperOrientation.ToString() & ", copies " & options.NumberOfCopies)
            Console.WriteLine(mReport.ToString())
        End Sub
    End Class

    Public Class ReportClientDocument
        Public ReadOnly Property PrintOutputController As PrintOutputController

        Friend Sub New(ByVal report As CrystalReports.Engine.ReportDocument)
            PrintOutputController = New PrintOutputController(report)
        End Sub
    End Class
End Namespace
