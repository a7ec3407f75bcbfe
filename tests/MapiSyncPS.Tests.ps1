# The module's (014) tests in pwsh, one per job. .ci/run runs it inside `unshare -m` with the
# common application data folder (/usr/share) overlaid by a folder of its own.
$ErrorActionPreference = 'Stop'
$m = "$PSScriptRoot/../out/Modules/MapiSyncPS"
$env:PSModulePath = "$m/.." + [IO.Path]::PathSeparator + $env:PSModulePath  # Resolve-DnsName's stand-in (README, Start)
$tmp = New-Item -ItemType Directory ([IO.Path]::Combine([IO.Path]::GetTempPath(), [guid]::NewGuid()))
$passed = 0; $failed = 0
function Test($name, [scriptblock]$body) {
    try { $ok = & $body } catch { $ok = $false; Write-Host $_ $_.InvocationInfo.PositionMessage }
    if ($ok) { $script:passed++; Write-Host "PASS $name" } else { $script:failed++; Write-Host "FAIL $name" }
}

# Tries begin behind the licence date check (README, Start): Almevan's 10-minute date cache is now.
$import = "Import-Module '$m/MapiSyncPS.dll' -ErrorAction Continue"
$behind = "`$u = [Reflection.Assembly]::LoadFrom('$m/Almevan.dll').GetType('Almevan.Utils'); 'LastNowUpdate', 'NowFromNetwork' | ForEach-Object { `$u.GetField(`$_, 'NonPublic,Static').SetValue(`$null, [datetime]::Now) }; $import"
Invoke-Expression $behind
Add-Type -Path "$m/MapiSyncEngine.dll"
([ServiceSettings.SyncServiceSettings]::new()).ShowNewConnectionTestWarning = $false

Test 'import reaches a started provider' { $null -ne [MapiSyncPS.Loader].GetField('_ostTaskQueueTable', 'NonPublic,Static').GetValue($null) }

Test 'settings: read, MaxConcurrency set and read back, 300 refused' {
    Set-MaxConcurrency 3
    $refused = try { Set-MaxConcurrency 300; $false } catch { $true }
    (Get-SyncServiceSettings).TaskQueuePath -like '*MapiSync*TaskQueue' -and (Get-MaxConcurrency).Value -eq 3 -and $refused
}

Test 'licence: free-use licence shown; a start not behind the date check stops at it' {
    $plain = & "$PSHOME/pwsh" -NoProfile -NonInteractive -Command "$import; Get-SyncServiceSettings" 2>&1 | Out-String
    $l = Show-License
    $l.LicenseID -eq '<FreeUseLicense>' -and $l.'Data Limit (MB)' -eq 10240 -and $plain -match 'TaskScheduler' -and $plain -notmatch 'TaskQueuePath'
}

Test 'build a task: connection info, task saved and imported back; a same-mailbox task refused' {
    $conn = { param($to) New-ConnectionInfo Mailbox Mailbox -SourceSmtp a@localhost -SourceServer localhost -SourceCreds 'NoEncryption:a@localhost:p' -TargetSmtp $to -TargetServer localhost -TargetCreds "NoEncryption:${to}:p" }
    $built = New-SyncTask (& $conn b@localhost)
    Save-SyncTask $built -FolderPath "$tmp/tasks"
    $script:task = Import-SyncTask (Get-ChildItem "$tmp/tasks").FullName
    $refused = try { New-SyncTask (& $conn a@localhost); $false } catch { $true }
    [Convert]::ToBase64String($task.ToStream().ToArray()) -eq [Convert]::ToBase64String($built.ToStream().ToArray()) -and $refused
}

Test 'queue: the task added, got, changed, positions reset, removed' {
    $id = ($task | Add-SyncTask).TaskID
    $got = (Get-SyncTask $id).SyncTask.TaskID -eq $task.TaskID
    Set-SyncTask $id -QueuePosition 7
    $set = (Get-SyncTask $id).QueuePosition
    $rights = { param($path) $r = [MapiSyncTask.AllowedActionsCollection]::new(); $r.AddExactPath($path); $r }
    $null = Set-SyncTask $id -FolderSpecificAllowedActions (& $rights Inbox)
    $null = Set-SyncTask $id -FolderSpecificAllowedActions (& $rights Sent) -AppendToFolderSpecificAllowedActions
    $appended = (Get-SyncTask $id).SyncTask.FolderSpecificRights.Count -eq 2
    $null = Reset-QueuePosition
    $reset = (Get-SyncTask $id).QueuePosition
    $null = Remove-SyncTask $id -Force
    $got -and $set -eq 7 -and $appended -and $reset -eq 0 -and $id -notin (Get-SyncTask -TaskIDsOnly)
}

