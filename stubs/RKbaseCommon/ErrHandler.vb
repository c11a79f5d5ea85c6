' Small working replacement of the maker's common library (RKbaseCommon.ErrHandler).
Public Module ErrHandler
    Public Sub ShowErr(ByVal ex As Exception, ByVal title As String)
        MsgBox(ex.Message, MsgBoxStyle.Critical, title)
    End Sub
End Module
