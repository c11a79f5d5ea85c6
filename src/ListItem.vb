''' <summary>
''' An entry for a list: the text it shows and its value, ItemVal.
''' </summary>
Public Class ListItem
    Public Property Text As String
    Public Property ItemVal As String

    Public Sub New(ByVal text As String, ByVal itemVal As String)
        Me.Text = text
        Me.ItemVal = itemVal
    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