Test 'queue: -First pages the working and queue tables as one list; a task in both listed once' {
    $ids = ($task | Add-SyncTask).TaskID, ($task | Add-SyncTask).TaskID
    $working = [MapiSyncPS.Loader].GetField('_ostTaskWorkingTable', 'NonPublic,Static').GetValue($null)
    $null = $working.AddOrUpdate($ids[0], (Get-SyncTask $ids[0]).psobject.BaseObject)
    $listed = @(Get-SyncTask -First 5).Count -eq 2
    Show-SyncTaskProgress -First 1 -WarningVariable shown -WarningAction SilentlyContinue
    $paged = @(Get-SyncTask -First 1 -TaskIDsOnly).Count -eq 1 -and @($shown -like '*not currently being processed*').Count -eq 1
    $null = $working.RemoveItem($ids[0]); $null = Remove-SyncTask $ids -Force
    $listed -and $paged
}

Test 'queue: a task picked out by its SyncTask property updated and added' {
    $id = ($task | Add-SyncTask).TaskID
    $picked = Get-SyncTask $id | Select-Object SyncTask
    $updated = (Update-SyncTask $picked -TaskID $id).TaskID
    $added = (Add-SyncTask $picked).TaskID
    $null = Remove-SyncTask $id, $added -Force
    $updated -eq $id -and $added -is [guid]
}

Test 'tracking: an export of a partial ID with a wildcard refused before it asks' {
    try { Export-TrackingTable '1f2e3d4c=5b6a*' $tmp; $false } catch { $_.FullyQualifiedErrorId -like 'ParameterArgumentValidationError*' }
}

Test 'tracking: a store of the engine''s types read, exported and imported back' {
    $id = '1f2e3d4c=5b6a7988'
    $dir = New-Item -ItemType Directory -Force ([IO.Path]::Combine((Get-SyncServiceSettings).TaskQueuePath, 'SyncTasks'))
    Set-Content -LiteralPath "$dir/$id.!props.txt" "SourceStoreType = Mailbox`nSourceStoreName = a`nTargetStoreType = Mailbox`nTargetStoreName = b"
    $store = [System.Data.NoSQL.ObjectStore.ObjectStore]::new("$id.tracking", $dir.FullName, $null)
    $null = $store.CreateTable[FolderTrackingItem]('Folders', [FolderTrackingItem]::Descriptor).AddOrUpdate([FolderTrackingItem]@{ FolderPath = 'Inbox' })
    $null = $store.CreateTable[MessageTrackingItem]('Messages', [MessageTrackingItem]::Descriptor).AddOrUpdate([MessageTrackingItem]@{ Subject = 'hello'; FolderPath = 'Inbox'; srcItem = [Mapi.NET.PR_SOURCE_KEY]::new([guid]::NewGuid(), 1) })
    $store.Dispose()
    $found = (Get-TrackingInfo -SyncTrackingID $id).TrackingInfo -eq '[Mailbox]a == [Mailbox]b' -and (Get-ItemTrackingDetail $id).Subject -eq 'hello'
    # Export-TrackingTable asks (ShouldContinue, no -Force): the answers come on the input of a pwsh of its own.
    "N`nY" | & "$PSHOME/pwsh" -NoProfile -Command "$behind; Export-TrackingTable '$id' '$tmp'" | Out-Null
    $found = $found -and (Get-TrackingInfo -SyncTrackingID $id)
    'A' | & "$PSHOME/pwsh" -NoProfile -Command "$behind; Export-TrackingTable '$id' '$tmp'" | Out-Null
    $gone = -not (Get-TrackingInfo -SyncTrackingID $id)
    $null = Import-TrackingTable (Get-ChildItem $tmp -Filter *.tracking.export).FullName
    $found -and $gone -and (Get-ItemTrackingDetail $id).Subject -eq 'hello'
}

Test 'logs: a log file named alone read whole, text in UTF-8 included, though a newer log exists' {
    $path = (Get-SyncServiceSettings).SyncLoggingPath
    $older = [XmlEventLogger.EventLogger[EventSources]]::new(1MB, [IO.Path]::Combine($path, 'OlderLog'), $null)
    $older.Log('Warning', 'Main', 'Mailbox Müller copied'); $older.Log('Warning', 'Main', 'second entry')
    [XmlEventLogger.EventLogger[EventSources]]::new(1MB, [IO.Path]::Combine($path, 'NewerLog'), $null).Log('Warning', 'Main', 'newer entry')
    ((Get-LogEntries (Get-LogFiles OlderLog).LogFile).Message -join '|') -eq 'second entry|Mailbox Müller copied'
}

Test 'logs: a log written by the project''s EventLogger listed and read' {
    $logger = [XmlEventLogger.EventLogger[EventSources]]::new(1MB, [IO.Path]::Combine((Get-SyncServiceSettings).SyncLoggingPath, 'TestLog'), $null)
    $logger.Log('Warning', 'Main', 'logged entry')
    $file = Get-LogFiles TestLog
    $file.Type -eq 'ServiceLog' -and (Get-LogEntries $file.LogFile -All).Message -eq 'logged entry'
}

Remove-Item -Recurse $tmp
Write-Host "$passed passed, $failed failed"
exit [int]($failed -ne 0)
