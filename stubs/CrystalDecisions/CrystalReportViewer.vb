' Plain stand-in for the Crystal Reports viewer control: it shows the report's plain text.
Imports System.Drawing

Namespace Windows.Forms
    Public Class CrystalReportViewer
        Inherits System.Windows.Forms.TextBox

        Public Property ActiveViewIndex As Integer
        Public Property EnableDrillDown As Boolean
        Public Property ShowCloseButton As Boolean
        Public Property DisplayGroupTree As Boolean
        Public Property ReportSource As Object

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            ScrollBars = System.Windows.Forms.ScrollBars.Both
        End Sub

        Public Sub Zoom(ByVal percent As Integer)
            Font = New Font(Font.FontFamily, 8.25F * percent / 100)
        End Sub

        ' The report is drawn when the viewer is shown, after the BeforeShow handlers' changes.
        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            If ReportSource IsNot Nothing Then Text = ReportSource.ToString().Replace(vbLf, vbCrLf)
            MyBase.OnVisibleChanged(e)
        End Sub
    End Class
End Namespace
