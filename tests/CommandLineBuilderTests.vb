Imports System.Windows.Forms
Imports CommandLineBuilder

Public Class CommandLineBuilderTests

  ' The builder tests show the dialog: they need a display (run under xvfb-run -a) and are skipped without one.
  Public Class DisplayFactAttribute
    Inherits FactAttribute
    ''' <summary>
    ''' Sets Skip when DISPLAY is unset or empty, so xUnit reports each DisplayFact test as skipped
    ''' rather than failing when no window can open.
    ''' </summary>
    Public Sub New()
      If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Skip = "needs a display: run under xvfb-run -a"
    End Sub
  End Class

  ''' <summary>
  ''' Every parameter in M2MReqParams with a value, dstCreds quoted because its value holds a space.
  ''' Tests add to it or swap parts of it to build each case.
  ''' </summary>
  Private Const AllRequired = "-srcMailbox a@x -dstMailbox b@y -srcCreds u:p -dstCreds ""v:q w"" -srcServer s1 -dstServer s2"

  <Fact>
  Public Sub ParserReadsRequiredAndOptionalNamesFromTheEnums()
    Dim p As New CmdLineParser(Of M2MReqParams, M2MOptParams)
    ' The quoted "/tmp/a b" must come back as one value without its quotes. -overwriteLog has no
    ' value and reads back as the string "True".
    p.Parse(AllRequired & " -logPath ""/tmp/a b"" -overwriteLog")
    Assert.Equal("a@x", p(M2MReqParams.srcMailbox))
    Assert.Equal("v:q w", p(M2MReqParams.dstCreds))
    Assert.Equal("/tmp/a b", p(M2MOptParams.logPath))
    Assert.Equal("True", p(M2MOptParams.overwriteLog))
    Assert.True(p.ContainsParameter(M2MReqParams.dstServer))
    Assert.False(p.ContainsParameter(M2MOptParams.srcFolderDeletes))
    ' A parameter that is allowed but absent reads as Nothing rather than an empty string.
    Assert.Null(p(M2MOptParams.srcFolderDeletes))
    ' A name in neither enum is refused even though every required parameter is present.
    Assert.Throws(Of ArgumentException)(Sub() p.Parse(AllRequired & " -unknown 1"))
  End Sub

  <Fact>
  Public Sub ParserRefusesAMissingRequiredParameter()
    Dim p As New CmdLineParser(Of M2MReqParams, M2MOptParams)
    ' Swapping -srcServer s1 for -logPath x keeps the line well formed but drops one required
    ' name, which the message must name.
    Dim ex = Assert.Throws(Of ArgumentException)(Sub() p.Parse(AllRequired.Replace("-srcServer s1", "-logPath x")))
    Assert.Contains("-srcServer", ex.Message)
  End Sub

  <Fact>
  Public Sub ParserChecksCredentialParameters()
    ' Only the required enum is given here, so no optional parameter is accepted.
    Dim p As New CmdLineParser(Of M2MReqParams)
    ' Before SetCredentialParameters, "nocolon" passes as an ordinary value. The same line is
    ' refused afterwards.
    p.Parse(AllRequired.Replace("u:p", "nocolon"))
    p.SetCredentialParameters(M2MReqParams.srcCreds, M2MReqParams.dstCreds)
    Assert.Equal({"srcCreds", "dstCreds"}, p.CredentialParameters)
    Dim ex = Assert.Throws(Of ArgumentException)(Sub() p.Parse(AllRequired.Replace("u:p", "nocolon")))
    Assert.Contains("-srcCreds", ex.Message)
    ' "Cached:name" contains a colon, so it passes the credential check.
    p.Parse(AllRequired.Replace("u:p", "Cached:name"))
    Assert.Equal("Cached:name", p(M2MReqParams.srcCreds))
  End Sub

  ' Built as the worker builds it (008 modMain.vb:99-112).
  Private Function NewBuilder() As frmBuilder
    Dim b As New frmBuilder
    ' The category parameter builds a combo box from the Modes values. Each later parameter lists
    ' the modes it belongs to.
    b.AddCategoryParameter(Of Modes)("mode")
    b.AddRequiredParameter(Of String)("srcMailbox", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync)
    b.AddRequiredParameter(Of String)("dstMailbox", Modes.MailboxToMailboxSync)
    b.AddRequiredParameter(Of String)("srcServer", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync)
    b.AddRequiredParameter(Of String)("dstServer", Modes.MailboxToMailboxSync)
    b.AddRequiredParameter(Of String)("srcCreds", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync)
    b.AddRequiredParameter(Of String)("dstCreds", Modes.MailboxToMailboxSync)
    b.AddRequiredParameter(Of String)("dstPST", Modes.MailboxToPstSync)
    b.AddOptionalParameter(Of String)("logPath", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync, Modes.PublicFolderToMailboxSync)
    b.AddOptionalParameter(Of Boolean)("overwriteLog", Modes.MailboxToMailboxSync, Modes.MailboxToPstSync, Modes.PublicFolderToMailboxSync)
    Return b
  End Function

  ''' <summary>
  ''' Searches child controls at any depth. Single throws if no control, or more than one control,
  ''' has that name.
  ''' </summary>
  Private Shared Function Field(Of T As Control)(b As Form, name As String) As T
    Return CType(b.Controls.Find(name, True).Single(), T)
  End Function

  <DisplayFact>
  Public Sub BuilderGivesTheCommandLineOfTheValuesEnteredForACategory()
    Using b = NewBuilder()
      Dim okWhileIncomplete As Boolean = True, items As Modes() = Nothing, failure As Exception = Nothing
      ' Shown fires once the modal dialog is up, so this handler fills the fields as a user would
      ' and then clicks OK.
      AddHandler b.Shown,
        Sub()
         Try
          Dim mode = Field(Of ComboBox)(b, "mode")
          items = mode.Items.Cast(Of Modes)().ToArray()
          mode.SelectedItem = Modes.MailboxToPstSync
          Field(Of TextBox)(b, "srcMailbox").Text = "a@x"
          Field(Of TextBox)(b, "srcServer").Text = "server one"
          Field(Of TextBox)(b, "srcCreds").Text = "u:p"
          ' dstMailbox belongs only to MailboxToMailboxSync. Text typed into it must not reach the
          ' command line of the MailboxToPstSync category.
          Field(Of TextBox)(b, "dstMailbox").Text = "not in this mode"
          Field(Of CheckBox)(b, "overwriteLog").Checked = True
          ' Read while dstPST, required for this mode, is still empty. The accept button must be
          ' disabled at this point.
          okWhileIncomplete = b.AcceptButton IsNot Nothing AndAlso CType(b.AcceptButton, Button).Enabled
          Field(Of TextBox)(b, "dstPST").Text = "/tmp/out.pst"
          b.AcceptButton.PerformClick()
         Catch ex As Exception
          failure = ex
          b.Close()
         End Try
        End Sub
      Dim cmdLine As String = ""
      Dim result = b.ShowDialog(cmdLine, Nothing)
      If failure IsNot Nothing Then Throw failure
      Assert.Equal(DialogResult.OK, result)
      ' The combo box lists the Modes values in declaration order.
      Assert.Equal({Modes.MailboxToMailboxSync, Modes.MailboxToPstSync, Modes.PublicFolderToMailboxSync}, items)
      Assert.False(okWhileIncomplete)
      ' Only the chosen mode's parameters appear, in the order they were added. Values are quoted,
      ' and the true Boolean appears as a bare flag.
      Assert.Equal("-mode MailboxToPstSync -srcMailbox ""a@x"" -srcServer ""server one"" -srcCreds ""u:p"" -dstPST ""/tmp/out.pst"" -overwriteLog", cmdLine)
    End Using
  End Sub

  <DisplayFact>
  Public Sub BuilderCancelLeavesTheCommandLine()
    Using b = NewBuilder()
      ' Clicking Cancel must close the dialog without writing to cmdLine.
      AddHandler b.Shown, Sub() b.CancelButton.PerformClick()
      Dim cmdLine As String = ""
      Assert.Equal(DialogResult.Cancel, b.ShowDialog(cmdLine, Nothing))
      Assert.Equal("", cmdLine)
    End Using
  End Sub

End Class
