# Detection (or requirement) script of an Intune Win32 app, filled in by
# SynchronizationHelper.CreateIntunePowerShellScript. Detection: writes "Detected" when a matching uninstall
# entry of this version or newer is found. Requirement: writes "Applicable" when a matching entry of an older
# version is found. Nothing is written otherwise, and the exit code is always 0. Each run adds a line to the
# log in the TEMP folder.
$t = 'SilentlyContinue'
<64on32Exit>
$log = Join-Path ([IO.Path]::GetTempPath()) '<LogName>'
$appToFind = '<AppToFind>'
$appToExclude = '<AppNameToExclude>'
$regex = [Text.Encoding]::UTF8.GetString([Convert]::FromBase64String('<RegexAppToSearch>'))
$versionFilter = '<AppVersionFilter>'
$msiCode = '<MSIProductCode>'
$wanted = '<AppVersionToSearch>'

function ConvertTo-Version([string]$text) {
    $parsed = $null
    $text = ($text -replace '[^0-9.]', '').Trim('.')
    if ($text -notmatch '\.') { $text += '.0' }
    if ([version]::TryParse($text, [ref]$parsed)) { return $parsed }
    return $null
}

$keys = foreach ($hive in @(<HivesToSearch>)) {
    foreach ($key in (@(<ArchitectureKeys>) | Where-Object { $_ })) {
        "registry::$(if ($hive -eq 'HKLM') { 'HKEY_LOCAL_MACHINE' } else { 'HKEY_CURRENT_USER' })\$key\Microsoft\Windows\CurrentVersion\Uninstall\*"
    }
}

$wantedVersion = ConvertTo-Version $wanted
$found = Get-ItemProperty -Path $keys -ErrorAction $t |
    Select-Object DisplayName, DisplayVersion, PSChildName<SystemComponentPropertySelect> |
    Select-Object DisplayName, DisplayVersion, PSChildName<SystemComponentProperty> |
    Where-Object { $_.DisplayName -like $appToFind <MsiRequirementValidation><SystemComponentValidation> } |
    Where-Object {
        $version = ConvertTo-Version $_.DisplayVersion
        $versionMatches = if ($version -and $wantedVersion) { $version <ComparisonOperator> $wantedVersion } else { "$($_.DisplayVersion)" <ComparisonOperator> $wanted }
        $versionMatches -and
        (-not $appToExclude -or $_.DisplayName -notlike $appToExclude) -and
        (-not $regex -or $_.DisplayName -match $regex) -and
        (-not $versionFilter -or "$($_.DisplayVersion)" -like $versionFilter) -and
        (-not $msiCode -or $_.PSChildName -eq $msiCode)
    }

if ($found <RegKeyDetection>) {
    Add-Content -Path $log -Value "$(Get-Date -Format s) <Purpose>: $appToFind $wanted found: <ExpectedOutput>" -ErrorAction $t
    Write-Output '<ExpectedOutput>'
}
else {
    Add-Content -Path $log -Value "$(Get-Date -Format s) <Purpose>: $appToFind $wanted not found" -ErrorAction $t
}
exit 0
