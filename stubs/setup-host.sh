#!/usr/bin/env bash
# Host setup: gives this machine what a Windows print server has (see README.md): Mono, CUPS with a
# test printer whose backend writes the print service's events, MariaDB with the schema, and the
# registry key and log that every Windows has. Safe to run again.
set -e
cd "$(dirname "$0")/.."
export MONO_EVENTLOG_TYPE=local
need=""
for p in mono-complete cups mariadb-server; do dpkg -s $p >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need
fi

dotnet build -v q stubs/PrintService -o /usr/lib/khprint
install -m 0700 stubs/PrintService/khprint /usr/lib/cups/backend/khprint
pgrep -x cupsd >/dev/null || cupsd
until lpstat -r >/dev/null 2>&1; do sleep 1; done
lpadmin -p KHTestPrinter -E -v khprint:/ -m raw -o printer-error-policy=abort-job 2>/dev/null

service mariadb start >/dev/null
mysql < src/KHPrintTracker.sql
mysql -e "CREATE USER IF NOT EXISTS khprint@localhost IDENTIFIED BY 'khprint';
  GRANT ALL ON KHPrintTracker.* TO khprint@localhost"

csharp -e 'Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SYSTEM\CurrentControlSet\Services\EventLog").Close();
  if (!System.Diagnostics.EventLog.SourceExists("Microsoft-Windows-PrintService"))
    System.Diagnostics.EventLog.CreateEventSource("Microsoft-Windows-PrintService", "Microsoft-Windows-PrintService/Operational");'
