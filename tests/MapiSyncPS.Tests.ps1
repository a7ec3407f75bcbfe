# The module's (014) tests in pwsh, one per job. .ci/run runs it inside `unshare -m` with the
# common application data folder's MapiSync and licence folders bind-mounted over by its own.
$ErrorActionPreference = 'Stop'
$m = "$PSScriptRoot/../out/Modules/MapiSyncPS"
$tmp = New-Item -ItemType Directory ([IO.Path]::Combine([IO.Path]::GetTempPath(), [guid]::NewGuid()))
$passed = 0; $failed = 0
function Test($name, [scriptblock]$body) {
    try { $ok = & $body } catch { $ok = $false; Write-Host $_ $_.InvocationInfo.PositionMessage }
    if ($ok) { $script:passed++; Write-Host "PASS $name" } else { $script:failed++; Write-Host "FAIL $name" }
}

# Tries begin behind the licence date check (README, Start): Almevan's 10-minute date cache is now.
$u = [Reflection.Assembly]::LoadFrom("$m/Almevan.dll").GetType('Almevan.Utils')
'LastNowUpdate', 'NowFromNetwork' | ForEach-Object { $u.GetField($_, 'NonPublic,Static').SetValue($null, [datetime]::Now) }
Import-Module "$m/MapiSyncPS.dll" -ErrorAction Continue

Test 'import reaches a started provider' { $null -ne [MapiSyncPS.Loader].GetField('_ostTaskQueueTable', 'NonPublic,Static').GetValue($null) }

Test 'settings: read, MaxConcurrency set and read back, 300 refused' {
    Set-MaxConcurrency 3
    $refused = try { Set-MaxConcurrency 300; $false } catch { $true }
    (Get-SyncServiceSettings).TaskQueuePath -like '*MapiSync*TaskQueue' -and (Get-MaxConcurrency).Value -eq 3 -and $refused
}

Test 'licence: free-use licence shown; a start not behind the date check stops at it' {
    $plain = & "$PSHOME/pwsh" -NoProfile -NonInteractive -Command "Import-Module '$m/MapiSyncPS.dll'; Get-SyncServiceSettings" 2>&1 | Out-String
    $l = Show-License
    $l.LicenseID -eq '<FreeUseLicense>' -and $l.'Data Limit (MB)' -eq 10240 -and $plain -match 'TaskScheduler' -and $plain -notmatch 'TaskQueuePath'
}

Test 'queue: a task saved to a file is added, got back and removed' {
    $t = [MapiSyncTask.SyncTask[MapiSyncTask.MailboxDescriptor, MapiSyncTask.MailboxDescriptor]]::new()
    $t.Source = [MapiSyncTask.MailboxDescriptor]@{ MailboxAddress = 'a@localhost'; AutoDiscoverHost = 'localhost' }
    $t.Target = [MapiSyncTask.MailboxDescriptor]@{ MailboxAddress = 'b@localhost'; AutoDiscoverHost = 'localhost' }
    Save-SyncTask $t -FileName "$tmp/t.task"
    $id = (Add-SyncTask (Import-SyncTask "$tmp/t.task")).TaskID
    $back = Get-SyncTask $id
    Remove-SyncTask $id -Force
    $back.SyncTask.TaskID -eq $t.TaskID -and $id -notin (Get-SyncTask -TaskIDsOnly)
}

Remove-Item -Recurse $tmp
Write-Host "$passed passed, $failed failed"
exit [int]($failed -ne 0)
