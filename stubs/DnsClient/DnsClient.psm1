# Stand-in for Windows' DnsClient module, which pwsh on Linux lacks: Resolve-DnsName with the -Name
# parameter and the record properties that the module's New-ConnectionInfo reads (Type, and NameHost
# of CNAME records). The lookup is real, through .NET's DNS resolver: a CNAME record for each alias
# on the way to the canonical name, then the A/AAAA records. A name that does not resolve gives a
# non-terminating error, as the real cmdlet does. The module's build places it in out/Modules/.
function Resolve-DnsName {
    [CmdletBinding()]
    param([Parameter(Mandatory, Position = 0, ValueFromPipeline)][string]$Name)
    process {
        try { $entry = [System.Net.Dns]::GetHostEntry($Name) }
        catch { Write-Error -Message "${Name} : $($_.Exception.InnerException.Message)" -Category ResourceUnavailable -TargetObject $Name; return }
        $chain = @(@($Name) + $entry.Aliases + $entry.HostName | Select-Object -Unique -CaseInsensitive)
        for ($i = 0; $i -lt $chain.Count - 1; $i++) { [pscustomobject]@{ Name = $chain[$i]; Type = 'CNAME'; NameHost = $chain[$i + 1] } }
        foreach ($a in $entry.AddressList) {
            [pscustomobject]@{ Name = $entry.HostName; Type = if ($a.AddressFamily -eq 'InterNetworkV6') { 'AAAA' } else { 'A' }; IPAddress = "$a" }
        }
    }
}
