# Stand-in for the PaymentEngineRMH setup script (run by the Updater through PowerShell, which is Windows-only).
Write-Output "PaymentEngineRMH installed"
