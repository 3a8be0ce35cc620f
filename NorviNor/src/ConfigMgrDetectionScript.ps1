# Detection (or requirement) script of a ConfigMgr application, filled in by
# SynchronizationHelper.CreateConfigMgrPowerShellDetectionScript. Detection: writes "Installed" when a
# matching uninstall entry of this version or newer is found. Requirement: writes "Applicable" when a
# matching entry of an older version is found. Nothing is written otherwise.
$AppToSearch = '@AppToSearch'
$AppToAvoid = '@AppToAvoid'
$AppMSICodeToSearch = '@AppMSICodeToSearch'
$AppVersionToSearch = '@AppVersionToSearch'
$AppVersionFilter = '@AppVersionFilter'
$Architecture = '@Architecture'
$Purpose = '@Purpose'
$HivesToSearch = @(@HivesToSearch)
$InstallerType = '@InstallerType'
$RegexAppToSearch = [Text.Encoding]::UTF8.GetString([Convert]::FromBase64String('@RegexAppToSearch'))
$RegKeyDetection = @RegKeyDetection
$SystemComponent = @SystemComponent

function ConvertTo-Version([string]$text) {
    $parsed = $null
    if ([version]::TryParse(($text -replace '[^0-9.]', '').Trim('.'), [ref]$parsed)) { return $parsed }
    return $null
}

function Test-Compare($left, [string]$operator, $right) {
    switch ($operator) {
        '-eq' { return $left -eq $right }
        '-ne' { return $left -ne $right }
        '-gt' { return $left -gt $right }
        '-ge' { return $left -ge $right }
        '-lt' { return $left -lt $right }
        '-le' { return $left -le $right }
        '-like' { return $left -like $right }
        '-match' { return $left -match $right }
        '-notmatch' { return $left -notmatch $right }
    }
    return $false
}

function Test-RegKeyDetection {
    foreach ($entry in $RegKeyDetection.GetEnumerator()) {
        $key = @($entry.Key.Keys)[0]
        $valueName = $entry.Key[$key]
        if ($entry.Value.WOW6432Node -and [IntPtr]::Size -eq 8) { $key = $key -replace '^SOFTWARE\\', 'SOFTWARE\WOW6432Node\' }
        $data = (Get-ItemProperty -Path "Registry::HKEY_LOCAL_MACHINE\$key" -Name $valueName -ErrorAction SilentlyContinue).$valueName
        if ($null -eq $data -or -not (Test-Compare "$data" $entry.Value.Operator $entry.Value.Value)) { return $false }
    }
    return $true
}

$uninstallKeys = @()
foreach ($hive in $HivesToSearch) {
    if ($Architecture -ne 'x86') { $uninstallKeys += "Registry::$(if ($hive -eq 'HKLM') { 'HKEY_LOCAL_MACHINE' } else { 'HKEY_CURRENT_USER' })\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall" }
    if ($Architecture -ne 'x64') { $uninstallKeys += "Registry::$(if ($hive -eq 'HKLM') { 'HKEY_LOCAL_MACHINE' } else { 'HKEY_CURRENT_USER' })\SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall" }
}

$wanted = ConvertTo-Version $AppVersionToSearch
foreach ($entry in (Get-ChildItem -Path ($uninstallKeys | Select-Object -Unique) -ErrorAction SilentlyContinue)) {
    $app = Get-ItemProperty -Path $entry.PSPath -ErrorAction SilentlyContinue
    if (-not $app.DisplayName -or $app.DisplayName -notlike $AppToSearch) { continue }
    if ($AppToAvoid -and $app.DisplayName -like $AppToAvoid) { continue }
    if ($RegexAppToSearch -and $app.DisplayName -notmatch $RegexAppToSearch) { continue }
    if ($AppVersionFilter -and "$($app.DisplayVersion)" -notlike $AppVersionFilter) { continue }
    if ($AppMSICodeToSearch -and $entry.PSChildName -ne $AppMSICodeToSearch) { continue }
    if ($InstallerType -eq 'Msi' -and $app.WindowsInstaller -ne 1) { continue }
    if ($InstallerType -eq 'Exe' -and $app.WindowsInstaller -eq 1) { continue }
    if ($SystemComponent -ne -1 -and [int]$app.SystemComponent -ne $SystemComponent) { continue }
    $found = ConvertTo-Version $app.DisplayVersion
    if ($null -eq $found -or $null -eq $wanted) { $newer = "$($app.DisplayVersion)" -eq $AppVersionToSearch } else { $newer = $found -ge $wanted }
    if ($Purpose -eq 'Detection' -and $newer -and (Test-RegKeyDetection)) { Write-Output 'Installed'; exit 0 }
    if ($Purpose -eq 'Requirement' -and -not $newer) { Write-Output 'Applicable'; exit 0 }
}
exit 0
