Imports RKbaseCommon.CommonRes
Imports ReportViewer

''' <summary>The rules that the report window rests on: the selection, the report's path, formulas, copies, tokens and messages.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Builds a form from the given items, runs Execute and returns only the report's
    ''' RecordSelectionFormula, so each test compares selection text alone. The Using block disposes
    ''' the form after the formula is read.
    ''' </summary>
    Private Shared Function Selection(ParamArray items() As Object) As String
        Using form As frmRepView = NewForm(items)
            form.Execute()
            Return form.Report.RecordSelectionFormula
        End Using
    End Function

    ''' <summary>
    ''' Each row covers one condition. Quotes in a string are doubled, a date becomes date(y,m,d), a
    ''' list becomes an in [...] set and a two-value Range becomes in (x to y). A one-value Range,
    ''' an empty type or an unknown condition such as Between gives an empty selection.
    ''' </summary>
    <Theory>
    <InlineData("=", "String", "O'Hara", "({Orders.Region} = 'O''Hara')")>
    <InlineData(">=", "Double", "10", "({Orders.Region} >= 10)")>
    <InlineData("<=", "DateTime", "2026-03-01", "({Orders.Region} <= date(2026,03,01))")>
    <InlineData("<", "Double", "10", "({Orders.Region} < 10)")>
    <InlineData(" list ", "String", "a|b", "({Orders.Region} in ['a', 'b'])")>
    <InlineData("Range", "Int32", "10|20", "({Orders.Region} in (10 to 20))")>
    <InlineData("Range", "Int32", "10", "")>
    <InlineData("=", "", "10", "")>
    <InlineData("Between", "Int32", "10|20", "")>
    Public Sub EachConditionBuildsItsClause(ByVal condition As String, ByVal type As String, ByVal values As String, ByVal expected As String)
        ' The values arrive as one string and are split on the pipe character.
        Assert.Equal(expected, Selection("Name=Sales", Filter(condition, "Orders.Region", type, values.Split("|"c))))
    End Sub

    <Fact>
    Public Sub ClausesAreJoinedAndDBNullLoad1AndQueryDefAreHandled()
        ' A Query_Def filter carries its own clause with a %1n token in FieldName. The text after
        ' the first pipe does not appear in the expected result.
        Dim queryDef As New DFQFilter With {.Condition = "Query_Def", .FieldName = "{Orders.Qty} > %1n|note|", .FieldType = ""}
        ' The padded value is keyed to %1n, and the expected clause below shows it trimmed to 5.
        queryDef.FieldValues.Add(" 5 ", "%1n")
        ' DBNull on a String "=" filter becomes IsNull, and clauses are joined with AND in the
        ' order given.
        Assert.Equal("(IsNull({Orders.Region})) AND ({Orders.Qty} > 5)", Selection("Name=Sales", Filter("=", "Orders.Region", "String", DBNull.Value), queryDef))
        ' DBNull on a Double ">=" filter empties the whole selection, even though the other filter
        ' has a value.
        Assert.Equal("", Selection("Name=Sales", Filter("=", "Orders.Region", "String", "North"), Filter(">=", "Orders.Amount", "Double", DBNull.Value)))
        ' With LOAD1 set, both clauses use {Archive.Zone} in place of each filter's own field.
        Assert.Equal("({Archive.Zone} = 'North') AND ({Archive.Zone} in ['a'])", Selection("Name=Sales", "LOAD1=Archive.Zone", Filter("=", "Orders.Region", "String", "North"), Filter("List", "Orders.Zone", "String", "a")))
    End Sub

    <Fact>
    Public Sub TheReportsOwnSelectionIsKeptAndAnded()
        ' The Own report already has a selection. The filter clause is wrapped in parentheses
        ' again and appended with a lowercase "and".
        Assert.Equal("({Orders.Year} = 2026) and (({Orders.Id} = 1))", Selection("Name=Own", Filter("=", "Orders.Id", "Int32", "1")))
        ' With no filters, the report's own selection comes back unchanged.
        Assert.Equal("{Orders.Year} = 2026", Selection("Name=Own"))
    End Sub

    <Fact>
    Public Sub ASemicolonListOfFoldersIsSearchedInOrder()
        Using form As frmRepView = NewForm("Name=Sales")
            ' The first folder does not exist, so the report can only be found through the second
            ' entry.
            form.ReportsPath = "/nowhere;" & Reports
            form.Execute()
            Assert.True(form.Visible)
            Assert.Contains("Report: " & Reports, form.CrystalReportViewer1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingReportFileIsToldAndNothingOpens()
        Dim said As New List(Of String)
        ' Messages raised while the form runs are gathered in said.
        Answer(Reply(said))
        Using form As frmRepView = NewForm("Name=Missing")
            form.Execute()
            Assert.False(form.Visible)
        End Using
        ' Exactly one message is shown, and it names the reports folder.
        Assert.Contains("Report file: " & Reports, Assert.Single(said))
    End Sub

    <Fact>
    Public Sub FormulaLabelsAreStrippedOnlyForText1To4()
        Using form As frmRepView = NewForm("Name=Sales", "Formula1=TEXT2 = 'Total'", "Formula2=TEXT5='x'")
            form.Execute()
            ' Formula1 fills TEXT1, with the "TEXT2 =" label removed but the space after it kept.
            ' TEXT5 lies outside 1 to 4, so Formula2 stays intact in TEXT2.
            Assert.Equal(" 'Total'", form.Report.DataDefinition.FormulaFields("TEXT1").Text)
            Assert.Equal("TEXT5='x'", form.Report.DataDefinition.FormulaFields("TEXT2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub MissingOrNonNumericCopiesPrintOne()
        ' A copies value that is not a number gives one copy in the captured print output.
        Assert.Contains("copies 1,", Printed(Sub() NewForm("Name=Sales", "Destination=1", "Copies=many").Execute()))
    End Sub

    <Fact>
    Public Sub AfterReportTokensTakeFilterAndParameterValues()
        Dim queryDef As New DFQFilter With {.Condition = "Query_Def", .FieldName = "{Orders.Qty} > %1n"}
        queryDef.FieldValues.Add("5", "%1n")
        Using form As frmRepView = NewForm("Parameter1=7", Filter("=", "Orders.Id", "Int32", "42"), queryDef)
            ' GetParamValue is private, so it is reached through reflection.
            Dim getParamValue As Reflection.MethodInfo = GetType(frmRepView).GetMethod("GetParamValue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' %[field] gives that filter's value, %[1p] the first parameter and %[1n] the
            ' Query_Def value. A field without a filter gives Nothing.
            Assert.Equal("42", getParamValue.Invoke(form, {"%[Orders.Id]"}))
            Assert.Equal("7", getParamValue.Invoke(form, {"%[1p]"}))
            Assert.Equal("5", getParamValue.Invoke(form, {"%[1n]"}))
            Assert.Null(getParamValue.Invoke(form, {"%[Orders.Other]"}))
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyRecipientIsToldAndNothingIsSent()
        SetPreference("DefaultMail", "SMTP")
        Dim said As New List(Of String)
        Dim sent As Boolean
        Using form As frmRepView = NewForm("Name=Sales", "DATA2=Invoice 7")
            form.Execute()
            ' The handler is attached after Execute, so only the menu click below could set sent.
            AddHandler form.EmailSent, Sub() sent = True
            ' The dialog fills the sender alone and accepts, so the recipient stays empty.
            Answer(Sub(dialog)
                       dialog.Controls("txtFrom").Text = "desk@example.com"
                       dialog.AcceptButton.PerformClick()
                   End Sub, Reply(said))
            form.mnuSendToMail.PerformClick()
        End Using
        ' No EmailSent event fired, and exactly one message was shown.
        Assert.False(sent)
        Assert.Single(said)
    End Sub
End Class
