Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports MapiSyncEngine
Imports MapiSyncTask
''' <summary>
''' Implementing IDynamicParameters lets the parameter set depend on the two store types: PowerShell
''' binds SourceType and TargetType first and then asks GetDynamicParameters for the rest.
''' </summary>
<Cmdlet(VerbsCommon.[New], "ConnectionInfo")>
Public Class [NewConnectionInfo]
    Inherits BaseCmdlet
    Implements IDynamicParameters

    ''' <summary>
    ''' DeclaredOnly leaves out BaseCmdlet's properties, so this holds only SourceType and
    ''' TargetType. Its count, 2, is the first free position for dynamic parameters, placing them
    ''' after positions 0 and 1.
    ''' </summary>
    Private Shared ReadOnly _thisProps As PropertyInfo() = GetType([NewConnectionInfo]).GetProperties(BindingFlags.Instance Or
                                                                                                      BindingFlags.Public Or
                                                                                                      BindingFlags.DeclaredOnly)
    ''' <summary>
    ''' Set in BeginProcessing when the user declines the warning; ProcessRecord then writes nothing
    ''' for any record.
    ''' </summary>
    Private _cancelProcessing As Boolean
    ''' <summary>
    ''' Passed by reference to ShouldContinue as its yesToAll flag. It becomes True when the user
    ''' picks Yes to All.
    ''' </summary>
    Private yta As Boolean
    ''' <summary>
    ''' Passed by reference to ShouldContinue as its noToAll flag; once set, ShouldContinue returns
    ''' False without asking again.
    ''' </summary>
    Private nta As Boolean

    ''' <summary>
    ''' Runs once before any record, so the warning is asked at most once per invocation, not once
    ''' per piped object.
    ''' </summary>
    Protected Overrides Sub BeginProcessing()
        MyBase.BeginProcessing
        If Me.settings.ShowNewConnectionTestWarning Then
            Me.ForceVerbose = True
            Dim warningMessage As String = $"Note that this cmdlet does not test the connection information you provide. {vbCrLf}" &
            $"If you provide an incorrect password, mailbox ID, or servername, failure information would be found in the log files. {vbCrLf}" &
            $"Log files for the sync service, and for sync tasks are located in:  {Me.settings.SyncLoggingPath} {vbCrLf}" &
            $"Use Test-MapiConnection validate your connection values before first use.{vbCrLf}{vbCrLf}" &
            $"Choose YesToAll to suppress this question on future uses of New-ConnectionInfo.{vbCrLf}{vbCrLf}" &
            $"Continue to build the connection object?"

            ' ShouldContinue returns False for No or No to All. The caption is empty, so only the
            ' message is shown.
            If Not Me.ShouldContinue(
                warningMessage, "",
                Me.yta, Me.nta) Then
                Me._cancelProcessing = True
                Return
            Else
                ' A plain Yes continues this run only; Yes to All also clears the setting, so the
                ' next read of the setting skips the prompt.
                If Me.yta Then Me.settings.ShowNewConnectionTestWarning = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs once per pipeline record. Dynamic parameters bound by property name can differ between
    ''' records, so all values are read here from BoundParameters rather than from fields.
    ''' </summary>
    Protected Overrides Sub ProcessRecord()
        'Create the output object.
        If Not Me._cancelProcessing Then
            ' Checked before any prompt or file probe, so a PST-to-PST request fails without side
            ' effects.
            If Me.SourceType = SyncTask.StoreTypes.PST AndAlso
            Me.TargetType = SyncTask.StoreTypes.PST Then
                Throw New NotSupportedException("PST to PST sync Is Not supported.")
            End If
            Dim ExportObject As New PSObject
            ExportObject.Properties.Add(New PSNoteProperty("SourceType", SourceType))
            ExportObject.Properties.Add(New PSNoteProperty("TargetType", TargetType))
            Dim src As StoreDescriptor = Nothing
            Dim tgt As StoreDescriptor = Nothing

            ' AndAlso binds tighter than OrElse, so this is (source check) OrElse (target check).
            ' "^Cache*" matches any text that starts with "Cach" followed by zero or more "e", so
            ' both "Cached:..." and "Cache:..." trigger the note.
            If Me.MyInvocation.BoundParameters.ContainsKey("SourceCreds") AndAlso
        Regex.IsMatch(Me.MyInvocation.BoundParameters("SourceCreds").ToString(), "^Cache*", RegexOptions.IgnoreCase) OrElse
        Me.MyInvocation.BoundParameters.ContainsKey("TargetCreds") AndAlso
        Regex.IsMatch(Me.MyInvocation.BoundParameters("TargetCreds").ToString(), "^Cache*", RegexOptions.IgnoreCase) Then
                Me.WriteWarning("NOTE:  When using the SuperExMerge service, the use of cached credentials requires that the " &
                           "referenced credential exist in the sync service's context.  Use Show-CachedCredentials and " &
                           "Update-CachedCredential to view and update the service's credentials.  You can also use " &
                           "Start-UserModeSyncEngine to run tasks in user-space instead of kernel-space.")
            End If

            ' PST stores take no credentials, so only mailbox-type sources reach the prompt. A
            ' prompt is needed when PromptCreds is given, when Creds is absent or empty, or when
            ' the text has no colon. For example, "user1" is not in user:password form, so the
            ' prompt opens with "user1" as the suggested user name.
            If Me.SourceType <> SyncTask.StoreTypes.PST Then
                ' Creds has already passed through _credentialTransformer, so the bound value is a
                ' string or Nothing. An absent key becomes the empty string and forces the prompt.
                Dim sourceCredential = CType(If(Me.MyInvocation.BoundParameters.ContainsKey("SourceCreds"), Me.MyInvocation.BoundParameters("SourceCreds"), ""), String)
                If Me.MyInvocation.BoundParameters.ContainsKey("SourcePromptCreds") OrElse
            String.IsNullOrEmpty(sourceCredential) OrElse
            Not sourceCredential.Contains(":") Then
                    ' Prompting needs both an interactive process and a host UI. Otherwise the
                    ' cmdlet throws instead of continuing without a credential.
                    If Environment.UserInteractive AndAlso Me.Host.UI IsNot Nothing Then
                        ' SourceSmtp is mandatory for every mailbox-type source, so the key exists
                        ' here. It is passed as the target name shown in the dialog.
                        Dim tempObj = Me.Host.UI.PromptForCredential("Enter credential", "Please provide credentials for the Source connection:", sourceCredential, Me.MyInvocation.BoundParameters("SourceSmtp").ToString)
                        If tempObj IsNot Nothing Then
                            ' The entered password is stored with NoEncryption. Its
                            ' FormattedString replaces the bound value, so later steps read it the
                            ' same way as a credential typed on the command line.
                            Dim fCred = New Security.FormattedCredential With {.Username = tempObj.UserName,
                    .Password = tempObj.GetNetworkCredential.Password,
                    .Encryption = Security.FormattedEncryptionTypes.NoEncryption}
                            Me.MyInvocation.BoundParameters("SourceCreds") = fCred.FormattedString
                        Else
                            ' A cancelled prompt returns Nothing. This record then produces only a
                            ' warning and no output object.
                            Me.WriteWarning("Source credential provided was empty or incomplete.")
                            Return
                        End If
                    Else
                        Throw New PSNotSupportedException("Cannot prompt for credentials in a non-interactive session or when an application hosts PowerShell without a user interface.")
                    End If
                End If
            End If

            ' Mirrors the source credential step for the target, using TargetPromptCreds,
            ' TargetCreds and TargetSmtp.
            If Me.TargetType <> SyncTask.StoreTypes.PST Then
                Dim targetCredential = CType(If(Me.MyInvocation.BoundParameters.ContainsKey("TargetCreds"), Me.MyInvocation.BoundParameters("TargetCreds"), ""), String)
                If Me.MyInvocation.BoundParameters.ContainsKey("TargetPromptCreds") OrElse
            String.IsNullOrEmpty(targetCredential) OrElse
            Not targetCredential.Contains(":") Then
                    If Environment.UserInteractive AndAlso Me.Host.UI IsNot Nothing Then
                        Dim tempObj = Me.Host.UI.PromptForCredential("Enter credential", "Please provide credentials for the Target connection:", targetCredential, Me.MyInvocation.BoundParameters("TargetSmtp").ToString)
                        If tempObj IsNot Nothing Then
                            Dim fCred = New Security.FormattedCredential With {.Username = tempObj.UserName,
                                            .Password = tempObj.GetNetworkCredential.Password,
                                            .Encryption = Security.FormattedEncryptionTypes.NoEncryption}
                            Me.MyInvocation.BoundParameters("TargetCreds") = fCred.FormattedString
                        Else
                            Me.WriteWarning("Target credential provided was empty or incomplete.")
                            Return
                        End If
                    Else
                        Throw New PSNotSupportedException("Cannot prompt for credentials in a non-interactive session or when an application hosts PowerShell without a user interface.")
                    End If
                End If
            End If

            ' Runs after any prompt, so a prompted credential is checked too. The test is a prefix
            ' test: "Cached:x" does not start with "cache:" because "d" follows "cache". "Cache:x"
            ' does start with it and is rejected.
            If Me.SourceType <> SyncTask.StoreTypes.PST AndAlso
                Me.MyInvocation.BoundParameters("SourceCreds").ToString().StartsWith("cache:", StringComparison.OrdinalIgnoreCase) Then
                Throw New FormatException("The source formatted credentials provided should start with 'Cached:' instead of 'Cache:'")
            End If

            If Me.TargetType <> SyncTask.StoreTypes.PST AndAlso
                Me.MyInvocation.BoundParameters("TargetCreds").ToString().StartsWith("cache:", StringComparison.OrdinalIgnoreCase) Then
                Throw New FormatException("The target formatted credentials provided should start with 'Cached:' instead of 'Cache:'")
            End If

            ' Each mailbox-type branch copies SourceServer, SourceCreds and SourceSmtp into a
            ' descriptor of its kind. The three branches differ only in the descriptor class they
            ' create.
            Select Case Me.SourceType
                Case SyncTask.StoreTypes.Mailbox
                    Dim tmpSrcObj As New MailboxDescriptor With {
                .AutoDiscoverHost = Me.MyInvocation.BoundParameters("SourceServer").ToString,
                .Creds = Me.MyInvocation.BoundParameters("SourceCreds").ToString,
                .MailboxAddress = Me.MyInvocation.BoundParameters("SourceSmtp").ToString
            }
                    ' ProfileTemplate is optional and non-positional, so it is set only when it
                    ' was actually bound.
                    If Me.MyInvocation.BoundParameters.ContainsKey("SourceProfileTemplate") Then
                        tmpSrcObj.ProfileTemplate = Me.MyInvocation.BoundParameters("SourceProfileTemplate").ToString()
                    End If

                    ' Resolve-DnsName runs inside a script block with the host name as its single
                    ' argument. The returned records are filtered to CNAMEs. A NameHost ending in
                    ' "office365.com" or ".outlook.com", such as "x.mail.outlook.com", triggers
                    ' the warning. Exit For limits it to one warning per store.
                    Dim dnsRecords As Collection(Of PSObject) = ScriptBlock.Create("param($name) Resolve-DnsName -Name $name").Invoke(tmpSrcObj.AutoDiscoverHost)
                    For Each item As PSObject In (From entries In dnsRecords
                           Where entries.Properties("Type").Value.ToString().Equals("cname", StringComparison.OrdinalIgnoreCase))
                        If Regex.IsMatch(CType(item.Properties("NameHost").Value, String), "office365\.com$|\.outlook\.com$", RegexOptions.IgnoreCase) Then
                            Me.WriteWarning("NOTE: The source connection appears to be for Office 365.  You must use Start-UserModeSyncEngine " &
                                        "to process Office 365 connections due to modern authentication prompts.  The windows service does not allow " &
                                        "for interactive windows.")
                            Exit For
                        End If
                    Next

                    src = tmpSrcObj
                ' Same steps as the Mailbox branch, building an ArchiveDescriptor instead.
                Case SyncTask.StoreTypes.ArchiveMailbox
                    Dim tmpSrcObj As New ArchiveDescriptor With {
                .AutoDiscoverHost = Me.MyInvocation.BoundParameters("SourceServer").ToString,
                .Creds = Me.MyInvocation.BoundParameters("SourceCreds").ToString,
                .MailboxAddress = Me.MyInvocation.BoundParameters("SourceSmtp").ToString
            }
                    If Me.MyInvocation.BoundParameters.ContainsKey("SourceProfileTemplate") Then
                        tmpSrcObj.ProfileTemplate = Me.MyInvocation.BoundParameters("SourceProfileTemplate").ToString()
                    End If

                    Dim dnsRecords As Collection(Of PSObject) = ScriptBlock.Create("param($name) Resolve-DnsName -Name $name").Invoke(tmpSrcObj.AutoDiscoverHost)
                    For Each item As PSObject In (From entries In dnsRecords
                           Where entries.Properties("Type").Value.ToString().Equals("cname", StringComparison.OrdinalIgnoreCase))
                        If Regex.IsMatch(CType(item.Properties("NameHost").Value, String), "office365\.com$|\.outlook\.com$", RegexOptions.IgnoreCase) Then
                            Me.WriteWarning("NOTE: The source connection appears to be for Office 365.  You must use Start-UserModeSyncEngine " &
                                        "to process Office 365 connections due to modern authentication prompts.  The windows service does not allow " &
                                        "for interactive windows.")
                            Exit For
                        End If
                    Next

                    src = tmpSrcObj
                ' Same steps as the Mailbox branch, building a PublicFolderDescriptor instead.
                Case SyncTask.StoreTypes.PublicFolder
                    Dim tmpSrcObj As New PublicFolderDescriptor With {
                .AutoDiscoverHost = Me.MyInvocation.BoundParameters("SourceServer").ToString,
                .Creds = Me.MyInvocation.BoundParameters("SourceCreds").ToString,
                .MailboxAddress = Me.MyInvocation.BoundParameters("SourceSmtp").ToString
            }
                    If Me.MyInvocation.BoundParameters.ContainsKey("SourceProfileTemplate") Then
                        tmpSrcObj.ProfileTemplate = Me.MyInvocation.BoundParameters("SourceProfileTemplate").ToString()
                    End If

                    Dim dnsRecords As Collection(Of PSObject) = ScriptBlock.Create("param($name) Resolve-DnsName -Name $name").Invoke(tmpSrcObj.AutoDiscoverHost)
                    For Each item As PSObject In (From entries In dnsRecords
                           Where entries.Properties("Type").Value.ToString().Equals("cname", StringComparison.OrdinalIgnoreCase))
                        If Regex.IsMatch(CType(item.Properties("NameHost").Value, String), "office365\.com$|\.outlook\.com$", RegexOptions.IgnoreCase) Then
                            Me.WriteWarning("NOTE: The source connection appears to be for Office 365.  You must use Start-UserModeSyncEngine " &
                                        "to process Office 365 connections due to modern authentication prompts.  The windows service does not allow " &
                                        "for interactive windows.")
                            Exit For
                        End If
                    Next

                    src = tmpSrcObj
                ' SourcePstFile has already been turned into a path string by PstFileTransformer,
                ' so ToString yields that path.
                Case SyncTask.StoreTypes.PST
                    Dim tmpSrcObj As New PstDescriptor With {
                .PSTFile = New IO.FileInfo(Me.MyInvocation.BoundParameters("SourcePstFile").ToString)
            }
                    ' FileInfo.Name is empty when the path ends in a directory separator, as in
                    ' "C:\pst\". A folder alone is rejected here.
                    If String.IsNullOrWhiteSpace(tmpSrcObj.PSTFile.Name) Then
                        Throw New PSArgumentNullException("The PST file parameter cannot be null Or empty.")
                    End If
                    ' A PST file that does not exist yet is accepted as long as its folder is
                    ' writable. Writing and then deleting a uniquely named sibling
                    ' "<path>.<guid>.txt" file proves that the location is writable.
                    If Not IO.File.Exists(tmpSrcObj.PSTFile.FullName) Then
                        Try
                            ' The "N" format gives 32 hex digits with no hyphens, e.g.
                            ' "C:\pst\a.pst.<32 hex>.txt". The random part keeps the probe from
                            ' overwriting an existing file.
                            Dim probePath As String = $"{tmpSrcObj.PSTFile.FullName}.{Guid.NewGuid():N}.txt"
                            IO.File.WriteAllText(probePath, "FileCheck")
                            IO.File.Delete(probePath)
                        Catch ex As Exception
                            ' Any failure while writing or deleting the probe, such as a missing
                            ' folder or denied access, is reported as one argument error carrying
                            ' the original message.
                            Throw New PSArgumentException($"The PST file does Not exist And an attempt to write to the location failed.  Check file system permissions.  Error:  {ex.Message}")
                        End Try
                    End If

                    ' The PST password is optional; without it the descriptor's Password is left
                    ' at its default.
                    If Me.MyInvocation.BoundParameters.ContainsKey("SourcePstPassword") Then
                        tmpSrcObj.Password = Me.MyInvocation.BoundParameters("SourcePstPassword").ToString
                    End If

                    src = tmpSrcObj
            End Select

            ' Mirrors the source selection for the target, using the Target-prefixed parameters
            ' and target wording in the warnings.
            Select Case Me.TargetType
                Case SyncTask.StoreTypes.Mailbox
                    Dim tmpTgtObj As New MailboxDescriptor With {
                .AutoDiscoverHost = Me.MyInvocation.BoundParameters("TargetServer").ToString,
                .Creds = Me.MyInvocation.BoundParameters("TargetCreds").ToString,
                .MailboxAddress = Me.MyInvocation.BoundParameters("TargetSmtp").ToString
            }
                    If Me.MyInvocation.BoundParameters.ContainsKey("TargetProfileTemplate") Then
                        tmpTgtObj.ProfileTemplate = Me.MyInvocation.BoundParameters("TargetProfileTemplate").ToString()
                    End If

                    Dim dnsRecords As Collection(Of PSObject) = ScriptBlock.Create("param($name) Resolve-DnsName -Name $name").Invoke(tmpTgtObj.AutoDiscoverHost)
                    For Each item As PSObject In (From entries In dnsRecords
                           Where entries.Properties("Type").Value.ToString().Equals("cname", StringComparison.OrdinalIgnoreCase))
                        If Regex.IsMatch(CType(item.Properties("NameHost").Value, String), "office365\.com$|\.outlook\.com$", RegexOptions.IgnoreCase) Then
                            Me.WriteWarning("NOTE: The target connection appears to be for Office 365.  You must use Start-UserModeSyncEngine " &
                                        "to process Office 365 connections due to modern authentication prompts.  The windows service does not allow " &
                                        "for interactive windows.")
                            Exit For
                        End If
                    Next

                    tgt = tmpTgtObj
                Case SyncTask.StoreTypes.ArchiveMailbox
                    Dim tmpTgtObj As New ArchiveDescriptor With {
                .AutoDiscoverHost = Me.MyInvocation.BoundParameters("TargetServer").ToString,
                .Creds = Me.MyInvocation.BoundParameters("TargetCreds").ToString,
                .MailboxAddress = Me.MyInvocation.BoundParameters("TargetSmtp").ToString
            }
                    If Me.MyInvocation.BoundParameters.ContainsKey("TargetProfileTemplate") Then
                        tmpTgtObj.ProfileTemplate = Me.MyInvocation.BoundParameters("TargetProfileTemplate").ToString()
                    End If

                    Dim dnsRecords As Collection(Of PSObject) = ScriptBlock.Create("param($name) Resolve-DnsName -Name $name").Invoke(tmpTgtObj.AutoDiscoverHost)
                    For Each item As PSObject In (From entries In dnsRecords
                           Where entries.Properties("Type").Value.ToString().Equals("cname", StringComparison.OrdinalIgnoreCase))
                        If Regex.IsMatch(CType(item.Properties("NameHost").Value, String), "office365\.com$|\.outlook\.com$", RegexOptions.IgnoreCase) Then
                            Me.WriteWarning("NOTE: The target connection appears to be for Office 365.  You must use Start-UserModeSyncEngine " &
                                        "to process Office 365 connections due to modern authentication prompts.  The windows service does not allow " &
                                        "for interactive windows.")
                            Exit For
                        End If
                    Next

                    tgt = tmpTgtObj
                Case SyncTask.StoreTypes.PublicFolder
                    Dim tmpTgtObj As New PublicFolderDescriptor With {
                .AutoDiscoverHost = Me.MyInvocation.BoundParameters("TargetServer").ToString,
                .Creds = Me.MyInvocation.BoundParameters("TargetCreds").ToString,
                .MailboxAddress = Me.MyInvocation.BoundParameters("TargetSmtp").ToString
            }
                    If Me.MyInvocation.BoundParameters.ContainsKey("TargetProfileTemplate") Then
                        tmpTgtObj.ProfileTemplate = Me.MyInvocation.BoundParameters("TargetProfileTemplate").ToString()
                    End If

                    Dim dnsRecords As Collection(Of PSObject) = ScriptBlock.Create("param($name) Resolve-DnsName -Name $name").Invoke(tmpTgtObj.AutoDiscoverHost)
                    For Each item As PSObject In (From entries In dnsRecords
                           Where entries.Properties("Type").Value.ToString().Equals("cname", StringComparison.OrdinalIgnoreCase))
                        If Regex.IsMatch(CType(item.Properties("NameHost").Value, String), "office365\.com$|\.outlook\.com$", RegexOptions.IgnoreCase) Then
                            Me.WriteWarning("NOTE: The target connection appears to be for Office 365.  You must use Start-UserModeSyncEngine " &
                                        "to process Office 365 connections due to modern authentication prompts.  The windows service does not allow " &
                                        "for interactive windows.")
                            Exit For
                        End If
                    Next

                    tgt = tmpTgtObj
                ' Same PST validation as the source branch: reject a bare folder, and probe for
                ' write access when the file does not exist yet.
                Case SyncTask.StoreTypes.PST
                    Dim tmpTgtObj As New PstDescriptor With {
                .PSTFile = New IO.FileInfo(Me.MyInvocation.BoundParameters("TargetPstFile").ToString)
            }
                    If String.IsNullOrWhiteSpace(tmpTgtObj.PSTFile.Name) Then
                        Throw New PSArgumentNullException("The PST file parameter cannot be null Or empty.")
                    End If
                    If Not IO.File.Exists(tmpTgtObj.PSTFile.FullName) Then
                        Try
                            Dim probePath As String = $"{tmpTgtObj.PSTFile.FullName}.{Guid.NewGuid():N}.txt"
                            IO.File.WriteAllText(probePath, "FileCheck")
                            IO.File.Delete(probePath)
                        Catch ex As Exception
                            Throw New PSArgumentException($"The PST file does Not exist And an attempt to write to the location failed.  Check file system permissions.  Error: {ex.Message}")
                        End Try
                    End If

                    If Me.MyInvocation.BoundParameters.ContainsKey("TargetPstPassword") Then
                        tmpTgtObj.Password = Me.MyInvocation.BoundParameters("TargetPstPassword").ToString
                    End If

                    tgt = tmpTgtObj
            End Select

            'If we passed the old formatted credentialing style, we need to update the formatted credential to the new formatting style.
            If src.Creds IsNot Nothing AndAlso
                src.Creds.Encryption = Security.FormattedEncryptionTypes.None Then
                ' An Encryption of None marks the older credential format, which is rebuilt as
                ' NoEncryption. Split with a limit of 2 cuts only at the first colon, so colons
                ' inside the password survive. A FormattedString of "u:p:q" yields the password
                ' "p:q".
                src.Creds = New Security.FormattedCredential With {.Encryption = Security.FormattedEncryptionTypes.NoEncryption,
                    .Username = src.Creds.Username,
                    .Password = src.Creds.FormattedString.Split({":"c}, 2)(1)
                }
            End If
            If tgt.Creds IsNot Nothing AndAlso
                tgt.Creds.Encryption = Security.FormattedEncryptionTypes.None Then
                tgt.Creds = New Security.FormattedCredential With {.Encryption = Security.FormattedEncryptionTypes.NoEncryption,
                    .Username = tgt.Creds.Username,
                    .Password = tgt.Creds.FormattedString.Split({":"c}, 2)(1)
                }
            End If

            ' Both note properties are added after conversion, so the output carries the updated
            ' credentials.
            ExportObject.Properties.Add(New PSNoteProperty("Source", src))
            ExportObject.Properties.Add(New PSNoteProperty("Target", tgt))

            If Me.SourceType = SyncTask.StoreTypes.PST Then
                IO.File.Exists(Me.MyInvocation.BoundParameters("SourcePstFile").ToString)
            End If

            ' Exactly one object is written per record that passes every check above.
            Me.WriteObject(ExportObject)
        End If
    End Sub
    ''' <summary>
    ''' PowerShell calls this after SourceType and TargetType are bound and adds the returned
    ''' parameters to the command. Each template property becomes a parameter named with a Source or
    ''' Target prefix. Every ParameterAttribute gets a computed position, so unnamed arguments after
    ''' the two store types fill the dynamic parameters in the order GetProperties returns them.
    ''' </summary>
    Function GetDynamicParameters() As Object Implements IDynamicParameters.GetDynamicParameters
        Dim paramDict As New RuntimeDefinedParameterDictionary

        Select Case Me.SourceType
            Case SyncTask.StoreTypes.Mailbox, SyncTask.StoreTypes.ArchiveMailbox, SyncTask.StoreTypes.PublicFolder
                Dim prxy = GetType(mbxParams).GetProperties()
                For Each PropItem In prxy
                    Dim propAttributes As List(Of Attribute) = PropItem.GetCustomAttributes(False).OfType(Of Attribute).ToList

                    For Each item As ParameterAttribute In propAttributes.OfType(Of ParameterAttribute)
                        ' Position Integer.MaxValue on a template property marks it as
                        ' non-positional. It is changed to Integer.MinValue, the value
                        ' ParameterAttribute uses for "no position".
                        If item.Position = Integer.MaxValue Then
                            item.Position = Integer.MinValue
                        Else
                            ' Positions start after the static parameters and grow with the
                            ' dictionary. For a mailbox source, Smtp gets 2+0=2, Server 3 and
                            ' Creds 4, while ProfileTemplate and PromptCreds become
                            ' non-positional.
                            item.Position = _thisProps.Count + paramDict.Count
                        End If
                    Next
                    ' A property named Smtp becomes SourceSmtp, with aliases SSmtp and SrcSmtp
                    ' added on the next line.
                    paramDict($"Source{PropItem.Name}") = New RuntimeDefinedParameter($"Source{PropItem.Name}", PropItem.PropertyType, New Collection(Of Attribute)(propAttributes))
                    paramDict($"Source{PropItem.Name}").Attributes.Add(New AliasAttribute({$"S{PropItem.Name}", $"Src{PropItem.Name}"}))
                Next
            ' pstParams has no Integer.MaxValue marker, so both PST properties are positional: for
            ' a PST source, PstFile gets 2 and PstPassword 3.
            Case SyncTask.StoreTypes.PST
                Dim prxy = GetType(pstParams).GetProperties()
                For Each PropItem In prxy
                    Dim propAttributes As List(Of Attribute) = PropItem.GetCustomAttributes(False).OfType(Of Attribute).ToList

                    For Each item As ParameterAttribute In propAttributes.OfType(Of ParameterAttribute)
                        item.Position = _thisProps.Count + paramDict.Count
                    Next
                    paramDict($"Source{PropItem.Name}") = New RuntimeDefinedParameter($"Source{PropItem.Name}", PropItem.PropertyType, New Collection(Of Attribute)(propAttributes))
                    paramDict($"Source{PropItem.Name}").Attributes.Add(New AliasAttribute({$"S{PropItem.Name}", $"Src{PropItem.Name}"}))
                Next
        End Select

        ' Target positions continue from the source entries already in the dictionary. With a
        ' mailbox source (5 entries) and a PST target, TargetPstFile gets position 2+5=7.
        Select Case Me.TargetType
            Case SyncTask.StoreTypes.Mailbox, SyncTask.StoreTypes.ArchiveMailbox, SyncTask.StoreTypes.PublicFolder
                Dim prxy = GetType(mbxParams).GetProperties()
                For Each PropItem In prxy
                    Dim propAttributes As List(Of Attribute) = PropItem.GetCustomAttributes(False).OfType(Of Attribute).ToList

                    For Each item As ParameterAttribute In propAttributes.OfType(Of ParameterAttribute)
                        If item.Position = Integer.MaxValue Then
                            item.Position = Integer.MinValue
                        Else
                            item.Position = _thisProps.Count + paramDict.Count
                        End If
                    Next
                    paramDict($"Target{PropItem.Name}") = New RuntimeDefinedParameter($"Target{PropItem.Name}", PropItem.PropertyType, New Collection(Of Attribute)(propAttributes))
                    ' Smtp becomes TargetSmtp, with aliases TSmtp, DstSmtp, TgtSmtp and TrgSmtp.
                    paramDict($"Target{PropItem.Name}").Attributes.Add(New AliasAttribute({$"T{PropItem.Name}", $"Dst{PropItem.Name}", $"Tgt{PropItem.Name}", $"Trg{PropItem.Name}"}))
                Next
            Case SyncTask.StoreTypes.PST
                Dim prxy = GetType(pstParams).GetProperties()
                For Each PropItem In prxy
                    Dim propAttributes As List(Of Attribute) = PropItem.GetCustomAttributes(False).OfType(Of Attribute).ToList

                    For Each item As ParameterAttribute In propAttributes.OfType(Of ParameterAttribute)
                        item.Position = _thisProps.Count + paramDict.Count
                    Next
                    paramDict($"Target{PropItem.Name}") = New RuntimeDefinedParameter($"Target{PropItem.Name}", PropItem.PropertyType, New Collection(Of Attribute)(propAttributes))
                    paramDict($"Target{PropItem.Name}").Attributes.Add(New AliasAttribute({$"T{PropItem.Name}", $"Dst{PropItem.Name}", $"Tgt{PropItem.Name}", $"Trg{PropItem.Name}"}))
                Next
        End Select

        Return paramDict
    End Function

    ''' <summary>
    ''' Position 0 lets the source type be given first without a name. It must be bound before
    ''' GetDynamicParameters can pick the source template.
    ''' </summary>
    <Parameter(Mandatory:=True, Position:=0)>
    <[Alias]("ST", "SrcType")>
    Property SourceType As SyncTask.StoreTypes
    ''' <summary>
    ''' Position 1 follows SourceType; the dynamic parameters are numbered from 2 upward.
    ''' </summary>
    <Parameter(Mandatory:=True, Position:=1)>
    <[Alias]("TT", "TgtType", "DstType", "TrgType")>
    Property TargetType As SyncTask.StoreTypes

    ''' <summary>
    ''' Turns any supported credential input into one string before binding. A string passes through
    ''' unchanged. A FormattedCredential gives its FormattedString. NetworkCredential and
    ''' PSCredential are wrapped as NoEncryption FormattedCredentials. Any other type gives Nothing,
    ''' which ProcessRecord treats as empty and answers with a prompt.
    ''' </summary>
    Private Class _credentialTransformer
        Inherits ArgumentTransformationAttribute

        Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
            If TypeOf inputData Is String Then
                Dim tmpStr As String = inputData
                tmpStr.Contains(":")
                Return tmpStr
            ElseIf TypeOf inputData Is Security.FormattedCredential Then
                Return CType(inputData, Security.FormattedCredential).FormattedString
            ElseIf TypeOf inputData Is Net.NetworkCredential Then
                Dim cred As Net.NetworkCredential = inputData
                Return New Security.FormattedCredential With {
                    .Username = cred.UserName,
                    .Password = cred.Password,
                    .Encryption = Security.FormattedEncryptionTypes.NoEncryption
                }.FormattedString
            ElseIf TypeOf inputData Is PSCredential Then
                Dim cred As PSCredential = inputData
                Return New Security.FormattedCredential With {
                    .Username = cred.UserName,
                    .Password = cred.GetNetworkCredential.Password,
                    .Encryption = Security.FormattedEncryptionTypes.NoEncryption
                }.FormattedString
            ElseIf TypeOf inputData Is PSObject Then
                ' A PSObject is unwrapped to its BaseObject and transformed again, so a wrapped
                ' PSCredential is handled the same as a bare one.
                Return Me.Transform(engineIntrinsics, CType(inputData, PSObject).BaseObject)
            Else
                Return Nothing
            End If
        End Function
    End Class
    ''' <summary>
    ''' Template for the Smtp, Server, Creds, ProfileTemplate and PromptCreds parameters of a
    ''' mailbox, archive or public folder store. Only the property names, types and attributes are
    ''' used, copied under a prefix by GetDynamicParameters. Piped objects bind by the prefixed name
    ''' or one of its aliases.
    ''' </summary>
    Private Class mbxParams
        <Parameter(Mandatory:=True, ValueFromPipelineByPropertyName:=True)>
        Property Smtp As String
        <Parameter(Mandatory:=True, ValueFromPipelineByPropertyName:=True)>
        Property Server As String
        <Parameter(Mandatory:=False, ValueFromPipelineByPropertyName:=True)>
        <_credentialTransformer>
        Property Creds As Object
        <Parameter(Mandatory:=False, ValueFromPipelineByPropertyName:=True, Position:=Integer.MaxValue)>
        Property ProfileTemplate As String
        ''' <summary>
        ''' PromptCreds has no ValueFromPipelineByPropertyName, so it can only be set on the command
        ''' line.
        ''' </summary>
        <Parameter(Mandatory:=False, Position:=Integer.MaxValue)>
        Property PromptCreds As SwitchParameter
    End Class
    ''' <summary>
    ''' Template for the PST store parameters; PstFile is typed Object so that PstFileTransformer
    ''' can accept either a string or a FileInfo.
    ''' </summary>
    Private Class pstParams
        <Parameter(Mandatory:=True, ValueFromPipelineByPropertyName:=True)>
        <PstFileTransformer>
        Property PstFile As Object
        <Parameter(Mandatory:=False, ValueFromPipelineByPropertyName:=True)>
        Property PstPassword As String
    End Class

    ''' <summary>
    ''' Reduces a PST file argument to a path string. A string passes through and a FileInfo gives
    ''' its FullName. Only one PSObject layer is unwrapped, and any other type gives Nothing.
    ''' </summary>
    Private Class PstFileTransformer
        Inherits ArgumentTransformationAttribute

        Public Overrides Function Transform(engineIntrinsics As EngineIntrinsics, inputData As Object) As Object
            If TypeOf inputData Is PSObject Then
                Dim pipedObj As PSObject = inputData
                If TypeOf pipedObj.BaseObject Is String Then
                    Return pipedObj.BaseObject
                ElseIf TypeOf pipedObj.BaseObject Is IO.FileInfo Then
                    Return CType(pipedObj.BaseObject, IO.FileInfo).FullName
                Else
                    Return Nothing
                End If
            ElseIf TypeOf inputData Is String Then
                Return inputData
            ElseIf TypeOf inputData Is IO.FileInfo Then
                Return CType(inputData, IO.FileInfo).FullName
            Else
                Return Nothing
            End If
        End Function
    End Class
End Class
